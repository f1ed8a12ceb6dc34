''' <summary>
''' Checks class1's control-code helpers, which append four digits to "1234" and reject a changed or
''' too-short code, and its shom helpers, which pad "12" and "5" to sixteen digits and cut the part
''' back out.
''' </summary>
Public Class AccountTests
    Private ReadOnly c As New class1

    <Fact>
    Sub ControlCodeIsAddedAndChecked()
        Assert.Equal("12340026", c.AddControlCode("1234"))
        Assert.True(c.CheckControlCode("12340026"))
        Assert.False(c.CheckControlCode("12340027"))
        Assert.False(c.CheckControlCode("123"))
    End Sub

    <Fact>
    Sub ShomNumbersArePaddedAndCutPerLevel()
        Assert.Equal("1200050000000000", c.GetLargeShom("12", "5"))
        Assert.Equal("5", c.GetSmallShombyShom("12", "1200050000000000"))
    End Sub
End Class
