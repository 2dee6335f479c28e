''' <summary>
''' Runs the library as its caller does, on the adapter's stand-in: for a real adapter, leave out
''' the lines that fill xUSBProtocol.UsbHid.Devices.
''' Usage: Example.exe firmwareImageFile requiredVersion (e.g. 1.2.10)
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.WriteLine("Usage: Example.exe firmwareImageFile requiredVersion")
            Return
        End If

        Dim adapter As New StandInAdapter(1, 2, 10)
        adapter.AddSlave(&H50)
        Dim devices As New FilteredDeviceList()
        devices.Add(adapter)
        xUSBProtocol.UsbHid.Devices = devices

        Dim usb As New xUSBProtocol.xUSBProtocol()
        usb.ReInitialize(IO.File.ReadAllBytes(args(0)), args(1))
        Console.WriteLine("IsBridgeAttached: " & usb.IsBridgeAttached)
        Console.WriteLine("ProtocolVersion: " & usb.ProtocolVersion)
        Console.WriteLine("IsVersionOk: " & usb.IsVersionOk)

        Dim text As String = ""
        Dim written() As Byte = {&H11, &H22, &H33}
        usb.codeToString(usb.i2cWrite(&H50, 0, written.Length, written), text)
        Console.WriteLine("i2cWrite to 50h: " & text)
        Dim read(written.Length - 1) As Byte
        usb.codeToString(usb.i2cRead(&H50, 0, read.Length, read), text)
        Console.WriteLine("i2cRead from 50h: " & text & ", " & BitConverter.ToString(read))
    End Sub
End Module
