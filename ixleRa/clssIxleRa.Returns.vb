' Computes price-based statistics for one or more price series and fetches per-symbol figures from
' a web service, caching them. The return, ratio and range methods take either a price array
' indexed by market day or a string that DivAdjPrices turns into such an array. They map dates to
' indexes with Date2MarketDay and pass prices and indexes to private helpers that do the
' arithmetic. Yield1Y and SharesOutstanding look symbols up in shared caches under SyncLock,
' request only the missing ones in a single pipe-joined or array call, store the answers, then
' read every result back from the cache. Missing inputs or values yield -1500000.
Imports System.Xml.Serialization
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Math
Imports Ionic.Zip
Imports System.Security
Imports System.Security.Cryptography


Partial Public Class clssIxleRa



    ''' <summary>
    ''' Finds the largest relative rise from a price to any later price between intS and intE. The
    ''' result is "gain|lowIndex|highIndex" for "B", "lowIndex|highIndex" for "D", or the gain
    ''' alone. Example with prices 10, 8, 12, 9 on days 0 to 3: buying on day 1 and selling on day 2
    ''' gives (12-8)/8 = 0.5, so "B" returns "0.5|1|2".
    ''' </summary>
    Private Function MaxGainlocal(ByVal vPrices() As Single, ByVal intS As Integer, ByVal intE As Integer, ByVal Format As String)
        Dim max_so_far As Single = -99999
        Dim _low As Integer = -1
        Dim _High As Integer = -1
        Dim vMax As New List(Of maxdrawpair)
        Dim i As Integer

        For i = intS To intE
            Dim x As New maxdrawpair
            x.mktday = i
            x.value = vPrices(i)
            vMax.Add(x)
        Next

        ' Sorting by price, highest first, lets DxHighest2 find the highest later price by taking
        ' the first entry whose day lies after the current one.
        vMax = (From uu In vMax Order By uu.value Descending Select uu).ToList

        Dim p() As Single = vPrices
        Dim _Highest As Single = 0
        Dim HighDte As Integer = -1

        ' loopstart is passed ByRef so DxHighest2 skips sorted entries already known to lie at or
        ' before an earlier day. Those entries stay invalid as i grows.
        Dim loopstart As Integer = 0
        For i = intS To intE - 1
            ' While i is still before HighDte, the highest price in the shrinking window after i
            ' is still at HighDte, so the search runs again only once i reaches it. On day 2 of
            ' the example the next highest is day 3.
            If i >= HighDte Then
                HighDte = DxHighest2(vMax, i, intE, loopstart)
            End If
            _Highest = (p(HighDte) - p(i)) / p(i)
            ' Losses are ignored, so a series that only falls leaves the gain at -99999 and both
            ' indexes at -1.
            If _Highest >= 0 Then
                If _Highest > max_so_far Then
                    max_so_far = _Highest
                    _low = i
                    _High = HighDte
                End If
            End If
        Next
        Dim res As Object
        If Format = "B" Then
            res = max_so_far.ToString + "|" + _low.ToString + "|" + _High.ToString
        ElseIf Format = "D" Then
            res = _low.ToString + "|" + _High.ToString
        Else
            res = max_so_far.ToString
        End If

        Return res

    End Function

    ''' <summary>
    ''' Scans the price-sorted list from loopstart and returns the day of the first entry after
    ''' _start, which is the highest-priced later day, or -1 if there is none. Callers pass _start
    ''' below the last day, so day _end is always a candidate.
    ''' </summary>
    Private Function DxHighest2(ByRef p As List(Of maxdrawpair), ByVal _start As Integer, ByVal _end As Integer, ByRef loopstart As Integer) As Integer
        Dim res As Integer = -1
        For i As Integer = loopstart To p.Count - 1
            If p(i).mktday > _start Then
                res = p(i).mktday
                Exit For
            Else
                ' Entries on or before _start can never qualify for a later, larger _start, so the
                ' next call can begin here.
                loopstart = i
            End If
        Next
        Return res
    End Function


    ''' <summary>
    ''' Returns the annualised return between two dates as a fraction, such as 0.21 for 21%.
    ''' </summary>
    Public Function AnnReturn(ByRef vPrices As Object, ByVal StartDate As Object, ByVal EndDate As Object) As Single
        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        Dim startDte As Integer
        Dim EndDte As Integer

        If vPrices Is Nothing Then Return -1500000
        ' A string input is turned into a dividend-adjusted price array, and both dates always go
        ' through Date2MarketDay.
        If vPrices.GetType.ToString = "System.String" Then
            Dim p() As Single = Me.DivAdjPrices(vPrices)
            startDte = Date2MarketDay(StartDate)
            EndDte = Date2MarketDay(EndDate)
            CheckvPricesArray(p)
            Return ANNlocal(p(startDte), p(EndDte), startDte, EndDte) / 100
        End If

        ' An integer below 32387 is taken as a market-day index as it stands. Any other value is
        ' converted as a date.
        If StartDate.GetType Is GetType(Integer) AndAlso StartDate < 32387 Then
            startDte = CType(StartDate, Integer)
        Else
            startDte = Date2MarketDay(StartDate)
        End If
        If EndDate.GetType Is GetType(Integer) AndAlso EndDate < 32387 Then
            EndDte = CType(EndDate, Integer)
        Else
            EndDte = Date2MarketDay(EndDate)
        End If

        CheckvPricesArray(vPrices)

        ' ANNlocal works in percent, so dividing by 100 gives a fraction. Its -9999 error code
        ' therefore reaches the caller as -99.99.
        Return ANNlocal(CType(vPrices(startDte), Single), CType(vPrices(EndDte), Single), startDte, EndDte) / 100

    End Function
    ''' <summary>
    ''' Compounds the price change over 252 market days a year. Example: a price of 100 rising to
    ''' 110 over 126 days gives 1.1^(252/126) - 1 = 0.21, which is returned as 21. An index below 1
    ''' or a zero start price returns -9999.
    ''' </summary>
    Private Function ANNlocal(ByVal startprice As Single, ByVal endprice As Single, ByVal startdate As Integer, ByVal enddate As Integer) As Single

        If startdate < 1 Then Return -9999
        If enddate < 1 Then Return -9999
        If startprice = 0 Then Return -9999


        Dim stkpr_ As Single = (endprice - startprice) / Abs(startprice)
        Dim val1 As Single = CType(Pow((Abs(stkpr_ + 1)), (252 / (enddate - startdate))) - 1, Single)
        ' With the end date before the start date, the exponent is negative and the result is
        ' negated, keeping its sign tied to the direction of the dates.
        Dim sign As Single = (enddate - startdate)
        If sign > 0 Then
            sign = 1
        ElseIf sign < 0 Then
            sign = -1
        End If
        val1 = val1 * sign

        ' The cap is applied before scaling, so the largest value returned is 9999.99.
        If val1 > 99.9999 Then val1 = 99.9999
        val1 = val1 * 100
        Return val1

    End Function

    ''' <summary>
    ''' Same input handling as AnnReturn, but the result is the plain fractional change with no
    ''' annualising or scaling.
    ''' </summary>
    Public Function PercentReturn(ByRef vPrices As Object, ByVal StartDate As Object, ByVal EndDate As Object) As Single
        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        Dim startDte As Integer
        Dim EndDte As Integer

        If vPrices Is Nothing Then Return -1500000
        If vPrices.GetType.ToString = "System.String" Then
            Dim p() As Single = Me.DivAdjPrices(vPrices)
            startDte = Date2MarketDay(StartDate)
            EndDte = Date2MarketDay(EndDate)
            CheckvPricesArray(p)
            Return RTNlocal(p(startDte), p(EndDte), startDte, EndDte)
        End If

        If StartDate.GetType Is GetType(Integer) AndAlso StartDate < 32387 Then
            startDte = CType(StartDate, Integer)
        Else
            startDte = Date2MarketDay(StartDate)
        End If
        If EndDate.GetType Is GetType(Integer) AndAlso EndDate < 32387 Then
            EndDte = CType(EndDate, Integer)
        Else
            EndDte = Date2MarketDay(EndDate)
        End If

        CheckvPricesArray(vPrices)

        Return RTNlocal(CType(vPrices(startDte), Single), CType(vPrices(EndDte), Single), startDte, EndDte)

    End Function

    ''' <summary>
    ''' Example: 100 to 110 returns 0.1. It uses the same -9999 error cases as ANNlocal.
    ''' </summary>
    Private Function RTNlocal(ByVal startprice As Single, ByVal endprice As Single, ByVal startdate As Integer, ByVal enddate As Integer) As Single

        If startdate < 1 Then Return -9999
        If enddate < 1 Then Return -9999
        If startprice = 0 Then Return -9999

        Dim stkpr_ As Single = (endprice - startprice) / startprice

        Return stkpr_

    End Function

    ''' <summary>
    ''' Wraps the symbol in a one-element array and returns the first yield.
    ''' </summary>
    Public Function Yield1Y(ByVal strSym As String, ByVal EndDate As Object) As Single
        Dim arr(0) As String
        arr(0) = strSym
        Return Me.Yield1Y(arr, EndDate)(0)

    End Function

    ''' <summary>
    ''' Returns one yield per symbol for the Julian-converted end date, in input order. Values are
    ''' cached under "SYMBOL-date" so each symbol and date is requested at most once.
    ''' </summary>
    Public Function Yield1Y(ByVal strSym() As String, ByVal EndDate As Object) As Single()
        If token = "" Then CheckErrorsFromWS("-5500000", "str")

        Dim lstYIeldTicksToDownload As New List(Of String)
        EndDate = Julian(EndDate)

        Dim strSym2(strSym.Count - 1) As String
        Array.Copy(strSym, strSym2, strSym2.Count)
        For idx As Integer = 0 To strSym2.Count - 1
            strSym2(idx) = strSym2(idx).Trim.ToUpper
        Next

        Dim res(strSym2.Count - 1) As Single
        SyncLock yield_Cache
            For idx As Integer = 0 To strSym2.Count - 1
                strSym2(idx) = CheckStrForRestrictions(strSym2(idx), False, True, True)
                ' Blank symbols are never requested, and their lookup below fails and gives
                ' -1500000.
                If yield_Cache.ContainsKey(strSym2(idx).Trim.ToUpper + "-" & EndDate) = False AndAlso strSym2(idx).Trim <> "" Then lstYIeldTicksToDownload.Add(strSym2(idx).ToString.ToUpper)
            Next
        End SyncLock

        trim_list(lstYIeldTicksToDownload, strSym2)

        If lstYIeldTicksToDownload.Count > 0 Then
            ' The service answers in the same order as the pipe-joined symbols, so tmp(i) belongs
            ' to lstYIeldTicksToDownload(i).
            Dim tmp() As Single = CType(Make_POST2("Yield1Y", token, Nothing, EndDate, Nothing, String.Join("|", lstYIeldTicksToDownload), Nothing, {1.0F}), Single())
            ' The retry marker repeats the same request once.
            If tmp(0) = -9000000.0 Then tmp = CType(Make_POST2("Yield1Y", token, Nothing, EndDate, Nothing, String.Join("|", lstYIeldTicksToDownload), Nothing, {1.0F}), Single())
            SyncLock yield_Cache
                For i As Integer = 0 To lstYIeldTicksToDownload.Count - 1
                    ' Another thread may have cached the key between the two locks. The existing
                    ' entry is kept, which also avoids a duplicate-key Add.
                    If yield_Cache.ContainsKey(lstYIeldTicksToDownload(i).Trim.ToUpper + "-" & EndDate) = False Then

                        Dim tmpcache As New clssYeild1Y_cache
                        tmpcache.Ticker = lstYIeldTicksToDownload(i).ToString.ToUpper
                        tmpcache.Value = tmp(i)
                        tmpcache.dte = CType(EndDate, Integer)
                        yield_Cache.Add(lstYIeldTicksToDownload(i) + "-" & EndDate, tmpcache)
                    End If
                Next
            End SyncLock
        End If

        SyncLock yield_Cache
            Dim tmplocal As clssYeild1Y_cache = Nothing
            ' Every result is read from the cache, so cached and newly downloaded symbols are
            ' handled the same way.
            For idx As Integer = 0 To strSym2.Count - 1
                yield_Cache.TryGetValue(strSym2(idx) + "-" & EndDate, tmplocal)
                If tmplocal IsNot Nothing Then
                    res(idx) = CType(tmplocal.Value, Single)
                Else
                    res(idx) = -1500000
                End If
            Next
        End SyncLock

        Return res

    End Function


    Public Function SharesOutstanding(ByVal strSym As String) As Single
        Dim t(0) As String
        t(0) = strSym
        Return Me.SharesOutstanding(t)(0)
    End Function
    ''' <summary>
    ''' Tags each symbol with its input position, fetches the share counts, then orders the results
    ''' by that position. The output lines up with strSym, and an empty input gives an empty array.
    ''' </summary>
    Public Function SharesOutstanding(ByVal strSym() As String) As Single()
        If token = "" Then CheckErrorsFromWS("-5500000", "str")

        Dim lst_strym As New List(Of p_cache)


        For i As Integer = 0 To strSym.Count - 1
            Dim tmp As New p_cache
            tmp.Rank = CStr(i)
            tmp.Ticker = strSym(i)
            lst_strym.Add(tmp)
        Next
        Dim lst_strym2 As List(Of p_cache) = New List(Of p_cache)

        For i As Integer = 0 To lst_strym.Count - 1
            lst_strym2.Add(lst_strym(i))
        Next

        Dim lst_strym3 As List(Of p_cache) = New List(Of p_cache)
        If lst_strym2.Count > 0 Then
            Dim res2() As Single = CType(funds_sharesout((From x In lst_strym2 Select x.Ticker).ToArray), Single())
            For i As Integer = 0 To lst_strym2.Count - 1
                lst_strym2(i).ShrsOut = res2(i)
            Next
            lst_strym3.AddRange(lst_strym2)
        End If

        ' Rank is stored as text, so it is converted to Integer to sort 10 after 9 rather than
        ' after 1.
        Return (From x In lst_strym3 Order By CType(x.Rank, Integer) Select x.ShrsOut).ToArray

    End Function


    ''' <summary>
    ''' Returns share counts aligned with _strsym. checkcache2 and trim_list fill lst with the
    ''' symbols to request. The answers are cached, and every result is then read from
    ''' shrsOutstanding_Cache, with -1500000 where no entry exists.
    ''' </summary>
    Private Function funds_sharesout(ByVal _strsym() As String)
        Dim lst As New List(Of String)
        Dim res(_strsym.Count - 1) As Single

        checkcache2(_strsym, lst, shrsOutstanding_Cache, True)
        trim_list(lst, _strsym)

        If lst.Count > 0 Then
            Dim tmp() As Single = CType(Make_POST3(token, "SharesOutstanding3", lst.ToArray, {0.0F}, GlobalAppID), Single())
            ' The retry marker repeats the same request once.
            If tmp(0) = -9000000.0 Then tmp = CType(Make_POST3(token, "SharesOutstanding3", lst.ToArray, {0.0F}, GlobalAppID), Single())
            SyncLock shrsOutstanding_Cache
                For i As Integer = 0 To lst.Count - 1
                    Dim tmplocal As clssShrsOut_cache = Nothing
                    shrsOutstanding_Cache.TryGetValue(lst(i).ToUpper.Trim, tmplocal)

                    If tmplocal Is Nothing Then
                        Dim tmpcache As New clssShrsOut_cache
                        tmpcache.Num = tmp(i)
                        ' The cache key is the unescaped upper-case symbol, which is the form
                        ' looked up for the caller's symbols below.
                        tmpcache.Ticker = Uri.UnescapeDataString(lst(i).ToUpper)
                        shrsOutstanding_Cache.Add(tmpcache.Ticker, tmpcache)
                    End If
                Next
            End SyncLock

        End If
        SyncLock shrsOutstanding_Cache
            For i As Integer = 0 To _strsym.Count - 1
                Dim tmplocal As clssShrsOut_cache = Nothing
                shrsOutstanding_Cache.TryGetValue(_strsym(i).ToUpper.Trim, tmplocal)
                If tmplocal IsNot Nothing Then
                    res(i) = CType(tmplocal.Num, Single)
                Else
                    res(i) = -1500000
                End If
            Next
        End SyncLock

        Return res


    End Function


    ''' <summary>
    ''' Divides the stock's annualised return in excess of the basis series by SD scaled by
    ''' 3.464102. A scaled deviation under 0.00001 returns -999.99 instead of dividing.
    ''' </summary>
    Public Function SharpeRatio(ByRef vPrices As Object, ByRef vBasis As Object, ByVal StartDate As Object, ByVal EndDate As Object) As Single
        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        Dim StdDev As Single
        Dim annRtnBasis As Single
        Dim annRtnStock As Single


        If vPrices Is Nothing Then Return -1500000
        ' Because vPrices and vBasis are ByRef, a string argument is replaced in the caller by its
        ' price array. AnnReturn then takes its array path.
        If vPrices.GetType.ToString = "System.String" Then vPrices = Me.DivAdjPrices(vPrices)
        If vBasis.GetType.ToString = "System.String" Then vBasis = Me.DivAdjPrices(vBasis)
        StdDev = CType(SD(vPrices, StartDate, EndDate) * 3.464102, Single)
        annRtnBasis = AnnReturn(vBasis, StartDate, EndDate)
        annRtnStock = AnnReturn(vPrices, StartDate, EndDate)

        If StdDev < 0.00001 Then
            Return -999.99
        Else
            Return (annRtnStock - annRtnBasis) / StdDev
        End If


    End Function


    ''' <summary>
    ''' Returns the highest price between the two dates, its date, or both, as chosen by Format.
    ''' Both dates always go through Date2MarketDay, with no integer-index shortcut.
    ''' </summary>
    Public Function HighRange(ByRef vPrices As Object, ByVal StartDate As Object, ByVal EndDate As Object, Optional ByVal Format As String = "ND") As String

        Julian(EndDate)
        Dim _enddate As Integer = Date2MarketDay(EndDate)
        Dim _startdate As Integer = Date2MarketDay(StartDate)

        ' The numeric error code is returned as the string "-1500000" because the function returns
        ' String.
        If vPrices Is Nothing Then Return -1500000

        Dim p() As Single
        If vPrices.GetType.ToString = "System.String" Then
            p = CType(Me.DivAdjPrices(vPrices), Single())
            CheckvPricesArray(p)
        Else
            CheckvPricesArray(vPrices)
            p = CType(vPrices, Single())
        End If

        Return local_highrange(p, _startdate, _enddate, Format)

    End Function

    ''' <summary>
    ''' Lists each day's price from startdate to enddate inclusive and sorts the list from highest
    ''' price down. The first entry gives the highest price and its date.
    ''' </summary>
    Private Function local_highrange(ByVal p() As Single, ByVal startdate As Integer, ByVal enddate As Integer, ByVal format As String)

        Dim x As New List(Of item_pair)
        For i As Integer = startdate To enddate
            Dim tt As New item_pair
            tt.dte = i
            tt.val = p(i)
            x.Add(tt)
        Next

        ' LINQ Order By is stable, so when prices tie, the earliest day comes first and its date
        ' is reported.
        x = (From xx In x Order By xx.val Descending Select xx).ToList

        ' An empty range, with startdate after enddate, returns -999.
        If x Is Nothing OrElse x.Count < 1 Then Return -999
        If format = "B" Then
            Return CType(x(0).val, String) + "|" + CType(MarketDay2Date(x(0).dte), String)
        ElseIf format = "D" Then
            Return MarketDay2Date(x(0).dte)
        Else
            Return x(0).val
        End If

    End Function


    ''' <summary>
    ''' Mirrors HighRange in its date conversion, null check and input handling, then hands the
    ''' prices and indexes to local_lowrange.
    ''' </summary>
    Public Function LowRange(ByRef vPrices As Object, ByVal StartDate As Object, ByVal EndDate As Object, Optional ByVal Format As String = "ND") As String

        Julian(EndDate)
        Dim _enddate As Integer = Date2MarketDay(EndDate)
        Dim _startdate As Integer = Date2MarketDay(StartDate)

        If vPrices Is Nothing Then Return -1500000

        Dim p() As Single
        If vPrices.GetType.ToString = "System.String" Then
            p = CType(Me.DivAdjPrices(vPrices), Single())
            CheckvPricesArray(p)
        Else
            CheckvPricesArray(vPrices)
            p = CType(vPrices, Single())
        End If

        Return local_lowrange(p, _startdate, _enddate, Format)

    End Function


End Class
