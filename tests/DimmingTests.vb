''' <summary>
''' Checks how dimming pulse widths in microseconds turn into the counts that are sent, and which
''' values are refused before anything goes out.
''' </summary>
Public Class DimmingTests
    Inherits OnStandIn

    <Fact>
    Public Sub PulsesGoOutAsCounts()
        Assert.Equal(xUSB.Status.success, Usb.dimming_SendPulses(3, 1000, 10, 7, 4))
        ' 1000 us is count 498 (&H01F2), 10 us 3, 7 us 2 (halves round to even), 4 us 0.
        Assert.Equal(New Byte() {1, 3, &H1, &HF2, 0, 3, 0, 2, 0, 0}, SentBytes(0, 9))
        Assert.Equal(xUSB.Status.success, Usb.dimming_Enable(True))
        Assert.Equal(New Byte() {2, 1}, SentBytes(0, 1))
    End Sub

    <Fact>
    Public Sub OutOfRangeValuesAreRefused()
        ' A pulse count of 0 or a time of 1001 us is refused as unsupportedFeature.
        Assert.Equal(xUSB.Status.unsupportedFeature, Usb.dimming_SendPulses(0, 10, 10, 10, 10))
        Assert.Equal(xUSB.Status.unsupportedFeature, Usb.dimming_SendPulses(1, 1001, 10, 10, 10))
        Assert.Equal(xUSB.Status.unsupportedFeature, Usb.dimming_SendPulses(1, 10, 1001, 10, 10))
        Assert.Equal(xUSB.Status.unsupportedFeature, Usb.dimming_SendPulses(1, 10, 10, 10, 1001))
        ' Because each refusal happens before sending, no report ever reached the adapter.
        Assert.Null(Adapter.LastReport)
    End Sub
End Class
