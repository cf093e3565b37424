' Computes technical indicators over daily price series: exponential and simple moving averages,
' RSI, alpha, beta, Bollinger bands and stochastics. Each public function accepts either a string
' or a Single array. A string is turned into a price array by DivAdjPrices. An array is passed
' through CheckvPricesArray. The dates are mapped by Date2MarketDay to array indices, and a
' private Local helper does the math. Errors come back as sentinel values: -1500000 for a missing
' input, and negative codes from the helpers. Bollinger builds on simpleLocal, alpha on betaLocal,
' and the stochastic runs its own intermediate arrays through the public MovingAvg.
Imports ixleRa.clssUtility
Imports ixleRa.clssUtility.PortfolioComponent

Partial Public Class clssIxleRa

    ''' <summary>
    ''' On the string path the dates go through convert_date before Date2MarketDay, as in RSI and
    ''' SimpleMovingAvg; Alpha, Beta, Bollinger and Stochastic pass their dates straight to
    ''' Date2MarketDay.
    ''' </summary>
    Function MovingAvg(ByRef vPrices As Object, ByVal SmoothDays As Integer, ByVal StartDate As Object, ByVal EndDate As Object) As Single()

        ' An empty token is handed to CheckErrorsFromWS with code -5500000; every public function
        ' here opens with the same check.
        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        ' A missing input yields a one-element array holding -1500000, so callers must check the
        ' length or first value before treating the result as a series.
        If vPrices Is Nothing Then Return New Single() {-1500000}
        If vPrices.GetType.ToString = "System.String" Then
            StartDate = convert_date(StartDate.ToString)
            EndDate = convert_date(EndDate.ToString)
            Return expLocal(DivAdjPrices(vPrices), SmoothDays, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        Else
            CheckvPricesArray(vPrices)
            Return expLocal(CType(vPrices, Single()), SmoothDays, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        End If

    End Function

    ''' <summary>
    ''' Errors come back as one-element arrays: -2 for a bad end index, -3 for a bad start index, -4
    ''' for a non-positive smoothing length. On success the output has the same length as prices,
    ''' with zeros outside startday..maxnumdays.
    ''' </summary>
    Private Function expLocal(ByRef prices() As Single, ByVal SmoothLength As Integer, ByVal startday As Integer, ByVal maxnumdays As Integer) As Single()
        Dim counter As Integer
        Dim exponential(prices.Count - 1) As Single

        If maxnumdays < 1 Then Return New Single() {-2}
        If startday < 1 Then Return New Single() {-3}
        If SmoothLength <= 0 Then Return New Single() {-4}
        Dim sum As Single = 0
        ' For SmoothLength 9, ScaleFactor is 2/10 = 0.2 and deductor is 0.8, so each step keeps
        ' 80% of the running value and adds 20% of the new price.
        Dim ScaleFactor As Single = 2 / (SmoothLength + 1)
        Dim deductor As Single = 1 - ScaleFactor
        ' Seeding with the first price makes the value at startday equal that price exactly (0.2p
        ' + 0.8p = p).
        sum = prices(startday)
        For counter = startday To maxnumdays
            sum = prices(counter) * ScaleFactor + sum * (deductor)
            exponential(counter) = sum
        Next
        ' Index 0 copies index 1; when startday is above 1, index 1 was never filled and both stay
        ' 0.
        exponential(0) = exponential(1)
        Return exponential
    End Function

    Function RSI(ByVal vPrices As Object, ByVal NDays As Integer, ByVal StartDate As Object, ByVal EndDate As Object) As Single()


        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        If vPrices Is Nothing Then Return New Single() {-1500000}

        If vPrices.GetType.ToString = "System.String" Then
            StartDate = convert_date(StartDate.ToString)
            EndDate = convert_date(EndDate.ToString)
            Return rsiLocal(DivAdjPrices(vPrices), NDays, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        Else
            CheckvPricesArray(vPrices)
            Return rsiLocal(CType(vPrices, Single()), NDays, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        End If

    End Function
    ''' <summary>
    ''' The RSI parameter is the period length, held as a Double. Arrays are sized from JD.Count
    ''' rather than from prices.
    ''' </summary>
    Private Function rsiLocal(ByRef prices() As Single, ByVal RSI As Double, ByVal startday As Integer, ByVal enddate As Integer) As Single()
        Dim daycounter As Integer
        Dim SumofGains As Double = 0
        Dim SumofLoses As Double = 0
        Dim difference As Double
        Dim RSIArray(JD.Count - 1) As Single
        Dim AvgLoses(JD.Count - 1) As Single
        Dim AvgGains(JD.Count - 1) As Single

        ' A period below 1, or longer than the days left after startday, returns the full zero
        ' array with -6 at index 0. The other helpers return one-element error arrays instead.
        If RSI < 1 Or RSI > (MaxNumDays() - startday) Then
            RSIArray(0) = -6
            Return RSIArray
        End If
        ' Seeds the averages from the first RSI differences, lower index minus higher index, and
        ' stores them at startday - 1 so the smoothing loop can read a previous day's value.
        For daycounter = startday To (startday + RSI - 1)
            difference = prices(daycounter) - prices(daycounter + 1)
            If difference > 0 Then
                SumofGains = SumofGains + difference
            ElseIf difference < 0 Then
                SumofLoses = SumofLoses + Math.Abs(difference)
            End If
        Next daycounter
        AvgGains(startday - 1) = SumofGains / RSI
        AvgLoses(startday - 1) = SumofLoses / RSI
        Dim todayRSI As Double
        For daycounter = startday To enddate
            ' Same sign convention as the seed, lower index minus higher. A positive value feeds
            ' AvgGains and a negative one feeds AvgLoses as its magnitude.
            todayRSI = prices(daycounter - 1) - prices(daycounter)
            If todayRSI <> 0 Then
                If todayRSI > 0 Then
                    ' Smoothing is new = (old*(N-1) + move)/N. With N 14, an old AvgGains of 1.4
                    ' and a move of 0.7, the result is (18.2 + 0.7)/14 = 1.35.
                    AvgGains(daycounter) = (((AvgGains(daycounter - 1) * (RSI - 1)) + todayRSI) / RSI)
                    AvgLoses(daycounter) = (((AvgLoses(daycounter - 1) * (RSI - 1)) + 0) / RSI)
                Else
                    AvgGains(daycounter) = (((AvgGains(daycounter - 1) * (RSI - 1)) + 0) / RSI)
                    AvgLoses(daycounter) = (((AvgLoses(daycounter - 1) * (RSI - 1)) + Math.Abs(todayRSI)) / RSI)
                End If
            Else
                ' A flat day decays both averages by (N-1)/N, so 1.4 becomes 1.3 for N 14.
                AvgLoses(daycounter) = (((AvgLoses(daycounter - 1) * (RSI - 1)) + 0) / RSI)
                AvgGains(daycounter) = (((AvgGains(daycounter - 1) * (RSI - 1)) + 0) / RSI)
            End If
            ' RSI = 100 - 100 / (RS + 1), written as 100 * rises / (rises + drops), so a stretch with
            ' no drops gives 100 and one with no moves at all stays 0.
            If AvgGains(daycounter) + AvgLoses(daycounter) <> 0 Then RSIArray(daycounter) = CSng(100 * AvgLoses(daycounter) / (AvgGains(daycounter) + AvgLoses(daycounter)))
        Next daycounter
        ' Within the requested range, a 0 is replaced by 1. That covers days where AvgLoses is
        ' zero or both averages are zero. Days outside the range stay 0.
        For daycounter = startday To enddate
            If RSIArray(daycounter) = 0 Then RSIArray(daycounter) = 1
        Next daycounter
        Return RSIArray
    End Function


    Public Function SimpleMovingAvg(ByVal vPrices As Object, ByVal SmoothDays As Integer, ByVal StartDate As Object, ByVal EndDate As Object) As Single()

        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        If vPrices Is Nothing Then Return New Single() {-1500000}

        If vPrices.GetType.ToString = "System.String" Then
            StartDate = convert_date(StartDate.ToString)
            EndDate = convert_date(EndDate.ToString)
            Return simpleLocal(DivAdjPrices(vPrices), SmoothDays, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        Else
            CheckvPricesArray(vPrices)
            Return simpleLocal(CType(vPrices, Single()), SmoothDays, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        End If
    End Function
    ''' <summary>
    ''' A simple moving average kept as a running window sum, with output the same length as prices.
    ''' Errors come back as one-element arrays: -3 for a bad start, -2 for a bad end, -7 for a
    ''' period below 1 or above maxnumdays.
    ''' </summary>
    Private Function simpleLocal(ByRef prices() As Single, ByVal period As Integer, ByVal startday As Integer, ByVal maxnumdays As Integer) As Single()
        Dim daycounter As Integer
        Dim average(prices.Count - 1) As Single
        Dim previousdays As Integer = startday - period
        Dim sum As Single = 0

        If startday < 1 Then Return New Single() {-3}
        If maxnumdays < 1 Then Return New Single() {-2}
        If period < 1 Or period > maxnumdays Then Return New Single() {-7}

        ' When there are too few days before startday for a full window, the sum is seeded as if
        ' every slot held prices(startday). For the next period days, only each price's difference
        ' from that seed is added. Period 3 with prices 10, 12, 11 from day 1 gives averages 10,
        ' 10.67, 11.
        If previousdays < 1 Then
            sum = prices(startday) * period
            For daycounter = startday To (period + startday)
                sum += (prices(daycounter) - prices(startday))
                average(daycounter) = sum / period
            Next daycounter
        Else : For daycounter = previousdays To (startday - 1)
                sum += prices(daycounter)
            Next
        End If
        ' This loop starts wherever the branch left daycounter, because a finished For leaves its
        ' counter one past the end. That is startday after the history branch and period +
        ' startday + 1 after the seeded one. Each step adds the new price and drops the one period
        ' days back, so day 10 turns days 7-9 into days 8-10.
        For daycounter = daycounter To maxnumdays
            sum += prices(daycounter) - prices(daycounter - period)
            average(daycounter) = sum / period
        Next daycounter
        Return average
    End Function

    ''' <summary>
    ''' vPrices and vBasis are ByRef, so a caller's string variables are replaced by the
    ''' DivAdjPrices arrays.
    ''' </summary>
    Function Alpha(ByRef vPrices As Object, ByRef vBasis As Object, ByVal corlen As Integer, ByVal StartDate As Object, ByVal EndDate As Object) As Single

        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        If vPrices Is Nothing Then Return -1500000
        If vBasis Is Nothing Then Return -1500000

        If vPrices.GetType.ToString = "System.String" Then
            vPrices = DivAdjPrices(vPrices)
            If vBasis.GetType.ToString = "System.String" Then vBasis = DivAdjPrices(vBasis)
            CheckvPricesArray(vPrices)
            CheckvPricesArray(vBasis)
            Return alphaLocal(CType(vPrices, Single()), CType(vBasis, Single()), corlen, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        Else
            If vBasis.GetType.ToString = "System.String" Then vBasis = DivAdjPrices(vBasis)
            CheckvPricesArray(vPrices)
            CheckvPricesArray(vBasis)
            Return alphaLocal(CType(vPrices, Single()), CType(vBasis, Single()), corlen, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        End If
    End Function
    Private Function alphaLocal(ByRef prices() As Single, ByVal basis() As Single, ByVal corrlen As Integer, ByVal startday As Integer, ByVal maxnumdays As Integer) As Object
        If startday < 1 Then Return -999900
        If maxnumdays < 1 Then Return -999900
        ' Only the start and end indices enter these returns; prices in between have no effect.
        Dim percentchangesecurity As Double = (prices(maxnumdays) - prices(startday)) / prices(startday)
        Dim percentchangeport As Double = (basis(maxnumdays) - basis(startday)) / basis(startday)
        ' The risk-free return comes from the series DivAdjPrices returns for a fixed symbol,
        ' indexed with the same day numbers as the other two.
        Dim vmmxxPricesArray() As Single = DivAdjPrices("VMMXX")
        Dim percentchangeriskfree As Double = (vmmxxPricesArray(maxnumdays) - vmmxxPricesArray(startday)) / vmmxxPricesArray(startday)
        ' Dividing by 100 turns betaLocal's -999900 error into -9999, the value tested next.
        Dim local_beta As Single = betaLocal(prices, basis, corrlen, startday, maxnumdays) / 100
        ' The beta helper's -999900 error is passed on as alpha's own.
        If local_beta = -9999 Then Return -999900
        ' Security return minus the beta-expected return. With a 10% security, 8% basis, 2%
        ' risk-free and beta 1.2: 0.10 - (0.02 + 1.2 * 0.06) = 0.008.
        Return percentchangesecurity - (percentchangeriskfree + local_beta * (percentchangeport - percentchangeriskfree))
    End Function

    ''' <summary>
    ''' As in Alpha, the ByRef inputs may come back as arrays. The result is betaLocal divided by
    ''' 100, so its -999900 error reaches callers as -9999.
    ''' </summary>
    Function Beta(ByRef vPrices As Object, ByRef vBasis As Object, ByVal intCorLength As Integer, ByVal StartDate As Object, ByVal EndDate As Object) As Single

        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        If vPrices Is Nothing Then Return -1500000
        If vBasis Is Nothing Then Return -1500000

        If vPrices.GetType.ToString = "System.String" Then
            vPrices = DivAdjPrices(vPrices)
            If vBasis.GetType.ToString = "System.String" Then vBasis = DivAdjPrices(vBasis)
            CheckvPricesArray(vPrices)
            CheckvPricesArray(vBasis)
            Return betaLocal(CType(vPrices, Single()), CType(vBasis, Single()), intCorLength, Date2MarketDay(StartDate), Date2MarketDay(EndDate)) / 100
        Else
            If vBasis.GetType.ToString = "System.String" Then vBasis = DivAdjPrices(vBasis)
            CheckvPricesArray(vPrices)
            CheckvPricesArray(vBasis)
            Return betaLocal(CType(vPrices, Single()), CType(vBasis, Single()), intCorLength, Date2MarketDay(StartDate), Date2MarketDay(EndDate)) / 100
        End If
    End Function
    ''' <summary>
    ''' Beta is correlation times the ratio of the two standard deviations, all taken over
    ''' startday..maxnumdays. corlength must fit inside that span or -999900 is returned.
    ''' </summary>
    Private Function betaLocal(ByRef prices() As Single, ByVal cor() As Single, ByVal corlength As Integer, ByVal startday As Integer, ByVal maxnumdays As Integer) As Object
        If startday < 1 Then Return -999900
        If maxnumdays < 1 Then Return -999900
        If corlength > (maxnumdays - startday) Then Return -999900
        Dim correlation As Double = corrLocal(prices, cor, corlength, startday, maxnumdays)
        Dim standarddeviation As Double = SDLocal(prices, startday, maxnumdays)
        Dim corstandarddeviation As Double = SDLocal(cor, startday, maxnumdays)
        Return correlation * standarddeviation / corstandarddeviation
    End Function

    Function Bollinger(ByRef vPrices As Object, ByVal intMALength As Integer, ByVal SDLength As Integer, ByVal StartDate As Object, ByVal EndDate As Object) As BollBands

        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        ' A missing input returns a BollBands with -1500000 in middle and the other fields left
        ' unset.
        If vPrices Is Nothing Then
            Dim tmpBollBands As New BollBands
            tmpBollBands.middle = New Single() {-1500000}
            Return tmpBollBands
        End If

        If vPrices.GetType.ToString = "System.String" Then
            vPrices = DivAdjPrices(vPrices)
            CheckvPricesArray(vPrices)
            Return bollingerLocal(CType(vPrices, Single()), intMALength, SDLength, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        Else
            CheckvPricesArray(vPrices)
            Return bollingerLocal(CType(vPrices, Single()), intMALength, SDLength, Date2MarketDay(StartDate), Date2MarketDay(EndDate))
        End If

    End Function
    Private Function bollingerLocal(ByRef prices() As Single, ByVal intMALength As Integer, ByVal SDLength As Integer, ByVal startday As Integer, ByVal maxnumdays As Integer) As Object
        ' Three separate simpleLocal calls give three independent arrays. This matters because
        ' upper and lower are shifted in place below, and one shared array would move every band.
        Dim MiddleBBand() As Single = simpleLocal(prices, intMALength, startday, maxnumdays)
        Dim upper() As Single = simpleLocal(prices, intMALength, startday, maxnumdays)
        Dim lower() As Single = simpleLocal(prices, intMALength, startday, maxnumdays)
        ' simpleLocal reports an error as a one-element array, passed on as the middle band.
        If MiddleBBand.Count = 1 Then Return New BollBands With {.middle = MiddleBBand}
        Dim maSD(lower.Count - 1) As Single
        ' maSD(counter) is Variance over the window ending at counter. The first intMALength days
        ' copy the first full-window value at intMALength + 1.
        For counter = (1 + intMALength) To maSD.Count - 1
            maSD(counter) = Variance(prices, counter - intMALength, counter)
        Next
        For counter = 1 To intMALength
            maSD(counter) = maSD(intMALength + 1)
        Next
        Dim stddevs As Single
        For counter = 1 To upper.Count - 1
            ' SDLength acts as a multiplier on maSD, not as a day count: middle 50, maSD 2 and
            ' SDLength 2 give upper 54 and lower 46.
            stddevs = maSD(counter) * SDLength
            upper(counter) += stddevs
            lower(counter) -= stddevs
        Next
        ' Index 0 of each band mirrors index 1.
        upper(0) = upper(1)
        lower(0) = lower(1)
        MiddleBBand(0) = MiddleBBand(1)
        Dim bands As New BollBands
        bands.lower = lower
        bands.upper = upper
        bands.middle = MiddleBBand
        bands.sd = maSD
        Return bands
    End Function

    Function Stochastic(ByRef vPrices As Object, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal StartDate As Object, ByVal EndDate As Object) As clssStochastic
        Dim Stoch As clssStochastic

        If token = "" Then CheckErrorsFromWS("-5500000", "str")
        ' A missing input returns a clssStochastic with -1500000 in both k and d.
        If vPrices Is Nothing Then
            Stoch = New clssStochastic
            Stoch.k = New Single() {-1500000}
            Stoch.d = New Single() {-1500000}
            Return Stoch
        End If

        If vPrices.GetType.ToString = "System.String" Then
            vPrices = DivAdjPrices(vPrices)
            CheckvPricesArray(vPrices)
            Return StochasticLocal(CType(vPrices, Single()), p1, p2, p3, Date2MarketDay(StartDate), Date2MarketDay(EndDate))

        Else
            CheckvPricesArray(vPrices)
            Return StochasticLocal(CType(vPrices, Single()), p1, p2, p3, Date2MarketDay(StartDate), Date2MarketDay(EndDate))

        End If
    End Function
    Private Function StochasticLocal(ByRef prices() As Single, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal startday As Integer, ByVal endday As Integer) As Object
        'NOTE: THE P-VALUES ARE THE THREE DAY COUNT VALUES OF STOCHASTICS.  YOU PASS THESE IN.  P1 IS USUALLY 5 IN THE FAST STOCHASTIC.  IT IS ALSO NORMALLY 3 IN THE P3 VARIABLE.  IN THE SLOW VARIABLE, P1 EQUALS P2
        Dim StochD(MaxNumDays()) As Single
        Dim localK(MaxNumDays()) As Single
        Dim allAddsSubs(MaxNumDays()) As Single
        Dim allAddsSubs2(MaxNumDays()) As Single
        Dim longestK(MaxNumDays()) As Single
        Dim longestK2(MaxNumDays()) As Single

        Dim daycounter As Integer

        ' The start moves back by ten p1 windows, so the averages below have already run over
        ' those days by the requested start. It never goes below 1 + p1, the first day whose
        ' lookback starts at index 1. With p1 5, startday 100 becomes 50 and startday 30 becomes
        ' 6.
        If startday < p1 * 10 Then
            startday = 1 + p1
        Else
            startday -= p1 * 10
        End If
        For daycounter = startday To endday
            ' Low and high come from the window daycounter - p1 to daycounter. Close minus low
            ' becomes the numerator series and high minus low the denominator series.
            Dim dailylow As Single = CType(LowRange(prices, daycounter - p1, daycounter, "ND"), Single)
            Dim dailyhigh As Single = CType(HighRange(prices, daycounter - p1, daycounter, "ND"), Single)
            Dim dailyclose As Single = prices(daycounter)
            allAddsSubs(daycounter) = dailyclose - dailylow
            allAddsSubs2(daycounter) = dailyhigh - dailylow
            ' A flat window would give a range of 0; 0.001 keeps it positive. Because the
            ' exponential average blends values convexly, the smoothed denominator below stays
            ' positive too.
            If allAddsSubs2(daycounter) <= 0 Then allAddsSubs2(daycounter) = 0.001
        Next daycounter


        ' Both series are smoothed with p2 by the public MovingAvg, which receives the day indices
        ' directly as its date arguments. The returned arrays replace the preallocated ones.
        longestK = MovingAvg(allAddsSubs, p2, startday, endday)
        longestK2 = MovingAvg(allAddsSubs2, p2, startday, endday)
        For daycounter = startday To endday
            ' A smoothed close-minus-low of 3 over a smoothed range of 4 gives 75.
            Dim localStoc As Single = 100 * longestK(daycounter) / longestK2(daycounter)
            StochD(daycounter) = localStoc
        Next daycounter
        ' Smoothing the ratio again with p3 gives d. The raw ratio is returned as k and the input
        ' prices as p.
        localK = MovingAvg(StochD, p3, startday, endday)
        Dim Stoch As New clssStochastic
        Stoch.p = prices
        Stoch.d = localK
        Stoch.k = StochD


        Return Stoch
    End Function

End Class
