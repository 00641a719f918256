''' <summary>The field helpers the panel package builders lay their bytes out with.</summary>
Public Class PackageLayoutTests

    <Fact>
    Public Sub FieldsArePaddedOrCutToTheirWidth()
        Assert.Equal("00042", Comms.ZPad("42", 5))
        Assert.Equal("3456", Comms.ZPad("123456", 4))
        Assert.Equal("ab   ", Comms.Padblank(5, "ab "))
        Assert.Equal("abc", Comms.Padblank(3, "abcdef"))
        Assert.Equal("AB" & vbNullChar & vbNullChar, Comms.PadN("AB", 4))
        Assert.Equal("ABC", Comms.PadN("ABCDE", 3))
    End Sub

    <Fact>
    Public Sub BinaryDigitsBecomeDecimalAndABadDigitAddsNothing()
        Assert.Equal("11", Comms.calcbin2den("1011"))
        Assert.Equal("0", Comms.calcbin2den(""))
        Assert.Equal("9", Comms.calcbin2den("1x01"))
    End Sub

    <Fact>
    Public Sub AscBKeepsTheLowByteOfTheCharacter()
        Assert.Equal(CByte(65), Comms.AscB("A"c))
        Assert.Equal(CByte(&H41), Comms.AscB(ChrW(&H141)))
    End Sub

End Class
