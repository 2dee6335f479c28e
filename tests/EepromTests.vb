''' <summary>
''' Writes and checks EEPROM images through the library, run under WhileAnswering because failures
''' are reported in a dialog. A success shows no dialog, and each failure shows exactly one, titled
''' with "Error".
''' </summary>
Public Class EepromTests
    Inherits OnStandIn

    Private Shared Function ImageOf(ByVal length As Integer) As Byte()
        ' Byte i is (i*7+3) mod 256: 0 gives 3, 1 gives 10, and 40 gives 283 And &HFF = 27.
        Return Enumerable.Range(0, length).Select(Function(i) CByte((i * 7 + 3) And &HFF)).ToArray()
    End Function

    <Fact>
    Public Sub ImageIsWrittenAndChecked()
        Dim image = ImageOf(100)
        Assert.Empty(WhileAnswering(Sub() Assert.Equal(xUSB.EEPROM_Status.success, Usb.putImageOnEEPROM(image))))
        Assert.Equal(image, Adapter.Eeprom.Take(100))
        Assert.Empty(WhileAnswering(Sub() Assert.Equal(xUSB.EEPROM_Status.success, Usb.validateImageOnEEPROM(image))))
    End Sub

    <Fact>
    Public Sub DifferentEepromFailsTheCheck()
        Dim image = ImageOf(100)
        ' Byte 40 should hold 27, so 1 makes exactly one mismatch.
        Adapter.Eeprom(40) = 1
        Dim seen = WhileAnswering(Sub() Assert.Equal(xUSB.EEPROM_Status.generalFailure, Usb.validateImageOnEEPROM(image)))
        Assert.StartsWith("Error", seen.Single())
    End Sub

    <Fact>
    Public Sub TooLargeImageIsNotWritten()
        ' &H2001 bytes is one more than the 8 KB EEPROM holds, so the write is refused.
        Dim image = ImageOf(&H2001)
        Dim seen = WhileAnswering(Sub() Assert.Equal(xUSB.EEPROM_Status.generalFailure, Usb.putImageOnEEPROM(image)))
        Assert.StartsWith("Error", seen.Single())
        ' No byte was written, not even the part that would fit.
        Assert.All(Adapter.Eeprom, Sub(b) Assert.Equal(0, b))
    End Sub

    <Fact>
    Public Sub CheckStopsAtTheEepromsEnd()
        Dim image = ImageOf(&H2001)
        ' The first &H2000 bytes match, so the only difference is the byte past the EEPROM's end,
        ' and the check must still fail.
        Array.Copy(image, Adapter.Eeprom, &H2000)
        Dim seen = WhileAnswering(Sub() Assert.Equal(xUSB.EEPROM_Status.generalFailure, Usb.validateImageOnEEPROM(image)))
        Assert.StartsWith("Error", seen.Single())
    End Sub
End Class
