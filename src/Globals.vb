''' <summary>
''' State shared by sendAndReceive, the HID transport and TimerHandler for the single exchange in
''' flight: the adapter's answer (64 data bytes) and the two flags that end the wait for it.
''' </summary>
Public Module Globals
    Public rxBuffer(63) As Byte
    Public dataRxDone As Boolean
    Public dataRxTimeout As Boolean
End Module
