' Drives a USB HID interface adapter by packing each request into a 64-byte report whose first
' byte is a command code, exchanging it through sendAndReceive, and then checking the reply. The
' reply's first byte must match the expected response code, and its second byte is usually a
' status. Public methods cover I2C, GPIO, pulse trains, EasyScale, dimming, TLC5924 frames,
' pull-ups, SPI/ADS7870 and EEPROM block access, and return a Status or EEPROM_Status. All of them
' share one claim flag, mUsbHidInUse, and one reply buffer, rxBuffer, so a command holds the claim
' from building its packet until it has read the reply. Construction and ReInitialize probe for
' the adapter; the overloads that take an image also read the firmware version and, with the
' user's consent, rewrite the adapter's EEPROM and verify it in 32-byte blocks.
Imports System.Windows.Forms

Public Class xUSBProtocol

    ''' <summary>
    ''' The HID transport. A new UsbHid replaces it on construction and on every ReInitialize, and
    ''' its deviceIsAttached result is what sets _IsBridgeAttached.
    ''' </summary>
    Private mUsbHid As UsbHid
    Private mPecEnabled As Boolean
    ''' <summary>
    ''' Claim flag shared by every command: 0 means free, 1 means a command owns the adapter and
    ''' rxBuffer. It is an Integer so Interlocked.Exchange can test and set it in one step.
    ''' Assigning False elsewhere stores 0 and so releases the claim.
    ''' </summary>
    Private mUsbHidInUse As Integer
    ''' <summary>
    ''' Counts the spin iterations of the most recent sendAndReceive wait; it is reset to 0 at the
    ''' start of each exchange.
    ''' </summary>
    Private mRetries As Integer
    ''' <summary>
    ''' When True, sendAndReceive writes its hex dump of the request and the reply to mDebugFile;
    ''' every initialisation path in this class sets it to False.
    ''' </summary>
    Private mDebugCapture As Boolean
    ''' <summary>
    ''' Destination for the debug dump; it is written to only while mDebugCapture is True.
    ''' </summary>
    Private mDebugFile As System.IO.StreamWriter
    Private mBusSpeed As BusSpeed

    ''' <summary>
    ''' Gate checked first by every command: while it is False, commands return deviceNotFound
    ''' (GetVersion returns its short array) without touching the adapter. The constructor,
    ''' ReInitialize, register and the firmware checks update it, but targetAttached does not.
    ''' </summary>
    Private _IsBridgeAttached As Boolean = False
    ''' <summary>
    ''' Cleared when the user declines the firmware update or gives up after a failed write or
    ''' validation. Nothing here sets it back to True, and ReInitialize leaves it unchanged.
    ''' </summary>
    Private _DoesUserWantToUpdateUSBBridge As Boolean = True
    ''' <summary>
    ''' Set only by the firmware checks, from isFWVersionOk, after a successful version read; it
    ''' keeps its previous value when the version read fails.
    ''' </summary>
    Private _IsVersionOk As Boolean = False
    ''' <summary>
    ''' ProtocolVersion returns "False" until a version read succeeds.
    ''' </summary>
    Private _ProtocolVersion As String = "False"
    ''' <summary>
    ''' Created once in the constructor and reused by both firmware checks, so their Visible test
    ''' always looks at the same window across ReInitialize calls.
    ''' </summary>
    Private _FirmwareCheckWindow As frmFirmwareCheck
    Public ReadOnly Property IsBridgeAttached() As Boolean
        Get
            Return _IsBridgeAttached
        End Get
    End Property
    Public ReadOnly Property DoesUserWantToUpdateUSBBridge() As Boolean
        Get
            Return _DoesUserWantToUpdateUSBBridge
        End Get
    End Property
    Public ReadOnly Property IsVersionOk() As Boolean
        Get
            Return _IsVersionOk
        End Get
    End Property
    Public ReadOnly Property ProtocolVersion() As String
        Get
            Return _ProtocolVersion
        End Get
    End Property

    ''' <summary>
    ''' Re-creates the transport and resets the shared state, then runs the firmware check against
    ''' VersionRequiredByGUI, which may show dialogs and reflash the adapter. Resetting mUsbHidInUse
    ''' to 0 discards any claim in progress, so call it only while no command is running.
    ''' </summary>
    Public Sub ReInitialize(ByVal Image() As Byte, ByVal VersionRequiredByGUI As String)
        mUsbHid = New UsbHid()
        _IsBridgeAttached = mUsbHid.deviceIsAttached()
        mUsbHidInUse = False
        mRetries = 0
        mDebugCapture = False
        FirmWareCheck(Image, VersionRequiredByGUI)
    End Sub

    ''' <summary>
    ''' Same reset as ReInitialize, but returns the result of FirmWareCheckWithConfirmation: True
    ''' when the firmware already matches or was rewritten and verified, False otherwise.
    ''' </summary>
    Public Function ReInitializeWithConfirmation(ByVal Image() As Byte, ByVal VersionRequiredByGUI As String) As Boolean
        mUsbHid = New UsbHid()
        _IsBridgeAttached = mUsbHid.deviceIsAttached()
        mUsbHidInUse = False
        mRetries = 0
        mDebugCapture = False
        Return FirmWareCheckWithConfirmation(Image, VersionRequiredByGUI)
    End Function

    ''' <summary>
    ''' Reset without a version check, so IsVersionOk and ProtocolVersion keep their earlier values.
    ''' </summary>
    Public Sub ReInitialize()
        mUsbHid = New UsbHid()
        _IsBridgeAttached = mUsbHid.deviceIsAttached()
        mUsbHidInUse = False
        mRetries = 0
        mDebugCapture = False
    End Sub

    'Initialisation
    Public Sub New()
        ' The constructor only probes for the adapter. No version is read until an image-taking
        ' ReInitialize overload runs a firmware check.
        mUsbHid = New UsbHid()
        _IsBridgeAttached = mUsbHid.deviceIsAttached()
        mUsbHidInUse = False
        mRetries = 0
        mDebugCapture = False
        _FirmwareCheckWindow = New frmFirmwareCheck
    End Sub


    ''' <summary>
    ''' Re-probes the adapter and refreshes _IsBridgeAttached, so an adapter plugged in after
    ''' construction becomes usable by later commands. It does not read or check the firmware
    ''' version.
    ''' </summary>
    Public Function register() As Status
        If mUsbHid.deviceIsAttached Then
            _IsBridgeAttached = True
            register = Status.success
        Else
            _IsBridgeAttached = False
            register = Status.deviceNotFound
        End If
    End Function

    ''' <summary>
    ''' Always reports unsupportedFeature and changes no state.
    ''' </summary>
    Public Function unregister() As Status
        unregister = Status.unsupportedFeature
    End Function

    ''' <summary>
    ''' Sends the eight GPIO bytes in packet bytes 1 to 8, after the command byte. In the reply, a
    ''' status of 0 gives success and any other value gives generalFailure.
    ''' </summary>
    Public Function WriteGPIOlines(ByVal GPIO_0 As Byte, ByVal GPIO_1 As Byte, ByVal GPIO_2 As Byte, ByVal GPIO_3 As Byte, ByVal GPIO_4 As Byte, ByVal GPIO_5 As Byte, ByVal GPIO_6 As Byte, ByVal GPIO_7 As Byte) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        ' This is the busy wait for the shared adapter. Every command spins here until
        ' mUsbHidInUse is False, then claims it; Interlocked.Exchange tests and sets it in one step,
        ' so two threads cannot both claim it. Any return after the claim must set the flag back
        ' to False, or every later command spins here forever.
        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_GPIOlines.WriteGPIOlines)     'Byte 0 of rx/tx packet is command
        outBuf(1) = GPIO_0
        outBuf(2) = GPIO_1
        outBuf(3) = GPIO_2
        outBuf(4) = GPIO_3
        outBuf(5) = GPIO_4
        outBuf(6) = GPIO_5
        outBuf(7) = GPIO_6
        outBuf(8) = GPIO_7

        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        ' The reply's first byte must echo the matching response code; any other value is reported
        ' as driverError, the same result as a timeout.
        If Not rxBuffer(0) = CByte(UsbCommand_GPIOlines.WriteGPIOlinesResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    'Read/write port 0 expanders on xUSB bridge
    Public Function ReadWritePort0(ByVal ReadWriteMask As Byte, ByVal WriteData As Byte, ByRef ReadDAta As Byte) As Status
        ' Sends the mask in byte 1 and the write byte in byte 2. ReadDAta is assigned from reply
        ' byte 2 only on success, so the caller's variable is left unchanged on every error
        ' return.
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While
        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.rwPort0)
        outBuf(1) = ReadWriteMask
        outBuf(2) = WriteData
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.rwPort0Response) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            ReadDAta = rxBuffer(2)
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Requests the GPIO state and returns it from reply byte 2.
    ''' </summary>
    Public Function ReadGPIOlines(ByRef GPIO As Byte) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_GPIOlines.ReadGPIOlines)     'Byte 0 of rx/tx packet is command

        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        ' A 10 ms pause follows the exchange while the claim is still held. GPIO is assigned
        ' before the response code is checked, so the caller's byte is overwritten even when
        ' driverError is returned.
        System.Threading.Thread.Sleep(10)
        GPIO = rxBuffer(2)
        If Not rxBuffer(0) = CByte(UsbCommand_GPIOlines.ReadGPIOlinesResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    'SendPulseTrain
    ' Sends a pulse train with a variable number of pulses, where the width and timing of all pulses are specified by the calling code.
    Public Function SendPulseTrain(ByVal NPulses As Byte, ByVal Start As UInt16, ByVal PulseP1 As UInt16, ByVal PulseP2 As UInt16, ByVal Stopp As UInt16, ByVal StartPol As Byte, ByVal PulsePol As Byte, ByVal StopPol As Byte) As Status
        ' Packet layout: command, pulse count, then four 16-bit step counts (start, P1, P2, stop),
        ' each high byte first, in bytes 2 to 9, then the three polarity bytes in bytes 10 to 12.
        ' The times are converted to steps before the claim is taken.
        Dim outBuf(64) As Byte
        Dim startSteps, pulseP1Steps, pulseP2Steps, stopSteps As UInt16

        ' The argument checks run before the attach test, so a zero pulse count returns
        ' unsupportedFeature even when no adapter is present. NPulses is a Byte, so this test
        ' refuses only 0.
        If NPulses <= 0 Then Return Status.unsupportedFeature
        If (Start < 0) Or (Start > 1000000) Then Return Status.unsupportedFeature
        If (PulseP1 < 0) Or (PulseP1 > 1000000) Then Return Status.unsupportedFeature
        If (PulseP2 < 0) Or (PulseP2 > 1000000) Then Return Status.unsupportedFeature
        If (Stopp < 0) Or (Stopp > 1000000) Then Return Status.unsupportedFeature
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        ' Example: Start = 1000 µs converts to 498 steps, which is &H1F2, so byte 2 carries &H01
        ' and byte 3 carries &HF2.
        startSteps = PT_ConvertuSecondsToCountStepsInts(Start)
        pulseP1Steps = PT_ConvertuSecondsToCountStepsInts(PulseP1)
        pulseP2Steps = PT_ConvertuSecondsToCountStepsInts(PulseP2)
        stopSteps = PT_ConvertuSecondsToCountStepsInts(Stopp)

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_PulseTrain.SendPulses)     'Byte 0 of rx/tx packet is command
        outBuf(1) = NPulses
        outBuf(2) = CByte(startSteps >> 8)
        outBuf(3) = CByte(startSteps And &HFF)                'Convert ushort 16 bit to 2 x byte
        outBuf(4) = CByte(pulseP1Steps >> 8)
        outBuf(5) = CByte(pulseP1Steps And &HFF)
        outBuf(6) = CByte(pulseP2Steps >> 8)
        outBuf(7) = CByte(pulseP2Steps And &HFF)
        outBuf(8) = CByte(stopSteps >> 8)
        outBuf(9) = CByte(stopSteps And &HFF)
        outBuf(10) = CByte(StartPol)
        outBuf(11) = CByte(PulsePol)
        outBuf(12) = CByte(StopPol)

        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_PulseTrain.SendPulsesResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ' Convert unsigned int value in microSeconds (uS) to required unsigned int value to be sensed by micro to give correct time in uS
    ' This is so as when different code is sent to program each phase in the pulse train
    ' The input value determines the time to have the line toggled for in THAT output state (high or low)
    Private Function PT_ConvertuSecondsToCountStepsInts(ByVal num_uSeconds As UInt16) As UInt16

        ' Consider min and max values
        If num_uSeconds > 60000 Then num_uSeconds = 60000
        ' Input is clamped to the range 4 to 60000 first. The lower bound keeps num_uSeconds - 2
        ' from going below zero.
        If num_uSeconds < 4 Then num_uSeconds = 4
        ' Start with _uSeconds and translate to _5uSeconds
        Dim uSec As UInt16 = ((num_uSeconds - 2) / 2) - 1 ' divide by 2 as there are two loop iterations per count step

        ' The / operator divides as Double, and the assignment to UInt16 rounds to the nearest
        ' even integer. So 100 µs gives (98/2)-1 = 48, 101 µs gives 48.5 which becomes 48, 103 µs
        ' gives 49.5 which becomes 50, 4 µs gives 0, and 60000 µs gives 29998.
        Return uSec
    End Function

#Region "Pulse Train"

    ''' <summary>
    ''' Sends 1 or 0 in byte 1 according to Enable; the reply status is mapped the same way as in
    ''' the other simple commands.
    ''' </summary>
    Public Function PT_HighLow(ByVal Enable As Boolean) As Status
        Dim outBuf(64) As Byte

        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_PulseTrain.LowHigh)     'Byte 0 of rx/tx packet is command
        If Not Enable Then
            outBuf(1) = 0
        Else
            outBuf(1) = 1
        End If
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_PulseTrain.LowHighResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

#End Region

    ''' <summary>
    ''' Decodes an adapter status byte. Values 0 to 19 are read-phase errors, 33 to 51 are
    ''' write-phase errors, and every other value falls through the range cases in order. Example:
    ''' 200 gives i2c_write_stop_timeout, 140 gives i2c_read_stop_timeout, 70 gives
    ''' i2c_nack_during_write, and 25 or 60 give generalFailure.
    ''' </summary>
    Public Function GetI2CStatus(ByVal s As Byte) As Status
        Select Case s
            Case 0
                Return Status.success
            Case 1
                Return Status.i2c_read_bus_busy
            Case 2
                Return Status.i2c_read_invalid_buffer_size
            Case 3
                Return Status.i2c_read_read_acknowledge_timeout
            Case 4
                Return Status.i2c_read_read_turn_around_timeout
            Case 5
                Return Status.i2c_read_no_acknowledge
            Case 6
                Return Status.i2c_read_ack_timeout
            Case 7
                Return Status.i2c_read_stop_timeout
            Case 8
                Return Status.i2c_read_restart_timeout
            Case 9
                Return Status.i2c_read_restart_not_asserted
            Case 10
                Return Status.i2c_read_start_timeout
            Case 11
                Return Status.i2c_read_start_not_asserted
            Case 12
                Return Status.i2c_read_bit_0_timeout
            Case 13
                Return Status.i2c_read_bit_1_timeout
            Case 14
                Return Status.i2c_read_bit_2_timeout
            Case 15
                Return Status.i2c_read_bit_3_timeout
            Case 16
                Return Status.i2c_read_bit_4_timeout
            Case 17
                Return Status.i2c_read_bit_5_timeout
            Case 18
                Return Status.i2c_read_bit_6_timeout
            Case 19
                Return Status.i2c_read_bit_7_timeout
            Case 33
                Return Status.i2c_write_bus_busy
            Case 34
                Return Status.i2c_write_invalid_buffer_size
            Case 35
                Return Status.i2c_write_read_acknowledge_timeout
            Case 36
                Return Status.i2c_write_read_turn_around_timeout
            Case 37
                Return Status.i2c_write_no_acknowledge
            Case 38
                Return Status.i2c_write_ack_timeout
            Case 39
                Return Status.i2c_write_stop_timeout
            Case 40
                Return Status.i2c_write_restart_timeout
            Case 41
                Return Status.i2c_write_restart_not_asserted
            Case 42
                Return Status.i2c_write_start_timeout
            Case 43
                Return Status.i2c_write_start_not_asserted
            Case 44
                Return Status.i2c_write_bit_0_timeout
            Case 45
                Return Status.i2c_write_bit_1_timeout
            Case 46
                Return Status.i2c_write_bit_2_timeout
            Case 47
                Return Status.i2c_write_bit_3_timeout
            Case 48
                Return Status.i2c_write_bit_4_timeout
            Case 49
                Return Status.i2c_write_bit_5_timeout
            Case 50
                Return Status.i2c_write_bit_6_timeout
            Case 51
                Return Status.i2c_write_bit_7_timeout
            ' The range cases are tested top to bottom, so Is > 159 must stay ahead of Is > 127;
            ' otherwise values above 159 would be taken as read stop timeouts.
            Case Is > 159
                Return Status.i2c_write_stop_timeout
            Case Is > 127
                Return Status.i2c_read_stop_timeout
            Case Is > 63
                Return Status.i2c_nack_during_write
            Case Else
                Return Status.generalFailure
        End Select
    End Function

    ''' <summary>
    ''' Packet: command, 8-bit write address (devAddr times 2), command or register byte, length,
    ''' then dataLen data bytes from byte 4. Example: devAddr &amp;H48 goes out as &amp;H90. data
    ''' must hold at least dataLen bytes. Any non-zero status becomes generalFailure; GetI2CStatus
    ''' is not used here.
    ''' </summary>
    Public Function i2cWrite(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByVal data() As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        ' Limiting devAddr to 1 to 127 before the claim keeps 2 * devAddr within a byte, since 127
        ' doubles to 254.
        If (devAddr < 1) Or (devAddr > 127) Then Return Status.invalidAddress
        If (dataLen < 1) Or (dataLen > 61) Then Return Status.invalidLength

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.i2cWrite)
        outBuf(1) = 2 * devAddr
        outBuf(2) = command
        outBuf(3) = CByte(dataLen)
        For i As Integer = 0 To (dataLen - 1)
            outBuf(4 + i) = data(i)
        Next
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.i2cWriteResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Sends the write address, the register byte, then the read address (2 * devAddr + 1) and the
    ''' count, so devAddr &amp;H48 gives &amp;H90 followed by &amp;H91. Read bytes start at reply
    ''' byte 2 and are copied into data only when the status is 0, so data is untouched on any
    ''' failure. data must already hold dataLen elements.
    ''' </summary>
    Public Function i2cRead(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        If (devAddr < 1) Or (devAddr > 127) Then Return Status.invalidAddress
        If (dataLen < 1) Or (dataLen > 61) Then Return Status.invalidLength

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.i2cRead)
        outBuf(1) = 2 * devAddr
        outBuf(2) = command
        outBuf(3) = (2 * devAddr + 1)
        outBuf(4) = CByte(dataLen)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.i2cReadResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
        For i As Integer = 0 To (dataLen - 1)
            data(i) = rxBuffer(2 + i)
        Next
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' Single-byte form of i2cWrite with dataLen fixed at 1: the register address goes in byte 2
    ''' and the value in byte 4.
    ''' </summary>
    Public Function i2cWriteByteToRegister(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByVal dataToWrite As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        Dim dataLen As Byte = 1
        If (devAddr < 1) Or (devAddr > 127) Then Return Status.invalidAddress
        If (dataLen < 1) Or (dataLen > 61) Then Return Status.invalidLength

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.i2cWrite                 'Target I2c address is shifted at GUI due to PEC bit
        outBuf(1) = 2 * devAddr
        outBuf(2) = RegAddr                             'Data string is: first Register address, followed by data bytes for that register address.
        outBuf(3) = dataLen
        outBuf(4) = dataToWrite
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = UsbCommand.i2cWriteResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Single-byte form of i2cRead; ReturnByte is set from reply byte 2 only on success.
    ''' </summary>
    Public Function i2cReadByteFromRegister(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByRef ReturnByte As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        Dim dataLen As Byte = 1
        If (devAddr < 1) Or (devAddr > 127) Then Return Status.invalidAddress

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = UsbCommand.i2cRead
        outBuf(1) = 2 * devAddr
        outBuf(2) = RegAddr
        outBuf(3) = (2 * devAddr + 1)
        outBuf(4) = dataLen
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = UsbCommand.i2cReadResponse Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
        ReturnByte = rxBuffer(2)
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' data(0) is the 7-bit target address and is doubled on the wire. The length byte counts the
    ''' address byte too, so {0x48, 0x01, 0xFF} sends length 3, then 0x90 0x01 0xFF. A data(0) above
    ''' 127 is refused as invalidAddress. A non-zero status is decoded through GetI2CStatus.
    ''' </summary>
    Public Function genericI2cWrite(ByVal data() As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        ' A 62-byte array fills packet bytes 2 to 63, the last byte of the 64-byte report. An
        ' empty or one-byte array is refused as invalidLength before the claim is taken.
        If (data.Length < 2) Or (data.Length > 62) Then Return Status.invalidLength
        If data(0) > 127 Then Return Status.invalidAddress

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.genericI2cWrite)
        outBuf(1) = CByte(data.Length)
        outBuf(2) = CByte(data(0) * 2)
        For i As Integer = 1 To (data.Length - 1)
            outBuf(2 + i) = data(i)
        Next
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.genericI2cWriteResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return GetI2CStatus(rxBuffer(1))
        End If
    End Function

    ''' <summary>
    ''' data is both input and output. Its first writeDataLen bytes go out from packet byte 2, and
    ''' readDataLen reply bytes later overwrite them. writeDataLen is capped at 60, so the written
    ''' bytes end at byte 61 and never reach bytes 62 and 63, which hold the read address and read
    ''' count. Example: devAddr &amp;H48 with writeDataLen 2 and readDataLen 4 sends &amp;H90 and
    ''' two bytes, with &amp;H91 and 4 in bytes 62 and 63.
    ''' </summary>
    Public Function genericI2cRead(ByVal devAddr As Byte, ByVal writeDataLen As Integer, ByVal readDataLen As Integer, ByRef data() As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        If (devAddr < 1) Or (devAddr > 127) Then Return Status.invalidAddress
        If (writeDataLen < 2) Or (writeDataLen > 60) Then Return Status.invalidLength
        If (readDataLen < 1) Or (readDataLen > 62) Then Return Status.invalidLength

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.genericI2cRead)
        outBuf(1) = CByte(2 * devAddr)
        For i As Integer = 0 To (writeDataLen - 1)
            outBuf(2 + i) = data(i)
        Next
        outBuf(62) = CByte(2 * devAddr + 1)
        outBuf(63) = CByte(readDataLen)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.genericI2cReadResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return GetI2CStatus(rxBuffer(1))
        End If
        ' A readDataLen of 62 reads reply bytes 2 to 63, everything after the response code and
        ' status. data must have at least readDataLen elements.
        For i As Integer = 0 To (readDataLen - 1)
            data(i) = rxBuffer(2 + i)
        Next
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' Pass-through command: the caller supplies the whole packet, command byte included, and gets
    ''' the reply back in the same array. data needs at least two elements, because bytes 0 and 1
    ''' are always written back, and at most 65, the size of outBuf. The response code is not
    ''' compared.
    ''' </summary>
    Public Function generalI2CAccess(ByRef data() As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        For i As Integer = 0 To (data.Length - 1)
            outBuf(i) = data(i)
        Next
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        ' Before the reply is copied, every element of data is overwritten with a fixed repeating
        ' four-byte pattern. On an error return, therefore, only data(0) and data(1) hold reply
        ' bytes and the rest hold the pattern.
        For i As Integer = 0 To (data.Length - 1) Step 4
            data(i) = &HDE
            If i + 1 < data.Length Then
                data(i + 1) = &HAD
            End If
            If i + 2 < data.Length Then
                data(i + 2) = &HBE
            End If
            If i + 3 < data.Length Then
                data(i + 3) = &HEF
            End If
        Next

        data(0) = rxBuffer(0)
        data(1) = rxBuffer(1)
        If rxBuffer(1) <> 0 Then
            mUsbHidInUse = False
            Return GetI2CStatus(rxBuffer(1))
        End If
        ' On success the copy length is the shorter of the two arrays, so the tail of a caller
        ' array longer than the reply keeps the pattern.
        If rxBuffer.Length < data.Length Then
            For i As Integer = 0 To (rxBuffer.Length - 1)
                data(i) = rxBuffer(i)
            Next
        Else
            For i As Integer = 0 To (data.Length - 1)
                data(i) = rxBuffer(i)
            Next
        End If
        mUsbHidInUse = False
        Return Status.success
    End Function

#Region "EasyScale"

    ''' <summary>
    ''' Picks the command byte from Speed, sends a fixed 1 in byte 1, the address in byte 2 and the
    ''' data in byte 3. The reply is checked against the response code for the same speed.
    ''' </summary>
    Public Function easyScale_WriteByteToRegister(ByVal devAddr As Byte, ByVal dataToWrite As Byte, ByVal Speed As EasyScaleSpeed, ByRef ReturnAck As Boolean) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        If (devAddr < 1) Or (devAddr > 127) Then Return Status.invalidAddress

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        ' An undefined Speed value makes the method release the claim itself and return
        ' unsupportedFeature, because the claim is already held at that point.
        If Speed = EasyScaleSpeed._1_66Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite1_66Kbps)     'Byte 0 of rx/tx packet is command
        ElseIf Speed = EasyScaleSpeed._10Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite10Kbps)     'Byte 0 of rx/tx packet is command
        ElseIf Speed = EasyScaleSpeed._100Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite100Kbps)     'Byte 0 of rx/tx packet is command
        ElseIf Speed = EasyScaleSpeed._166Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite166Kbps)     'Byte 0 of rx/tx packet is command
        Else : mUsbHidInUse = False : Return Status.unsupportedFeature
        End If
        outBuf(1) = 1
        outBuf(2) = CByte(devAddr)
        outBuf(3) = CByte(dataToWrite)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        ' ReturnAck comes from reply byte 2 and is set before the response code is checked, so it
        ' changes even when driverError follows.
        If rxBuffer(2) = 1 Then ReturnAck = True Else ReturnAck = False
        If Speed = EasyScaleSpeed._166Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse166Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = EasyScaleSpeed._100Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse100Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = EasyScaleSpeed._10Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse10Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = EasyScaleSpeed._1_66Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse1_66Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    'V2 Function allows request of ack to be performed in this function and also for the slave to be put in a RBIN High state after the write
    Public Function easyScale_WriteByteToRegister_V2(ByVal devAddr As Byte, ByVal dataToWrite As Byte, ByVal Speed As EasyScaleSpeed, _
                                                     ByVal RequestAck As Boolean, ByVal RequestLineHigh As Boolean, ByRef ReturnAck As Boolean) As Status

        ' Packet layout differs from the first version: byte 2 requests the ack, byte 3 asks for
        ' the line to be left high after the write, the address moves to byte 4 and the data to
        ' byte 5. The response handling is the same.
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        ' devAddr is a Byte, so this test accepts every address except 0, unlike the 1 to 127
        ' limit of the first version.
        If (devAddr < 1) Or (devAddr > 255) Then Return Status.invalidAddress

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        If Speed = EasyScaleSpeed._1_66Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite1_66Kbps)     'Byte 0 of rx/tx packet is command
        ElseIf Speed = EasyScaleSpeed._10Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite10Kbps)     'Byte 0 of rx/tx packet is command
        ElseIf Speed = EasyScaleSpeed._100Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite100Kbps)     'Byte 0 of rx/tx packet is command
        ElseIf Speed = EasyScaleSpeed._166Kbps Then
            outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWrite166Kbps)     'Byte 0 of rx/tx packet is command
        Else : mUsbHidInUse = False : Return Status.unsupportedFeature
        End If

        outBuf(1) = 1

        If RequestAck Then outBuf(2) = 1 Else outBuf(2) = 0
        If RequestLineHigh Then outBuf(3) = 1 Else outBuf(3) = 0

        outBuf(4) = CByte(devAddr)
        outBuf(5) = CByte(dataToWrite)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(2) = 1 Then
            ReturnAck = True
        Else
            ReturnAck = False
        End If
        If Speed = EasyScaleSpeed._166Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse166Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = EasyScaleSpeed._100Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse100Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = EasyScaleSpeed._10Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse10Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = EasyScaleSpeed._1_66Kbps Then
            If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteResponse1_66Kbps) Then
                mUsbHidInUse = False
                Return Status.driverError
            End If
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Sends 1 or 0 in byte 1 according to Enabled. A status of 0 gives success and any other value
    ''' gives generalFailure.
    ''' </summary>
    Public Function easyScale_ChangeModePin(ByVal Enabled As Boolean) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleChangeModePin)     'Byte 0 of rx/tx packet is command
        If Enabled Then
            outBuf(1) = 1
        Else
            outBuf(1) = 0
        End If
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleChangeModePinResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
        mUsbHidInUse = False
        Return Status.success
    End Function
    ''prelogic for TPS6116x:
    ''The Key code is to write 4-5 nicks in a 200-300uS write of 0x77 to address 0x62.  This puts the pmic into test mode. A nack on ack failure or no target present is the success response.
    Public Function easyScale_Write6116xPreLogic() As Status
        ' Sends the bare command byte with no arguments. Only the response code is checked; the
        ' status byte is never read, so a non-zero status still returns success.
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand_EasyScale.easyScaleWriteTPS6116xPrelogic)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_EasyScale.easyScaleWriteTPS6116xPrelogicResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        mUsbHidInUse = False
        Return Status.success
    End Function


