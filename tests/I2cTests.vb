''' <summary>
''' Runs I2C block and single-register transfers on a slave at &amp;H50 that the constructor adds
''' for each test. It also checks that bad addresses and lengths are refused before sending, and
''' that a slave that does not answer gives error_2.
''' </summary>
Public Class I2cTests
    Inherits OnStandIn

    Public Sub New()
        Adapter.AddSlave(&H50)
    End Sub

    <Fact>
    Public Sub BlockWriteThenRead()
        ' 61 bytes is the longest transfer accepted; 62 is refused.
        Dim written() As Byte = Enumerable.Range(1, 61).Select(Function(i) CByte(i)).ToArray()
        Assert.Equal(xUSB.Status.success, Usb.i2cWrite(&H50, &H10, 61, written))
        ' The 7-bit address goes out shifted left: &H50 becomes &HA0. StandInAdapter shifts it
        ' back with >> 1.
        Assert.Equal(&HA0, Sent(1))
        Dim read(60) As Byte
        Assert.Equal(xUSB.Status.success, Usb.i2cRead(&H50, &H10, 61, read))
        Assert.Equal(written, read)
        Assert.Equal(&HA0, Sent(1))
        ' A read sends the write address, &HA0, then the read address, &HA1, in byte 3.
        Assert.Equal(&HA1, Sent(3))
    End Sub

    <Fact>
    Public Sub SingleRegisterWriteThenRead()
        Assert.Equal(xUSB.Status.success, Usb.i2cWriteByteToRegister(&H50, &H7, &H5A))
        Dim read As Byte
        Assert.Equal(xUSB.Status.success, Usb.i2cReadByteFromRegister(&H50, &H7, read))
        Assert.Equal(&H5A, read)
    End Sub

    <Fact>
    Public Sub AddressAndLengthAreChecked()
        Dim data(61) As Byte
        ' 0 and 128 are refused; 128 does not fit in 7 bits.
        For Each address As Byte In {0, 128}
            Assert.Equal(xUSB.Status.invalidAddress, Usb.i2cWrite(address, 0, 1, data))
            Assert.Equal(xUSB.Status.invalidAddress, Usb.i2cRead(address, 0, 1, data))
            Assert.Equal(xUSB.Status.invalidAddress, Usb.i2cWriteByteToRegister(address, 0, 0))
            Assert.Equal(xUSB.Status.invalidAddress, Usb.i2cReadByteFromRegister(address, 0, data(0)))
        Next
        For Each length In {0, 62}
            Assert.Equal(xUSB.Status.invalidLength, Usb.i2cWrite(&H50, 0, length, data))
            Assert.Equal(xUSB.Status.invalidLength, Usb.i2cRead(&H50, 0, length, data))
        Next
        ' Every refusal came before a report was sent.
        Assert.Null(Adapter.LastReport)
    End Sub

    <Fact>
    Public Sub SlaveThatDoesNotAnswerGivesItsError()
        Dim read As Byte
        ' No slave sits at &H51, so StandInAdapter answers Nak (2), which each call reports as
        ' error_2.
        Assert.Equal(xUSB.Status.error_2, Usb.i2cWrite(&H51, 0, 1, New Byte() {1}))
        Assert.Equal(xUSB.Status.error_2, Usb.i2cRead(&H51, 0, 1, New Byte(0) {}))
        Assert.Equal(xUSB.Status.error_2, Usb.i2cWriteByteToRegister(&H51, 0, 1))
        Assert.Equal(xUSB.Status.error_2, Usb.i2cReadByteFromRegister(&H51, 0, read))
    End Sub
End Class
