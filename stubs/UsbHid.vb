' Stand-in for the USB HID access to the interface adapter (a device, not rebuilt here).
' Every UsbHid shares one simulated adapter: it answers each report at once with the command
' byte + 128 and status 0, keeps I2C register memory, the port 0 byte, the eight GPIO lines and
' an 8 KB EEPROM, and remembers the last report it was sent. A test may set Attached to False:
' the adapter is then unplugged and answers no report.

Public Module UsbHidBuffers
    Public rxBuffer(64) As Byte
    Public dataRxDone As Boolean
End Module

Public Class UsbHid
    Private Shared ReadOnly registers(127, 255) As Byte
    Private Shared ReadOnly eeprom(8191) As Byte
    Private Shared port0 As Byte
    Private Shared gpioLines As Byte
    Private Shared ReadOnly adapterLock As New Object

    Public Shared Property LastReport As Byte()
    Public Shared Property Attached As Boolean = True
    Public Property ReadBuffer As Byte()
    Public Property DataReadDone As Boolean

    Public Function deviceIsAttached() As Boolean
        Return Attached
    End Function

    Public Sub ExchangeInputAndOutputReports(ByVal outBuf() As Byte, ByVal length As Integer, ByRef inBuf() As Byte, ByVal x As Integer)
        If Not Attached Then Return
        SyncLock adapterLock
            LastReport = CType(outBuf.Clone(), Byte())
            Array.Clear(inBuf, 0, inBuf.Length)
            inBuf(0) = CByte((outBuf(0) + 128) And &HFF)
            inBuf(1) = 0
            Select Case outBuf(0)
                Case 0 ' version
                    inBuf(1) = 49 : inBuf(2) = 2 : inBuf(3) = 2
                Case 20 ' i2cWrite: address * 2, register, count, data
                    For i As Integer = 0 To outBuf(3) - 1
                        registers(outBuf(1) \ 2, (outBuf(2) + i) And &HFF) = outBuf(4 + i)
                    Next
                Case 21 ' i2cRead: address * 2, register, read address, count
                    ReadRegisters(outBuf(1) \ 2, outBuf(2), outBuf(4), inBuf)
                Case 28 ' genericI2cWrite: count with address, address * 2, register, data
                    For i As Integer = 0 To outBuf(1) - 3
                        registers(outBuf(2) \ 2, (outBuf(3) + i) And &HFF) = outBuf(4 + i)
                    Next
                Case 29 ' genericI2cRead: address * 2, register, ..., read address at 62, count at 63
                    ReadRegisters(outBuf(1) \ 2, outBuf(2), outBuf(63), inBuf)
                Case &H16 ' rwPort0: mask (1 keeps the bit), data
                    port0 = (port0 And outBuf(1)) Or (outBuf(2) And Not outBuf(1))
                    inBuf(2) = port0
                Case &H10 ' WriteGPIOlines: one line a byte, GPIO_0 first
                    gpioLines = 0
                    For i As Integer = 0 To 7
                        If outBuf(1 + i) <> 0 Then gpioLines = gpioLines Or CByte(1 << i)
                    Next
                    inBuf(2) = gpioLines
                Case &H11 ' ReadGPIOlines
                    inBuf(2) = gpioLines
                Case 24 ' eepromBlockWrite: address high, address low, count, data
                    Array.Copy(outBuf, 4, eeprom, outBuf(1) * 256 + outBuf(2), outBuf(3))
                Case 25 ' eepromBlockRead: address high, address low, count
                    Array.Copy(eeprom, outBuf(1) * 256 + outBuf(2), inBuf, 2, outBuf(3))
            End Select
            ReadBuffer = inBuf
            DataReadDone = True
            dataRxDone = True
        End SyncLock
    End Sub

    Private Shared Sub ReadRegisters(ByVal address As Integer, ByVal register As Integer, ByVal count As Integer, ByVal inBuf() As Byte)
        For i As Integer = 0 To Math.Min(count, inBuf.Length - 2) - 1
            inBuf(2 + i) = registers(address, (register + i) And &HFF)
        Next
    End Sub
End Class
