''' <summary>
''' Checks the byte layout of each TLC5924 frame command and the LED bank command, then drives dual
''' frames from worker threads, alone and interleaved with I2C exchanges on the caller's thread. The
''' interleaved test shows that answers do not cross between threads sharing one xUSB.
''' </summary>
Public Class Tlc5924Tests
    Inherits OnStandIn

    ''' <summary>
    ''' Dot-correction blocks of 14 bytes and enable blocks of 2, with values unlike each other, so
    ''' each block's position shows in the sent report.
    ''' </summary>
    Private ReadOnly DotA() As Byte = Enumerable.Range(1, 14).Select(Function(i) CByte(i)).ToArray()
    Private ReadOnly DotB() As Byte = Enumerable.Range(101, 14).Select(Function(i) CByte(i)).ToArray()
    Private ReadOnly EnableA() As Byte = {&HA1, &HA2}
    Private ReadOnly EnableB() As Byte = {&HB1, &HB2}

    <Fact>
    Public Sub FramesGoOutInTheirLayout()
        Assert.Equal(xUSB.Status.success, Usb.TLC5924_WriteFrameEnableAndDotCorrection(EnableA, DotA))
        ' Code 1 sends dot correction before enable, although the arguments give enable first.
        Assert.Equal(New Byte() {1}.Concat(DotA).Concat(EnableA), SentBytes(0, 16))
        Assert.Equal(xUSB.Status.success, Usb.TLC5924_WriteFrameDotCorrection(DotB))
        Assert.Equal(New Byte() {3}.Concat(DotB), SentBytes(0, 14))
        Assert.Equal(xUSB.Status.success, Usb.TLC5924_WriteFrameEnable(EnableB))
        Assert.Equal(New Byte() {2}.Concat(EnableB), SentBytes(0, 2))
        Assert.Equal(xUSB.Status.success, Usb.TLC5924_WriteDualFrameEnableAndDotCorrection(EnableA, DotA, EnableB, DotB))
        ' Code 8 sends block A, then block B, each as dot correction plus enable: 1 + 16 + 16 = 33
        ' bytes, indexes 0 to 32.
        Assert.Equal(New Byte() {8}.Concat(DotA).Concat(EnableA).Concat(DotB).Concat(EnableB), SentBytes(0, 32))
        Assert.Equal(xUSB.Status.success, Usb.TLC5294_SetLED_Banks(True, False))
        ' Code 7 sends the two bank flags as 1 or 0.
        Assert.Equal(New Byte() {7, 1, 0}, SentBytes(0, 2))
    End Sub

    <Fact>
    Public Sub DualFrameFromAWorkerThread()
        ' The writer holds the four blocks in properties, so TLC5924_Dual_Frame_Write takes no
        ' arguments and can start a thread.
        Dim writer As New xUSB.TLC5924_DualFrame_Thread(Usb) With {
            .DC_Data_A = DotA, .ENA_Data_A = EnableA, .DC_Data_B = DotB, .ENA_Data_B = EnableB}
        Dim worker As New Thread(AddressOf writer.TLC5924_Dual_Frame_Write)
        worker.Start()
        Assert.True(worker.Join(10000))
        Assert.Equal(New Byte() {8}.Concat(DotA).Concat(EnableA).Concat(DotB).Concat(EnableB), SentBytes(0, 32))
        Assert.Equal(xUSB.Status.success, Usb.TLC5294_SetLED_Banks(True, True))
    End Sub

    <Fact>
    Public Sub DualFrameWritersAndTheCallerTakeTurns()
        Adapter.AddSlave(&H50)
        Dim writer As New xUSB.TLC5924_DualFrame_Thread(Usb) With {
            .DC_Data_A = DotA, .ENA_Data_A = EnableA, .DC_Data_B = DotB, .ENA_Data_B = EnableB}
        Dim clock = Diagnostics.Stopwatch.StartNew()
        ' For about three seconds, six writers at a time run against the caller's I2C writes and
        ' reads.
        While clock.ElapsedMilliseconds < 3000
            Dim workers = Enumerable.Range(1, 6).Select(Function(i) New Thread(AddressOf writer.TLC5924_Dual_Frame_Write)).ToList()
            workers.ForEach(Sub(worker) worker.Start())
            For value As Byte = 1 To 5
                Dim read As Byte
                Assert.Equal(xUSB.Status.success, Usb.i2cWriteByteToRegister(&H50, 1, value))
                Assert.Equal(xUSB.Status.success, Usb.i2cReadByteFromRegister(&H50, 1, read))
                ' Each read must return the value just written. If an answer from another thread's
                ' exchange landed in the caller's buffer, this would fail.
                Assert.Equal(value, read)
            Next
            ' Each writer must finish within 10 s, so an exchange left waiting forever fails the
            ' test.
            workers.ForEach(Sub(worker) Assert.True(worker.Join(10000)))
        End While
    End Sub
End Class
