Imports Xunit

Public Class xUSBProtocolTests
    <Fact>
    Public Sub I2cWriteThenReadGivesTheBytesBack()
        Dim usb As New xUSBProtocol()
        Assert.Equal(xUSBProtocol.Status.success, usb.i2cWrite(&H48, &H20, 3, New Byte() {1, 2, 3}))
        Dim data(2) As Byte
        Assert.Equal(xUSBProtocol.Status.success, usb.i2cRead(&H48, &H20, 3, data))
        Assert.Equal(New Byte() {1, 2, 3}, data)
    End Sub
End Class
