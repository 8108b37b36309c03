Imports System.Threading.Tasks
Imports Xunit

' The UsbHid stand-in is one adapter shared by every instance: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests each xUSBProtocol command against the UsbHid adapter, which all instances share. Each test
''' checks the returned Status, the bytes copied back into the caller's buffer, or the last report
''' sent, read through Sent. The registers, port 0 byte, GPIO lines, EEPROM and LastReport persist
''' across tests, so each read-back test writes its own data first. A check on Sent must come
''' straight after the command it inspects. Commands that could block run on a Task with a
''' five-second wait, so a command that never frees the adapter fails an assertion instead of
''' hanging the run.
''' </summary>
Public Class xUSBProtocolTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own xUSBProtocol, but
    ''' they all reach the same shared adapter state.
    ''' </summary>
    Private ReadOnly usb As New xUSBProtocol()

    ''' <summary>
    ''' Copies count bytes of the last report starting at index first; for example Sent(62, 2) gives
    ''' the bytes at 62 and 63. Array.Copy throws if no report has been sent yet.
    ''' </summary>
    Private Shared Function Sent(ByVal first As Integer, ByVal count As Integer) As Byte()
        Dim part(count - 1) As Byte
        Array.Copy(UsbHid.LastReport, first, part, 0, count)
        Return part
    End Function

    <Fact>
    Public Sub AdapterAttachesAndRegisters()
        Assert.True(usb.IsBridgeAttached)
        usb.ReInitialize()
        Assert.True(usb.IsBridgeAttached)
        Assert.True(usb.targetAttached())
        Assert.Equal(xUSBProtocol.Status.success, usb.register())
        Assert.Equal(xUSBProtocol.Status.unsupportedFeature, usb.unregister())

        ' An adapter unplugged after attach answers nothing: the command fails and frees it.
        UsbHid.Attached = False
        Dim unanswered As Task(Of xUSBProtocol.Status)
        Try
            ' With Attached False the adapter returns without answering or setting the done flags,
            ' so this call only finishes if xUSBProtocol gives up on its own; the bounded Wait
            ' keeps a hang from stalling the run.
            unanswered = Task.Run(Function() usb.ResetHardware())
            Assert.True(unanswered.Wait(5000))
        Finally
            UsbHid.Attached = True
        End Try
        ' After Attached is restored, a successful runTestProgram shows the failed reset did not
        ' keep the adapter held.
        Assert.Equal(xUSBProtocol.Status.driverError, unanswered.Result)
        Assert.Equal(xUSBProtocol.Status.success, usb.runTestProgram())
    End Sub

    <Fact>
    Public Sub VersionIsReadAndAMatchingVersionPasses()
        ' ProtocolVersion reads "False" until a version check has run; afterwards it holds the
        ' confirmed version string.
        Assert.Equal("False", usb.ProtocolVersion)
        Dim ver As String = ""
        ' The adapter answers command 0 with 49, 2, 2 in bytes 1 to 3, which version joins with
        ' dots; GetVersion returns those three bytes and a fourth byte of 0.
        Assert.Equal(xUSBProtocol.Status.success, usb.version(ver))
        Assert.Equal("49.2.2", ver)
        Assert.Equal(New Byte() {49, 2, 2, 0}, usb.GetVersion())
        Assert.True(usb.ReInitializeWithConfirmation(New Byte(9) {}, "49.2.2"))
        Assert.True(usb.IsVersionOk)
        Assert.Equal("49.2.2", usb.ProtocolVersion)
        usb.ReInitialize(New Byte(9) {}, "49.2.2")
        Assert.True(usb.IsVersionOk)
        Assert.True(usb.DoesUserWantToUpdateUSBBridge)
    End Sub

    <Fact>
    Public Sub ImageIsWrittenToEepromAndValidated()
        ' Bytes 1 to 100 make every address distinguishable when the blocks are compared.
        Dim image(99) As Byte
        For i As Integer = 0 To 99
            image(i) = CByte(i + 1)
        Next
        Assert.Equal(xUSBProtocol.EEPROM_Status.success, usb.putImageOnEEPROM(image))
        ' The last write packet is command 24 at address 0 high, 96 low with a count of 4, so the
        ' final block carries only image bytes 97 to 100 rather than a full block.
        Assert.Equal(New Byte() {24, 0, 96, 4, 97, 98, 99, 100}, Sent(0, 8))
        Assert.Equal(xUSBProtocol.EEPROM_Status.success, usb.validateImageOnEEPROM(image))
        ' Validation reads that same last range back with command 25 and compares it with the
        ' image.
        Assert.Equal(New Byte() {25, 0, 96, 4}, Sent(0, 4))
    End Sub

    <Fact>
    Public Sub I2cWriteThenReadGivesTheBytesBack()
        Assert.Equal(xUSBProtocol.Status.success, usb.i2cWrite(&H48, &H20, 3, New Byte() {1, 2, 3}))
        ' The 7-bit address 0x48 is sent doubled as 0x90, followed by register 0x20, the count 3
        ' and the data.
        Assert.Equal(New Byte() {20, &H90, &H20, 3, 1, 2, 3}, Sent(0, 7))
        Dim data(2) As Byte
        Assert.Equal(xUSBProtocol.Status.success, usb.i2cRead(&H48, &H20, 3, data))
        Assert.Equal(New Byte() {1, 2, 3}, data)
        ' The read packet adds the read address 0x91, the doubled address with bit 0 set, before
        ' the count.
        Assert.Equal(New Byte() {21, &H90, &H20, &H91, 3}, Sent(0, 5))

        Dim value As Byte
        Assert.Equal(xUSBProtocol.Status.success, usb.i2cWriteByteToRegister(&H48, &H21, &H5A))
        Assert.Equal(xUSBProtocol.Status.success, usb.i2cReadByteFromRegister(&H48, &H21, value))
        Assert.Equal(&H5A, value)

        ' The first array byte is the 7-bit address and the rest are the register and the data;
        ' the count sent in byte 1 is the array length, 4, and the adapter stores the count minus
        ' 2 bytes from register 0x30.
        Assert.Equal(xUSBProtocol.Status.success, usb.genericI2cWrite(New Byte() {&H48, &H30, &HC1, &HC2}))
        Assert.Equal(New Byte() {28, 4, &H90, &H30, &HC1, &HC2}, Sent(0, 6))
        ' The register to read from goes in as the buffer's first byte, and the buffer comes back
        ' holding the bytes read, here 0xC1 and 0xC2 from registers 0x30 and 0x31.
        Dim generic() As Byte = {&H30, 0}
        Assert.Equal(xUSBProtocol.Status.success, usb.genericI2cRead(&H48, 2, 2, generic))
        Assert.Equal(New Byte() {&HC1, &HC2}, generic)
        ' genericI2cRead places the read address and the count at the end of the report, in bytes
        ' 62 and 63.
        Assert.Equal(New Byte() {&H91, 2}, Sent(62, 2))

        ' generalI2CAccess sends the buffer unchanged and overwrites it with the answer: command 2
        ' plus 128 gives 0x82, then status 0 and cleared bytes.
        Dim access() As Byte = {2, &HAB, &HCD, &HEF}
        Assert.Equal(xUSBProtocol.Status.success, usb.generalI2CAccess(access))
        Assert.Equal(New Byte() {2, &HAB, &HCD, &HEF}, Sent(0, 4))
        Assert.Equal(New Byte() {&H82, 0, 0, 0}, access)
    End Sub

    <Fact>
    Public Sub I2cChecksAddressesLengthsAndDecodesStatus()
        Dim data(61) As Byte
        ' Addresses 0, 128 and 200 all fall outside the accepted 7-bit range and are rejected
        ' before anything is sent.
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.i2cWrite(0, 1, 1, data))
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.i2cRead(128, 1, 1, data))
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.i2cWriteByteToRegister(0, 1, 1))
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.i2cReadByteFromRegister(0, 1, 0))
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.genericI2cRead(0, 2, 1, data))
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.genericI2cWrite(New Byte() {200, 1}))
        ' A write of 62 bytes, a read of 0 bytes, a 63-byte generic write, and generic reads with
        ' 61 in the second argument or 63 in the third are all rejected as invalidLength.
        Assert.Equal(xUSBProtocol.Status.invalidLength, usb.i2cWrite(&H48, 1, 62, data))
        Assert.Equal(xUSBProtocol.Status.invalidLength, usb.i2cRead(&H48, 1, 0, data))
        Assert.Equal(xUSBProtocol.Status.invalidLength, usb.genericI2cWrite(New Byte(62) {}))
        Assert.Equal(xUSBProtocol.Status.invalidLength, usb.genericI2cRead(&H48, 61, 1, data))
        Assert.Equal(xUSBProtocol.Status.invalidLength, usb.genericI2cRead(&H48, 2, 63, data))

        Assert.Equal(xUSBProtocol.Status.success, usb.GetI2CStatus(0))
        Assert.Equal(xUSBProtocol.Status.i2c_read_no_acknowledge, usb.GetI2CStatus(5))
        Assert.Equal(xUSBProtocol.Status.i2c_write_no_acknowledge, usb.GetI2CStatus(37))
        Assert.Equal(xUSBProtocol.Status.i2c_nack_during_write, usb.GetI2CStatus(70))
        Assert.Equal(xUSBProtocol.Status.i2c_read_stop_timeout, usb.GetI2CStatus(130))
        Assert.Equal(xUSBProtocol.Status.i2c_write_stop_timeout, usb.GetI2CStatus(200))
        ' A code that matches none of the listed values, such as 25, falls through to
        ' generalFailure.
        Assert.Equal(xUSBProtocol.Status.generalFailure, usb.GetI2CStatus(25))
    End Sub

    <Fact>
    Public Sub GpioLinesAndPort0()
        Assert.Equal(xUSBProtocol.Status.success, usb.WriteGPIOlines(1, 0, 1, 0, 0, 0, 0, 1))
        Assert.Equal(New Byte() {&H10, 1, 0, 1, 0, 0, 0, 0, 1}, Sent(0, 9))
        Dim lines As Byte
        Assert.Equal(xUSBProtocol.Status.success, usb.ReadGPIOlines(lines))
        Assert.Equal(&H85, lines)

        Dim port As Byte
        ' Mask 0 replaces every bit, so the result is 0xF0 whatever port 0 held from earlier
        ' tests.
        Assert.Equal(xUSBProtocol.Status.success, usb.ReadWritePort0(0, &HF0, port))
        Assert.Equal(&HF0, port)
        ' Mask bits set to 1 keep the old value: the top two bits stay 1 from 0xF0, and the low
        ' six come from 0x3F, giving 0xFF.
        Assert.Equal(xUSBProtocol.Status.success, usb.ReadWritePort0(&HC0, &H3F, port))
        Assert.Equal(&HFF, port)
        Assert.Equal(New Byte() {&H16, &HC0, &H3F}, Sent(0, 3))
    End Sub

    <Fact>
    Public Sub PulseTrainAndDimmingSendStepCounts()
        Assert.Equal(xUSBProtocol.Status.success, usb.SendPulseTrain(3, 100, 4, 7, 65000, 1, 0, 1))
        ' The first argument travels in byte 1 after command 3, and the last three arguments end
        ' the packet as 1, 0, 1.
        Assert.Equal(New Byte() {3, 3, 0, &H30, 0, 0, 0, 2, &H75, &H2E, 1, 0, 1}, Sent(0, 13))
        Assert.Equal(xUSBProtocol.Status.unsupportedFeature, usb.SendPulseTrain(0, 100, 100, 100, 100, 0, 0, 0))

        ' Dimming uses command 1 with the first argument in byte 1. A third argument of 1000 is
        ' accepted but 1001 is rejected, and a first argument of 0 is rejected as well.
        Assert.Equal(xUSBProtocol.Status.success, usb.dimming_SendPulses(2, 100, 1000, 5, 3))
        Assert.Equal(New Byte() {1, 2, 0, &H30, 1, &HF2, 0, 0, 0, 0}, Sent(0, 10))
        Assert.Equal(xUSBProtocol.Status.unsupportedFeature, usb.dimming_SendPulses(2, 100, 1001, 5, 3))
        Assert.Equal(xUSBProtocol.Status.unsupportedFeature, usb.dimming_SendPulses(0, 100, 100, 5, 3))

        ' Each Boolean setter sends True as 1 and False as 0 in byte 1.
        Assert.Equal(xUSBProtocol.Status.success, usb.PT_HighLow(True))
        Assert.Equal(New Byte() {4, 1}, Sent(0, 2))
        Assert.Equal(xUSBProtocol.Status.success, usb.dimming_Enable(True))
        Assert.Equal(New Byte() {2, 1}, Sent(0, 2))
        Assert.Equal(xUSBProtocol.Status.success, usb.dimming_Enable(False))
        Assert.Equal(New Byte() {2, 0}, Sent(0, 2))
    End Sub

    <Fact>
    Public Sub EasyScaleSendsItsCommandForEachSpeed()
        Dim ack As Boolean = True
        Dim speeds() As xUSBProtocol.EasyScaleSpeed = {xUSBProtocol.EasyScaleSpeed._166Kbps, xUSBProtocol.EasyScaleSpeed._100Kbps, xUSBProtocol.EasyScaleSpeed._10Kbps, xUSBProtocol.EasyScaleSpeed._1_66Kbps}
        For i As Integer = 0 To 3
            ' The four speeds map in order to command bytes 1 to 4, followed by 1, the address and
            ' the register; ack comes back False for each.
            Assert.Equal(xUSBProtocol.Status.success, usb.easyScale_WriteByteToRegister(&H72, &H15, speeds(i), ack))
            Assert.Equal(New Byte() {CByte(i + 1), 1, &H72, &H15}, Sent(0, 4))
            Assert.False(ack)
        Next
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.easyScale_WriteByteToRegister(0, &H15, speeds(0), ack))

        ' The V2 packet places the two flags as 1 and 0 ahead of the address and the register.
        Assert.Equal(xUSBProtocol.Status.success, usb.easyScale_WriteByteToRegister_V2(&H72, &H15, speeds(1), True, False, ack))
        Assert.Equal(New Byte() {2, 1, 1, 0, &H72, &H15}, Sent(0, 6))
        Assert.Equal(xUSBProtocol.Status.invalidAddress, usb.easyScale_WriteByteToRegister_V2(0, &H15, speeds(1), True, False, ack))

        Assert.Equal(xUSBProtocol.Status.success, usb.easyScale_ChangeModePin(True))
        Assert.Equal(New Byte() {5, 1}, Sent(0, 2))
        Assert.Equal(xUSBProtocol.Status.success, usb.easyScale_Write6116xPreLogic())
        Assert.Equal(6, UsbHid.LastReport(0))
    End Sub

    <Fact>
    Public Sub EasyScaleUnknownSpeedIsUnsupportedAndFreesTheAdapter()
        ' 9 matches no EasyScaleSpeed member, so neither method has a command byte for it.
        Dim unknown As xUSBProtocol.EasyScaleSpeed = CType(9, xUSBProtocol.EasyScaleSpeed)
        Assert.Equal(xUSBProtocol.Status.unsupportedFeature, usb.easyScale_WriteByteToRegister(&H72, 1, unknown, False))
        ' A command left holding the adapter would make the next one wait forever.
        Dim v2 As Task(Of xUSBProtocol.Status) = Task.Run(Function() usb.easyScale_WriteByteToRegister_V2(&H72, 1, unknown, False, False, False))
        Assert.True(v2.Wait(5000))
        Assert.Equal(xUSBProtocol.Status.unsupportedFeature, v2.Result)
        ' A next command that completes shows the rejected V2 call let go of the adapter.
        Dim nextCommand As Task(Of xUSBProtocol.Status) = Task.Run(Function() usb.runTestProgram())
        Assert.True(nextCommand.Wait(5000))
        Assert.Equal(xUSBProtocol.Status.success, nextCommand.Result)
    End Sub

    <Fact>
    Public Sub TLC5924PacketsPlaceDotCorrectionAndEnable()
        Dim dcA(13) As Byte, dcB(13) As Byte
        For i As Integer = 0 To 13
            dcA(i) = CByte(&H10 + i)
            dcB(i) = CByte(&H30 + i)
        Next
        Dim enA() As Byte = {&HA1, &HA2}, enB() As Byte = {&HB1, &HB2}

        Assert.Equal(xUSBProtocol.Status.success, usb.TLC5924_WriteFrameEnableAndDotCorrection(enA, dcA))
        Assert.Equal(1, UsbHid.LastReport(0))
        ' Dot correction fills report bytes 1 to 14 and the two enable bytes follow at 15 and 16.
        Assert.Equal(dcA, Sent(1, 14))
        Assert.Equal(enA, Sent(15, 2))
        Assert.Equal(xUSBProtocol.Status.success, usb.TLC5924_WriteFrameDotCorrection(dcB))
        Assert.Equal(3, UsbHid.LastReport(0))
        Assert.Equal(dcB, Sent(1, 14))
        Assert.Equal(xUSBProtocol.Status.success, usb.TLC5924_WriteFrameEnable(enB))
        Assert.Equal(New Byte() {2, &HB1, &HB2}, Sent(0, 3))
        Assert.Equal(xUSBProtocol.Status.success, usb.TLC5294_SetLED_Banks(True, False))
        Assert.Equal(New Byte() {7, 1, 0}, Sent(0, 3))

        ' The dual frame uses command 8, repeating the layout for the second bank at 17 and 31,
        ' for 33 bytes in all.
        Assert.Equal(xUSBProtocol.Status.success, usb.TLC5924_WriteDualFrameEnableAndDotCorrection(enA, dcA, enB, dcB))
        Dim dualPacket() As Byte = Sent(0, 33)
        Assert.Equal(8, dualPacket(0))
        Assert.Equal(dcB, Sent(17, 14))
        Assert.Equal(enB, Sent(31, 2))

        ' The reset overwrites LastReport, so the final comparison can only pass if the thread
        ' method sent its own packet.
        usb.ResetHardware()
        Dim thread As New xUSBProtocol.TLC5924_DualFrame_Thread(usb)
        thread.ENA_Data_A = enA : thread.DC_Data_A = dcA : thread.ENA_Data_B = enB : thread.DC_Data_B = dcB
        ' Called directly, without starting a thread, it must produce the same 33 bytes as the
        ' direct dual-frame call.
        thread.TLC5924_Dual_Frame_Write()
        Assert.Equal(dualPacket, Sent(0, 33))
    End Sub

    <Fact>
    Public Sub BusSetUpCommands()
        Assert.Equal(xUSBProtocol.Status.success, usb.setPullUps(xUSBProtocol.ResistorValue.ohm22k, xUSBProtocol.ResistorValue.ohm1k))
        ' Each call sends command 26, and the whole five-byte packet is checked, so any change to
        ' how the ResistorValue arguments or the optional fourth argument are packed shows up
        ' here.
        Assert.Equal(New Byte() {26, 1, 2, 1, 3}, Sent(0, 5))
        Assert.Equal(xUSBProtocol.Status.success, usb.setPullUps(xUSBProtocol.ResistorValue.ohm1k, xUSBProtocol.ResistorValue.ohm668, xUSBProtocol.ResistorValue.openDrain, 2))
        Assert.Equal(New Byte() {26, 2, 3, 0, 2}, Sent(0, 5))
        Assert.Equal(xUSBProtocol.Status.success, usb.setPullUps(xUSBProtocol.ResistorValue.ohm668, xUSBProtocol.ResistorValue.ohm668))
        Assert.Equal(New Byte() {26, 3, 3, 0, 3}, Sent(0, 5))
        Assert.Equal(xUSBProtocol.Status.success, usb.setPullUps(xUSBProtocol.ResistorValue.ohm668, xUSBProtocol.ResistorValue.ohm1k, xUSBProtocol.ResistorValue.ohm22k))
        Assert.Equal(New Byte() {26, 3, 2, 1, 0}, Sent(0, 5))

        ' 400 kHz is sent as 1 and 100 kHz as 0.
        Assert.Equal(xUSBProtocol.Status.success, usb.setBusSpeed(xUSBProtocol.BusSpeed.speed400KHz))
        Assert.Equal(New Byte() {27, 1}, Sent(0, 2))
        Assert.Equal(xUSBProtocol.Status.success, usb.setBusSpeed(xUSBProtocol.BusSpeed.speed100KHz))
        Assert.Equal(New Byte() {27, 0}, Sent(0, 2))
        Assert.Equal(xUSBProtocol.Status.success, usb.ResetHardware())
        Assert.Equal(1, UsbHid.LastReport(0))
        Assert.Equal(xUSBProtocol.Status.success, usb.runTestProgram())
        Assert.Equal(127, UsbHid.LastReport(0))
    End Sub

    <Fact>
    Public Sub SpiAndADS7870ReturnTheResponse()
        Dim write() As Byte = {3, &H11, &H22, 0}
        ' Only the leading bytes of each buffer are replaced by the answer (command plus 128,
        ' status 0, cleared bytes); later bytes keep the caller's values, such as 0x22 here, 0x77
        ' in the read and 3 in the conversion.
        Assert.Equal(xUSBProtocol.Status.success, usb.SPIWrite(write))
        Assert.Equal(New Byte() {&H83, 0, &H22, 0}, write)
        Dim read() As Byte = {4, &H55, &H66, 2, &H77}
        Assert.Equal(xUSBProtocol.Status.success, usb.SPIRead(read))
        Assert.Equal(New Byte() {&H84, 0, 0, 0, &H77}, read)
        Dim convert() As Byte = {5, 1, 2, 3}
        Assert.Equal(xUSBProtocol.Status.success, usb.ADS7870Convert(convert))
        Assert.Equal(New Byte() {&H85, 0, 0, 3}, convert)
    End Sub

    <Fact>
    Public Sub StatusAndTransportText()
        Dim texts() As String = {"Success", "General Failure", "Invalid Address", "Invalid Data Length", "Invalid Response from target", "Driver error", "Device Not Found", "Unsupported Feature"}
        Dim text As String = ""
        ' Codes 0 to 7 map in order to these texts, and a code outside that run, such as
        ' i2c_read_bus_busy, gives "Unknown Code".
        For code As Integer = 0 To 7
            usb.codeToString(CType(code, xUSBProtocol.Status), text)
            Assert.Equal(texts(code), text)
        Next
        usb.codeToString(xUSBProtocol.Status.i2c_read_bus_busy, text)
        Assert.Equal("Unknown Code", text)
        Assert.Equal(xUSBProtocol.TransportType.usbHid, usb.type())
        Assert.Equal("USB HID", usb.typeString())
    End Sub
End Class