#End Region

#Region "Dimming"

    'dimming_SendPulses:
    'Sends pulses to the dimming XC, with the given start time, pulse time and off time.
    'All times must be between 0 and 1000 microseconds inclusive, except for the delay time which can be at most 1,000,000uS (ie 1 second)
    Public Function dimming_SendPulses(ByVal NumPulses As Byte, ByVal Num_uSecondsStart As UInt16, ByVal Num_uSecondsPulse As UInt16, ByVal Num_uSecondsDelay As UInt16, ByVal Num_uSecondsOff As UInt16) As Status

        ' Packet: command, pulse count, then the start, pulse, delay and off step counts, each
        ' high byte first, in bytes 2 to 9.
        Dim outBuf() As Byte
        Dim loHi_uSecondsStart, loHi_uSecondsPulse, loHi_uSecondsDelay, loHi_uSecondsOff As Byte
        Dim startSteps, pulseSteps, delaySteps, offSteps As UInt16

        'Perform sanity checks:
        If NumPulses <= 0 Then Return Status.unsupportedFeature
        ' All range checks run before the attach test, so an out-of-range time returns
        ' unsupportedFeature even when no adapter is present. Example: a 1001 µs pulse is refused.
        If (Num_uSecondsStart < 0) Or (Num_uSecondsStart > 1000) Then Return Status.unsupportedFeature
        If (Num_uSecondsPulse < 0) Or (Num_uSecondsPulse > 1000) Then Return Status.unsupportedFeature
        If (Num_uSecondsDelay < 0) Or (Num_uSecondsDelay > 1000000) Then Return Status.unsupportedFeature
        If (Num_uSecondsOff < 0) Or (Num_uSecondsOff > 1000) Then Return Status.unsupportedFeature
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        'First convert the uint value to the initial "CountSteps" parameter
        startSteps = ConvertuSecondsToCountStepsInts(Num_uSecondsStart)
        ' All four times go through the same clamp and rounding as the pulse-train conversion. A
        ' 1000 µs time gives 498 steps, sent as &H01 and &HF2. A 0 µs time is raised to 4 and
        ' gives 0 steps.
        pulseSteps = ConvertuSecondsToCountStepsInts(Num_uSecondsPulse)
        delaySteps = ConvertuSecondsToCountStepsInts(Num_uSecondsDelay)
        offSteps = ConvertuSecondsToCountStepsInts(Num_uSecondsOff)

        'Now convert each integer CountSteps to 2 separate bytes. Use high and low bytes for ushort 16 bit:
        loHi_uSecondsStart = CByte(startSteps >> 8)                       ' High byte of ushort
        loHi_uSecondsPulse = CByte(pulseSteps >> 8)                     ' High byte of ushort
        loHi_uSecondsDelay = CByte(delaySteps >> 8)                     ' High byte of ushort
        loHi_uSecondsOff = CByte(offSteps >> 8)                     ' High byte of ushort

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        ' The packet is allocated only after the claim is taken; the high bytes were split off
        ' beforehand.
        outBuf = New Byte(64) {}                                        'Allocate array
        outBuf(0) = CByte(UsbCommand_Dimming.dimmingSendPulse)
        outBuf(1) = NumPulses
        outBuf(2) = loHi_uSecondsStart
        outBuf(3) = CByte(startSteps And &HFF)                'Convert ushort 16 bit to 2 x byte
        outBuf(4) = loHi_uSecondsPulse
        outBuf(5) = CByte(pulseSteps And &HFF)                'Convert ushort 16 bit to 2 x byte
        outBuf(6) = loHi_uSecondsDelay
        outBuf(7) = CByte(delaySteps And &HFF)                'Convert ushort 16 bit to 2 x byte
        outBuf(8) = loHi_uSecondsOff
        outBuf(9) = CByte(offSteps And &HFF)                'Convert ushort 16 bit to 2 x byte
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_Dimming.dimmingSendPulseResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ' Convert unsigned int value in microSeconds (uS) to required unsigned int value to be sensed by micro to give correct time in uS
    ' This is so as when different code is sent to program each phase in the pulse train
    ' The input value determines the time to have the line toggled for in THAT output state (high or low)
    Private Function ConvertuSecondsToCountStepsInts(ByVal num_uSeconds As UInt16) As UInt16
        ' Same arithmetic as PT_ConvertuSecondsToCountStepsInts: clamp to 4 to 60000, then (n - 2)
        ' / 2 - 1, rounded to even. Example: 500 µs gives 248, and 7 µs gives 1.5, which rounds to
        ' 2.
        Dim uSec As UInt16

        'Perform sanity checks:
        If num_uSeconds > 60000 Then num_uSeconds = 60000
        If num_uSeconds < 4 Then num_uSeconds = 4

        ' Start with _uSeconds and translate to _5uSeconds
        uSec = ((num_uSeconds - 2) / 2) - 1 ' divide by 2 as there are two loop iterations per count step

        Return uSec
    End Function

    'dimming_Enable:
    'Enables dimming. Since the DIM_EN line is active low, an enable fucntion is required, in order to take the dimming line low.
    Public Function dimming_Enable(ByVal Enable As Boolean) As Status
        ' Only a logical 0 or 1 is sent in byte 1; the reply status maps to success or
        ' generalFailure as in the other simple commands.
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_Dimming.dimmingEnable)
        If Not Enable Then                                      'Pass in an enable parameter. Disable if 0, else enable:
            outBuf(1) = 0
        Else
            outBuf(1) = 1
        End If
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_Dimming.dimmingEnableResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

