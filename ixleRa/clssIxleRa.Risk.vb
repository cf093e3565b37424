Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Math

Partial Public Class clssIxleRa

    ''' <summary>
    ''' R Squared
    ''' </summary>
    ''' <param name="vPrices">Security Price (Could be a SecurtyId (RIC,TICKR,...), an array of prices, or a reference to an artbitrary array of prices (In RAM))</param>
    ''' <param name="vBasis">MMF or Avg price for the prices that you delivered</param>
    ''' <param name="StartDate">Starting Date (as date, or integer)</param>
    ''' <param name="EndDate">End Date (as date, or integer)</param>
    ''' <returns>float, Correlation between two numerical series</returns>
    ''' <remarks></remarks>
    Public Function RSquared(ByRef vPrices As Object, ByRef vBasis As Object, StartDate As Object, EndDate As Object) As Single
        If token = "" Then   'We CheckToken to use next available token...
            CheckErrorsFromWS("-5500000", "str")  'No Token available. 
        End If
        ' Nothing as the price or basis input returns the -1500000 error value instead of a statistic.
        If vPrices Is Nothing Then Return -1500000
        If vBasis Is Nothing Then Return -1500000
        If vPrices.GetType.ToString = "System.String" Then
            ' vPrices is ByRef, so the caller's variable now holds the fetched price array
            ' instead of the symbol string.
            vPrices = DivAdjPrices(vPrices)
            If vBasis.GetType.ToString = "System.String" Then
                ' Same for vBasis, so the caller's basis symbol is replaced by its price
                ' array.
                vBasis = DivAdjPrices(vBasis)
            End If
            CheckvPricesArray(vPrices)
            CheckvPricesArray(vBasis)
            Dim retobj = rsqLocal(vPrices, vBasis, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
            Return CSng(retobj)
        Else
            If vBasis.GetType.ToString = "System.String" Then
                vBasis = DivAdjPrices(vBasis)
            End If
            CheckvPricesArray(vPrices)
            CheckvPricesArray(vBasis)
            Dim retobj = rsqLocal(vPrices, vBasis, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
            Return CSng(retobj)
        End If
    End Function
    Private Function rsqLocal(ByRef prices() As Single, predicted() As Single, startday As Integer, maxnumdays As Integer)
        'correlation of data set 1 to data set 2
        'predicted(0) unused
        If startday < 1 Then
            Return -999900
        End If
        If maxnumdays < 1 Then
            Return -999900
        End If
        ' R squared is the square of the correlation of the two series' daily relative returns; a
        ' day whose earlier price is zero in either series is left out.
        Dim n As Integer = 0
        Dim sumx, sumy, sumxx, sumyy, sumxy As Double
        For x = startday + 1 To maxnumdays
            If prices(x - 1) <> 0 And predicted(x - 1) <> 0 Then
                Dim rx As Double = prices(x) / prices(x - 1) - 1
                Dim ry As Double = predicted(x) / predicted(x - 1) - 1
                n += 1
                sumx += rx
                sumy += ry
                sumxx += rx * rx
                sumyy += ry * ry
                sumxy += rx * ry
            End If
        Next
        Dim varx As Double = n * sumxx - sumx * sumx
        Dim vary As Double = n * sumyy - sumy * sumy
        If varx <= 0 Or vary <= 0 Then Return -999900
        Return (n * sumxy - sumx * sumy) ^ 2 / (varx * vary)
    End Function
    ''' <summary>
    ''' Standard Deviation - Daily volatility, for the given start and end date, of adjusted prices.
    ''' </summary>
    ''' <param name="vPrices">Security Price (Could be a SecurtyId (RIC,TICKR,...), an array of prices, or a reference to an artbitrary array of prices (In RAM))</param>
    ''' <param name="StartDate">Starting Date (as date, or integer)</param>
    ''' <param name="EndDate">End Date (as date, or integer)</param>
    ''' <returns>float, Daily Volatility between start and end date, adjusted for prices.</returns>
    ''' <remarks></remarks>
    Public Function SD(ByRef vPrices As Object, StartDate As Object, EndDate As Object) As Single
        If token = "" Then   'We CheckToken to use next available token...
            CheckErrorsFromWS("-5500000", "str")  'No Token available.
        End If
        If vPrices Is Nothing Then Return -1500000
        If vPrices.GetType.ToString = "System.String" Then
            Dim _vPrices() As Single = {}

            _vPrices = DivAdjPrices(vPrices)
            Dim result As Single = -9999

            result = SDLocal(_vPrices, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
            ' NaN is mapped to -99, which the caller sees as -0.99 after the division below.
            If result.ToString.ToUpper = "NAN" Then
                result = -99
            End If
            ' SDLocal works on a ×100 scale. This brings the result back to a fraction, and
            ' the -999 error from SDLocal becomes -9.99.
            Return result / 100
        Else
            CheckvPricesArray(vPrices)
            Dim result = SDLocal(vPrices, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
            If result.ToString.ToUpper = "NAN" Then
                result = -99
            End If
            Return result / 100
        End If
    End Function
    Private Function SDLocal(ByRef vPrices() As Single, NStart As Long, NEnd As Long) As Single

        'stnddev

        Dim sum As Single = 0
        Dim numDaysWithData As Long = 0

        ' Walks backward and pairs day i with day i-1, so NStart is only ever a divisor. A
        ' pair whose earlier price is zero is left out of both the sum and the count.
        For i = NEnd To NStart + 1 Step -1
            If vPrices(i - 1) <> 0 Then
                sum += (vPrices(i) / vPrices(i - 1))
                numDaysWithData += 1
            End If
        Next
        ' If no pair is usable, for example NEnd <= NStart or every earlier price is zero,
        ' this returns -999 before any division by zero.
        If numDaysWithData <> 0 Then
            sum /= numDaysWithData
        Else
            Return -999
        End If

        Dim sumSquareDifferences As Single = 0
        For i = NEnd To NStart + 1 Step -1
            If vPrices(i - 1) <> 0 Then
                sumSquareDifferences += (vPrices(i) / vPrices(i - 1) - sum) ^ 2
            End If
        Next

        sumSquareDifferences /= numDaysWithData

        ' Population standard deviation of the daily ratios, scaled by Sqrt(21.25) and then by
        ' 100. For example, ratios 1.01 and 0.99 give a mean of 1.00, a variance of 0.0001 and
        ' a deviation of 0.01, which becomes about 4.61 here and 0.0461 after SD divides by
        ' 100.
        SDLocal = Sqrt(sumSquareDifferences) * Sqrt(21.25) * 100


    End Function
    '================================================================================================ 
    Public Function Variance(ByRef vPrices() As Single, NStart As Long, NEnd As Long) As Single
        Dim i As Integer
        Dim numDaysWithData As Integer
        Dim mean As Single
        Dim sumSquareDifferences As Single
        Dim sum As Single

        sum = 0.0
        numDaysWithData = 0
        ' A day is included only when the previous day's price is non-zero, so the mean covers
        ' days NStart+1 to NEnd.
        For i = NEnd To NStart + 1 Step -1
            'count number of good days, we expect data every day... use it to average by
            If vPrices(i - 1) <> 0.0 Then
                sum += vPrices(i)
                numDaysWithData += 1
            End If
        Next
        If numDaysWithData <> 0 Then
            mean = sum / numDaysWithData
        Else
            Return -999
        End If

        sumSquareDifferences = 0.0
        For i = NEnd To NStart + 1 Step -1
            If vPrices(i - 1) <> 0.0 Then
                sumSquareDifferences += (vPrices(i) - mean) ^ 2
            End If
        Next
        sumSquareDifferences /= numDaysWithData
        Variance = Sqrt(sumSquareDifferences)
    End Function
    '================================================================================================ 
    '================================================================================================ 
    '================================================================================================ 
    ''' <summary>
    ''' Ulcer Index
    ''' </summary>
    ''' <param name="vPrices">Security Price (Could be a SecurtyId (RIC,TICKR,...), an array of prices, or a reference to an artbitrary array of prices (In RAM))</param>
    ''' <param name="StartDate">Starting Date (as date, or integer)</param>
    ''' <param name="EndDate">End Date (as date, or integer)</param>
    ''' <returns>float, Ulcer Index :: A risk adjusted return measure</returns>
    ''' <remarks></remarks>
    Public Function UlcerIndex(ByRef vPrices As Object, StartDate As Object, EndDate As Object) As Single
        If token = "" Then   'We CheckToken to use next available token...
            CheckErrorsFromWS("-5500000", "str")  'No Token available. 
        End If
        If vPrices Is Nothing Then Return -1500000
        If vPrices.GetType.ToString = "System.String" Then
            Dim _vPrices() As Single = {}

            _vPrices = DivAdjPrices(vPrices)
            Return UIlocal(_vPrices, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        Else
            CheckvPricesArray(vPrices)
            Dim marketDayStart As Integer
            Dim marketDayEnd As Integer

            ' Integer dates below 32387 are used directly as market-day indexes. Larger
            ' integers and real dates go through Date2MarketDay.
            If StartDate.GetType Is GetType(Int32) Then
                If StartDate < 32387 Then
                    marketDayStart = CInt(StartDate)
                Else
                    marketDayStart = Date2MarketDay(StartDate)
                End If
            Else
                marketDayStart = Date2MarketDay(StartDate)
            End If
            If EndDate.GetType Is GetType(Int32) Then
                If EndDate < 32387 Then
                    marketDayEnd = CInt(EndDate)
                Else
                    marketDayEnd = Date2MarketDay(EndDate)
                End If
            Else
                marketDayEnd = Date2MarketDay(EndDate)
            End If

            Return UIlocal(vPrices, marketDayStart, marketDayEnd)
        End If
    End Function
    Private Function UIlocal(ByRef prices() As Single, intStart As Integer, intEnd As Integer) As Single

        'Ulcer index
        Dim maxVal As Single = -10000.0
        Dim perDrawDown As Single
        Dim perDrawDown2Sum As Double = 0.0

        If intStart < 1 Then Return -9999
        If intEnd < 1 Then Return -9999
        If intStart >= intEnd Then Return -9999

        ' maxVal is the running peak, and each day adds the square of its fractional drop from
        ' that peak. For example, prices 100, 80, 90 give drops 0, 0.2, 0.1, whose squares sum
        ' to 0.05. With count 2 the result is Sqrt(0.025)*100, about 15.8.
        For x = intStart To intEnd
            If prices(x) > maxVal Then
                maxVal = prices(x)
            End If
            ' A peak of zero returns 0 instead of dividing by zero.
            If maxVal = 0.0 Then
                Return 0.0
            Else
                perDrawDown = 1 - prices(x) / maxVal
            End If

            perDrawDown2Sum += perDrawDown * perDrawDown
        Next

        ' The divisor is intEnd - intStart, one less than the number of days summed.
        Dim count As Integer = intEnd - intStart
        If count = 0 Then Return -9999
        Return Sqrt(perDrawDown2Sum / count) * 100.0
    End Function
    Public Function UPIndex(ByRef vPrices As Object, ByRef vBasis As Object, StartDate As Object, EndDate As Object) As Single
        If token = "" Then   'We CheckToken to use next available token...
            CheckErrorsFromWS("-5500000", "str")  'No Token available. 
        End If
        If vPrices Is Nothing Then Return -1500000
        If vBasis Is Nothing Then Return -1500000

        ' The dates become market-day indexes here because they are used below to index
        ' _vBasis directly.
        StartDate = Date2MarketDay(StartDate)
        EndDate = Date2MarketDay(EndDate)

        Dim _vPrices() As Single = {}
        Dim _vBasis() As Single = {}
        If vPrices.GetType.ToString = "System.String" Then
            ' Fetched prices go into locals, so unlike RSquared, the caller's arguments are
            ' left unchanged.
            _vPrices = DivAdjPrices(vPrices)
            If vBasis.GetType.ToString = "System.String" Then
                _vBasis = DivAdjPrices(vBasis)
            Else
                _vBasis = vBasis
            End If
            CheckvPricesArray(_vPrices)
            CheckvPricesArray(_vBasis)
            ' Only the basis prices at the start and end days are passed, so the basis array
            ' must cover both indexes.
            Return upiLocal(_vPrices, _vBasis(StartDate), _vBasis(EndDate), StartDate, EndDate)
        Else
            If vBasis.GetType.ToString = "System.String" Then
                _vBasis = DivAdjPrices(vBasis)
            Else
                _vBasis = vBasis
            End If
            CheckvPricesArray(_vBasis)
            Return upiLocal(vPrices, _vBasis(StartDate), _vBasis(EndDate), StartDate, EndDate)
        End If
    End Function
    Private Function upiLocal(ByRef prices() As Single, MMFstartprice As Single, MMFendprice As Single, startdate As Integer, enddate As Integer) As Single
        '  UPI    (performance - N yr with RF)/ulcerIndexN.Tags
        Dim perfvsratio As Single

        If startdate < 1 Then
            Return -999.99
        End If
        If enddate < 1 Then
            Return -999.99
        End If
        If startdate >= enddate Then
            Return -999.99
        End If
        '  get annualized returns (or for X years based on
        '  number of days between start and end)
        Dim perf = ANNlocal(prices(startdate), prices(enddate), startdate, enddate)
        Dim bondperf = ANNlocal(MMFstartprice, MMFendprice, startdate, enddate)
        Dim UIndex = UIlocal(prices, startdate, enddate)
        ' A non-positive Ulcer Index gives -999.99. This covers the -9999 error from UIlocal
        ' and a series that never falls below its peak, which scores 0.
        If UIndex <= 0 Then
            Return -999.99
        End If
        ' Excess annualized return over the basis, per unit of Ulcer Index.
        perfvsratio = (perf - bondperf) / UIndex

        Return perfvsratio
    End Function
    '================================================================================================ 
    '================================================================================================ 
    '================================================================================================ 
    ''' <summary>
    ''' Correlation
    ''' </summary>
    ''' <param name="vPrices">Security Price (Could be a SecurtyId (RIC,TICKR,...), an array of prices, or a reference to an artbitrary array of prices (In RAM))</param>
    ''' <param name="vBasis">MMF or Avg price for the prices that you delivered</param>
    ''' <param name="intCorLength">Elapsed days from the beginning of the series</param>
    ''' <param name="StartDate">Starting Date (as date, or integer)</param>
    ''' <param name="EndDate">End Date (as date, or integer)</param>
    ''' <returns>float, Correlation between two numerical series</returns>
    ''' <remarks></remarks>
    Public Function Correlation(ByRef vPrices As Object, ByRef vBasis As Object, intCorLength As Integer, StartDate As Object, EndDate As Object) As Single
        If token = "" Then   'We CheckToken to use next available token...
            CheckErrorsFromWS("-5500000", "str")  'No Token available. 
        End If
        If vPrices Is Nothing Then Return -1500000
        If vBasis Is Nothing Then Return -1500000
        Dim _vPrices() As Single = {}
        Dim _vBasis() As Single = {}
        If vPrices.GetType.ToString = "System.String" Then
            _vPrices = DivAdjPrices(vPrices)
            If vBasis.GetType.ToString = "System.String" Then
                _vBasis = DivAdjPrices(vBasis)
            Else
                _vBasis = vBasis
            End If
            CheckvPricesArray(_vPrices)
            CheckvPricesArray(_vBasis)
            Return corrLocal(_vPrices, _vBasis, intCorLength, Date2MarketDay(StartDate), Date2MarketDay(EndDate)) / 100
        Else
            If vBasis.GetType.ToString = "System.String" Then
                _vBasis = DivAdjPrices(vBasis)
            Else
                _vBasis = vBasis
            End If
            CheckvPricesArray(vPrices)
            CheckvPricesArray(_vBasis)
            Return corrLocal(vPrices, _vBasis, intCorLength, Date2MarketDay(StartDate), Date2MarketDay(EndDate)) / 100
        End If
    End Function
    Private Function corrLocal(ByRef prices() As Single, cor() As Single, corlength As Integer, startday As Integer, maxnumdays As Integer)
        'correlation of data set 1 to data set 2
        'This appears to be the correlation function
        'read more at http://www.vertex42.com/excelarticles/statistics/correlation.html
        Dim countSum As Integer = 0
        Dim corlimit As Integer = 0
        Dim corrMean As Single = 0.0
        Dim priceMean As Single = 0.0
        Dim sumSquareDiff1 As Single = 0.0
        Dim sumSquareDiff2 As Single = 0.0
        Dim crossProductSum As Single = 0.0
        Dim relativeReturnCor As Single = 0.0
        Dim relativeReturnPrice As Single = 0.0
        Dim corlimitnum As Integer = 0

        'predicted(0) unused
        If startday < 1 Then
            Return -999.99
        End If
        If maxnumdays < 1 Then
            Return -999.99
        End If
        ' A block longer than the whole range returns -999.99.
        If corlength > maxnumdays - startday Then
            Return -999.99
        End If
        '  Note that if corlength is specified by the user,
        '  it must be greater than 1, otherwise variance
        '  will be zero. If corlength is not set by user, it
        '  is set to 3 (trading days)
        If corlength <= 0 Then
            corlimit = 3
        Else
            corlimit = corlength
        End If

        ' Steps in blocks of corlimit days and takes each series' relative return over the
        ' block. For example, corlimit 3 from day 1 to day 10 uses days 1→4, 4→7 and 7→10.
        For i = startday To maxnumdays - corlimit Step corlimit
            '  if division by zero is possible with prices, or a block ends without a price, return error
            If cor(i) = 0 Or cor(i + corlimit) = 0 Then
                Return -999.99
            End If
            If prices(i) = 0 Or prices(i + corlimit) = 0 Then
                Return -999.99
            End If
            relativeReturnCor = (cor(i + corlimit) - cor(i)) / cor(i)
            relativeReturnPrice = (prices(i + corlimit) - prices(i)) / prices(i)
            corrMean += relativeReturnCor
            priceMean += relativeReturnPrice
            sumSquareDiff1 += relativeReturnCor * relativeReturnCor
            sumSquareDiff2 += relativeReturnPrice * relativeReturnPrice
            crossProductSum += relativeReturnCor * relativeReturnPrice
            countSum += 1
        Next

        ' n for the variance terms is the number of blocks.
        corlimitnum = countSum
        If corlimitnum = 0 Then Return -999.99
        '  calculate variance for price 1 and price 2
        Dim variance1 As Single = sumSquareDiff1 - corrMean * corrMean / corlimitnum
        Dim variance2 As Single = sumSquareDiff2 - priceMean * priceMean / corlimitnum
        Dim crossProd As Single = crossProductSum - corrMean * priceMean / corlimitnum
        ' A zero variance in either series would divide by zero in the final ratio, so it
        ' returns -999.99.
        If variance2 = 0 Then
            Return -999.99
        End If

        If variance1 = 0 Then
            Return -999.99
        End If

        ' Scaled by 100 here, and Correlation divides by 100 again before returning.
        Return (100 * (crossProd / System.Math.Sqrt(variance2 * variance1)))

    End Function
    ''' <summary>
    ''' Maximum Draw Down Calculation
    ''' </summary>
    ''' <param name="vPrices">Security Price (Could be a SecurtyId (RIC,TICKR,...), an array of prices, or a reference to an artbitrary array of prices (In RAM))</param>
    ''' <param name="StartDate">Starting Date (as date, or integer)</param>
    ''' <param name="EndDate">End Date (as date, or integer)</param>
    ''' <param name="Format">"ND" default. "B" for a string with the value and the start and end market days. "D" for a string with the start and end market days</param>
    ''' <returns>string (see format), Maximum draw down</returns>
    ''' <remarks></remarks>
    Public Function MaxDrawDown(ByRef vPrices As Object, StartDate As Object, EndDate As Object, Optional Format As String = "ND") As String

        ' Dates are converted before the Nothing check, so a bad date fails even when no
        ' prices are given.
        Dim marketDayStart As Integer = Date2MarketDay(StartDate)
        Dim marketDayEnd As Integer = Date2MarketDay(EndDate)


        If vPrices Is Nothing Then Return "1500000"
        If vPrices.GetType.ToString = "System.String" Then
            Dim _vPrices() As Single
            _vPrices = DivAdjPrices(vPrices)
            Return CStr(MaxDrawDownlocal(_vPrices, marketDayStart, marketDayEnd, Format))
        Else
            CheckvPricesArray(vPrices)
            Return CStr(MaxDrawDownlocal(vPrices, marketDayStart, marketDayEnd, Format))
        End If
    End Function
    Private Function MaxDrawDownlocal(vPrices() As Single, intS As Integer, intE As Integer, Format As String)

        'Find max drawdown percent
        Dim intStartDX = -1
        Dim intEndDX = -1

        '  analysis is done with zero based data
        Dim pl As New List(Of maxdrawpair)
        ' intS to intE must be valid indexes into vPrices. Each entry keeps its market day so
        ' the order survives the sort below.
        For nI = intS To intE
            Dim p As New maxdrawpair
            p.mktday = nI
            p.value = vPrices(nI)
            pl.Add(p)
        Next
        ' Sorted ascending by price. LINQ ordering is stable, so tied prices keep market-day
        ' order and the earliest day of the low wins.
        pl = (From i In pl Select i Order By i.value).ToList

        '  
        '  initialize price sort array
        '  store relative prices (relate to peak)
        '  start with the highest range first 
        '  store relative prices (relate to peak)
        '  not exactly like above
        '  start with the highest range first 
        '  run loop until no range value is found
        Dim maxdrdwn As Single = 99999.0
        ' x starts at 99999. If no drop is ever recorded, that value is returned, and the day
        ' indexes stay -1.
        Dim x As Single = maxdrdwn
        Dim drawdownpercent As Single = 0
        Dim maxvalue As Integer = 0
        Dim sortposHint As Integer = 0 ' optimization hint DxLowest2
        ' Scans each start day j against the day holding the lowest price after it. That low
        ' is looked up again only once j reaches it, and until then it stays the lowest
        ' remaining price.
        For j = intS To intE - 1
            '  at max price?
            If j >= maxvalue Then


                maxvalue = DxLowest2(pl, j, intE, sortposHint)
                ' -1 means no market day lies after j, so the scan stops.
                If maxvalue = -1 Then Exit For

            End If
            ' Drop from day j to the later low, relative to day j. For example, 100 falling to
            ' 75 gives -0.25. Only non-positive values count, and the most negative one is
            ' kept.
            drawdownpercent = (vPrices(maxvalue) - vPrices(j)) / vPrices(j)
            If drawdownpercent <= 0.0 Then
                If drawdownpercent < x Then     '  only capture greater draw downs
                    x = drawdownpercent
                    intStartDX = j         '  save start/end points
                    intEndDX = maxvalue
                End If
            End If

        Next
        ' "B" returns "value|startday|endday", "D" returns "startday|endday", and any other
        ' value returns just the drawdown.
        If Format = "B" Then
            Return (x.ToString & "|" & intStartDX.ToString & "|" & intEndDX.ToString)
        ElseIf Format = "D" Then
            Return (intStartDX.ToString & "|" & intEndDX.ToString)
        Else
            Return (x.ToString)
        End If

    End Function
    ''' <summary>
    ''' Returns the index of the smallest value in the range, the first one on ties because the
    ''' comparison is strict. An empty range returns -1.
    ''' </summary>
    Private Function DxLowest(ByRef p() As Single, _start As Integer, _end As Integer) As Integer
        Dim maxvalue As Single = Single.MaxValue
        Dim Pos As Integer = -1
        For nI = _start To _end
            If p(nI) < maxvalue Then
                Pos = nI
                maxvalue = p(nI)
            End If
        Next
        Return Pos
    End Function
    ''' <summary>
    ''' changes from getting sorted order with each call to getting it just 1 time
    ''' loopstart contributed 7/24/13 to run much faster - can set to 0 initially   
    ''' </summary>
    ''' <param name="p">The sorted List</param>
    ''' <param name="_start">starting point of range, record the market day >= this one</param>
    ''' <param name="_end">ending point of range, record mktday >= 'end of range
    ''' to only include asts at start of range, and those in the range</param>
    ''' <param name="loopstart">By tracking last position found, the algorithm can avoid looking at whole table each time</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DxLowest2(ByRef p As List(Of maxdrawpair), _start As Integer, _end As Integer, ByRef loopstart As Integer) As Integer
        'Return addr of first market day that's higher (lowest value 1st)
        '_end at end of range is actually not used in this, tossed to list enhanc
        Dim Pos As Integer = -1
        For nI = loopstart To p.Count - 1
            If p(nI).mktday > _start Then
                Pos = p(nI).mktday
                Exit For
            Else
                ' Entries at or before _start are skipped for good, which works only because
                ' callers pass _start in increasing order. sortposHint must be reset to 0 for
                ' each new scan.
                loopstart = nI  'start at last position found -1 next time called 
            End If
        Next
        Return Pos

    End Function
    Public Function MaxGain(ByRef vPrices As Object, StartDate As Object, EndDate As Object, Optional Format As String = "ND") As String

        ' Same order as MaxDrawDown: the dates are converted first, and Nothing returns the
        ' string "1500000".
        Dim marketDayStart As Integer = Date2MarketDay(StartDate)
        Dim marketDayEnd As Integer = Date2MarketDay(EndDate)

        If vPrices Is Nothing Then Return "1500000"
        If vPrices.GetType.ToString = "System.String" Then
            Dim _vPrices() As Single
            _vPrices = DivAdjPrices(vPrices)
            Return CStr(MaxGainlocal(_vPrices, marketDayStart, marketDayEnd, Format))
        Else
            CheckvPricesArray(vPrices)
            Return CStr(MaxGainlocal(vPrices, marketDayStart, marketDayEnd, Format))
        End If
    End Function


End Class
