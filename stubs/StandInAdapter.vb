''' <summary>
''' STAND-IN for the USB Interface Adapter, a USB HID device that no machine here has; it is not the
''' device. It shows up in a HidSharp device list with the adapter's ids and answers each output
''' report as the adapter's firmware would, worked out from the bytes it was sent: a version, the
''' register maps of the I2C slaves added to it, an 8 KB EEPROM, and a plain success for the
''' commands that only drive pins. A command code it does not know gets no answer.
''' </summary>
Public Class StandInAdapter
    Inherits HidDevice

    Public Const ReportLength As Integer = 66
    ''' <summary>The status an I2C slave that does not answer comes back with.</summary>
    Public Const Nak As Byte = 2
    Private Const Failure As Byte = 1

    Public ReadOnly Eeprom(&H1FFF) As Byte
    Private ReadOnly mSlaves As New Dictionary(Of Integer, Byte())
    ''' <summary>The last output report that reached the adapter, report id first.</summary>
    Public LastReport() As Byte
    Private ReadOnly mVersion() As Byte

    Public Sub New(ByVal major As Byte, ByVal minor As Byte, ByVal build As Byte)
        mVersion = New Byte() {major, minor, build}
    End Sub

    ''' <summary>Puts an I2C slave with 256 registers at the 7-bit address.</summary>
    Public Sub AddSlave(ByVal address As Integer)
        mSlaves(address) = New Byte(255) {}
    End Sub

    ''' <summary>
    ''' The input report the adapter sends back for one output report, or Nothing when it does not
    ''' know the command.
    ''' </summary>
    Friend Function Answer(ByVal report() As Byte) As Byte()
        LastReport = report
        Dim code As Byte = report(1)
        Dim answerReport(ReportLength - 1) As Byte
        answerReport(1) = code Or &H80
        Select Case code
            Case &H0
                Array.Copy(mVersion, 0, answerReport, 2, 3)
            Case &H1 To &H4
                ' EasyScale writes: the chip acknowledged.
                answerReport(3) = 1
            Case &H5 To &H8, &H1A, &H1B, &H7F
            Case &H14, &H15
                answerReport(2) = I2cTransfer(report, answerReport)
            Case &H18, &H19
                answerReport(2) = EepromTransfer(report, answerReport)
            Case Else
                Return Nothing
        End Select
        Return answerReport
    End Function

    ' Write |14|addr*2|register|count|data|, read |15|addr*2|register|addr*2+1|count|.
    Private Function I2cTransfer(ByVal report() As Byte, ByVal answerReport() As Byte) As Byte
        Dim registers() As Byte = Nothing
        If Not mSlaves.TryGetValue(report(2) >> 1, registers) Then
            Return Nak
        End If
        Dim register As Integer = report(3)
        If report(1) = &H14 Then
            For i As Integer = 0 To report(4) - 1
                registers((register + i) And &HFF) = report(5 + i)
            Next
        Else
            For i As Integer = 0 To report(5) - 1
                answerReport(3 + i) = registers((register + i) And &HFF)
            Next
        End If
        Return 0
    End Function

    ' Write |18|addrHi|addrLo|count|data|, read |19|addrHi|addrLo|count|.
    Private Function EepromTransfer(ByVal report() As Byte, ByVal answerReport() As Byte) As Byte
        Dim address As Integer = (CInt(report(2)) << 8) Or report(3)
        Dim count As Integer = report(4)
        If address + count > Eeprom.Length Then
            Return Failure
        End If
        If report(1) = &H18 Then
            Array.Copy(report, 5, Eeprom, address, count)
        Else
            Array.Copy(Eeprom, address, answerReport, 3, count)
        End If
        Return 0
    End Function

    Public Overrides ReadOnly Property DevicePath As String
        Get
            Return "stand-in"
        End Get
    End Property

    Public Overrides ReadOnly Property VendorID As Integer
        Get
            Return &H451
        End Get
    End Property

    Public Overrides ReadOnly Property ProductID As Integer
        Get
            Return &H5F00
        End Get
    End Property

    Public Overrides ReadOnly Property ReleaseNumberBcd As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides Function GetFileSystemName() As String
        Return DevicePath
    End Function

    Public Overrides Function GetMaxInputReportLength() As Integer
        Return ReportLength
    End Function

    Public Overrides Function GetMaxOutputReportLength() As Integer
        Return ReportLength
    End Function

    Public Overrides Function GetMaxFeatureReportLength() As Integer
        Return 0
    End Function

    Protected Overrides Function OpenDeviceDirectly(ByVal openConfig As OpenConfiguration) As DeviceStream
        Return New StandInStream(Me)
    End Function
End Class
