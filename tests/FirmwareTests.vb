''' <summary>
''' Checks ReInitialize's version test and firmware update dialogs. Attach builds version 1.2.build.
''' WhileAnswering records each dialog and presses Cancel unless an answer is given for that title.
''' The update runs only after OK on the firmware dialog and Yes on the warning, and then writes the
''' image into the EEPROM.
''' </summary>
Public Class FirmwareTests
    Private Const Dialog As String = "USB Interface Adapter Firmware"
    Private Const Warning As String = "Proceed with Firmware Update?"
    ''' <summary>
    ''' Bytes 1 to 100 are all nonzero, so a written image differs from the zeroed EEPROM.
    ''' </summary>
    Private ReadOnly Image() As Byte = Enumerable.Range(1, 100).Select(Function(i) CByte(i)).ToArray()

    <Fact>
    Public Sub VersionReadsMajorMinorBuild()
        Attach(build:=10)
        Dim usb As New xUSB()
        Dim ver As String = ""
        Assert.Equal(xUSB.Status.success, usb.version(ver))
        Assert.Equal("1.2.10", ver)
    End Sub

    <Fact>
    Public Sub FittingVersionShowsNoDialog()
        Attach(build:=10)
        Dim usb As New xUSB()
        Dim seen = WhileAnswering(Sub() usb.ReInitialize(Image, "1.2.10"))
        Assert.Empty(seen)
        Assert.True(usb.IsBridgeAttached)
        Assert.True(usb.IsVersionOk)
        Assert.Equal("1.2.10", usb.ProtocolVersion)
    End Sub

    ' Same major and minor, and a build at least the one required, compared as numbers.
    <Theory>
    <InlineData("1.2.9", True)>
    <InlineData("1.2.11", False)>
    <InlineData("1.3.10", False)>
    <InlineData("2.2.10", False)>
    <InlineData("1.2", False)>
    Public Sub VersionFitsTheRequiredOne(ByVal required As String, ByVal fits As Boolean)
        Attach(build:=10)
        Dim usb As New xUSB()
        ' A fitting version shows no dialog; one that does not fit shows exactly the firmware
        ' dialog. "1.2" has no build part, so it never fits.
        Dim seen = WhileAnswering(Sub() usb.ReInitialize(Image, required))
        Assert.Equal(fits, usb.IsVersionOk)
        Assert.Equal(If(fits, 0, 1), seen.Count)
    End Sub

    <Fact>
    Public Sub DeclinedUpdateLeavesTheEepromUntouched()
        Dim adapter = Attach(build:=9)
        Dim usb As New xUSB()
        Dim seen = WhileAnswering(Sub() usb.ReInitialize(Image, "1.2.10"))
        ' The dialog names both the adapter's version, 1.2.9, and the required one, 1.2.10.
        Assert.StartsWith(Dialog, seen.Single())
        Assert.Contains("version 1.2.9", seen(0))
        Assert.Contains("ver 1.2.10", seen(0))
        ' After Cancel on the dialog, the flag still reads True.
        Assert.True(usb.DoesUserWantToUpdateUSBBridge)

        ' OK on the dialog and then No on the warning: two dialogs, the flag turns False, and
        ' nothing is written.
        seen = WhileAnswering(Sub() usb.ReInitialize(Image, "1.2.10"), (Dialog, DialogResult.OK), (Warning, DialogResult.No))
        Assert.Equal(2, seen.Count)
        Assert.False(usb.DoesUserWantToUpdateUSBBridge)
        Assert.All(adapter.Eeprom, Sub(b) Assert.Equal(0, b))
    End Sub

    <Fact>
    Public Sub OlderFirmwareIsReplacedAfterOkAndYes()
        Dim adapter = Attach(build:=9)
        Dim usb As New xUSB()
        Dim seen = WhileAnswering(Sub() usb.ReInitialize(Image, "1.2.10"), (Dialog, DialogResult.OK), (Warning, DialogResult.Yes))
        ' The version is the one read before the update, since the adapter is not reset.
        Assert.Equal("1.2.9", usb.ProtocolVersion)
        Assert.False(usb.IsVersionOk)
        Assert.Equal(Image, adapter.Eeprom.Take(Image.Length))
        Assert.Equal(3, seen.Count)
        ' The third dialog asks for the adapter to be reset.
        Assert.StartsWith("Reset USB Interface Adapter Now!", seen(2))
        Assert.True(usb.DoesUserWantToUpdateUSBBridge)
    End Sub
End Class
