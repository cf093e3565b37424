''' <summary>
''' Against the tests' own data: AAA closes 100 on 2019-12-31, 104 on 2020-03-02 with a dividend of 2
''' (so earlier closes adjust by 1 - 2/100 to 98) and 110 from 2020-06-30; BBB 50 then 60 on
''' 2020-12-31; (XY) 10 from 2020-01-02.
''' </summary>
Public Class PricesAndFactsTests

    ''' <summary>
    ''' Builds 101 symbols, AAA and BBB then Z001 to Z099, so index 100 is an unknown ticker at the
    ''' far end of a large request.
    ''' </summary>
    Private Shared Function Many() As String()
        Return {"AAA", "BBB"}.Concat(Enumerable.Range(1, 99).Select(Function(i) "Z" & i.ToString("000"))).ToArray
    End Function

    <Fact>
    Public Sub DivAdjPricesAdjustsCarriesForwardAndRoutesEachKindOfTicker()
        Dim ft As clssIxleRa = SignedIn()
        Dim last As Integer = ft.MaxNumDays()
        ' Lowercase input still finds AAA, and the array runs from day 0 to MaxNumDays, hence last
        ' + 1 entries.
        Dim aaa As Single() = ft.DivAdjPrices("aaa")
        Assert.Equal(last + 1, aaa.Count)
        Assert.Equal(0.0F, aaa(ft.Date2MarketDay("2019-12-30")))
        ' The 100 close scaled by 1 - 2/100 for the later dividend gives 98, while days before the
        ' first close stay 0.
        Assert.Equal(98.0F, aaa(ft.Date2MarketDay("2020-01-02")))
        Assert.Equal(104.0F, aaa(ft.Date2MarketDay("2020-03-02")))
        Assert.Equal(110.0F, aaa(last))

        ' Plain and parenthesized tickers come back in the order asked.
        Dim several As Single()() = ft.DivAdjPrices({"BBB", "(XY)", "AAA"})
        Assert.Equal({60.0F, 10.0F, 110.0F}, several.Select(Function(p) p(last)))
        Assert.Equal("60", ft.DivAdjPrices("BBB", ",").Split(","c).Last)
        ' An unknown ticker yields -1500000 instead of a price.
        Assert.Equal(-1500000.0F, ft.DivAdjPrices("ZZZ")(0))

        ' A percent ticker gives a series that is 0 on day 0, starts at 100 and annualizes to 5%,
        ' while a non-numeric rate such as AB% gives -1500000.
        Dim rate As Single() = ft.DivAdjPrices("5%")
        Assert.Equal({0.0F, 100.0F}, rate.Take(2))
        Assert.Equal(0.05, ft.AnnReturn("5%", "2020-01-02", "2021-06-30"), 4)
        Assert.Equal({-1500000.0F, -1500000.0F}, ft.DivAdjPrices("AB%").Take(2))

        Dim get100 As Single()() = ft.DivAdjPrices(Many())
        Assert.Equal(110.0F, get100(0)(last))
        Assert.Equal(60.0F, get100(1)(last))
        Assert.Equal(-1500000.0F, get100(100)(0))
    End Sub

    <Fact>
    Public Sub SecurityFactsComeBackInTheCallersOrder()
        Dim ft As clssIxleRa = SignedIn()
        Assert.Equal("Alpha Fund", ft.SymName("AAA"))
        ' Names follow the caller's order, whatever the case or kind of ticker.
        Assert.Equal({"Beta Fund", "5% a year", "Paren Index"}, ft.SymName({"bbb", "5%", "(XY)"}))
        Dim names As String() = ft.SymName(Many())
        Assert.Equal({"Alpha Fund", "Beta Fund", "-1500000"}, {names(0), names(1), names(100)})
        Assert.True(ft.isIssue("AAA"))
        Assert.False(ft.isIssue("ZZZ"))
        ' Each start day is that ticker's first close, with -1500000 for an unknown one.
        Assert.Equal({ft.Date2MarketDay("2019-12-31"), ft.Date2MarketDay("2020-01-02"), -1500000}, ft.StartMarketDay({"AAA", "BBB", "ZZZ"}))
        Assert.Equal(2500000.0F, ft.SharesOutstanding("BBB"))
        Assert.Equal({"1.1", "0.9"}, ft.RelIndex({"AAA", "BBB"}))
        ' The dividend of 2 over the 110 close gives the yield, and a year later that dividend
        ' lies outside the one-year window, so the yield is 0.
        Assert.Equal(2 / 110, ft.Yield1Y("AAA", "2020-06-30"), 6)
        Assert.Equal(0.0F, ft.Yield1Y("AAA", "2021-06-30"))
        ' Sorted before comparing, because the order of the list is not checked.
        Assert.Equal({"(XY)", "AAA", "BBB", "VMMXX"}, ft.GetAllAvailableTickers().Split("|"c).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub FamiliesAndTheFamilyFile()
        Dim ft As clssIxleRa = SignedIn()
        Assert.Equal("AAA|BBB", ft.Family("ALL - ETF"))
        ' A lapsed session signs in again and repeats the request.
        ft.token = "expired"
        Assert.Equal("My Picks", ft.Families("user"))
        Assert.Contains("-1500000", Assert.ThrowsAny(Of Exception)(Function() ft.Family("NONE")).Message)
        Assert.Equal("ALL - ETF", ft.Families("FT"))
        Assert.Equal("My Picks", ft.Families("user"))
        ' Each ticker's families are joined by a bar, and an unknown ticker gets an empty string.
        Assert.Equal({"ALL - ETF|My Picks", "ALL - ETF", ""}, ft.BulkFamily({"AAA", "BBB", "ZZZ"}))
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ft.WriteFamily({"AAA", "BBB"}, folder, "My Fam", "Two funds")
        Dim bytes As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(folder, "MyFam.FAM"))
        ' 154 bytes: an 8-byte padded name, a 72-byte field, the count as an Int32 at offset 80,
        ' 32 bytes, then one 19-byte padded ticker each, so BBB starts at 84 + 32 + 19 = 135.
        Assert.Equal(8 + 72 + 4 + 32 + 2 * 19, bytes.Count)
        Assert.Equal("MyFam   ", Text.Encoding.UTF8.GetString(bytes, 0, 8))
        Assert.Equal(2, BitConverter.ToInt32(bytes, 80))
        Assert.Equal("BBB".PadRight(19), Text.Encoding.UTF8.GetString(bytes, 135, 19))
        ' A 70-character description leaves the size unchanged, so that field has a fixed width.
        ft.WriteFamily({"AAA", "BBB"}, folder, "Long", New String("d"c, 70))
        bytes = IO.File.ReadAllBytes(IO.Path.Combine(folder, "Long.FAM"))
        Assert.Equal(8 + 72 + 4 + 32 + 2 * 19, bytes.Count)
        Assert.Equal(2, BitConverter.ToInt32(bytes, 80))
    End Sub

End Class
