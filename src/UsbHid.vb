''' <summary>
''' HID transport to the USB Interface Adapter, over HidSharp. One output report goes out for each
''' command and one input report is read back without holding the caller: sendAndReceive waits on
''' Globals.dataRxDone, and its own timer (TimerHandler) is the only timeout.
''' </summary>
Public Class UsbHid
    Public Const VendorId As Integer = &H451
    Public Const ProductId As Integer = &H5F00

    ''' <summary>
    ''' Where the adapter is looked for: the machine's own HID devices.
    ''' </summary>
    Public Shared Devices As DeviceList = DeviceList.Local

    Private mStream As HidStream
    Private mInBuffer() As Byte
    Private mReadPending As Boolean

    Public Sub New()

    End Sub

    Public Function deviceIsAttached() As Boolean
        Return Devices.GetHidDevices(VendorId, ProductId, Nothing, Nothing).Any()
    End Function

    ''' <summary>
    ''' Writes the report id and the first length bytes of outBuffer as one output report, and
    ''' starts reading the answer into inBuffer (its report id dropped). Globals.dataRxDone is set
    ''' once inBuffer holds the answer; with no adapter, or a write that fails, it is never set.
    ''' </summary>
    Public Sub ExchangeInputAndOutputReports(ByVal outBuffer() As Byte, ByVal length As Integer, ByVal inBuffer() As Byte, ByVal reportId As Integer)
        Dim report(length) As Byte

        Try
            If mStream Is Nothing Then
                Dim device As HidDevice = Devices.GetHidDevices(VendorId, ProductId, Nothing, Nothing).FirstOrDefault()
                If device Is Nothing Then
                    Return
                End If
                mStream = device.Open()
                mStream.ReadTimeout = System.Threading.Timeout.Infinite
            End If

            report(0) = CByte(reportId)
            Array.Copy(outBuffer, 0, report, 1, length)
            mInBuffer = inBuffer
            mStream.Write(report)

            ' A read left waiting by an exchange that timed out takes this answer instead.
            If Not mReadPending Then
                mReadPending = True
                Dim answer(length) As Byte
                mStream.BeginRead(answer, 0, answer.Length, AddressOf ReadDone, answer)
            End If
        Catch ex As Exception
            mStream = Nothing
            mReadPending = False
        End Try
    End Sub

    Private Sub ReadDone(ByVal result As IAsyncResult)
        Dim answer() As Byte = CType(result.AsyncState, Byte())

        Try
            Dim count As Integer = mStream.EndRead(result)
            mReadPending = False
            Array.Copy(answer, 1, mInBuffer, 0, Math.Min(count - 1, mInBuffer.Length))
            Globals.dataRxDone = True
        Catch ex As Exception
            mReadPending = False
        End Try
    End Sub
End Class
