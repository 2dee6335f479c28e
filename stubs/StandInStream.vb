''' <summary>
''' STAND-IN: the open stream of StandInAdapter. Each output report written is answered at once by
''' the stand-in; its answers wait here, in order, until they are read.
''' </summary>
Public Class StandInStream
    Inherits HidStream

    Private ReadOnly mAdapter As StandInAdapter
    Private ReadOnly mAnswers As New Queue(Of Byte())
    Private mReadTimeout As Integer = 3000
    Private mWriteTimeout As Integer = 3000

    Public Sub New(ByVal adapter As StandInAdapter)
        MyBase.New(adapter)
        mAdapter = adapter
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim report(StandInAdapter.ReportLength - 1) As Byte
        Array.Copy(buffer, offset, report, 0, Math.Min(count, report.Length))
        Dim answerReport() As Byte = mAdapter.Answer(report)
        If answerReport IsNot Nothing Then
            SyncLock mAnswers
                mAnswers.Enqueue(answerReport)
                System.Threading.Monitor.PulseAll(mAnswers)
            End SyncLock
        End If
    End Sub

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        SyncLock mAnswers
            While mAnswers.Count = 0
                If Not System.Threading.Monitor.Wait(mAnswers, mReadTimeout) Then
                    Throw New TimeoutException()
                End If
            End While
            Dim answerReport() As Byte = mAnswers.Dequeue()
            Dim length As Integer = Math.Min(count, answerReport.Length)
            Array.Copy(answerReport, 0, buffer, offset, length)
            Return length
        End SyncLock
    End Function

    ''' <summary>
    ''' Feature reports throw NotSupportedException in this stub, whereas HidSharp's HidStream sends
    ''' or fetches them from the device.
    ''' </summary>
    Public Overrides Sub GetFeature(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub SetFeature(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Property ReadTimeout As Integer
        Get
            Return mReadTimeout
        End Get
        Set(ByVal value As Integer)
            mReadTimeout = value
        End Set
    End Property

    Public Overrides Property WriteTimeout As Integer
        Get
            Return mWriteTimeout
        End Get
        Set(ByVal value As Integer)
            mWriteTimeout = value
        End Set
    End Property
End Class
