''' <summary>
''' Checks class1's Shamsi date helpers against fixed cases: converting Gregorian dates, including a
''' year that ends on the 30th, reading dates written in several forms, adding days across month and
''' year ends, and counting days between dates.
''' </summary>
Public Class DateTests
    Private ReadOnly c As New class1

    <Fact>
    Sub M2SGivesEsfand30thInALeapShamsiYear()
        ' 2021-03-20 is day 30 of month 12 of 1399, while 2022-03-20 ends 1400 on the 29th.
        Assert.Equal("13991230", c.M2S(2021, 3, 20))
        Assert.Equal("14000101", c.M2S(2021, 3, 21))
        Assert.Equal("14001229", c.M2S(2022, 3, 20))
        Assert.Equal("14030101", c.M2S(2024, 3, 20))
        Assert.True(c.SLeapYear(1403))
        Assert.False(c.SLeapYear(1400))
    End Sub

    <Fact>
    Sub DatesAreReadInEveryWrittenFormAndChecked()
        Assert.Equal("1399/05/12", c.setdateforview("990512"))
        Assert.Equal("1399/05/12", c.setdateforview("12/05/1399"))
        ' Month 13 is shown as 00 rather than rejected, and only ValidDate refuses it.
        Assert.Equal("1399/00/31", c.setdateforview("1399/13/31"))
        Assert.Equal("13990502", c.setdateforsave("1399/5/2"))
        Assert.True(c.ValidDate("1399/12/30"))
        Assert.False(c.ValidDate("1399/13/01"))
        Assert.False(c.ValidDate(""))
    End Sub

    <Fact>
    Sub DateAddCrossesShamsiMonthEnds()
        Assert.Equal("13990701", c.DateAdd("13990631", 1))
        Assert.Equal("13990631", c.DateAdd("13990701", -1))
        Assert.Equal("14000101", c.DateAdd("1399/12/29", 1))
        Assert.Equal("", c.DateAdd("", 1))
    End Sub

    <Fact>
    Sub BetwdateCountsDaysAndTimesAreFormatted()
        ' Both end days are counted: 1399/01/01 and 1399/02/01 lie 31 days apart and give 32.
        Assert.Equal(32, c.betwdate("13990101", "13990201"))
        Assert.Equal(30, c.betwdate("13990101", "13990201", 360))
        Assert.Equal(4, c.betwdate("14030630", "14030702"))
        Assert.Equal(10, c.betwdate("14021225", "14030105"))
        Assert.Equal("12:34:56", c.gettime4view("13990101-123456"))
        Assert.Equal("00:00", c.gettime4view("13990101"))
        Assert.Equal("123456", c.gettime4save("12:34:56"))
        Assert.Equal("1399/01/01 - 12:34:56", c.settimeforview("13990101-123456"))
    End Sub
End Class
