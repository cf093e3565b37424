''' <summary>
''' Checks the market calendar that DBOpen fills: the JD and JDate arrays share the market-day
''' index, and the conversions run between dates, julian numbers, yyyymmdd integers and market days.
''' Weekend dates resolve to the Friday before, and DateMath with "D" counts market days. Dates past
''' the calendar map to market days beyond MaxNumDays and back. A statistic asked for before sign-in
''' throws with -5100000 in its message.
''' </summary>
Public Class SignInAndDatesTests

    <Fact>
    Public Sub DBOpenFillsTokenAndCalendar()
        Dim ft As clssIxleRa = SignedIn()
        Assert.NotEqual("", ft.token)
        Assert.Equal(ft.JD.Count, ft.JDate.Count)
        Assert.Equal(32387, ft.JD(1))
        ' The band limits that julian2marketdate searches by.
        Assert.Equal({33830, 35276, 36724, 38181}, {ft.JD(1000), ft.JD(2000), ft.JD(3000), ft.JD(4000)})
        Assert.Equal(#9/1/1988#, ft.JDate(1))
        Assert.Equal("09-01-1988", ft.strDate(1))
        Assert.Equal(19880901, ft.intDate(1))
        Assert.Equal(#12/31/1999#, ft.JDate(ft.Date2MarketDay("12/31/1999")))
        ' 1/5/2020 is a Sunday, so it maps to Friday 1/3.
        Assert.Equal(#1/5/2020#.AddDays(-2), ft.JDate(ft.Date2MarketDay("1/5/2020")))
        Assert.Equal(1, ft.LocalCacheUp2Date())
        Assert.Equal(1, ft.ClearCache())
    End Sub

    <Fact>
    Public Sub StatisticBeforeSignInFailsWithEmptyCredentials()
        Dim ft As clssIxleRa = NewClient()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() ft.SD("AAA", 1, 2))
        Assert.Contains("-5100000", ex.Message)
    End Sub

    <Fact>
    Public Sub DatesConvertThroughTheMarketCalendar()
        Dim ft As clssIxleRa = SignedIn()
        Assert.Equal(1, ft.Date2MarketDay("9/1/88"))
        Assert.Equal(1000, ft.Date2MarketDay("8/14/1992"))
        Assert.Equal(2865, ft.Date2MarketDay("2000-01-03"))
        ' Saturday 2000-01-08 maps to Friday 1/7, which is day 2865 + 4.
        Assert.Equal(2869, ft.Date2MarketDay("2000-01-08"))
        ' An integer in yyyymmdd form is read as a date too.
        Assert.Equal(1013, ft.Date2MarketDay(19920902))
        Assert.Equal(#8/14/1992#, ft.MarketDay2Date(1000))
        Assert.Equal(33830, ft.Date2Julian("8/14/1992"))
        Assert.Equal(#8/14/1992#.ToShortDateString, ft.Date2Str(1000))
        Assert.Equal(33830, ft.MarketDay2Julian(1000))
        Assert.Equal(ft.JD.Count - 1, ft.MaxNumDays())
        Assert.Equal(#9/30/2005#, ft.DateMath("m", -3, #12/31/2005#))
        ' One market day on from Friday 8/14/1992 lands on Monday 8/17.
        Assert.Equal(#8/17/1992#, ft.DateMath("D", 1, "8/14/1992"))
        Assert.Equal(#1/31/2006#, ft.DateMath("Y", 1, #1/31/2005#))
        Dim nextYear As New Date(Date.Today.Year + 1, 3, 1)
        While nextYear.DayOfWeek = DayOfWeek.Saturday OrElse nextYear.DayOfWeek = DayOfWeek.Sunday
            nextYear = nextYear.AddDays(1)
        End While
        ' March 1 of next year, moved off a weekend, lies past the calendar and still converts
        ' back to the same date.
        Dim futureDay As Integer = ft.FutureDate2Marketday(nextYear)
        Assert.True(futureDay > ft.MaxNumDays())
        Assert.Equal(nextYear, ft.FutureMarketDate2Date(futureDay))
    End Sub

End Class
