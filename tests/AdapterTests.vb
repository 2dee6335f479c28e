''' <summary>
''' Checks the adapter's pin and control commands against the report that StandInAdapter last
''' recorded. OnStandIn gives each test a newly attached adapter and a registered xUSB. Sent and
''' SentBytes skip the report id, so index 0 is the command code. The last test shows that an
''' exchange nobody answers ends through the library's own timer and leaves the transport able to
''' run the next exchange.
''' </summary>
Public Class AdapterTests
    Inherits OnStandIn

    <Fact>
    Public Sub PullUps()
        Assert.Equal(xUSB.Status.success, Usb.setPullUps(xUSB.ResistorValue.ohm22k, xUSB.ResistorValue.ohm1k, xUSB.ResistorValue.ohm668))
        ' The three resistor choices arrive as bytes 1 to 3, in argument order, after the command
        ' code &H1A.
        Assert.Equal(New Byte() {&H1A, 1, 2, 3}, SentBytes(0, 3))
    End Sub

    <Fact>
    Public Sub BusSpeed()
        Assert.Equal(xUSB.Status.success, Usb.setBusSpeed(xUSB.BusSpeed.speed400KHz))
        Assert.Equal(New Byte() {&H1B, 1}, SentBytes(0, 1))
        Assert.Equal(xUSB.Status.success, Usb.setBusSpeed(xUSB.BusSpeed.speed100KHz))
        ' Only byte 1 changes between speeds: 400 kHz goes out as 1 and 100 kHz as 0.
        Assert.Equal(0, Sent(1))
    End Sub

    <Fact>
    Public Sub SelfTest()
        Assert.Equal(xUSB.Status.success, Usb.runTestProgram())
        Assert.Equal(&H7F, Sent(0))
    End Sub

    <Fact>
    Public Sub Reset()
        Assert.Equal(xUSB.Status.success, Usb.ResetHardware())
        ' Reset goes out as command code 1, which StandInAdapter answers with a success.
        Assert.Equal(1, Sent(0))
    End Sub

    <Fact>
    Public Sub StatusTextAndTransport()
        Dim text As String = ""
        Usb.codeToString(xUSB.Status.invalidLength, text)
        Assert.Equal("Invalid Data Length", text)
        Usb.codeToString(xUSB.Status.error_2, text)
        Assert.Equal("Unknown Code", text)
        Usb.codeToString(xUSB.Status.receiveTimeout, text)
        ' receiveTimeout has a text of its own, while error_2 falls through to the "Unknown Code"
        ' fallback.
        Assert.NotEqual("Unknown Code", text)
        Assert.Equal(xUSB.TransportType.usbHid, Usb.type())
        Assert.Equal("USB HID", Usb.typeString())
    End Sub

    <Fact>
    Public Sub UnansweredExchangeTimesOutAndTheNextWorks()
        Dim command(64) As Byte
        ' StandInAdapter does not know code &H33, so no answer is queued and dataRxDone is never
        ' set.
        command(0) = &H33
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Dim exchange = Task.Run(Function() Usb.sendAndReceive(command))
        Assert.True(exchange.Wait(8000))
        Assert.False(exchange.Result)
        ' The lower bound of 4900 ms shows that the exchange ends through sendAndReceive's timer,
        ' about five seconds in, and not through a failed read.
        Assert.InRange(watch.ElapsedMilliseconds, 4900, 8000)
        Dim ver As String = ""
        ' The read still waiting from the timed-out exchange takes this answer, so version must
        ' still succeed.
        Assert.Equal(xUSB.Status.success, Usb.version(ver))
        Assert.Equal("1.2.10", ver)
    End Sub
End Class
