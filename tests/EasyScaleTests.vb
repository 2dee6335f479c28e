''' <summary>
''' Checks the EasyScale register write, its V2 form with two extra line flags, the mode pin and the
''' pre-logic command, each against the bytes sent and the acknowledge returned.
''' </summary>
Public Class EasyScaleTests
    Inherits OnStandIn

    <Fact>
    Public Sub ByteWriteAtEachSpeedHandsBackTheAck()
        ' Each speed chooses the command code, 1 to 4. StandInAdapter answers every one of these
        ' codes with the acknowledge set.
        Dim codes As New Dictionary(Of xUSB.EasyScaleSpeed, Byte) From {
            {xUSB.EasyScaleSpeed._166Kbps, 1}, {xUSB.EasyScaleSpeed._100Kbps, 2},
            {xUSB.EasyScaleSpeed._10Kbps, 3}, {xUSB.EasyScaleSpeed._1_66Kbps, 4}}
        For Each speed In codes.Keys
            Dim ack As Boolean = False
            Assert.Equal(xUSB.Status.success, Usb.easyScale_WriteByteToRegister(&H72, &H15, speed, ack))
            Assert.True(ack)
            ' Byte layout: speed code, byte count 1, device address, register.
            Assert.Equal(New Byte() {codes(speed), 1, &H72, &H15}, SentBytes(0, 3))

            ack = False
            ' Taking parity from the enum value swaps the two flags from speed to speed, so both
            ' flag orders are checked.
            Dim lineHigh As Boolean = speed Mod 2 = 0
            Assert.Equal(xUSB.Status.success, Usb.easyScale_WriteByteToRegister_V2(&H72, &H15, speed, Not lineHigh, lineHigh, ack))
            Assert.True(ack)
            ' V2 places its two flags as bytes 2 and 3, first argument first, as 1 or 0, ahead of
            ' the address and register.
            Assert.Equal(New Byte() {codes(speed), 1, If(lineHigh, 0, 1), If(lineHigh, 1, 0), &H72, &H15}, SentBytes(0, 5))
        Next
    End Sub

    <Fact>
    Public Sub UnknownSpeedLeavesTheAdapterFree()
        Dim ack As Boolean
        Dim ver As String = ""
        ' Speed 7 matches no code and is refused as unsupportedFeature.
        Assert.Equal(xUSB.Status.unsupportedFeature, Usb.easyScale_WriteByteToRegister(&H72, 1, CType(7, xUSB.EasyScaleSpeed), ack))
        ' If the refusal had left the adapter held, this version call would hang, and the 10 s
        ' wait would fail.
        Assert.True(Task.Run(Function() Usb.version(ver)).Wait(10000))
        Assert.Equal(xUSB.Status.unsupportedFeature, Usb.easyScale_WriteByteToRegister_V2(&H72, 1, CType(7, xUSB.EasyScaleSpeed), True, True, ack))
        Assert.True(Task.Run(Function() Usb.version(ver)).Wait(10000))
    End Sub

    <Fact>
    Public Sub ModePinAndPreLogic()
        Assert.Equal(xUSB.Status.success, Usb.easyScale_ChangeModePin(True))
        ' The mode pin is code 5, with its level in byte 1 as 1 or 0.
        Assert.Equal(New Byte() {5, 1}, SentBytes(0, 1))
        Assert.Equal(xUSB.Status.success, Usb.easyScale_ChangeModePin(False))
        Assert.Equal(New Byte() {5, 0}, SentBytes(0, 1))
        Assert.Equal(xUSB.Status.success, Usb.easyScale_Write6116xPreLogic())
        ' The pre-logic write is command code 6 and carries nothing else that is checked.
        Assert.Equal(6, Sent(0))
    End Sub
End Class
