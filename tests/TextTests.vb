Imports System.Globalization
Imports System.Text
Imports System.Threading

Public Class TextTests
    Private ReadOnly c As New class1

    ''' <summary>Reads Iran System bytes as the program does: Windows-1256 text under the fa-IR culture.</summary>
    Private Function Sina(ByVal ifconvertlines As Boolean, ByVal ParamArray bytes() As Byte) As String
        ' The culture is set on the test thread before each call, and code page 1256 is
        ' single-byte, so sinatowin gets one character for each byte given.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fa-IR")
        Return c.sinatowin(Encoding.GetEncoding(1256).GetString(bytes), ifconvertlines)
    End Function

    <Fact>
    Sub SinatowinTurnsVisualDosTextIntoPersianKeepingNumbers()
        Assert.Equal("بار 10", Sina(False, &H81, &H80, &H20, &HA4, &H91, &H93))
        ' The same three bytes come out as box-drawing characters when ifconvertlines is True and
        ' as three spaces when it is False.
        Assert.Equal("┐─┌", Sina(True, &HDA, &HC4, &HBF))
        Assert.Equal("   ", Sina(False, &HDA, &HC4, &HBF))
    End Sub

    <Fact>
    Sub SinatowinKeepsANumberAtTheLineEndInOrder()
        ' A number at the end of the visual line is expected at the start of the result, with its
        ' digits still in their original order.
        Assert.Equal("345 بام", Sina(False, &HF4, &H91, &H93, &H20, &H83, &H84, &H85))
    End Sub

    <Fact>
    Sub N2aSpellsNumbersInPersian()
        Assert.Equal("بيست و يك", c.n2a(21))
        ' A negative number is spelled as its absolute value, and a whole number of millions keeps
        ' a trailing space.
        Assert.Equal("يك هزار و سيصد و هشتاد و پنج", c.n2a(-1385))
        Assert.Equal("دو ميليون ", c.n2a(2000000))
    End Sub

    <Fact>
    Sub SstrQuotesAndUnifiesPersianLetters()
        ' sstr trims, doubles the single quote, wraps the text in quotes and swaps the variant
        ' letters for the forms expected; correctst turns the entity for code point 1740 into the
        ' same letter.
        Assert.Equal("'ab''c يك'", class1.sstr(" ab'c یک "))
        Assert.Equal("ي", class1.correctst("&#1740;"))
        ' zstr gives "0" for blank text.
        Assert.Equal("0", class1.zstr("  "))
    End Sub

    <Fact>
    Sub SubstrCutsPadsAndStopsAtTheEnd()
        ' Positions count from 0; a length past the end stops at the end, a start past the end
        ' gives "", and True pads on the left up to the length.
        Assert.Equal("cd", c.substr("abcde", 2, 2))
        Assert.Equal("345", c.substr("12345", 2))
        Assert.Equal("de", c.substr("abcde", 3, 9))
        Assert.Equal("", c.substr("ab", 5))
        Assert.Equal("  ab", c.substr("ab", 0, 4, True))
    End Sub

    <Fact>
    Sub SmallRulesOfTheTextHelpers()
        Assert.Equal("00042", c.strz(42, 5))
        Assert.Equal("cba", c.fsis("abc"))
        Assert.Equal("x1y", c.chrt("a1b", "ab", "xy"))
        Assert.Equal("a - b", c.strt("a b", " ", " - "))
        Assert.Equal("123", c.myval("1a2-3"))
        Assert.Equal("(5)", c.GetNumSt(-5))
        Assert.Equal("1.25", c.floatstr("1.2500"))
        ' strinstr ignores case unless its third argument is True.
        Assert.True(c.strinstr("AB", "xaby"))
        Assert.False(c.strinstr("AB", "xaby", True))
        Assert.True(c.between("b", "a", "c"))
        Assert.Equal("بدهكار", c.GetBedBesSt(5, 3))
        ' GetBedBesSt returns an empty string when both amounts are equal.
        Assert.Equal("", c.GetBedBesSt(3, 3))
        Assert.Equal("فاكتور خريد", c.GetFactorkindText(class1.FactorKinds.Kharid))
        Assert.Equal("وصول شده", c.GetCheckState(class1.CheckStates.VosolShode))
        ' A check state value outside the defined ones gives an empty string.
        Assert.Equal("", c.GetCheckState(CType(9, class1.CheckStates)))
    End Sub
End Class
