Public Class TimerHandler

    Sub New()

    End Sub

    Public Sub HandleTimer(ByVal stateInfo As Object)
        Dim autoEvent As System.Threading.AutoResetEvent
        ' stateInfo must be an AutoResetEvent.
        autoEvent = CType(stateInfo, System.Threading.AutoResetEvent)
        ' Set before signalling so the woken waiter sees the timeout.
        dataRxTimeout = True
        autoEvent.Set()  'Tell whoever issued this call Back that your done
    End Sub

End Class