#End Region

#Region "TLC5924"

    ''' <summary>
    ''' Packs one TLC5924 frame: 14 dot-correction bytes in packet bytes 1 to 14 and two enable
    ''' bytes in bytes 15 and 16. DotCorrectionData needs at least 14 elements and EnableData at
    ''' least 2; extra elements are ignored.
    ''' </summary>
    Public Function TLC5924_WriteFrameEnableAndDotCorrection(ByRef EnableData() As Byte, ByRef DotCorrectionData() As Byte) As Status
        Dim outBuf() As Byte

        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf = New Byte(64) {}                                        'Allocate array
        outBuf(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteFrameEnableAndDotCorrection)
        For i As Integer = 1 To 14
            outBuf(i) = DotCorrectionData(i - 1)
        Next
        outBuf(15) = EnableData(0)
        outBuf(16) = EnableData(1)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteFrameEnableAndDotCorrectionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Sends only the 14 dot-correction bytes, in packet bytes 1 to 14, under its own command code.
    ''' </summary>
    Public Function TLC5924_WriteFrameDotCorrection(ByRef DotCorrectionData() As Byte) As Status
        Dim outBuf() As Byte
        outBuf = New Byte(64) {}
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteFrameDotCorrection)
        For i As Integer = 1 To 14
            outBuf(i) = DotCorrectionData(i - 1)
        Next
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteFrameDotCorrectionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Sends only the two enable bytes, in packet bytes 1 and 2.
    ''' </summary>
    Public Function TLC5924_WriteFrameEnable(ByRef EnableData() As Byte) As Status
        Dim outBuf() As Byte
        outBuf = New Byte(64) {}
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteFrameEnable)
        outBuf(1) = EnableData(0)
        outBuf(2) = EnableData(1)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteFrameEnableResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Packs two frames back to back. Frame A's dot correction goes in bytes 1 to 14 and its enable
    ''' bytes in 15 and 16; frame B's dot correction goes in 17 to 30 and its enable bytes in 31 and
    ''' 32. The nested TLC5924_DualFrame_Thread builds the same packet.
    ''' </summary>
    Public Function TLC5924_WriteDualFrameEnableAndDotCorrection(ByRef EnableDataA() As Byte, ByRef DotCorrectionA() As Byte, ByRef EnableDataB() As Byte, ByRef DotCorrectionB() As Byte) As Status
        Dim outBuf() As Byte

        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf = New Byte(64) {}                                        'Allocate array
        outBuf(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrection)
        For i As Integer = 1 To 14
            outBuf(i) = DotCorrectionA(i - 1)
        Next
        outBuf(15) = EnableDataA(0)
        outBuf(16) = EnableDataA(1)

        ' 16 + i for i from 1 to 14 gives bytes 17 to 30, directly after frame A's enable bytes.
        For i As Integer = 1 To 14
            outBuf(16 + i) = DotCorrectionB(i - 1)
        Next
        outBuf(31) = EnableDataB(0)
        outBuf(32) = EnableDataB(1)

        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrectionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ' Function TLC5294_SetLED_Banks: This function enables or disables a bank, or both banks, after disabling the string with DIMMING_Enable
    Public Function TLC5294_SetLED_Banks(ByVal bankAEnabled As Boolean, ByVal bankBEnabled As Boolean) As Status
        ' Bank A's flag goes in byte 1 and bank B's in byte 2; each is 1 for enabled and 0 for
        ' disabled.
        Dim outBuf(64) As Byte

        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand_TLC5924.TLC5924_SetLEDBanks)     'Byte 0 of rx/tx packet is command
        If Not bankAEnabled Then                                ' Set bank A or disable
            outBuf(1) = 0
        Else
            outBuf(1) = 1
        End If
        If Not bankBEnabled Then                                ' Set bank B (or both Enabled) or disable
            outBuf(2) = 0
        Else
            outBuf(2) = 1
        End If
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand_TLC5924.TLC5924_SetLEDBanksResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

