Imports System
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports SS = ixleRa.clssIxleRa

Partial Public Class clssIxleRa


#Region " Local Data "

#End Region

    ''' <summary>
    ''' Returns the lowest of p(startdate) through p(enddate) inclusive. "B" gives "value|date", "D"
    ''' gives the date, and anything else gives the value.
    ''' </summary>
    Private Function local_lowrange(ByVal p() As Single, ByVal startdate As Integer, ByVal enddate As Integer, ByVal format As String) As Object

        Dim lst As New List(Of item_pair)

        For dte = startdate To enddate
            Dim ip As New item_pair
            ip.dte = dte
            ip.val = p(dte)
            lst.Add(ip)
        Next

        lst = (From x In lst Order By x.val).ToList

        If lst Is Nothing OrElse lst.Count < 1 Then
            Return -999
        ElseIf format = "B" Then
            Return lst(0).val & "|" & MarketDay2Date(lst(0).dte)
        ElseIf format = "D" Then
            Return MarketDay2Date(lst(0).dte)
        Else
            Return lst(0).val
        End If

    End Function


    Public Function High52Week(ByRef vPrices As Object, ByVal EndDate As Object,
                                    Optional ByVal Format As String = "ND") As String

        ''ND=numeric value
        ''D = Date
        ''B = [ND]|[Date]

        Julian(EndDate)

        Dim lowest As String

        Dim EndMkt As Integer = Date2MarketDay(EndDate)

        ' Missing prices yield "-1500000", not an exception.
        If vPrices Is Nothing Then
            lowest = CStr(-1500000.0F)
            GoTo ExitBlock
        End If

        Dim pricelist As List(Of Single)
        If vPrices.GetType().ToString() = "System.String" Then
            Dim p() As Single = DivAdjPrices(vPrices)
            CheckvPricesArray(p)
            pricelist = p.ToList
        Else
            CheckvPricesArray(vPrices)
            pricelist = TryCast(vPrices, Single()).ToList
        End If

        Dim lst As New List(Of item_pair)

        For x = 0 To pricelist.Count - 1
            Dim ip As New item_pair
            ip.dte = x
            ip.val = pricelist(x)
            lst.Add(ip)
        Next

        Dim startdate As Integer = Date2MarketDay(DateMath("q", -4, EndMkt))
        ' From here EndMkt holds an element count, not a market day.
        EndMkt = (EndMkt - startdate) + 1
        ' Prices are indexed by market day, so this slice runs from the day one year (four
        ' quarters) before EndDate through EndDate inclusive. With EndDate on market day 5000 and
        ' the start on 4748, the count is 5000 - 4748 + 1 = 253 entries.
        lst = lst.GetRange(startdate, EndMkt)


        ' The sort is stable, so among equal highs the earliest day comes first and its date is
        ' reported.
        lst = (From x In lst Order By x.val Descending).ToList


        If lst Is Nothing OrElse lst.Count < 0 Then
            Return -999
        ElseIf Format = "B" Then
            Return lst(0).val & "|" & MarketDay2Date(lst(0).dte)
        ElseIf Format = "D" Then
            Return MarketDay2Date(lst(0).dte)
        Else
            Return lst(0).val
        End If

ExitBlock:
        Return lowest

    End Function

    Public Function Low52Week(ByRef vPrices As Object, ByVal EndDate As Object,
                                    Optional ByVal Format As String = "ND") As String

        ''ND=numeric value
        ''D = Date
        ''B = [ND]|[Date]

        Julian(EndDate)

        Dim lowest As String

        Dim EndMkt As Integer = Date2MarketDay(EndDate)

        ' Missing prices yield "-1500000", not an exception.
        If vPrices Is Nothing Then
            lowest = CStr(-1500000.0F)
            GoTo ExitBlock
        End If

        Dim pricelist As List(Of Single)
        If vPrices.GetType().ToString() = "System.String" Then
            Dim p() As Single = DivAdjPrices(vPrices)
            CheckvPricesArray(p)
            pricelist = p.ToList
        Else
            CheckvPricesArray(vPrices)
            pricelist = TryCast(vPrices, Single()).ToList
        End If

        Dim lst As New List(Of item_pair)

        For x = 0 To pricelist.Count - 1
            Dim ip As New item_pair
            ip.dte = x
            ip.val = pricelist(x)
            lst.Add(ip)
        Next

        Dim startdate As Integer = Date2MarketDay(DateMath("q", -4, EndMkt))
        EndMkt = (EndMkt - startdate) + 1
        lst = lst.GetRange(startdate, EndMkt)


        ' The sort is stable, so among equal lows the earliest day comes first and its date is
        ' reported.
        lst = (From x In lst Order By x.val).ToList


        If lst Is Nothing OrElse lst.Count < 0 Then
            Return -999
        ElseIf Format = "B" Then
            Return lst(0).val & "|" & MarketDay2Date(lst(0).dte)
        ElseIf Format = "D" Then
            Return MarketDay2Date(lst(0).dte)
        Else
            Return lst(0).val
        End If

