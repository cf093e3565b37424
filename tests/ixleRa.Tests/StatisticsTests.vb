Imports System.Math

''' <summary>
''' Price arrays as long as the calendar, 100 on every day but the four after day s of 2020, where
''' p swings by +10% and -10% (110, 99, 108.9, 98.01) and c by +5% and -5%; VMMXX is flat there.
''' </summary>
Public Class StatisticsTests

    Private ReadOnly ft As clssIxleRa = SignedIn()
    Private ReadOnly s As Integer = ft.Date2MarketDay("2020-02-03")
    Private ReadOnly e As Integer = s + 4
    Private p As Object = Series(110, 99, 108.9, 98.01)
    Private c As Object = Series(105, 99.75, 104.7375, 99.500625)

    Private Function Series(ParamArray values() As Single) As Single()
        Dim prices(ft.MaxNumDays()) As Single
        For d As Integer = 0 To prices.Count - 1
            prices(d) = If(d > s AndAlso d <= s + 4, values(d - s - 1), 100)
        Next
        Return prices
    End Function

    <Fact>
    Public Sub Returns()
        Assert.Equal(12 / 98, ft.AnnReturn("AAA", "2020-01-02", "2020-12-31"), 5)
        Assert.Equal(0.2, ft.PercentReturn("BBB", "2020-01-02", "2020-12-31"), 5)
        Assert.Equal(0.9801 ^ (252 / 4) - 1, ft.AnnReturn(p, s, e), 4)
        Assert.Equal(-0.0199, ft.PercentReturn(p, s, e), 5)
        Assert.Equal((0.9801 ^ 63 - 1) / (0.1 * Sqrt(21.25) * 3.464102), ft.SharpeRatio(p, Series(100, 100, 100, 100), s, e), 3)
        Assert.Equal(0.0, ft.SharpeRatio("AAA", "AAA", "2020-01-02", "2020-12-31"), 5)
        ' Beta of p on c is 2 and VMMXX does not move, so alpha is -0.0199 - 2 * -0.00499375.
        Assert.Equal(-0.0099125, ft.Alpha(p, c, 1, s, e), 5)
        Assert.Equal(0.0, ft.Alpha("AAA", "AAA", 5, "2020-01-02", "2020-12-31"), 5)
    End Sub

    <Fact>
    Public Sub Risk()
        Assert.Equal(0.1 * Sqrt(21.25), ft.SD(p, s, e), 4)
        Dim tail As Double() = {110, 99, 108.9, 98.01}
        Assert.Equal(Sqrt(tail.Select(Function(v) (v - tail.Average) ^ 2).Average), ft.Variance(p, s, e), 3)
        Assert.Equal(1.0, ft.Correlation(p, c, 1, s, e), 4)
        Assert.Equal(2.0, ft.Beta(p, c, 1, s, e), 4)
        Assert.Equal(1.0, ft.RSquared(p, c, s, e), 4)
        ' Against d's returns 0, 0, 5%, 0 the four one-day blocks correlate by 1 / Sqrt(3).
        Dim d As Single() = Series(100, 100, 105, 105)
        Assert.Equal(1 / Sqrt(3), ft.Correlation(p, d, 1, s, e), 4)
        Assert.Equal(1 / 3, ft.RSquared(p, d, s, e), 4)
        ' A block that starts on a zero price is the -999.99 error, not a division by zero.
        d(s) = 0
        Assert.Equal(-9.9999, ft.Correlation(p, d, 1, s, e), 4)
        ' Drops from the running peak: 0, 0, 1 - 99/110, 1 - 108.9/110, 1 - 98.01/110, over 4.
        Dim ulcer As Double = Sqrt((0.1 ^ 2 + 0.01 ^ 2 + 0.109 ^ 2) / 4) * 100
        Assert.Equal(ulcer, ft.UlcerIndex(p, s, e), 3)
        Assert.Equal(100 * ((0.9801 ^ 63 - 1) - (0.99500625 ^ 63 - 1)) / ulcer, ft.UPIndex(p, c, s, e), 2)
        Assert.Contains("-1550000", Assert.ThrowsAny(Of Exception)(Function() ft.SD(New Single(10) {}, s, e)).Message)
    End Sub

    <Fact>
    Public Sub Extremes()
        Assert.Equal(-0.109, CDbl(ft.MaxDrawDown(p, s, e)), 5)
        Assert.Equal((s + 1) & "|" & e, ft.MaxDrawDown(p, s, e, "D"))
        Assert.EndsWith("|" & (s + 1) & "|" & e, ft.MaxDrawDown(p, s, e, "B"))
        Assert.Equal(0.1, CDbl(ft.MaxGain(p, s, e)), 5)
        Assert.Equal((s + 2) & "|" & (s + 3), ft.MaxGain(p, s + 1, e, "D"))
        Assert.Equal("110", ft.HighRange(p, s, e))
        Assert.Equal(CStr(ft.MarketDay2Date(e)), ft.LowRange(p, s, e, "D"))
        Assert.Equal("110|" & CStr(#6/30/2020#), ft.HighRange("AAA", "2020-01-02", "2020-12-31", "B"))
        Assert.Equal("110", ft.High52Week("AAA", "2020-12-31"))
        Assert.Equal("98", ft.Low52Week("AAA", "2020-12-31"))
    End Sub

    <Fact>
    Public Sub Indicators()
        ' Smoothing 3 weighs today by 2 / (3 + 1): 100, then 105, then 102.
        Assert.Equal({100.0F, 105.0F, 102.0F}, ft.MovingAvg(p, 3, s, s + 2).Skip(s).Take(3))
        Assert.Equal({100.0F, 105.0F, 104.5F}, ft.SimpleMovingAvg(p, 2, s, s + 2).Skip(s).Take(3))
        ' The seed sums p(d) - p(d + 1) over s .. s + 1: rises 10, drops 11.
        Assert.Equal(100 - 100 / (10 / 11 + 1), ft.RSI(p, 2, s, e)(s), 3)
        Assert.Equal(100.0F, ft.RSI(Series(101, 102, 103, 104), 2, s, e)(e))
        Dim bands As clssIxleRa.BollBands = ft.Bollinger(p, 2, 2, s, e)
        Assert.Equal({104.5F, 115.5F, 93.5F}, {bands.middle(s + 2), bands.upper(s + 2), bands.lower(s + 2)})
        Assert.Equal({-7.0F}, ft.Bollinger(p, e + 1, 2, s, e).middle)
        Assert.Equal({100.0F, 0.0F, 100.0F}, ft.Stochastic(p, 1, 1, 1, s, e).k.Skip(s + 1).Take(3))
    End Sub

    <Fact>
    Public Sub ChartLinkAndHeadTail()
        Assert.Equal("https://www.charting.example/ft_chart.aspx?token=" & ft.token & "&ticker=AAA,BBB&dte_start=" & s & "&dte_end=" & e &
                     "&ChartType=LOG&height=300&width=500&legend=True&FontSize=8", ft.GetChart(" aaa,bbb", s, e, "500", "300"))
        Assert.Equal("Invalid height: x", ft.GetChart("AAA", s, e, "500", "x"))
        Dim tail As String = ""
        Assert.Equal("A", ft.HeadTail("A|B|C", tail))
        Assert.Equal("B|C", tail)
    End Sub

End Class