#End Region

    ''' <summary>
    ''' Two-value form. It resends the alert value last accepted by the four-value overload (ohm22k
    ''' until one of those calls succeeds) and a fixed 3 for the internal byte.
    ''' </summary>
    Public Function setPullUps(ByVal sdaValue As ResistorValue, ByVal sclValue As ResistorValue) As Status
        Return setPullUps(sdaValue, sclValue, last_AlertValue, 3)
    End Function
    ''' <summary>
    ''' Updated only when a four-value setPullUps call succeeds, so after a failed call the
    ''' two-value overload resends the previous value.
    ''' </summary>
    Private last_AlertValue As ResistorValue = ResistorValue.ohm22k

    ''' <summary>
    ''' Packet: command, SDA, SCL, alert and internal bytes. ResistorValue members go out as their
    ''' numbers, 0 to 3.
    ''' </summary>
    Public Function setPullUps(ByVal sdaValue As ResistorValue, ByVal sclValue As ResistorValue, ByVal AlertValue As ResistorValue, ByVal internal As Byte) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand.setPullUps)
        outBuf(1) = CByte(sdaValue)
        outBuf(2) = CByte(sclValue)
        outBuf(3) = CByte(AlertValue)
        outBuf(4) = CByte(internal)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.setPullUpsResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            last_AlertValue = AlertValue
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Three-value form using the same command code: the three values fill bytes 1 to 3 and byte 4
    ''' stays 0. It does not update last_AlertValue.
    ''' </summary>
    Public Function setPullUps(ByVal Line10Value As ResistorValue, ByVal Line9Value As ResistorValue, ByVal Line8Value As ResistorValue) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand.setPullUps)
        outBuf(1) = CByte(Line10Value)
        outBuf(2) = CByte(Line9Value)
        outBuf(3) = CByte(Line8Value)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.setPullUpsResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Gives text only for the eight general codes; every I2C code, ADS7870 code and
    ''' state_timed_out maps to "Unknown Code".
    ''' </summary>
    Public Sub codeToString(ByVal code As Status, ByRef str As String)
        Select Case code
            Case Status.success
                str = "Success"
            Case Status.generalFailure
                str = "General Failure"
            Case Status.invalidAddress
                str = "Invalid Address"
            Case Status.invalidLength
                str = "Invalid Data Length"
            Case Status.invalidResponse
                str = "Invalid Response from target"
            Case Status.driverError
                str = "Driver error"
            Case Status.deviceNotFound
                str = "Device Not Found"
            Case Status.unsupportedFeature
                str = "Unsupported Feature"
            Case Else
                str = "Unknown Code"
        End Select
    End Sub
    ''' <summary>
    ''' Fixed answers that identify this transport; neither touches the adapter.
    ''' </summary>
    Public Function type() As TransportType
        type = TransportType.usbHid
    End Function

    Public Function typeString() As String
        typeString = "USB HID"
    End Function

    ''' <summary>
    ''' Asks the transport directly each time and, unlike register, leaves _IsBridgeAttached
    ''' unchanged. It can therefore report an adapter that the commands still treat as missing.
    ''' </summary>
    Public Function targetAttached() As Boolean
        targetAttached = mUsbHid.deviceIsAttached
    End Function

    ''' <summary>
    ''' Sends the bare command and maps the reply status the same way as the other simple commands.
    ''' </summary>
    Public Function runTestProgram() As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand.runTestProgram)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.runTestProgramResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Formats reply bytes 1 to 3 as decimal parts joined by dots, so bytes 1, 4 and 12 give
    ''' "1.4.12". There is no status byte in this reply. ver is assigned only on success, and the
    ''' firmware checks pass _ProtocolVersion here by reference, so it changes only after a
    ''' successful read.
    ''' </summary>
    Public Function version(ByRef ver As String) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.version)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.versionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        ver = CStr(rxBuffer(1)) & "." & CStr(rxBuffer(2)) & "." & CStr(rxBuffer(3))
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' Returns the three version bytes in a four-element array whose last element is 0. Every
    ''' failure, including a missing adapter, returns a two-element array of zeros instead, so
    ''' callers can tell the cases apart by Length.
    ''' </summary>
    Public Function GetVersion() As Byte()
        Dim output(1) As Byte
        If Not _IsBridgeAttached Then Return output

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.version)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return output
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.versionResponse) Then
            mUsbHidInUse = False
            Return output
        End If

        Dim output2(3) As Byte

        output2(0) = rxBuffer(1)
        output2(1) = rxBuffer(2)
        output2(2) = rxBuffer(3)

        mUsbHidInUse = False
        Return output2
    End Function

    ''' <summary>
    ''' Only speed100KHz sends 0; any other value, including speed400KHz, sends 1.
    ''' </summary>
    Public Function setBusSpeed(ByVal speed As BusSpeed) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        outBuf(0) = CByte(UsbCommand.setBusSpeed)
        If (speed = BusSpeed.speed100KHz) Then
            outBuf(1) = 0
        Else
            outBuf(1) = 1
        End If
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.setBusSpeedResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Sends the reset command and reports success as soon as any reply arrives; neither the
    ''' reply's code nor its status is checked.
    ''' </summary>
    Public Function ResetHardware() As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While
        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.reset)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        mUsbHidInUse = False
        Return Status.success
    End Function

