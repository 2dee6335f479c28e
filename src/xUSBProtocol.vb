Imports System.Threading

Public Class xUSBProtocol
    '-------------------------------------------------------------------------------
    ' xUSBProtocol library.  Encapsulates lower-level communication details.
    '-------------------------------------------------------------------------------

#Region "xUSBProtocol variables"
    Private mUsbHid As UsbHid
    Private mPecEnabled As Boolean
    ''' <summary>
    ''' Busy flag for the single exchange in flight. Every command waits for it to clear, sets it,
    ''' and then clears it again before each of its returns. Setting it waits until it is clear and
    ''' takes it in one atomic step, so two threads that both saw it clear cannot both go on. A
    ''' return path that skips the clear leaves every later command spinning with no timeout.
    ''' </summary>
    Private Property mUsbHidInUse As Boolean
        Get
            Return mUsbHidBusy <> 0
        End Get
        Set(ByVal value As Boolean)
            If value Then
                While Interlocked.CompareExchange(mUsbHidBusy, 1, 0) <> 0
                    Thread.Sleep(0)
                End While
            Else
                mUsbHidBusy = 0
            End If
        End Set
    End Property
    Private mUsbHidBusy As Integer
    Private mRetries As Integer
    Private mDebugCapture As Boolean
    Private mDebugFile As System.IO.StreamWriter
    Private mBusSpeed As BusSpeed
    Public ReadOnly Property IsBridgeAttached() As Boolean
        Get
            Return _IsBridgeAttached
        End Get
    End Property
    Private _IsBridgeAttached As Boolean = False
    Public ReadOnly Property DoesUserWantToUpdateUSBBridge() As Boolean
        Get
            Return _DoesUserWantToUpdateUSBBridge
        End Get
    End Property
    Private _DoesUserWantToUpdateUSBBridge As Boolean = True
    Public ReadOnly Property IsVersionOk() As Boolean
        Get
            Return _IsVersionOk
        End Get
    End Property
    Private _IsVersionOk As Boolean = False
    Public ReadOnly Property ProtocolVersion() As String
        Get
            Return _ProtocolVersion
        End Get
    End Property
    ''' <summary>
    ''' Assigning False to a String stores the text "False". This value remains until version()
    ''' succeeds inside FirmWareCheck.
    ''' </summary>
    Private _ProtocolVersion As String = False

#End Region

#Region "xUSBProtocol functions"
    ''' <summary>
    ''' Rebuilds the UsbHid object and runs FirmWareCheck. The existing _FirmwareCheckWindow is
    ''' reused, so its Visible test still sees a dialog that is already open.
    ''' </summary>
    Public Sub ReInitialize(ByVal Image() As Byte, ByVal VersionRequiredByGUI As String)
        'This resets the USBProtocol Layer in the event that the customer had to unplug and replug in the
        'USB cord during an FW reprogramming.  That way we just refresh the FW versions and connection status
        mUsbHid = New UsbHid()
        _IsBridgeAttached = mUsbHid.deviceIsAttached()
        mUsbHidInUse = False
        mRetries = 0
        mDebugCapture = False
        Call FirmWareCheck(Image, VersionRequiredByGUI)
    End Sub
    ''' <summary>
    ''' The constructor does not run FirmWareCheck, so _ProtocolVersion and _IsVersionOk keep their
    ''' initial values until ReInitialize is called.
    ''' </summary>
    Public Sub New()
        mUsbHid = New UsbHid
        _IsBridgeAttached = mUsbHid.deviceIsAttached()
        mUsbHidInUse = False
        mRetries = 0
        mDebugCapture = False
        _FirmwareCheckWindow = New frmFirmwareCheck
    End Sub

    '*****************************************************************************
    '* Generic xUSB interface control calls
    '*****************************************************************************

#Region "Resource Registration"
    '-------------------------------------------------------------------------------
    ' Register for USB device
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------

    Public Function register() As Status
        ' All commands test the cached _IsBridgeAttached, not the device itself, so after a replug
        ' this (or ReInitialize) is what makes them usable again.
        If mUsbHid.deviceIsAttached() Then
            _IsBridgeAttached = True
            Return Status.success
        Else
            _IsBridgeAttached = False
            Return Status.deviceNotFound
        End If
    End Function
    '-------------------------------------------------------------------------------
    ' Stub for unregister call.
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Function unregister() As Status
        Return Status.unsupportedFeature
    End Function

#End Region

#Region "Data Register Access Functions"
    '-------------------------------------------------------------------------------
    ' Write data to an I2C device.
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Function i2cWrite(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataLen As Integer, ByVal data() As Byte) As Status

        Dim txBuffer() As Byte
        Dim indx As Integer


        If _IsBridgeAttached = False Then
            Return Status.deviceNotFound
        End If

        'Check the incoming data

        If (devAddr < 1) Or (devAddr > 127) Then
            Return Status.invalidAddress
        End If

        'valid address, 1-byte command, n-bytes of data (1-61 bytes on the wire)
        If ((dataLen < 1) Or (dataLen > 61)) Then
            Return Status.invalidLength
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            ' Sleep(0) only yields the rest of the time slice, so this wait spins at full speed
            ' until the flag clears.
            Thread.Sleep(0)
        End While

        mUsbHidInUse = True

        'I2C Write:
        'Format |37/57|address|command|count|data|

        'Size is determined by sending data plus 4 overhead 
        ReDim txBuffer(64)

        txBuffer(0) = UsbCommand.i2cWrite
        ' Sends the address in 8-bit write form. Worked example: 7-bit &H50 goes out as &HA0. The
        ' 1..127 check keeps the product within 254, so it fits in a Byte.
        txBuffer(1) = devAddr * 2       'Legacy Shift
        txBuffer(2) = command
        txBuffer(3) = dataLen
        ' data must hold at least dataLen bytes.
        For indx = 0 To dataLen - 1
            txBuffer(indx + 4) = data(indx)
        Next

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.receiveTimeout
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.i2cWriteResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = xUSBProtocol.Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            ' The adapter's status byte is cast straight to Status. Codes 2..34 arrive as
            ' error_2..error_34.
            Return CType(Globals.rxBuffer(1), Status)
        End If

    End Function

    '-------------------------------------------------------------------------------
    ' Read data from an I2C device.
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Function i2cRead(ByVal devAddr As Byte, ByVal _
      command As Byte, ByVal dataLen As Integer, ByRef data() As Byte) As Status
        Dim txBuffer() As Byte
        Dim indx As Integer

        If _IsBridgeAttached = False Then
            Return Status.deviceNotFound
        End If

        'Check the incoming data
        'return some kind of an error
        If (devAddr < 1) Or (devAddr > 127) Then
            Return Status.invalidAddress
        End If

        'valid address, 1-byte command, n-bytes of data (1-61 bytes on the wire)
        If ((dataLen < 1) Or (dataLen > 61)) Then
            Return Status.invalidLength
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        'I2C Read:
        'Format |21|type|address|command|count|
        ReDim txBuffer(64)
        txBuffer(0) = UsbCommand.i2cRead
        txBuffer(1) = devAddr * 2       'Legacy shift
        txBuffer(2) = command
        ' Byte 1 carries the write form of the address (used to send the command byte) and byte 3
        ' carries the read form. Worked example: &H50 gives &HA0 and &HA1.
        txBuffer(3) = (devAddr * 2) + 1 '8th bit is set, signifying READ
        txBuffer(4) = dataLen
        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.receiveTimeout
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.i2cReadResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'Am I safe since the HID is returning a new 64 byte read status report?
        If (Globals.rxBuffer(1) <> xUSBProtocol.Status.success) Then
            mUsbHidInUse = False
            Return CType(Globals.rxBuffer(1), Status)
        Else

            ' Read data starts at rxBuffer(2). The caller's array needs at least dataLen elements.
            For indx = 0 To dataLen - 1
                data(indx) = Globals.rxBuffer(indx + 2)
            Next indx

            mUsbHidInUse = False
            Return Status.success
        End If
    End Function

    Public Function i2cWriteByteToRegister(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByVal dataToWrite As Byte) As Status
        Dim txBuffer() As Byte
        ' dataLen is fixed at 1, so the length check below always passes.
        Dim dataLen As Byte = 1

        If _IsBridgeAttached = False Then
            Return Status.deviceNotFound
        End If

        'Check the incoming data
        If (devAddr < 1) Or (devAddr > 127) Then
            Return Status.invalidAddress
        End If

        'valid address, 1-byte command, n-bytes of data (1-61 bytes on the wire)
        If ((dataLen < 1) Or (dataLen > 61)) Then
            Return Status.invalidLength
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While

        mUsbHidInUse = True

        'I2C Write:
        'Format |37/57|address|command|count|data|

        'Size is determined by sending data plus 4 overhead 
        ReDim txBuffer(64)

        txBuffer(0) = UsbCommand.i2cWrite
        txBuffer(1) = devAddr * 2       'Legacy Shift
        txBuffer(2) = RegAddr
        txBuffer(3) = dataLen
        txBuffer(4) = dataToWrite

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.receiveTimeout
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.i2cWriteResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = xUSBProtocol.Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return CType(Globals.rxBuffer(1), Status)
        End If
    End Function

    ''' <summary>
    ''' Single-byte read: the same packet as i2cRead with the count fixed at 1, and the byte taken
    ''' from rxBuffer(2).
    ''' </summary>
    Public Function i2cReadByteFromRegister(ByVal devAddr As Byte, ByVal RegAddr As Byte, ByRef ReturnByte As Byte) As Status
        Dim txBuffer() As Byte
        Dim dataLen As Byte = 1

        If _IsBridgeAttached = False Then
            Return Status.deviceNotFound
        End If

        'Check the incoming data
        'return some kind of an error
        If (devAddr < 1) Or (devAddr > 127) Then
            Return Status.invalidAddress
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        'I2C Read:
        'Format |21|type|address|command|count|
        ReDim txBuffer(64)
        txBuffer(0) = UsbCommand.i2cRead
        txBuffer(1) = devAddr * 2       'Legacy shift
        txBuffer(2) = RegAddr
        txBuffer(3) = (devAddr * 2) + 1 '8th bit is set, signifying READ
        txBuffer(4) = dataLen
        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.receiveTimeout
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.i2cReadResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'Am I safe since the HID is returning a new 64 byte read status report?
        If (Globals.rxBuffer(1) <> xUSBProtocol.Status.success) Then
            mUsbHidInUse = False
            Return CType(Globals.rxBuffer(1), Status)
        Else
            'Return the desired bytes!
            ReturnByte = Globals.rxBuffer(2)

            mUsbHidInUse = False
            Return Status.success
        End If
    End Function