ExitBlock:
        Return lowest

    End Function

    Public Function Date2MarketDay(ByVal vDay As Object) As Integer
        ''vDay = Date, JDay, MarketDay, Str
        If token = "" Then CheckErrorsFromWS(-5500000, "str")

        vDay = Julian(vDay)


        Return Julian2MarketDate(vDay)

    End Function


    Public Function MarketDay2Date(ByVal vDay As Object) As Date
        If token = "" Then CheckErrorsFromWS(-5500000, "str")
        vDay = Julian(vDay)
        ' Out-of-range input is clamped, not rejected: anything before 1/1/1990 returns 1/1/1990,
        ' and anything past the last loaded day returns the last loaded date.
        If vDay < #1/1/1990#.ToOADate Then
            Return #1/1/1990#
        ElseIf vDay > JD(JD.Count - 1) Then
            Return JDate(JD.Count - 1)
        Else
            Return Date.FromOADate(vDay)
        End If
    End Function

    Public Function Date2Julian(ByVal vDay As Object) As Integer
        ''vDay = Date, JDay, MarketDay, Str
        If token = "" Then CheckErrorsFromWS(-5500000, "str")
        vDay = Julian(vDay)
        ' The lower bound is JD(1), not JD(0).
        If vDay < JD(1) Then vDay = JD(1)
        Return CInt(vDay)

    End Function
    Public Function Date2Str(ByVal vDay As Object) As String
        ''vDay = Date, JDay, MarketDay, Str
        If token = "" Then CheckErrorsFromWS(-5500000, "str")

        Dim ddate As Date
        Dim l_vDay As Integer
        ' Converting to Integer drops any fraction of a day before formatting.
        l_vDay = Julian(vDay)
        ddate = Date.FromOADate(l_vDay)
        Return ddate.ToShortDateString()

    End Function


    Public Function MarketDay2Julian(ByVal vDay As Object) As Integer
        ''vDay = Date, JDay, MarketDay, Str
        If token = "" Then CheckErrorsFromWS(-5500000, "str")
        Return Julian(vDay)
    End Function

    Public Function DateMath(ByVal interval As String, ByVal number As Double, ByVal vDay As Object, Optional ByVal EOM As Boolean = False) As Date

        ' datemath can be used to do math on a date
        ' vDate - Date, JDate, Julian, MarketDay, str

        ' interval  (valid values are "D" , "M", "Q" , "Y")
        ' d= day m=month q=quarter y=year

        ' number can be an integer (positive or negative) indicating the number of intervals to add or subtract from the vDate

        ' if EOM = true then force a date to return the end of the prior month

        '  example:

        '  x = datemath ("M" , -3, #12/31/2005#, false )
        '  x will be equal to 9/30/2005



        If token = "" Then CheckErrorsFromWS(-5500000, "str")

        ' convert vDay to it's Julian date number
        vDay = Julian(vDay)


        Dim strVDay As String = vDay
        ' The documented year interval "Y" is DateAdd's "yyyy"; DateAdd's own "y" is a day of the year.
        If interval.Trim.ToUpper = "Y" Then interval = "yyyy"

        Select Case interval.Trim().ToUpper()
            Case "D"
                ' "D" moves by market days, not calendar days. The result is a market day number,
                ' which Date2Str converts back through Julian.
                strVDay = Date2MarketDay(strVDay)
                strVDay = CDbl(strVDay) + number
            Case Else
                If Not EOM Then
                    ' DateAdd takes the interval string as given, so it must be a valid DateAdd
                    ' code such as "m", "q" or "yyyy".
                    strVDay = DateAdd(interval, number, Date.FromOADate(vDay))
                Else

                    Dim dte As Date = Date.FromOADate(vDay)
                    Dim m As Integer = DatePart(DateInterval.Month, dte)
                    Dim d As Integer = DatePart(DateInterval.Day, dte)
                    Dim y As Integer = DatePart(DateInterval.Year, dte)


                    d = Date.DaysInMonth(y, m)
                    dte = MarketDay2Date(m.ToString & "/" & d.ToString & "/" & y.ToString)

                    d = DatePart(DateInterval.Day, dte)

                    Dim tmpmkt As Integer
                    ' This match is case-sensitive and accepts only "m", "q" and "yyyy". Any other
                    ' interval leaves strVDay at the starting day number.
                    Select Case interval

                        Case "m"
                            ' Within the same year the result is that month's last day. For
                            ' example, "q", -1 from 12/31/2005 gives month 9, so 9/30/2005.
                            If m + number > 0 AndAlso m + number < 13 Then
                                tmpmkt = CInt(m + number)
                                strVDay = New Date(y, tmpmkt, Date.DaysInMonth(y, tmpmkt))
                            Else
                                ' Crossing a year goes through dateloop. For example, "m", -3 from
                                ' February steps back to November of the prior year.
                                strVDay = dateloop(CInt(number), m, y, 1)

                            End If

                        Case "q"
                            If m + (number * 3) > 0 AndAlso m + (number * 3) < 13 Then
                                tmpmkt = CInt(m + (number * 3))
                                strVDay = New Date(y, tmpmkt, Date.DaysInMonth(y, tmpmkt))
                            Else
                                strVDay = dateloop(CInt(number), m, y, 3)

                            End If
                        Case "yyyy"

                            strVDay = dateloop(CInt(number), m, y, 12)

                    End Select

                End If
        End Select

        ' The short-date string follows the current culture, and CDate below parses it in the same
        ' culture.
        strVDay = Date2Str(strVDay)
        reportusage("DateMath", vDay)

        Return CDate(strVDay)

    End Function

    ''' <summary>
    ''' Moves month by month, loopcount months per step, wrapping the year at 12 and 1. The result
    ''' is always the last day of the resulting month. A number of 0 returns the current month's
    ''' end.
    ''' </summary>
    Private Function dateloop(ByVal number As Integer, ByVal month As Integer, ByVal year As Integer, ByVal loopcount As Integer) As String
        Dim strVDay As String
        If Math.Sign(number) = -1 Then

            For i = 1 To Math.Abs(number)
                For ii = 1 To loopcount
                    If month - 1 < 1 Then
                        month = 12
                        year -= 1
                    Else
                        month -= 1
                    End If
                Next
            Next

        Else
            For i = 1 To number
                For ii = 1 To loopcount
                    If month + 1 > 12 Then
                        month = 1
                        year += 1
                    Else
                        month += 1
                    End If
                Next
            Next

        End If
        strVDay = New Date(year, month, Date.DaysInMonth(year, month))

        Return strVDay

    End Function

    Public Function StartMarketDay(ByVal strSym As String) As Integer

        ' Accepts: String             : strSym    -- a ticker symbol
        ' Accepts: Array String ()    : strSym    -- an array of ticker symbols
        ' Returns single value or if an array was passed -- then an array is returned

        Dim vAsset(0) As String

        vAsset(0) = strSym
        ' A single ticker goes through the array overload as a one-element array.
        Dim ric() As Integer = StartMarketDay(vAsset)

        Return ric(0)

    End Function


    Public Function StartMarketDay(ByVal strSym() As String) As Integer()

        ' Accepts: String             : strSym    -- a ticker symbol
        ' Accepts: Array String ()    : strSym    -- an array of ticker symbols
        ' Returns single value or if an array was passed -- then an array is returned


        If token = "" Then CheckErrorsFromWS(-5500000, "str")


        Dim workout As New List(Of p_cache)
        For x = 0 To strSym.Count - 1
            Dim tmp As New p_cache
            tmp.Rank = x
            tmp.Ticker = strSym(x)
            workout.Add(tmp)
        Next

        Dim workin As New List(Of p_cache)
        For i = 0 To workout.Count - 1
            workin.Add(workout(i))
        Next

        Dim workcomplete As New List(Of p_cache)

        ' get all Queries list
        If workin.Count > 0 Then

            Dim tmpsym() As String = (From x In workin Select x.Ticker).ToArray
            Dim iRet() As Integer = funds_startmarket(tmpsym)

            For i = 0 To workin.Count - 1
                workin(i).intStartDate = (iRet(i))
            Next
            workcomplete.AddRange(workin)

        End If

        ' Rank holds each ticker's input position, so results come back in the caller's order.
        Return (From x In workcomplete Order By CInt(x.Rank) Select x.intStartDate).ToArray

    End Function
    Private Function funds_startmarket(ByVal _strsym() As String) As Object

        Dim iStartDate(0 To _strsym.Count - 1) As Integer
        Dim q As New List(Of String) 'tickers

        q = checkcache2(_strsym, q, stMktDate_cache, False)
        Call trim_list(q, _strsym)

        If q.Count > 0 Then

            Dim res() As Integer = Make_POST3(Me.token, "StartMarketDay3", q.ToArray(), New Integer() {1}, Me.GlobalAppID)
            CheckErrorsFromWS(res, "str")
            ' When the first returned value is -9000000, the same lookup is repeated once.
            If res(0) = -9000000 Then
                res = Make_POST3(Me.token, "StartMarketDay3", q.ToArray(), New Integer() {1}, Me.GlobalAppID)
            End If

            ' Cache reads and writes lock on the cache object itself.
            SyncLock stMktDate_cache
                ' res(x) is paired with q(x), so the service results must come back in query
                ' order. A ticker already cached keeps its first stored start day.
                For x = 0 To res.Count - 1
                    If Not Me.stMktDate_cache.ContainsKey(q(x).Trim.ToUpper()) Then
                        Dim tmp As New clssStrtDate_cache
                        tmp.Ticker = (q(x)).ToString.ToUpper
                        tmp.StartDate = res(x)
                        Me.stMktDate_cache.Add(q(x).Trim.ToUpper, tmp)
                    End If
                Next
            End SyncLock
        End If

        SyncLock stMktDate_cache

            Dim currentdate As clssStrtDate_cache = Nothing
            For x = 0 To _strsym.Count - 1
                Me.stMktDate_cache.TryGetValue(_strsym(x).Trim.ToUpper, currentdate)
                If currentdate IsNot Nothing Then
                    iStartDate(x) = currentdate.StartDate
                Else
                    ' Tickers with no cached entry get -1500000.
                    iStartDate(x) = -1500000
                End If

            Next

        End SyncLock

        Return iStartDate

    End Function

    Public Function MaxNumDays() As Integer

        ' MaxNumDays  returns the maximum number of days that are available in the data area.   The Maximum number of days is relative to the current datapath

        If token = "" Then CheckErrorsFromWS(-5500000, "str")

        ' This is the last valid index into JD and JDate, not the count.
        Return JD.Count - 1

    End Function

    Public Function FutureDate2Marketday(ByVal dte As Date) As Integer

        ' The future date list is fetched once and then reused for the object's lifetime.
        If futurearray Is Nothing Then
            futurearray = make_call2(base & "getfuturedates", New Date() {#1/1/1990#})
        End If


        Dim currentday As Integer = -1

        ' Scanning from the end returns the last index whose date is on or before dte, so the list
        ' must be ascending. For example, with {Jan 2, Jan 3, Jan 6}, Jan 4 gives 1. A date before
        ' the first entry gives -1.
        For i = futurearray.Count - 1 To 0 Step -1
            If dte >= futurearray(i) Then
                currentday = i
                Exit For
            End If
        Next

        Return currentday

    End Function

    Public Function FutureMarketDate2Date(ByVal dte As Integer) As Date
        If futurearray Is Nothing Then
            futurearray = make_call2(base & "getfuturedates", New Date() {#1/1/1990#})
        End If

        ' An index outside the list throws IndexOutOfRangeException.
        Return futurearray(dte)
    End Function
    Public Function RelIndex(ByVal strSym As String) As String

        ' Accepts: String             : strSym    -- a ticker symbol
        ' Accepts: Array String ()    : strSym    -- an array of ticker symbols
        ' Returns single value or if an array was passed -- then an array is returned

        Dim rel_index() As String
        rel_index = RelIndex(New String() {strSym})

        ' An empty result maps to "-1500000".
        If rel_index.Count > 0 Then Return rel_index(0) Else Return "-1500000"
    End Function

    Public Function RelIndex(ByVal strSym() As String) As String()


        ' Accepts: String             : strSym    -- a ticker symbol
        ' Accepts: Array String ()    : strSym    -- an array of ticker symbols
        ' Returns single value or if an array was passed -- then an array is returned

        Dim workout As New List(Of p_cache)
        For x = 0 To strSym.Count - 1
            Dim tmp As New p_cache
            tmp.Rank = x
            ' Tickers are upper-cased before lookup, so case in the input does not matter.
            tmp.Ticker = strSym(x).ToUpper
            workout.Add(tmp)
        Next
        Dim workin As New List(Of p_cache)

        For i = 0 To strSym.Count - 1
            workin.Add(workout(i))
        Next

        Dim workcomplete As New List(Of p_cache)


        If workin.Count > 0 Then
            Dim tmpSym() As String = (From x In workin Select x.Ticker).ToArray

            Dim res() As String = Funds_RelIndex(tmpSym)

            For i = 0 To workin.Count - 1
                workin(i)._RelIndex = res(i)
            Next
            workcomplete.AddRange(workin)

        End If

        ' Rank holds each ticker's input position, so results come back in the caller's order.
        Return (From x In workcomplete Order By CInt(x.Rank) Select x._RelIndex).ToArray

    End Function

End Class