#Region "EEPROM"

    ''' <summary>
    ''' Reads the EEPROM back in 32-byte blocks and compares each block with the image. A
    ''' mismatching block is read again up to three more times, four reads in all, before the check
    ''' fails; a read error fails at once. The retry counter restarts for each block. Example: a
    ''' 100-byte image is checked as blocks of 32, 32, 32 and 4 bytes at addresses 0, 32, 64 and 96.
    ''' </summary>
    Public Function validateImageOnEEPROM(ByVal ImageData() As Byte) As EEPROM_Status
        Dim address As Integer = 0
        Dim byteCount As Integer
        Dim packetBuffer(60) As Byte
        Dim rxPacketBuffer(32) As Byte
        Dim bytesToValidate As Integer = ImageData.Length
        Dim progressWindow As Progress_Bar_Window
        Dim validationRetryCount As Integer

        ' The progress maximum is the image length divided by 32. The window is advanced once per
        ' block and closed on every return path.
        progressWindow = New Progress_Bar_Window("Validating EEPROM...", ImageData.Length / 32)
        progressWindow.setText("EEPROM programming progress")
        progressWindow.Show()

        ' packetBuffer and rxPacketBuffer are reused for every block. Only their first byteCount
        ' elements are compared, so leftovers from the previous block do not matter for a short
        ' last block.
        While bytesToValidate > 0
            System.Threading.Thread.Sleep(10)
            ' break the data into 32 byte packets
            If bytesToValidate >= 32 Then
                byteCount = 32
            Else
                byteCount = bytesToValidate
            End If

            For i As Integer = 0 To byteCount - 1
                packetBuffer(i) = ImageData(i + address) ' put byte into the packetBuffer
            Next

            validationRetryCount = 0