#End Region

#Region "Future Functionality"
    ''' <summary>
    ''' Single EasyScale byte write. The speed chooses the command code, and the adapter must answer
    ''' with that code plus &amp;H80. Any nonzero status is reported as generalFailure, so the
    ''' adapter's own code is dropped.
    ''' </summary>
    Public Function easyScale_WriteByteToRegister(ByVal devAddr As Byte, ByVal dataToWrite As Byte, ByVal Speed As xUSBProtocol.EasyScaleSpeed, ByRef ReturnAck As Boolean) As Status
        Dim txBuffer() As Byte

        If _IsBridgeAttached = False Then
            Return Status.deviceNotFound
        End If

        'Check the incoming data
        If (devAddr < 1) Or (devAddr > 127) Then
            Return Status.invalidAddress
        End If

        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        'EasyScale Write:
        'Format |command|datalenMSB|datalenLSB|rqAck|rqLineHigh|chipAddr|data|
        ReDim txBuffer(64)


        If Speed = xUSBProtocol.EasyScaleSpeed._1_66Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite1_66Kbs
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._10Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite10Kbps
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._100Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite100Kbps
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._166Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite166Kbps
        Else
            'we shouldn't get here
            mUsbHidInUse = False
            Return Status.unsupportedFeature
        End If

        ' This packet has no ack or line-high fields: length is at byte 1, address at byte 2, and
        ' data at byte 3. The V2 function inserts those two flags before the address.
        txBuffer(1) = 1       'data length from MSB and LSB
        txBuffer(2) = devAddr '7 bit address
        txBuffer(3) = dataToWrite

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            'USB HID driver has had NAK, so the device is not connected
            Return Status.driverError
        End If

        'see if we got what we wanted
        'Data Recieved, Format: |ResponseID|ack|
        If Globals.rxBuffer(2) = 1 Then
            ReturnAck = True
        Else
            ReturnAck = False
        End If

        If Speed = xUSBProtocol.EasyScaleSpeed._166Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse166Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._100Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse100Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._10Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse10Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._1_66Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse1_66Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        End If


        If (Globals.rxBuffer(1) = xUSBProtocol.Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

    End Function

    Public Function easyScale_WriteByteToRegister_V2(ByVal devAddr As Byte, ByVal dataToWrite As Byte, ByVal Speed As xUSBProtocol.EasyScaleSpeed, ByVal RequestAck As Boolean, ByVal RequestLineHigh As Boolean, ByRef ReturnAck As Boolean) As Status
        Dim txBuffer() As Byte

        If _IsBridgeAttached = False Then
            Return Status.deviceNotFound
        End If

        'Check the incoming data
        If (devAddr < 1) Or (devAddr > 255) Then
            Return Status.invalidAddress
        End If

        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        'EasyScale Write:
        'Format |command|datalenMSB|datalenLSB|rqAck|rqLineHigh|chipAddr|data|
        '|6	1	1	1	1	1	||14	1	1	1	1	1	||10	10	10	10	10	10	||10	10	10	10	10	10	|
        '|CommandID|DataLen-MSB|DataLen-LSB|ReqAckLowYn|ReqLineHighY/N|	TLC5924_Chip_Addr_and_Bank|Data_Packet_Header||TLC_0001|TLC_0010|TLC_0011|TLC_0100|TLC_0101|TLC_0110|TLC_1000|TLC_1001|TLC_1010|TLC_1011|TLC_1111||TLC_0001|TLC_0010|TLC_0011|TLC_0100|TLC_0101|TLC_0110|TLC_1000|TLC_1001|TLC_1010|TLC_1011|TLC_1111||TLC_0001|TLC_0010|TLC_0011|TLC_0100|TLC_0101|TLC_0110|TLC_1000|TLC_1001|TLC_1010|TLC_1011|TLC_1111||TLC_0001|TLC_0010|TLC_0011|TLC_0100|TLC_0101|TLC_0110|TLC_1000|TLC_1001|TLC_1010|TLC_1011|TLC_1111||TLC_0001|TLC_0010|TLC_0011|TLC_0100|TLC_0101|TLC_0110|TLC_1000|TLC_1001|TLC_1010|TLC_1011|TLC_1111||
        ReDim txBuffer(64)


        If Speed = xUSBProtocol.EasyScaleSpeed._1_66Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite1_66Kbs
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._10Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite10Kbps
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._100Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite100Kbps
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._166Kbps Then
            txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWrite166Kbps
        Else
            'we shouldn't get here
            mUsbHidInUse = False
            Return Status.unsupportedFeature
        End If

        txBuffer(1) = 1       'data length from MSB and LSB
        ' Bytes 2 and 3 carry the request-ack and request-line-high flags as 0 or 1. The address
        ' then moves to byte 4 and the data to byte 5.
        If RequestAck = True Then
            txBuffer(2) = 1 '1 bit
        Else
            txBuffer(2) = 0 '1 bit
        End If
        If RequestLineHigh = True Then
            txBuffer(3) = 1 '1 bit
        Else
            txBuffer(3) = 0 '1 bit
        End If
        txBuffer(4) = devAddr '7 bit address
        txBuffer(5) = dataToWrite

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            'USB HID driver has had NAK, so the device is not connected
            Return Status.driverError
        End If

        'see if we got what we wanted
        'Data Recieved, Format: |ResponseID|ack|
        If Globals.rxBuffer(2) = 1 Then
            ReturnAck = True
        Else
            ReturnAck = False
        End If

        If Speed = xUSBProtocol.EasyScaleSpeed._166Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse166Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._100Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse100Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._10Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse10Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        ElseIf Speed = xUSBProtocol.EasyScaleSpeed._1_66Kbps Then
            If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteResponse1_66Kbps) Then
                'This means that the driver never got an ACK AND it never got a NAK
                'from the I2C Slave it wrote to.  This is appropriate for errors and
                'also if the Slave simply does not ACK!
                mUsbHidInUse = False
                Return Status.driverError
            End If
        End If


        If (Globals.rxBuffer(1) = xUSBProtocol.Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

    End Function
#End Region

    '*****************************************************************************
    '* Commands specific to the USB to EasyScale Adapter
    '*****************************************************************************
    Public Function easyScale_ChangeModePin(ByVal Enabled As Boolean) As Status
        ' Success here depends only on the response code; the status byte in rxBuffer(1) is not
        ' examined.
        Dim txBuffer() As Byte


        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        'EasyScale Write:
        'Format |command|datalenMSB|datalenLSB|rqAck|rqLineHigh|chipAddr|data|
        ReDim txBuffer(64)
        txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleChangeModePin

        If Enabled = True Then
            txBuffer(1) = 1       'for Every, This is the Sel (Selection Bit)
        Else
            txBuffer(1) = 0
        End If

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            'USB HID driver has had NAK, so the device is not connected
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleChangeModePinResponse) Then
            'This means that the driver never got an ACK AND it never got a NAK
            'from the I2C Slave it wrote to.  This is appropriate for errors and
            'also if the Slave simply does not ACK!
            mUsbHidInUse = False
            Return Status.driverError

        Else
            mUsbHidInUse = False
            Return Status.success
        End If
    End Function

    ''' <summary>
    ''' Sends the bare command code with no payload. As with the mode-pin command, only the response
    ''' code decides success.
    ''' </summary>
    Public Function easyScale_Write6116xPreLogic() As Status
        Dim txBuffer() As Byte


        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        'EasyScale Write:
        'Format |command|datalenMSB|datalenLSB|rqAck|rqLineHigh|chipAddr|data|
        ReDim txBuffer(64)
        txBuffer(0) = xUSBProtocol.UsbCommand_EasyScale.easyScaleWriteTPS6116xPrelogic

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            'USB HID driver has had NAK, so the device is not connected
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand_EasyScale.easyScaleWriteTPS6116xPrelogicResponse) Then
            'This means that the driver never got an ACK AND it never got a NAK
            'from the I2C Slave it wrote to.  This is appropriate for errors and
            'also if the Slave simply does not ACK!
            mUsbHidInUse = False
            Return Status.driverError

        Else
            mUsbHidInUse = False
            Return Status.success
        End If
    End Function

#Region "Intensity and Dimming Controls"
    ' This function is a faded to red smaple that beeps x pulses with set times inbetween and length of pulses
    Public Function dimming_SendPulses(ByVal NumPulses As Byte, ByVal Num_uSecondsStart As UInt16, ByVal Num_uSecondsPulse As UInt16, _
                              ByVal Num_uSecondsDelay As UInt16, ByVal Num_uSecondsOff As UInt16) As Status
        ' We set the max's arbitrarily - the max delay setting will cause settings of 1 uS to exact at 4 uS
        'Most of the dimming GUIs will not set a delay > 50000 uS or so...
        If NumPulses <= 0 Then
            ' A Byte can only fail this test at 0, so 1..255 pulses are accepted.
            Return Status.unsupportedFeature
        End If

        ' A UInt16 or Byte is never below zero, so only the upper limits reject anything.
        ' Num_uSecondsDelay can hold at most 65535, so it is limited by its type and then clamped
        ' to 60000 in the conversion.
        If Num_uSecondsStart < 0 Or Num_uSecondsStart > 1000 Then
            Return Status.unsupportedFeature
        End If

        If Num_uSecondsPulse < 0 Or Num_uSecondsPulse > 1000 Then
            Return Status.unsupportedFeature
        End If

        If Num_uSecondsDelay < 0 Or Num_uSecondsDelay > 1000000 Then
            Return Status.unsupportedFeature
        End If

        If Num_uSecondsOff < 0 Or Num_uSecondsOff > 1000 Then
            Return Status.unsupportedFeature
        End If

        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        ' The conversion happens before the busy flag is taken, so an input error never holds the
        ' flag.
        Num_uSecondsStart = ConvertuSecondsToCountStepsInts(Num_uSecondsStart)
        Num_uSecondsPulse = ConvertuSecondsToCountStepsInts(Num_uSecondsPulse)
        Num_uSecondsDelay = ConvertuSecondsToCountStepsInts(Num_uSecondsDelay)
        Num_uSecondsOff = ConvertuSecondsToCountStepsInts(Num_uSecondsOff)


        ' Each count is sent big-endian. (x << 8) >> 8 on a UInt16 drops the high byte, which
        ' leaves x And &HFF. Worked example: 1000 us becomes count 498 = &H01F2, so MSB = &H01 and
        ' LSB = &HF2.
        Dim num_uSecondsStartMSB As Byte = Num_uSecondsStart >> 8
        Dim num_uSecondsStartLSB As Byte = (Num_uSecondsStart << 8) >> 8
        Dim num_uSecondsPulseMSB As Byte = Num_uSecondsPulse >> 8
        Dim num_uSecondsPulseLSB As Byte = (Num_uSecondsPulse << 8) >> 8
        Dim num_uSecondsDelayMSB As Byte = Num_uSecondsDelay >> 8
        Dim num_uSecondsDelayLSB As Byte = (Num_uSecondsDelay << 8) >> 8
        Dim num_uSecondsOffMSB As Byte = Num_uSecondsOff >> 8
        Dim num_uSecondsOffLSB As Byte = (Num_uSecondsOff << 8) >> 8

        'wait unti lthe usbHID is availible
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While

        mUsbHidInUse = True


        Dim txBuffer(64) As Byte

        txBuffer(0) = UsbCommand_Dimming.dimmingSendPulse
        txBuffer(1) = NumPulses
        txBuffer(2) = num_uSecondsStartMSB
        txBuffer(3) = num_uSecondsStartLSB
        txBuffer(4) = num_uSecondsPulseMSB
        txBuffer(5) = num_uSecondsPulseLSB
        txBuffer(6) = num_uSecondsDelayMSB
        txBuffer(7) = num_uSecondsDelayLSB
        txBuffer(8) = num_uSecondsOffMSB
        txBuffer(9) = num_uSecondsOffLSB

        If Not (Me.sendAndReceive(txBuffer)) Then
            mUsbHidInUse = False
            'USB driver has gone NAK so device is not connected anymore        
            Return Status.driverError
        End If

        'See if we got what we wanted
        If Not (Globals.rxBuffer(0) = xUSBProtocol.UsbCommand_Dimming.dimmingSendPulseResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            'This incdicaed success for the dimming_SendPulses command (we have recieved a success response from the MCU and increnmeneted the dimmed pulses correctly!
            Return Status.success
        End If

        mUsbHidInUse = False
        Return Status.generalFailure
    End Function

    ''' <summary>
    ''' Converts microseconds to the adapter's count value. The input is clamped to 4..60000, and
    ''' then count = Round((us - 2) / 2 - 1). Worked values: 4 gives 0, 1000 gives 498, 60000 gives
    ''' 29998. Math.Round rounds halves to even, so 5 gives 0 and 7 gives 2.
    ''' </summary>
    Private Function ConvertuSecondsToCountStepsInts(ByVal num_uSeconds As UInt16) As UInt16
        If num_uSeconds > 60000 Then
            num_uSeconds = 60000
        End If
        If num_uSeconds < 4 Then
            num_uSeconds = 4
        End If
        ' Because of the clamp to at least 4, the subtraction can never go negative, and the
        ' result always fits in UInt16.
        Return CUShort(Math.Round((num_uSeconds - 2) / 2 - 1))
    End Function

    Public Function dimming_Enable(ByVal Enable As Boolean) As Status
        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'Wait until the UsbHid is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While

        mUsbHidInUse = True

        Dim txBuffer(64) As Byte

        txBuffer(0) = xUSBProtocol.UsbCommand_Dimming.dimmingEnable
        If Enable = False Then
            txBuffer(1) = 0
        Else
            txBuffer(1) = 1
        End If

        If Not (Me.sendAndReceive(txBuffer)) Then
            mUsbHidInUse = False
            'USB Driver has gone NAK so device is not connected anymore
            Return Status.driverError
        End If

        'See if we got what we expect
        If Not (Globals.rxBuffer(0) = UsbCommand_Dimming.dimmingEnableResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        End If

        mUsbHidInUse = False
        Return Status.generalFailure
    End Function
#End Region

#Region "Constant Current Drive"
    'THESE ARE JUST FUNCTION CALL PLACEHOLDERS
    'TO PERFORM 10 BYTE WRITES ON THE I2C BUS
    '10 BYTES ARE SENT EXACTLY! SEE FIRMWARE FOR MORE INFO.
    Public Function TLC5924_WriteFrameEnableAndDotCorrection(ByRef EnableData() As Byte, ByRef DotCorrectionData() As Byte) As Status
        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        Dim txBuffer(64) As Byte

        'Format|CMD|DC BER| |DC A|DC G|DC R|EN A MSB|EN A LSB|DC A|DC G|DC R|EN G MSB|EN G LSB
        txBuffer(0) = xUSBProtocol.UsbCommand_TLC5924.TLC5924_WriteFrameEnableAndDotCorrection

        For i As Integer = 1 To 14 Step 1
            txBuffer(i) = DotCorrectionData(i - 1)
        Next

        txBuffer(15) = EnableData(0)
        txBuffer(16) = EnableData(1)

        If Not (Me.sendAndReceive(txBuffer)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If Not (Globals.rxBuffer(0) = UsbCommand_TLC5924.TLC5924_WriteFrameEnableAndDotCorrectionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        End If

        mUsbHidInUse = False
        Return Status.generalFailure


    End Function
    ''' <summary>
    ''' Only the 14 dot-correction bytes are sent, in report bytes 1..14.
    ''' </summary>
    Public Function TLC5924_WriteFrameDotCorrection(ByRef DotCorrectionData() As Byte) As Status
        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        Dim txBuffer(64) As Byte

        'Format|CMD|DC BER| |DC A|DC G|DC R|EN A MSB|EN A LSB|DC A|DC G|DC R|EN G MSB|EN G LSB
        txBuffer(0) = xUSBProtocol.UsbCommand_TLC5924.TLC5924_WriteFrameDotCorrection

        For i As Integer = 1 To 14 Step 1
            txBuffer(i) = DotCorrectionData(i - 1)
        Next

        If Not (Me.sendAndReceive(txBuffer)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If Not (Globals.rxBuffer(0) = UsbCommand_TLC5924.TLC5924_WriteFrameDotCorrectionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        End If

        mUsbHidInUse = False
        Return Status.generalFailure
    End Function

    ''' <summary>
    ''' Only the 2 enable bytes are sent, in report bytes 1 and 2.
    ''' </summary>
    Public Function TLC5924_WriteFrameEnable(ByRef EnableData() As Byte) As Status
        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'wait until the usbHID is availible
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        Dim txBuffer(64) As Byte

        'Formats|CMD|EN A MSB|EN A LSB|DC A|DC G|DC R|EN G MSB|EN G LSB
        txBuffer(0) = xUSBProtocol.UsbCommand_TLC5924.TLC5924_WriteFrameEnable
        txBuffer(1) = EnableData(0)
        txBuffer(2) = EnableData(1)

        If Not (Me.sendAndReceive(txBuffer)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If Not (Globals.rxBuffer(0) = UsbCommand_TLC5924.TLC5924_WriteFrameEnableResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        End If

        mUsbHidInUse = False
        Return Status.generalFailure
    End Function

    ''' <summary>
    ''' Frame A fills bytes 1..16 (14 dot-correction bytes, then 2 enable bytes), and frame B fills
    ''' bytes 17..32 in the same order. Each DotCorrection array needs 14 bytes and each EnableData
    ''' array needs 2.
    ''' </summary>
    Public Function TLC5924_WriteDualFrameEnableAndDotCorrection(ByRef EnableDataA() As Byte, ByRef DotCorrectionA() As Byte, ByRef EnableDataB() As Byte, ByRef DotCorrectionB() As Byte) As Status
        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'Wait until the usbHID is availible
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        Dim txBuffer(64) As Byte

        'CMD|DC_A_BER| |DC_A_R|DC_A_G|DC_A_B|EN_A_MSB|EN_A_LSB|DC_B_BER| |DC_B_R|DC_B_G|DC_B_B|EN_B_MSB|EN_B_LSB|
        txBuffer(0) = xUSBProtocol.UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrection

        For i As Integer = 1 To 14 Step 1
            txBuffer(i) = DotCorrectionA(i - 1)
        Next

        txBuffer(15) = EnableDataA(0)
        txBuffer(16) = EnableDataA(1)

        For i As Integer = 1 To 14 Step 1
            ' i runs 1..14, so frame B's dot-correction bytes land at indexes 17..30, leaving 31
            ' and 32 for its enable bytes.
            txBuffer(16 + i) = DotCorrectionB(i - 1)
        Next

        txBuffer(31) = EnableDataB(0)
        txBuffer(32) = EnableDataB(1)


        If Not (Me.sendAndReceive(txBuffer)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If Not (Globals.rxBuffer(0) = UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrectionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        End If

        mUsbHidInUse = False
        Return Status.generalFailure

    End Function

    ''' <summary>
    ''' Each bank is sent as a single 0 or 1 byte, A at byte 1 and B at byte 2.
    ''' </summary>
    Public Function TLC5294_SetLED_Banks(ByVal bankAEnabled As Boolean, ByVal bankBEnabled As Boolean) As Status
        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'Wait until the usbHID is availible
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While
        mUsbHidInUse = True

        Dim txBuffer(64) As Byte

        'CMD|BankA|BankB|
        txBuffer(0) = xUSBProtocol.UsbCommand_TLC5924.TLC5924_SetLEDBanks

        If bankAEnabled = False Then
            txBuffer(1) = 0
        Else
            txBuffer(1) = 1
        End If

        If bankBEnabled = False Then
            txBuffer(2) = 0
        Else
            txBuffer(2) = 1
        End If

        If Not (Me.sendAndReceive(txBuffer)) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If Not (Globals.rxBuffer(0) = UsbCommand_TLC5924.TLC5924_SetLEDBanksResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        End If

        mUsbHidInUse = False
        Return Status.generalFailure
    End Function

#End Region

    '-------------------------------------------------------------------------------
    ' Set the Pull-Up Resistor Value for two BRIDGE Pull-UP Resistors
    '
    ' Bridge has two 8K pull-ups and one 2.7K pull-up
    ' System level
    '    Line 10-8.2K
    '    Line 9-8.2K
    '    Line 8-2.7K
    ' Line  8/8.2K is open-control
    ' Lines 10 & 9 implement resistors
    ' 0 = Open-Control
    ' 1 = 22.0K
    ' 2 =1.0K
    ' 3 = 0.665K
    '-------------------------------------------------------------------------------
    'Code from microcontrollor for setting the pullups
    '	//Useful for triggering other devices to tell the system to wake up from actuation
    '// Line 10.3 is the 8.2K Pull-Up (with High Drive Capability as well)
    '// Format: LineFunction_PullUpResistorValue, <ChannelNum>, <PullUpValue>
    '// ChannelNum is 1-indexed to DAQ standards - not T.Software array standards
    
    Public Function setPullUps(ByVal Line10Value As ResistorValue, ByVal Line9Value As ResistorValue, ByVal Line8Value As ResistorValue) As xUSBProtocol.Status
		Dim txBuffer() As Byte

		If Not _IsBridgeAttached Then
			Return Status.deviceNotFound
		End If

		'Wait until the usbHID is available
		While (mUsbHidInUse)
			Thread.Sleep(0)
		End While

		mUsbHidInUse = True

		'Format |26|line1resistor|line2resistor|line3resistor
		ReDim txBuffer(64)
		txBuffer(0) = UsbCommand.setPullUps
		txBuffer(1) = CType(Line10Value, Byte)
		txBuffer(2) = CType(Line9Value, Byte)
		txBuffer(3) = CType(Line8Value, Byte)


		If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.setPullUpsResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

    End Function
#End Region

#Region "Info Functions"
    '-------------------------------------------------------------------------------
    ' Convert a status code to human-readable string.
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Sub codeToString(ByVal code As Status, ByRef str As String)
        ' Codes error_2..error_34 have no case here and come out as "Unknown Code".
        Select Case (code)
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

            Case Status.receiveTimeout
                str = "Receive Timeout"

            Case Else
                str = "Unknown Code"
        End Select
    End Sub
    '-------------------------------------------------------------------------------
    ' Returns the type of this transport (USB HID)
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------

    Public Function type() As TransportType
        Return TransportType.usbHid
    End Function
    '-------------------------------------------------------------------------------
    ' Returns the string for the type of this transport (USB HID)
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------

    Public Function typeString() As String
        Return "USB HID"
    End Function
    '-------------------------------------------------------------------------------
    ' Check if target is attached
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Function targetAttached() As Boolean
        ' Queries the device directly and, unlike register, does not update _IsBridgeAttached.
        Return mUsbHid.deviceIsAttached()
    End Function

    '-------------------------------------------------------------------------------
    ' Tell the IO67 device to run the startup test (factory test code, must have)
    ' Also runs during normal boot after factory flash used in production
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Function runTestProgram() As Status
        Dim txBuffer() As Byte


        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        'Test Run Program Command (without passing in ID)
        ' Command (unitId) -- 2 byte response
        ReDim txBuffer(64)
        txBuffer(0) = UsbCommand.runTestProgram

        'Note the next command starts the test which is complete when the in buffer has this character
        'either the FW to GUI must be updated to work Async for a token return instead of regular buffer number
        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.runTestProgramResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

    End Function
#End Region

#Region "Firmware Information Functions"
    '-------------------------------------------------------------------------------
    ' Read version information from IO67 device
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Function version(ByRef ver As String) As Status
        Dim txBuffer() As Byte

        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        ' Command (unitId) -- 2 byte response
        ReDim txBuffer(64)
        txBuffer(0) = UsbCommand.version

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.versionResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        Else
            ' The three version bytes are shown in decimal, joined with dots. Worked example:
            ' bytes 1, 2, 10 give "1.2.10". rxBuffer(1) is used as the major number, not as a
            ' status byte.
            ver = CStr(Globals.rxBuffer(1)) & "." & CStr(Globals.rxBuffer(2)) & "." & CStr(Globals.rxBuffer(3))
            mUsbHidInUse = False
            Return Status.success
        End If
    End Function
    ''' <summary>
    ''' setBusSpeed sends 0 for speed100KHz and 1 for anything else, which matches these values.
    ''' </summary>
    Enum BusSpeed
        speed100KHz = 0
        speed400KHz = 1
        'This is for I2C speed control on the USB bridge.  When the I2C bus is run atr 400kHz the faster
        'speed is more appropriate when backgrounding DACs tat may require large amounts of I2C interaction
        '(I.E. When using the DAC MCU to emulate the MCU being tested.
    End Enum
    Public Function setBusSpeed(ByVal speed As BusSpeed) As Status
        Dim txBuffer() As Byte


        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        'Format |27|speed
        ReDim txBuffer(64)
        txBuffer(0) = UsbCommand.setBusSpeed

        ' speed100KHz sends 0; any other value sends 1.
        If (speed = BusSpeed.speed100KHz) Then
            txBuffer(1) = 0
        Else
            txBuffer(1) = 1
        End If


        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.setBusSpeedResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

    End Function
#End Region

#Region "Firmware Programming Functions"
    'Function to put firmware into RESET mode.  After using this function just unplug and then re-plug 
    'the USB cable
    Public Function ResetHardware() As xUSBProtocol.Status

        Dim txBuffer() As Byte


        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If


        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        ReDim txBuffer(64)
        ' The reply is not inspected; success only means some report came back before the timeout.
        txBuffer(0) = 1


        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        mUsbHidInUse = False
        Return Status.success

    End Function
    ''' <summary>
    ''' Reads the EEPROM back in 32-byte chunks and compares them with ImageData. A read error fails
    ''' at once. A mismatch re-reads the same chunk up to 3 more times, so a chunk gets at most 4
    ''' reads, before the compare error is shown.
    ''' </summary>
    Public Function validateImageOnEEPROM(ByVal ImageData() As Byte) As EEPROM_Status
        Dim readStatus As Status
        Dim address As Integer = 0
        Dim numBytes As Integer
        Dim txData(60) As Byte
        Dim rxData(32) As Byte
        Dim bytesLeft As Integer
        Dim indx As Integer
        Dim retries As Integer

        'put up a progress bar
        bytesLeft = ImageData.Length

        'this should show a progress of overall EEPROM write - not just page write..
        Dim EEPROM_Validate_Progress As Progress_Bar_Window = New Progress_Bar_Window("Validating EEPROM...", ImageData.Length / 32)

        EEPROM_Validate_Progress.setText("EEPROM programming progress")
        EEPROM_Validate_Progress.Show()
        While (bytesLeft > 0)

            'yield to the progress bar task
            Thread.Sleep(10)


            ' Only the last chunk can be short. Worked example: an 8010-byte image gives 250
            ' chunks of 32 bytes and one chunk of 10.
            If (bytesLeft >= 32) Then
                numBytes = 32
            Else
                numBytes = bytesLeft
            End If

            ' load number of bytes of text
            For indx = 0 To numBytes - 1
                ' Only the first numBytes entries of txData are filled or compared; the rest of
                ' the 61-byte array is not used.
                txData(indx) = ImageData(indx + address)
            Next indx

            retries = 0

            Do

                readStatus = readEepromPacket(address, numBytes, rxData)

                If (readStatus <> Status.success) Then
                    'ERROR on validation of EEPROM
                    MessageBox.Show("Error reading EEPROM at address: " & Hex(address) & "h, byteCount: " & numBytes, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                    MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                    EEPROM_Validate_Progress.Close()
                    Return EEPROM_Status.generalFailure
                End If

                For indx = 0 To numBytes - 1
                    If txData(indx) <> rxData(indx) Then
                        ' Continue Do repeats readEepromPacket at the same address without
                        ' advancing; retries counts those re-reads for this chunk only.
                        If retries < 3 Then
                            retries = retries + 1
                            Continue Do
                        Else
                            'ERROR on compare of EEPROM
                            MessageBox.Show("Error comparing EEPROM data at address: " & Hex(address) & "h, offset: " & indx, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                            MessageBoxDefaultButton.Button1)
                            EEPROM_Validate_Progress.Close()
                            Return EEPROM_Status.generalFailure
                        End If
                    End If
                Next indx

                Exit Do
            Loop
            address = address + numBytes
            bytesLeft = bytesLeft - numBytes


            EEPROM_Validate_Progress.incrementValue()
        End While

        EEPROM_Validate_Progress.Close()
        Return EEPROM_Status.success

    End Function
    ''' <summary>
    ''' Writes ImageData from address 0 in 32-byte packets. Because address starts at 0 and grows by
    ''' 32, every packet starts on a 32-byte boundary (&amp;H000, &amp;H020, &amp;H040, ...), and
    ''' only the last packet can be shorter. The first failed packet shows an error and returns
    ''' generalFailure with no retry here; UpdateBridgeImage handles retries.
    ''' </summary>
    Public Function putImageOnEEPROM(ByVal ImageData() As Byte) As EEPROM_Status
        Dim writeStatus As xUSBProtocol.Status
        Dim address As Integer = 0
        Dim numBytes As Integer
        Dim txData(32) As Byte
        Dim bytesLeft As Integer

        If (validateImage(ImageData) <> EEPROM_Status.success) Then
            Return EEPROM_Status.generalFailure
        End If

        ' The bus is set to 100 kHz before any packet is written; the status returned by
        ' setBusSpeed is not acted on here.
        setBusSpeed(BusSpeed.speed100KHz)


        'put up a progress bar
        bytesLeft = ImageData.Length

        'this should show a progress of overall EEPROM write - not just page write..

        Dim EEPROM_Write_Progress As Progress_Bar_Window = New Progress_Bar_Window("Updating EEPROM - DO NOT REMOVE USB CABLE!", ImageData.Length / 32)
        EEPROM_Write_Progress.Show()

        While (bytesLeft > 0)

            'yield to the progress bar task
            Thread.Sleep(10)

            If (bytesLeft >= 32) Then
                numBytes = 32
            Else
                numBytes = bytesLeft
            End If

            Dim tempStr As String = "Write Data: Address: " & Hex(address) & ", byteCount: " & numBytes & Environment.NewLine

            ' load number of bytes of text
            For indx As Integer = 0 To numBytes - 1
                txData(indx) = ImageData(indx + address)
                tempStr &= " "
                If (txData(indx) <= &HF) Then tempStr &= "0"
                tempStr &= Hex(txData(indx))
            Next indx
            tempStr &= "h"

            writeStatus = writeEepromPacket(address, numBytes, txData)

            If (writeStatus <> xUSBProtocol.Status.success) Then
                'ERROR on write EEPROM
                MessageBox.Show("Error writing EEPROM at address: " & Hex(address) & "h, byteCount: " & numBytes, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, _
                                MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                EEPROM_Write_Progress.Close()
                Return EEPROM_Status.generalFailure
            End If
            address = address + numBytes
            bytesLeft = bytesLeft - numBytes


            EEPROM_Write_Progress.incrementValue()
        End While

        EEPROM_Write_Progress.Close()
        Return EEPROM_Status.success
    End Function
    ''' <summary>
    ''' &amp;H2000 is 8192 bytes, the same limit the packet functions apply to address + numBytes.
    ''' </summary>
    Private Function validateImage(ByVal ImageData() As Byte) As EEPROM_Status
        Try
            If (ImageData.Length > &H2000) Then
                MessageBox.Show("file too large", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                Return EEPROM_Status.invalidLength
            End If
            Return EEPROM_Status.success
        Catch ex As Exception
            Return EEPROM_Status.generalFailure 'this shold be invalid write of some type?
        End Try
    End Function
    ''' <summary>
    ''' Rules: address must be 0..8191, numBytes must be 1..32, and address + numBytes must not
    ''' exceed 8192. Worked example: at address 8176, at most 16 bytes are allowed.
    ''' </summary>
    Private Function writeEepromPacket(ByVal address As Integer, ByVal numBytes As Integer, ByVal data() As Byte) As Status
        Dim txBuffer() As Byte


        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'check bounds of address and numbytes
        'PEC cud be brought in to account - easy to fix if the HID FW is mod'ed
        'to rm this extra byte
        'Implementing PEC by our own SW (not by the HID FW will be complicated to remove here)
        'Device has a 32-byte page size 6 bit address?
        'PEC need not work here since we send up to 32 bytes at a time directly now in the FW
        'The USB will still copy 3 extra bytes but this shud be ok
        'PEC can live in SW instead of HID FW if at Customer Site the HID is updated frequently

        If (address < 0 Or address >= 8192) Then
            Return Status.invalidAddress
        End If

        If ((numBytes < 1) Or (numBytes > 32)) Then
            Return Status.invalidLength
        End If

        If numBytes > 8192 - address Then
            Return Status.invalidLength
        End If

        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        'Format |24|addr_hi|addr_low|count|data
        ReDim txBuffer(64)
        txBuffer(0) = UsbCommand.eepromBlockWrite
        ' The address is sent high byte first. Worked example: &H1F40 goes out as &H1F then &H40.
        txBuffer(1) = CType(((address >> 8) And &HFF), Byte)
        txBuffer(2) = CType(address And &HFF, Byte)
        txBuffer(3) = CType(numBytes, Byte)
        For i As Integer = 0 To numBytes - 1
            txBuffer(i + 4) = data(i)
        Next

        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.eepromBlockWriteResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If


        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If

    End Function

    '-------------------------------------------------------------------------------
    ' Supports reading of the EEPROM of the xUSB micro
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Private Function readEepromPacket(ByVal address As Integer, ByVal numBytes As Integer, ByRef data() As Byte) As Status
        ' Same bounds as writeEepromPacket. data needs at least numBytes elements; it is filled
        ' from rxBuffer(2) onward before the status byte is checked, so it is overwritten even
        ' when the call returns generalFailure.
        Dim txBuffer() As Byte
        Dim indx As Integer


        If Not _IsBridgeAttached Then
            Return Status.deviceNotFound
        End If

        'Check the incoming data
        If (address < 0 Or address >= 8192) Then
            Return Status.invalidAddress
        End If

        If ((numBytes < 1) Or (numBytes > 32)) Then
            Return Status.invalidLength
        End If

        If numBytes > 8192 - address Then
            Return Status.invalidLength
        End If

        'Wait until the usbHID is available
        While (mUsbHidInUse)
            Thread.Sleep(0)
        End While


        mUsbHidInUse = True

        'Format|25|RegAddr_Hi|RegAddr_Lo|count
        ReDim txBuffer(64)
        txBuffer(0) = UsbCommand.eepromBlockRead
        txBuffer(1) = CType(((address >> 8) And &HFF), Byte)
        txBuffer(2) = CType(address And &HFF, Byte)
        txBuffer(3) = CType(numBytes, Byte)
        If (Me.sendAndReceive(txBuffer) = False) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        'see if we got what we wanted
        If (Globals.rxBuffer(0) <> UsbCommand.eepromBlockReadResponse) Then
            mUsbHidInUse = False
            Return Status.driverError
        End If

        For indx = 0 To numBytes - 1
            data(indx) = Globals.rxBuffer(indx + 2)
        Next indx


        If (Globals.rxBuffer(1) = Status.success) Then
            mUsbHidInUse = False
            Return Status.success
        Else
            mUsbHidInUse = False
            Return Status.generalFailure
        End If
    End Function
#End Region

#Region "Private Utility Functions"
    '-------------------------------------------------------------------------------
    ' Perform a USB-HID sendAndReceive operation.
    '
    ' Arguments:
    '   See header file.
    '
    ' Return value:
    '   see header file.
    '-------------------------------------------------------------------------------
    Public Function sendAndReceive(ByVal inBuf() As Byte) As Boolean
        ' mRetries counts passes through the wait loop below and restarts at zero on every
        ' exchange.
        mRetries = 0

        'sendAndReceive.  Sends the given array of bytes via the controlMessage() call.
        'The response is placed in the receive array.  No data is transferred on the
        'bulkIn and bulkOut lines.


        Dim waitHandle As New AutoResetEvent(False)
        Dim handler As New TimerHandler()
        Dim stateTimer As System.Threading.Timer
        ' Create an instance of the TimerCallback delegate for HandleTimer, 
        '   which is the method the timer will call upon activation, and create a new Timer object using this delegate. 
        Dim callback As New TimerCallback(AddressOf handler.HandleTimer)

        'Clear the receive buffer
        For i As Integer = 0 To 63
            ' Zeroing the buffer first means a reply that never fills it reads as zeros, not as
            ' bytes left over from the previous exchange.
            Globals.rxBuffer(i) = 0
        Next i
        ' Both flags start False so that only this exchange's reply or timeout can end the wait
        ' below.
        Globals.dataRxDone = False
        Globals.dataRxTimeout = False

        'Start the sequence
        '    The timer triggers the sub HandleTimer once, after 5000 milliseconds, if no response has arrived.
        '    Since it runs on its own thread we can afford the longer time CPU wise.
        stateTimer = New System.Threading.Timer(callback, waitHandle, 5000, 0)

        ' The timer started just above fires once, after 5000 ms (period 0), and is the only
        ' timeout. 65 bytes are passed, so inBuf needs at least 65 elements; every caller
        ' allocates indexes 0 to 64.
        mUsbHid.ExchangeInputAndOutputReports(inBuf, 65, Globals.rxBuffer, 0)

        ' The loop ends only when dataRxDone or dataRxTimeout becomes True. Until then the thread
        ' spins with Sleep(0), so a caller on the UI thread is blocked for up to about 5 seconds.
        While (Globals.dataRxDone = False And Globals.dataRxTimeout = False)
            mRetries += 1
            Thread.Sleep(0)

        End While

        ' The timer is disposed once the wait is over, whichever flag ended it.
        stateTimer.Dispose()

        ' True only means some reply arrived. Callers still compare rxBuffer(0) with the expected
        ' response code before trusting any other byte.
        If (Globals.dataRxDone = True) Then
            Globals.dataRxDone = False
            Return True
        Else
            'The handler method will have fired and set dataRxOneto false
            Globals.dataRxTimeout = False
            Return False
        End If

    End Function

    ' Fn will return true if the firwmare versions are OK
    ' and false if the version is invalid.
    ' Version is invalid if first two ints are different
    ' False is reported if these are different - so Major and Minor version numbers
    ' If the file selected is newer in version there is a chance to allow this anyway
    ' This should currently be done when the file is selected
    Private Function isFWVersionOk(ByVal CurrentVersion As String, ByVal VersionRequiredByGUI As String) As Boolean

        ' If currentVersion < versionRequiredByGUI then outdated version is loaded.
        ' If a newer version is later used then it should work but we will prompt the user to revert back to
        ' The allowed version.
        Try
            ' A version with fewer than three dot-separated parts makes Split(...)(2) throw, and
            ' the Catch turns that into False.
            If ((VersionRequiredByGUI.Split(".")(0) = CurrentVersion.Split(".")(0)) And _
                (VersionRequiredByGUI.Split(".")(1) = CurrentVersion.Split(".")(1)) And _
                (Val(VersionRequiredByGUI.Split(".")(2)) <= Val(CurrentVersion.Split(".")(2)))) Then
                Return True
            Else
                Return False 'File incorrect version for this GUI
            End If
        Catch
            Return False 'version test failed - inform code is broke/outdated
        End Try
    End Function


    'This function checks the version of the current update file against the ones on teh uC EEPROM
    'Then prompts the user if they want to update the USB Bridge file.
    Private Function UpdateBridgeImage(ByVal ImageData() As Byte) As Boolean
        Dim MyStatus As xUSBProtocol.EEPROM_Status

        While (True)
            MyStatus = Me.putImageOnEEPROM(ImageData)

            ' After a failed write with Yes answered, MyStatus is still not success, so validation
            ' is skipped and the loop starts the write again.
            If (MyStatus <> xUSBProtocol.EEPROM_Status.success) Then
                'there was an error, so tell the user that the image is on the EEPROM
                Dim response As MsgBoxResult = MsgBox("There was an Error writing to the EEPROM on your USB Bridge" & Chr(13) & Chr(10) _
                                             & "Would you like to try again?", _
                                             MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "ERROR - Do Not Unplug USB Bridge!")
                If (response = MsgBoxResult.No) Then
                    'The user does not want to update the USBBrdige - Lets get the hell outta here!
                    _DoesUserWantToUpdateUSBBridge = False
                    Return False 'user has decided to not update USB Bridge - get outta here
                End If
            End If

            'The EEPROM write was successful - so now try to validate it
            If (MyStatus = xUSBProtocol.EEPROM_Status.success) Then
                Dim MyStatus2 As xUSBProtocol.EEPROM_Status
                MyStatus2 = Me.validateImageOnEEPROM(ImageData)

                If (MyStatus2 <> xUSBProtocol.EEPROM_Status.success) Then
                    'No, not success, tell the user that the file did not validate the second time!
                    Dim response As MsgBoxResult = MsgBox("There was an Error validating to the EEPROM on your USB Bridge" & Chr(13) & Chr(10) _
                                             & "Would you like to try again?", _
                                             MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "ERROR - Do Not Unplug USB Bridge!")

                    If (response = MsgBoxResult.No) Then
                        'Yes, must be the case, the user no longer wants to update teh file and nowe basically their USB Bridge is busted.  Lets hope the scripts kick in and help them out in the future if they are auto checking FW versions.  Any OTHER programs that rely on the customer selecting the RIGHT file before they run and that dont check versions have been fubared!
                        _DoesUserWantToUpdateUSBBridge = False
                        Return False
                    End If
                End If

                If (MyStatus2 = xUSBProtocol.EEPROM_Status.success) Then
                    'YES we are Successful and all has validated!!!  All FW is now at the exact same version 
                    Exit While
                End If
            End If
        End While
        Return True
    End Function

    Private _FirmwareCheckWindow As frmFirmwareCheck

    'So, What functions should we call when we open up a program to see if the USB Layer
    'is properly configured, talking, etc?  Here is my thought:

    'We need to first check if the deviceIsAttached and then do a version check, 
    'if either of these fail - then we return a static response saying that the device is not attached.
    'Then we pop up a window to say that the device does not have the necessary dependant files and that they should figure it out!
    'and finaly because the USB peice is a GUI team function - we need to be able to update the FilePaths for the
    'image files that are to compiled into eeprom images.  For the most part, the default path should be the path
    'that the GUI Team is using, it the GUI team can override this if they want to point to some other form of file.
    'THis will support the automatic export and flash of the correct firmware for the clients GUI's.
    Private Sub FirmWareCheck(ByVal Image() As Byte, ByVal VersionRequiredByGUI As String)

        If Me.targetAttached() Then 'this means there is a phsical connection to the usbHid
            _IsBridgeAttached = True

            ' If the version read fails, _IsBridgeAttached is set False even though the device is
            ' physically present. Every command then returns deviceNotFound until register or
            ' ReInitialize succeeds.
            If Me.version(_ProtocolVersion) = xUSBProtocol.Status.success Then
                _IsVersionOk = isFWVersionOk(_ProtocolVersion, VersionRequiredByGUI)

                If Not (_IsVersionOk) Then
                    ' If the dialog is already open, it is only brought to the front. No second
                    ' prompt is shown and nothing is flashed.
                    If (_FirmwareCheckWindow.Visible = True) Then
                        _FirmwareCheckWindow.Focus()
                    Else
                        'Update the message label for the Request the FW Revision to be loaded back on to the device.
                        _FirmwareCheckWindow.lblMessage.Text = "The attached USB Interface Adapter is currently using a firmware version " & _ProtocolVersion & " " & Chr(13) & Chr(10) & _
                                    "that is not compatible with this software (which needs ver " & VersionRequiredByGUI & ").  Would you like to " & Chr(13) & Chr(10) & _
                                    "allow this software to install the correct version of firmware now?"

                        'Their firmware is differnt than it is suppose to be
                        Dim result As System.Windows.Forms.DialogResult = _FirmwareCheckWindow.ShowDialog() 'Showing this Dialog should freeze up
                        ' Any result other than OK leaves the adapter and
                        ' _DoesUserWantToUpdateUSBBridge unchanged.
                        If (result = Windows.Forms.DialogResult.OK) Then
                            'Set this static object as the shared object so that we can leanr from firmware data
                            'load, set the name of the bin file and also get Debug and End trace info!

                            'Ok, they would like to reprogram the USB bridge - we need to warn them of the possible errors and logic 
                            'not completing really gracefully - basically BE CAREFUL!
                            Dim response As MsgBoxResult = MsgBox("Warning: You are about to attempt reprogram the USB Interface Adapter! " & Chr(13) & Chr(10) & _
                                                     "Please make sure that you do not have any other software running that also" & Chr(13) & Chr(10) & _
                                                     "uses the USB Interface Adpater.  Attempting to reprogram the adapter while" & Chr(13) & Chr(10) & _
                                                     "it is being used by another program could cause the operation to fail!" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
                                                     "If the operation fails the USB Interface Adapter firmware will be corrupted!" & Chr(13) & Chr(10) & _
                                                     "To avoid this, take a moment to shut down any other applicaitons that are " & Chr(13) & Chr(10) & _
                                                     "using the USB Interface Adapter." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
                                                     "If for any reason the operation fails, DO NOT uplug the USB Interface Adapter!" & Chr(13) & Chr(10) & _
                                                     "Reattaching the adapter will CAUSE THE CORRUPTED FIRWARE TO BE LOADED!" & Chr(13) & Chr(10) & _
                                                     "The best way to recover a failed operation is to RESTART THIS SOFTWARE" & Chr(13) & Chr(10) & _
                                                     "and then attempt to program again.", _
                                                     MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Proceed with Firmware Update?")
                            If (response = MsgBoxResult.Yes) Then
                                ' The reset instructions appear only after both the write and the
                                ' read-back compare have passed. On failure, UpdateBridgeImage has
                                ' already shown its own message.
                                If (UpdateBridgeImage(Image) = True) Then 'ALL GOOD, only reboot command if successful - we already tell the user that there is a problem if we quit.
                                    MsgBox("In order for firmware changes to become active you must reset the USB Interface Adapter now!" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
                                                                     "To cause the new firmware to be active:" & Chr(13) & Chr(10) & _
                                                                     "-First unplug the USB Interface Adapter from the PC." & Chr(13) & Chr(10) & _
                                                                     "-Finally plug it back in to the PC.", _
                                                                     MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Reset USB Interface Adapter Now!")
                                Else
                                    'This means that we oculdn't update or validate the bridge fw - so we need to retry or abort
                                    Exit Sub
                                End If

                            Else
                                'Stop here, dont update and say that we didn't update the
                                _DoesUserWantToUpdateUSBBridge = False
                                Exit Sub
                            End If
                        End If
                    End If
                End If

            Else
                _IsBridgeAttached = False
            End If
        Else
            _IsBridgeAttached = False
        End If

    End Sub


#End Region

#Region "TLC5924 Mult-Thread Object"
    ''' <summary>
    ''' Carries two frames' data so the dual-frame write can run on another thread through the same
    ''' xUSBProtocol object and its busy flag. Fill all four arrays (14 dot-correction bytes and 2
    ''' enable bytes per frame) before starting TLC5924_Dual_Frame_Write.
    ''' </summary>
    Public Class TLC5924_DualFrame_Thread
        'declare a handle to the xUSB object - This should be shared so that we can use the same USBProtocol object that the whole task uses!
        Public ENA_Data_A() As Byte
        Public ENA_Data_B() As Byte
        Public DC_Data_A() As Byte
        Public DC_Data_B() As Byte
        Public xUSBhandle As xUSBProtocol


        'Constructor

        Public Sub New(ByRef HandleToXusb As xUSBProtocol)
            xUSBhandle = HandleToXusb
        End Sub

        ''' <summary>
        ''' Builds the same packet as TLC5924_WriteDualFrameEnableAndDotCorrection but returns no
        ''' status. With no adapter attached it returns at once; otherwise the busy flag is cleared
        ''' once, on whichever path returns, whatever the outcome.
        ''' </summary>
        Public Sub TLC5924_Dual_Frame_Write()

            If Not xUSBhandle._IsBridgeAttached Then
                Exit Sub
            End If

            'wait until the usbHID is availible
            While (xUSBhandle.mUsbHidInUse)
                Thread.Sleep(0)
            End While
            xUSBhandle.mUsbHidInUse = True

            Dim txBuffer(64) As Byte

            'CMD|DC_A_BER| |DC_A_R|DC_A_G|DC_A_B|EN_A_MSB|EN_A_LSB|DC_B_BER| |DC_B_R|DC_B_G|DC_B_B|EN_B_MSB|EN_B_LSB|
            txBuffer(0) = xUSBProtocol.UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrection

            For i As Integer = 1 To 14 Step 1
                txBuffer(i) = DC_Data_A(i - 1)
            Next

            txBuffer(15) = ENA_Data_A(0)
            txBuffer(16) = ENA_Data_A(1)

            For i As Integer = 1 To 14 Step 1
                txBuffer(16 + i) = DC_Data_B(i - 1)
            Next

            txBuffer(31) = ENA_Data_B(0)
            txBuffer(32) = ENA_Data_B(1)


            If Not (xUSBhandle.sendAndReceive(txBuffer)) Then
                xUSBhandle.mUsbHidInUse = False
                Exit Sub
            End If

            If Not (Globals.rxBuffer(0) = UsbCommand_TLC5924.TLC5924_WriteDualFrameEnableAndDotCorrectionResponse) Then
                xUSBhandle.mUsbHidInUse = False
                Exit Sub
            End If

            If (Globals.rxBuffer(1) = Status.success) Then
                xUSBhandle.mUsbHidInUse = False
                Exit Sub
            End If

            xUSBhandle.mUsbHidInUse = False
        End Sub

    End Class

#End Region

#Region "Enums"
    'Returned status codes from MCU
    Public Enum ControlLine
        CONTROL_1 = 0
        CONTROL_2 = 1
        CONTROL_3 = 2
        CONTROL_4 = 3
        CONTROL_5 = 4
    End Enum
    Public Enum LogicLevel
        low = 0
        high = 1
    End Enum
    ''' <summary>
    ''' setPullUps sends these numbers as the payload bytes.
    ''' </summary>
    Public Enum ResistorValue
        openDrain = 0
        ohm22k = 1
        ohm1k = 2
        ohm668 = 3
    End Enum

    ''' <summary>
    ''' Adapter status bytes are cast straight into this enum, so each number must keep its position
    ''' for that mapping to hold.
    ''' </summary>
    Public Enum Status
        success = 0
        generalFailure = 1
        error_2 = 2
        error_3 = 3
        error_4 = 4
        error_5 = 5
        error_6 = 6
        error_7 = 7
        error_8 = 8
        error_9 = 9
        error_10 = 10
        error_11 = 11
        error_12 = 12
        error_13 = 13
        error_14 = 14
        error_15 = 15
        error_16 = 16
        error_17 = 17
        error_18 = 18
        error_19 = 19
        error_20 = 20
        error_21 = 21
        error_22 = 22
        error_23 = 23
        error_24 = 24
        error_25 = 25
        error_26 = 26
        error_27 = 27
        error_28 = 28
        error_29 = 29
        error_30 = 30
        error_31 = 31
        error_32 = 32
        error_33 = 33
        error_34 = 34
        invalidAddress = 35
        invalidLength = 36
        invalidResponse = 37
        driverError = 38
        deviceNotFound = 39
        unsupportedFeature = 40
        receiveTimeout = 41
    End Enum

    'Supported Transport Type
    Public Enum TransportType
        stub = 0
        usbHid = 1
        Ev2300 = 2
    End Enum
    'Supporter UsbCommand Types
    Private Enum UsbCommand
        version = &H0
        'These are the original commands put into a picRecipe
        i2cWrite = &H14                     'issues 1,4,2,11    number = 20
        i2cRead = &H15                       'issues 1,4,2,11    number =21
        eepromBlockWrite = &H18
        eepromBlockRead = &H19
        setPullUps = &H1A
        setBusSpeed = &H1B
        runTestProgram = &H7F
        versionResponse = &H80
        i2cWriteResponse = &H94                'issues 1,4,2,11    number = 148
        i2cReadResponse = &H95                 'issues 1,4,2,11    number = 149
        eepromBlockWriteResponse = &H98
        eepromBlockReadResponse = &H99
        setPullUpsResponse = &H9A
        setBusSpeedResponse = &H9B
        runTestProgramResponse = &HFF
    End Enum
    ''' <summary>
    ''' Responses follow the same rule of command plus &amp;H80.
    ''' </summary>
    Public Enum UsbCommand_TLC5924
        TLC5924_WriteFrameEnableAndDotCorrection = &H1      'Issue 11-Element 1  'ENA Register to Chip
        TLC5924_WriteFrameEnable = &H2                      'Issue 11-Element 2  'DC Register to Chip
        TLC5924_WriteFrameDotCorrection = &H3              'Issue 11-Element 3  'Either
        TLC5924_SetLEDBanks = &H7
        TLC5924_WriteDualFrameEnableAndDotCorrection = &H8  'Issue 11-Element 8
        TLC5924_WriteFrameEnableAndDotCorrectionResponse = &H81
        TLC5924_WriteFrameEnableResponse = &H82
        TLC5924_WriteFrameDotCorrectionResponse = &H83
        TLC5924_SetLEDBanksResponse = &H87
        TLC5924_WriteDualFrameEnableAndDotCorrectionResponse = &H88
    End Enum

    ''' <summary>
    ''' Write codes &amp;H1..&amp;H4 map one-to-one to EasyScaleSpeed; the matching responses are
    ''' &amp;H81..&amp;H84.
    ''' </summary>
    Private Enum UsbCommand_EasyScale
        easyScaleWrite166Kbps = &H1
        easyScaleWrite100Kbps = &H2
        easyScaleWrite10Kbps = &H3
        easyScaleWrite1_66Kbs = &H4
        easyScaleChangeModePin = &H5
        easyScaleWriteTPS6116xPrelogic = &H6
        easyScaleWriteResponse166Kbps = &H81
        easyScaleWriteResponse100Kbps = &H82
        easyScaleWriteResponse10Kbps = &H83
        easyScaleWriteResponse1_66Kbps = &H84
        easyScaleChangeModePinResponse = &H85
        easyScaleWriteTPS6116xPrelogicResponse = &H86
    End Enum

    'Supporter UsbCommand Types
    Public Enum UsbCommand_Dimming
        dimmingSendPulse = &H1
        dimmingEnable = &H2
        dimmingSendPulseResponse = &H81
        dimmingEnableResponse = &H82
    End Enum

    'Enum for EEPROM Responses
    Public Enum EEPROM_Status
        success = &H0
        generalFailure = &H1
        fileNotFound = &H2
        fileFormatError = &H3
        invalidRecordLength = &H4
        invalidRecordAddress = &H5
        invalidRecordType = &H6
        invalidDataLength = &H7
        invalidChecksum = &H8
        invalidLength = &H9
    End Enum
    ''' <summary>
    ''' These values are never sent to the adapter; the EasyScale functions map each one to a
    ''' command code.
    ''' </summary>
    Public Enum EasyScaleSpeed
        _166Kbps = &H0
        _100Kbps = &H1
        _10Kbps = &H2
        _1_66Kbps = &H3
    End Enum
#End Region 'This region contains the Enums needed for readability of returned codes outside of the xUSBProtocol environment. 

End Class
