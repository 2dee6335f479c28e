<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FindAdapterTests
    <Fact>
    Public Sub NoAdapterGivesDeviceNotFound()
        ' Points UsbHid back at the machine's own HID devices; the test passes only where no real
        ' adapter is plugged in.
        UsbHid.Devices = DeviceList.Local
        Dim usb As New xUSB()
        Assert.Equal(xUSB.Status.deviceNotFound, usb.register())
        Assert.False(usb.IsBridgeAttached)
        Assert.False(usb.targetAttached())
        Assert.Equal(xUSB.Status.deviceNotFound, usb.i2cWrite(&H50, 0, 1, New Byte() {1}))
    End Sub

    <Fact>
    Public Sub AdapterIsFoundByItsIds()
        Attach()
        Dim usb As New xUSB()
        Assert.True(usb.IsBridgeAttached)
        Assert.Equal(xUSB.Status.success, usb.register())
        Assert.True(usb.targetAttached())
        ' unregister reports unsupportedFeature even while the adapter is attached and registered.
        Assert.Equal(xUSB.Status.unsupportedFeature, usb.unregister())
    End Sub
End Class