ReadFromUSBBridge:
            Dim readStatus As Status = readEepromPacket(address, byteCount, rxPacketBuffer)
            If readStatus <> Status.success Then
                MessageBox.Show("Error reading EEPROM at address: " & Hex(address) & "h, byteCount: " & byteCount, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                progressWindow.Close()
                Return EEPROM_Status.generalFailure
            End If

            For i As Integer = 0 To byteCount - 1
                If packetBuffer(i) <> rxPacketBuffer(i) Then
                    If validationRetryCount < 3 Then
                        validationRetryCount += 1
                        ' Jumps back to re-read the same address and byteCount; packetBuffer still
                        ' holds this block's expected bytes.
                        GoTo ReadFromUSBBridge
                    Else
                        MessageBox.Show("Error comparing EEPROM data at address: " & Hex(address) & "h, offset: " & i, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                        progressWindow.Close()
                        Return EEPROM_Status.generalFailure
                    End If
                End If
            Next
            address += byteCount
            bytesToValidate -= byteCount
            progressWindow.incrementValue()
        End While

        progressWindow.Close()

        Return EEPROM_Status.success
    End Function

    ''' <summary>
    ''' Rejects images larger than 8192 bytes, sets the bus to 100 kHz, then writes 32-byte blocks
    ''' from address 0 upward with a 10 ms pause before each. It stops at the first failed block,
    ''' and blocks already written stay written. Nothing is read back here; UpdateBridgeImage calls
    ''' validateImageOnEEPROM for that.
    ''' </summary>
    Public Function putImageOnEEPROM(ByVal ImageData() As Byte) As EEPROM_Status
        ' Read the .txt data in ImageData, which is a .txt file that has been read into an array of bytes
        Dim imageStatus As EEPROM_Status = validateImage(ImageData)
        If imageStatus <> EEPROM_Status.success Then Return imageStatus
        ' Blocks are written at 100 kHz, and nothing in this class sets the speed back after the
        ' update.
        setBusSpeed(BusSpeed.speed100KHz)

        Dim address As Integer = 0
        Dim byteCount As Integer
        Dim packetBuffer(32) As Byte
        Dim bytesToProgram As Integer = ImageData.Length

        Dim progressWindow As Progress_Bar_Window
        progressWindow = New Progress_Bar_Window("Updating EEPROM - DO NOT REMOVE USB CABLE!", ImageData.Length / 32)
        progressWindow.Show()

        While bytesToProgram > 0
            System.Threading.Thread.Sleep(10)
            ' break the data into 32 byte packets
            If bytesToProgram >= 32 Then
                byteCount = 32
            Else
                byteCount = bytesToProgram
            End If

            Dim dataDisplayString As String = "Write Data: Address: " & Hex(address) & ", byteCount: " & byteCount & Environment.NewLine
            For i As Integer = 0 To byteCount - 1
                packetBuffer(i) = ImageData(i + address) ' put byte into the packetBuffer
                dataDisplayString &= " "
                If packetBuffer(i) <= &HF Then
                    dataDisplayString &= "0"
                End If
                dataDisplayString &= Hex(packetBuffer(i))
            Next
            dataDisplayString &= "h"

            ' Write the packetBuffer to EEPROM 32 bytes at a time
            Dim writeStatus As Status = writeEepromPacket(address, byteCount, packetBuffer)

            If writeStatus <> Status.success Then
                MessageBox.Show("Error writing EEPROM at address: " & Hex(address) & "h, byteCount: " & byteCount, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                progressWindow.Close()
                Return EEPROM_Status.generalFailure
            End If
            address += byteCount
            bytesToProgram -= byteCount
            progressWindow.incrementValue()
        End While

        progressWindow.Close()

        Return EEPROM_Status.success

    End Function

    ''' <summary>
    ''' Only the size is checked: up to 8192 bytes passes, and a larger image shows a message and
    ''' returns fileFormatError. An empty image passes, and the write and validate loops then do
    ''' nothing. A Nothing image throws inside the Try and gives generalFailure.
    ''' </summary>
    Private Function validateImage(ByVal ImageData() As Byte) As EEPROM_Status
        Try
            If ImageData.Length > 8192 Then
                MessageBox.Show("file too large", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Return EEPROM_Status.fileFormatError
            End If
            Return EEPROM_Status.success
        Catch ex As Exception
            Return EEPROM_Status.generalFailure
        End Try
    End Function

    ''' <summary>
    ''' The address and count are checked against the 8192-byte EEPROM before the claim. Example:
    ''' address 8180 with 32 bytes gives invalidLength, because only 12 bytes remain. The address
    ''' goes high byte first, so 4660 (&amp;H1234) becomes &amp;H12 then &amp;H34; the data follows
    ''' from byte 4.
    ''' </summary>
    Private Function writeEepromPacket(ByVal address As Integer, ByVal numBytes As Integer, ByVal data() As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        If (address < 0) Or (address >= 8192) Then Return Status.invalidAddress
        If (numBytes < 1) Or (numBytes > 32) Then Return Status.invalidLength
        If numBytes > (8192 - address) Then Return Status.invalidLength

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.eepromBlockWrite)
        outBuf(1) = CByte((address >> 8) And &HFF)
        outBuf(2) = CByte(address And &HFF)
        outBuf(3) = CByte(numBytes)
        For i As Integer = 0 To (numBytes - 1)
            outBuf(4 + i) = data(i)
        Next
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.eepromBlockWriteResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

    ''' <summary>
    ''' Same checks and address layout as writeEepromPacket. Reply bytes from byte 2 are copied into
    ''' data before the status is checked, so data is filled even when generalFailure is returned.
    ''' data needs at least numBytes elements.
    ''' </summary>
    Private Function readEepromPacket(ByVal address As Integer, ByVal numBytes As Integer, ByRef data() As Byte) As Status
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        If (address < 0) Or (address >= 8192) Then Return Status.invalidAddress
        If (numBytes < 1) Or (numBytes > 32) Then Return Status.invalidLength
        If numBytes > (8192 - address) Then Return Status.invalidLength

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While
        Dim outBuf(64) As Byte
        outBuf(0) = CByte(UsbCommand.eepromBlockRead)
        outBuf(1) = CByte((address >> 8) And &HFF)
        outBuf(2) = CByte(address And &HFF)
        outBuf(3) = CByte(numBytes)
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        If Not rxBuffer(0) = CByte(UsbCommand.eepromBlockReadResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        For i As Integer = 0 To (numBytes - 1)
            data(i) = rxBuffer(2 + i)
        Next
        If rxBuffer(1) = 0 Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function

#End Region

    ''' <summary>
    ''' Performs one request and reply with the adapter. The caller must already hold the claim,
    ''' because this method zeroes and refills rxBuffer and resets dataRxDone. inBuf must have at
    ''' least 64 elements, which go out as one report. A hex dump of both buffers is built on every
    ''' call but written only when mDebugCapture is True. Returns False only on timeout; checking
    ''' the reply is left to the caller.
    ''' </summary>
    Public Function sendAndReceive(ByVal inBuf() As Byte) As Boolean
        Dim i As Integer
        Dim tempBuffer As String
        Dim tempString As String
        mRetries = 0
        tempBuffer = ""
        tempBuffer &= Environment.NewLine
        tempBuffer &= "inBuf[0-63]:" & Environment.NewLine
        tempString = ""
        For i = 0 To 63
            ' Values up to &HF get a leading zero so that each byte prints as two hex digits; for
            ' example, 10 becomes "0A".
            If inBuf(i) <= &HF Then
                tempString &= "0"
            End If
            tempString &= Hex(inBuf(i))
            tempString &= " "
        Next i
        tempBuffer &= tempString
        tempBuffer &= Environment.NewLine
        ' Clearing rxBuffer first means any reply field the adapter does not fill reads as 0
        ' instead of a byte left over from the previous command.
        For i = 0 To 63
            rxBuffer(i) = 0
        Next
        ' dataRxDone must be False before the exchange starts. The loop below ends when it turns
        ' True, or with False when no reply comes within about one second. It is reset to False
        ' again afterwards so the next call starts from the same state.
        dataRxDone = False
        Dim started As Integer = Environment.TickCount
        ' The reply buffer is passed with a final 0. Completion is detected through dataRxDone in
        ' the loop below, not by this call returning.
        mUsbHid.ExchangeInputAndOutputReports(inBuf, 64, rxBuffer, 0)
        While (dataRxDone = False)
            mRetries += 1
            ' The timeout path leaves dataRxDone False, which is already the state the next call
            ' expects.
            If Environment.TickCount - started > 1000 Then Return False
            System.Threading.Thread.Sleep(0)
        End While
        dataRxDone = False
        tempBuffer &= Environment.NewLine
        tempBuffer &= "rxBuffer[0-63]:" & Environment.NewLine
        tempString = ""
        For i = 0 To 63
            If rxBuffer(i) <= &HF Then
                tempString &= "0"
            End If
            tempString &= Hex(rxBuffer(i))
            tempString &= " "
        Next i
        tempBuffer &= tempString
        tempBuffer &= Environment.NewLine
        If mDebugCapture Then
            mDebugFile.WriteLine(tempBuffer)
        End If
        Return True
    End Function

    Private Function isFWVersionOk(ByVal CurrentVersion As String, ByVal VersionRequiredByGUI As String) As Boolean
        Try
            ' Return false if ALL three positions do not match (return true if all three match)
            If (VersionRequiredByGUI.Split(".")(0) = CurrentVersion.Split(".")(0)) And _
               (VersionRequiredByGUI.Split(".")(1) = CurrentVersion.Split(".")(1)) And _
               (VersionRequiredByGUI.Split(".")(2) = CurrentVersion.Split(".")(2)) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loops write then validate until both succeed. After a failed write or a failed validation
    ''' the user is asked: Yes restarts from a full rewrite, and No clears
    ''' _DoesUserWantToUpdateUSBBridge and returns False. True is returned only after a successful
    ''' write followed by a passing validation.
    ''' </summary>
    Private Function UpdateBridgeImage(ByVal ImageData() As Byte) As Boolean
        Dim writeEEPROMStatus As EEPROM_Status
        Dim validateEEPROMStatus As EEPROM_Status
RewriteEEPROM:
        writeEEPROMStatus = putImageOnEEPROM(ImageData)
        If writeEEPROMStatus <> EEPROM_Status.success Then
            If (MsgBox("There was an Error writing to the EEPROM on your USB Bridge" & Chr(13) & Chr(10) & "Would you like to try again?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "ERROR - Do Not Unplug USB Bridge!") = MsgBoxResult.No) Then
                _DoesUserWantToUpdateUSBBridge = False
                Return False
            End If
        End If
        If writeEEPROMStatus = EEPROM_Status.success Then
            validateEEPROMStatus = validateImageOnEEPROM(ImageData)
            If validateEEPROMStatus <> EEPROM_Status.success Then
                If (MsgBox("There was an Error validating to the EEPROM on your USB Bridge" & Chr(13) & Chr(10) & "Would you like to try again?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "ERROR - Do Not Unplug USB Bridge!") = MsgBoxResult.No) Then
                    _DoesUserWantToUpdateUSBBridge = False
                    Return False
                End If
            End If
            ' A validation failure answered with Yes rewrites the whole image, not only the bad
            ' block.
            If validateEEPROMStatus <> EEPROM_Status.success Then GoTo RewriteEEPROM
        Else
            GoTo RewriteEEPROM
        End If
        Return True
    End Function

    ''' <summary>
    ''' With an adapter present, reads the version into _ProtocolVersion and compares it; a failed
    ''' read marks the adapter as not attached. On a mismatch it shows the prompt, or focuses it if
    ''' it is already visible, asks for confirmation, and reflashes with UpdateBridgeImage.
    ''' Declining the confirmation clears _DoesUserWantToUpdateUSBBridge, while cancelling the first
    ''' prompt leaves it set. Nothing is returned, so callers read the properties afterwards.
    ''' </summary>
    Private Sub FirmWareCheck(ByVal Image() As Byte, ByVal VersionRequiredByGUI As String)
        If targetAttached() Then
            _IsBridgeAttached = True
            If version(_ProtocolVersion) = Status.success Then
                _IsVersionOk = isFWVersionOk(_ProtocolVersion, VersionRequiredByGUI)
                If Not _IsVersionOk Then
                    ' check if the reprogramming warning window is already up
                    If _FirmwareCheckWindow.Visible Then ' CHeck if the window is visibale, ie it is alread open:
                        _FirmwareCheckWindow.Focus() ' if so, make it the current window and show.
                    Else

                        _FirmwareCheckWindow.lblMessage.Text = "The attached USB Interface Adapter has firmware firmware version " & _ProtocolVersion & " " & vbNewLine & _
                                                                                "This software requires firmware version " & VersionRequiredByGUI & "." & vbNewLine & _
                                                                                "Allow this software to install the correct firmware?"
                        Dim RetVal As System.Windows.Forms.DialogResult
                        ' ShowDialog blocks until the prompt closes; only DialogResult.OK goes on
                        ' to the confirmation box.
                        RetVal = _FirmwareCheckWindow.ShowDialog()
                        If RetVal = DialogResult.OK Then
                            Dim result As MsgBoxResult
                            result = MsgBox("You are about to reprogram the USB Interface Adapter. " & vbCrLf & _
                                                                            "Shut down all other software that uses the adapter." & vbCrLf & _
                                                                            "If programming fails the USB Interface Adapter firmware will be corrupted." & vbCrLf & _
                                                                            "If programming fails do not unplug the Adapter, restart this software." & vbCrLf & _
                                                                            "Proceed with Firmware Update?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation)
                            If result = MsgBoxResult.Yes Then
                                ' After a successful reflash, _IsVersionOk stays False and
                                ' _ProtocolVersion still holds the old version, because nothing is
                                ' read again until the next check.
                                If UpdateBridgeImage(Image) = False Then Exit Sub

                                'If USB Bridge was reflashed the user will need to reset it!
                                MsgBox("In order for firmware changes to become active you must reset the USB Interface Adapter now!" & vbCrLf & vbCrLf & _
                                       "To cause the new firmware to be active:" & vbCrLf & _
                                       "-First unplug the USB Interface Adapter from the PC." & vbCrLf & _
                                       "-Finally plug it back in to the PC.", _
                                       MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Reset USB Interface Adapter Now!")

                            Else
                                _DoesUserWantToUpdateUSBBridge = False
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            Else
                _IsBridgeAttached = False
                Exit Sub
            End If
        Else
            _IsBridgeAttached = False
        End If
    End Sub

    ''' <summary>
    ''' Same flow as FirmWareCheck, but with a result. Matching firmware returns True, and so does a
    ''' prompt already visible, after focusing it. Cancelling the prompt leaves
    ''' DidTheFirmwareGetUpdatedOk False and returns False. Declining the confirmation or abandoning
    ''' a failed update returns False, and a completed reflash returns True. No adapter, or a failed
    ''' version read, returns False and clears _IsBridgeAttached.
    ''' </summary>
    Private Function FirmWareCheckWithConfirmation(ByVal Image() As Byte, ByVal VersionRequiredByGUI As String) As Boolean
        Dim DidTheFirmwareGetUpdatedOk As Boolean = False
        If targetAttached() Then
            _IsBridgeAttached = True
            If version(_ProtocolVersion) = Status.success Then
                _IsVersionOk = isFWVersionOk(_ProtocolVersion, VersionRequiredByGUI)
                If Not _IsVersionOk Then
                    ' check if the reprogramming warning window is already up
                    If _FirmwareCheckWindow.Visible Then ' CHeck if the window is visibale, ie it is alread open:
                        _FirmwareCheckWindow.Focus() ' if so, make it the current window and show.
                        DidTheFirmwareGetUpdatedOk = True
                    Else
                        _FirmwareCheckWindow.lblMessage.Text = "The attached USB Interface Adapter has firmware firmware version " & _ProtocolVersion & " " & vbNewLine & _
                                                                                "This software requires firmware version " & VersionRequiredByGUI & "." & vbNewLine & _
                                                                                "Allow this software to install the correct firmware?"
                        Dim RetVal As System.Windows.Forms.DialogResult
                        RetVal = _FirmwareCheckWindow.ShowDialog()
                        If RetVal = DialogResult.OK Then
                            Dim result As MsgBoxResult
                            result = MsgBox("You are about to reprogram the USB Interface Adapter. " & vbCrLf & _
                                                                            "Shut down all other software that uses the adapter." & vbCrLf & _
                                                                            "If programming fails the USB Interface Adapter firmware will be corrupted." & vbCrLf & _
                                                                            "If programming fails do not unplug the Adapter, restart this software." & vbCrLf & _
                                                                            "Proceed with Firmware Update?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation)
                            If result = MsgBoxResult.Yes Then
                                'If USB Bridge was reflashed the user will need to reset it!
                                If UpdateBridgeImage(Image) = False Then Return False

                                MsgBox("In order for firmware changes to become active you must reset the USB Interface Adapter now!" & vbCrLf & vbCrLf & _
                                        "To cause the new firmware to be active:" & vbCrLf & _
                                        "-First unplug the USB Interface Adapter from the PC." & vbCrLf & _
                                        "-Finally plug it back in to the PC.", _
                                        MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Reset USB Interface Adapter Now!")
                                DidTheFirmwareGetUpdatedOk = True
                            Else
                                _DoesUserWantToUpdateUSBBridge = False
                                Return False
                            End If
                        End If
                    End If
                Else
                    DidTheFirmwareGetUpdatedOk = True
                End If
            Else
                _IsBridgeAttached = False
                Return False
            End If
        Else
            _IsBridgeAttached = False
            Return False
        End If
        Return DidTheFirmwareGetUpdatedOk
    End Function

#Region "ADS7870"

    ''' <summary>
    ''' The caller builds the whole SPI packet, and the reply code and status are not checked. After
    ''' the exchange, reply bytes 0 and 1 replace data(0) and data(1). data(3), still the caller's
    ''' own byte, then sets how many reply bytes from index 2 are copied. Example: data(3) = 4
    ''' copies rxBuffer(2) to rxBuffer(5) into data(2) to data(5). VB evaluates the For bound once,
    ''' so overwriting data(3) during the copy does not change the count.
    ''' </summary>
    Public Function SPIRead(ByRef data() As Byte) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        For i As Integer = 0 To (data.Length - 1)
            outBuf(i) = data(i)
        Next

        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        data(0) = rxBuffer(0)
        data(1) = rxBuffer(1)
        For i As Integer = 0 To (data(3) - 1)
            data(i + 2) = rxBuffer(i + 2)
        Next
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' Sends the caller's packet and returns only reply bytes 0 and 1, in data(0) and data(1); the
    ''' rest of data is left as sent. Success is returned whenever a reply arrives.
    ''' </summary>
    Public Function SPIWrite(ByRef data() As Byte) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound

        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        For i As Integer = 0 To (data.Length - 1)
            outBuf(i) = data(i)
        Next
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        data(0) = rxBuffer(0)
        data(1) = rxBuffer(1)
        mUsbHidInUse = False
        Return Status.success
    End Function

    ''' <summary>
    ''' Status byte 1 maps to ads7870_conversion_no_start and 2 maps to ads7870_conversion_stalled.
    ''' Otherwise reply byte 2 is a count, followed by count * 2 bytes from reply byte 3. Example: a
    ''' count of 3 copies rxBuffer(3) to rxBuffer(8) into data(3) to data(8), so data needs at least
    ''' 3 + 2 * count elements.
    ''' </summary>
    Public Function ADS7870Convert(ByRef data() As Byte) As Status
        Dim outBuf(64) As Byte
        If Not _IsBridgeAttached Then Return Status.deviceNotFound
        While System.Threading.Interlocked.Exchange(mUsbHidInUse, 1) <> 0
            System.Threading.Thread.Sleep(0)
        End While

        For i As Integer = 0 To (data.Length - 1)
            outBuf(i) = data(i)
        Next
        If Not (sendAndReceive(outBuf)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If
        data(0) = rxBuffer(0)
        data(1) = rxBuffer(1)
        ' The flag is held until the reply is copied, so no other command overwrites rxBuffer
        ' meanwhile. Only data(0) and data(1) are updated when the early returns are taken.
        If data(1) = 1 Then mUsbHidInUse = False : Return Status.ads7870_conversion_no_start
        If data(1) = 2 Then mUsbHidInUse = False : Return Status.ads7870_conversion_stalled
        data(2) = rxBuffer(2)
        For i As Integer = 0 To (rxBuffer(2) * 2 - 1)
            data(i + 3) = rxBuffer(i + 3)
        Next
        mUsbHidInUse = False
        Return Status.success
    End Function

#End Region

    ''' <summary>
    ''' Carries the four arrays for a dual TLC5924 frame so the write can run on another thread. The
    ''' caller fills the fields, then runs TLC5924_Dual_Frame_Write, whose parameterless Sub
    ''' signature fits a ThreadStart delegate. As a nested class it can reach the outer instance's
    ''' private claim flag.
    ''' </summary>
    Public Class TLC5924_DualFrame_Thread
        Public ENA_Data_A() As Byte
        Public ENA_Data_B() As Byte
        Public DC_Data_A() As Byte
        Public DC_Data_B() As Byte
        Public xUSBhandle As xUSBProtocol

        ''' <summary>
        ''' Stores the adapter instance; only the reference is kept.
        ''' </summary>
        Public Sub New(ByRef HandleToXusb As xUSBProtocol)
            xUSBhandle = HandleToXusb
        End Sub

        ''' <summary>
        ''' Claims the outer instance's flag, builds the same packet as
        ''' TLC5924_WriteDualFrameEnableAndDotCorrection and sends it. No outcome is returned, and
        ''' whatever the reply, the final line releases the claim.
        ''' </summary>
        Public Sub TLC5924_Dual_Frame_Write()
            While System.Threading.Interlocked.Exchange(xUSBhandle.mUsbHidInUse, 1) <> 0
                System.Threading.Thread.Sleep(0)
            End While

            Dim outBuf(64) As Byte
            outBuf(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrection)
            For i As Integer = 1 To 14
                outBuf(i) = DC_Data_A(i - 1)
            Next
            outBuf(15) = ENA_Data_A(0)
            outBuf(16) = ENA_Data_A(1)

            For i As Integer = 1 To 14
                outBuf(16 + i) = DC_Data_B(i - 1)
            Next
            outBuf(31) = ENA_Data_B(0)
            outBuf(32) = ENA_Data_B(1)

            If Not (xUSBhandle.sendAndReceive(outBuf)) Then
                xUSBhandle.mUsbHidInUse = False
            End If
            ' rxBuffer is read here without an instance, so it is the same buffer the outer
            ' methods use.
            If Not rxBuffer(0) = CByte(UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrectionResponse) Then
                xUSBhandle.mUsbHidInUse = False
            End If
            If rxBuffer(1) = 0 Then
                xUSBhandle.mUsbHidInUse = False
            End If
            xUSBhandle.mUsbHidInUse = False
        End Sub
    End Class

    ''' <summary>
    ''' In every enum here that lists responses, each response code equals its command code plus
    ''' 128, for example 8 and 136. The same byte values recur across enums: 1 is a TLC5924 frame
    ''' write, an EasyScale write, a dimming pulse and reset. Only the enum the caller chose gives a
    ''' byte its meaning.
    ''' </summary>
    Enum UsbCommand_TLC5924
        TLC5924_WriteFrameEnableAndDotCorrection = 1
        TLC5924_WriteFrameEnable = 2
        TLC5924_WriteFrameDotCorrection = 3
        TLC5924_SetLEDBanks = 7
        TLC5924_WriteDualFrameEnableAndDotCorrection = 8
        TLC5924_WriteFrameEnableAndDotCorrectionResponse = 129
        TLC5924_WriteFrameEnableResponse = 130
        TLC5924_WriteFrameDotCorrectionResponse = 131
        TLC5924_SetLEDBanksResponse = 135
        TLC5924_WriteDualFrameEnableAndDotCorrectionResponse = 136
    End Enum

    ''' <summary>
    ''' GPIO codes &amp;H10 and &amp;H11 pair with responses &amp;H90 and &amp;H91, which are the
    ''' commands with bit 7 set.
    ''' </summary>
    Enum UsbCommand_GPIOlines
        WriteGPIOlines = &H10
        ReadGPIOlines = &H11
        WriteGPIOlinesResponse = &H90
        ReadGPIOlinesResponse = &H91
    End Enum

    Enum UsbCommand_PulseTrain
        SendPulses = &H3
        LowHigh = &H4
        SendPulsesResponse = &H83
        LowHighResponse = &H84
    End Enum

    ''' <summary>
    ''' Core command codes. Each command with a listed response pairs with command + 128; for
    ''' example, version 0 gives 128, rwPort0 &amp;H16 gives &amp;H96 and runTestProgram 127 gives
    ''' &amp;HFF. Five codes (reset, portStateSignaling, spiWrite, spiRead and ads7870Convert) have
    ''' no listed response.
    ''' </summary>
    Private Enum UsbCommand
        version = 0
        i2cWrite = 20
        i2cRead = 21
        eepromBlockWrite = 24
        eepromBlockRead = 25
        setPullUps = 26
        setBusSpeed = 27
        runTestProgram = 127

        ' Commands used for ADS5604 digitial analyser target
        reset = 1
        portStateSignaling = 2
        'End of ADS5604 specific commands

        'SPI commands
        spiWrite = 3
        spiRead = 4
        ads7870Convert = 5
        'End of SPI commands

        rwPort0 = &H16

        'I2C commands
        genericI2cWrite = 28
        genericI2cRead = 29
        'End of I2C commands

        versionResponse = 128
        i2cWriteResponse = 148
        i2cReadResponse = 149
        eepromBlockWriteResponse = 152
        eepromBlockReadResponse = 153
        setPullUpsResponse = 154
        setBusSpeedResponse = 155
        runTestProgramResponse = &HFF

        rwPort0Response = &H96

        genericI2cWriteResponse = 156
        genericI2cReadResponse = 157
    End Enum

    ''' <summary>
    ''' Write commands 1 to 4 pair with responses 129 to 132 in the same order. The write methods
    ''' check for the response that matches the speed they sent.
    ''' </summary>
    Private Enum UsbCommand_EasyScale
        easyScaleWrite166Kbps = 1
        easyScaleWrite100Kbps = 2
        easyScaleWrite10Kbps = 3
        easyScaleWrite1_66Kbps = 4
        easyScaleChangeModePin = 5
        easyScaleWriteTPS6116xPrelogic = 6

        easyScaleWriteResponse166Kbps = 129
        easyScaleWriteResponse100Kbps = 130
        easyScaleWriteResponse10Kbps = 131
        easyScaleWriteResponse1_66Kbps = 132
        easyScaleChangeModePinResponse = 133
        easyScaleWriteTPS6116xPrelogicResponse = 134
    End Enum

    ''' <summary>
    ''' These values are never sent themselves; the write methods translate each one into its own
    ''' command byte.
    ''' </summary>
    Enum EasyScaleSpeed
        _166Kbps
        _100Kbps
        _10Kbps
        _1_66Kbps
        'above should be in order of time: fastest at lowest value and slowest at highest value.
    End Enum

    ''' <summary>
    ''' setBusSpeed does not send the value directly: it sends 0 for speed100KHz and 1 for anything
    ''' else, which matches these numbers.
    ''' </summary>
    Enum BusSpeed
        speed100KHz = 0
        speed400KHz = 1
    End Enum

    Enum UsbCommand_Dimming
        dimmingSendPulse = 1
        dimmingEnable = 2
        dimmingSendPulseResponse = 129
        dimmingEnableResponse = 130
    End Enum

    Enum ControlLine
        CONTROL_1 = 0
        CONTROL_2 = 1
        CONTROL_3 = 2
        CONTROL_4 = 3
        CONTROL_5 = 4
    End Enum

    Enum LogicLevel
        low
        high
    End Enum

    ''' <summary>
    ''' Sent as its number in the setPullUps packets.
    ''' </summary>
    Enum ResistorValue
        openDrain = 0
        ohm22k = 1
        ohm1k = 2
        ohm668 = 3
    End Enum

    ''' <summary>
    ''' Only success, generalFailure and fileFormatError are produced by the EEPROM methods in this
    ''' class.
    ''' </summary>
    Enum EEPROM_Status
        success
        generalFailure
        fileNotFound
        fileFormatError
        invalidRecordLength
        invalidRecordAddress
        invalidRecordType
        invalidDataLength
        invalidChecksum
        invalidLength
    End Enum

    ''' <summary>
    ''' The first eight members are the general results. The I2C members come from GetI2CStatus and
    ''' the ADS7870 members from ADS7870Convert.
    ''' </summary>
    Enum Status
        success
        generalFailure
        invalidAddress
        invalidLength
        invalidResponse
        driverError
        deviceNotFound
        unsupportedFeature
        i2c_write_bus_busy
        i2c_write_invalid_buffer_size
        i2c_write_read_acknowledge_timeout
        i2c_write_read_turn_around_timeout
        i2c_write_no_acknowledge
        i2c_write_ack_timeout
        i2c_write_stop_timeout
        i2c_write_restart_timeout
        i2c_write_restart_not_asserted
        i2c_write_start_timeout
        i2c_write_start_not_asserted
        i2c_write_bit_0_timeout
        i2c_write_bit_1_timeout
        i2c_write_bit_2_timeout
        i2c_write_bit_3_timeout
        i2c_write_bit_4_timeout
        i2c_write_bit_5_timeout
        i2c_write_bit_6_timeout
        i2c_write_bit_7_timeout
        i2c_read_bus_busy
        i2c_read_invalid_buffer_size
        i2c_read_read_acknowledge_timeout
        i2c_read_read_turn_around_timeout
        i2c_read_no_acknowledge
        i2c_read_ack_timeout
        i2c_read_stop_timeout
        i2c_read_restart_timeout
        i2c_read_restart_not_asserted
        i2c_read_start_timeout
        i2c_read_start_not_asserted
        i2c_read_bit_0_timeout
        i2c_read_bit_1_timeout
        i2c_read_bit_2_timeout
        i2c_read_bit_3_timeout
        i2c_read_bit_4_timeout
        i2c_read_bit_5_timeout
        i2c_read_bit_6_timeout
        i2c_read_bit_7_timeout
        state_timed_out
        i2c_nack_during_write
        ads7870_conversion_no_start
        ads7870_conversion_stalled
    End Enum

    ''' <summary>
    ''' type() reports usbHid for this class.
    ''' </summary>
    Enum TransportType
        stub
        usbHid
        Ev2300
    End Enum

End Class
