Partial Public Class clssIxleRa

    ''' <summary>
    ''' Funds_SymName's branch for more than 100 tickers: posts them to method the way Make_POST3
    ''' does and returns its reply, one "TICKER|Name" line per ticker.
    ''' </summary>
    Private Function SymName_Directo(ByVal token As String, ByVal method As String, ByVal strSym() As String, ByVal guid As String) As String()
        Return Make_POST3(token, method, strSym, New String() {}, guid)
    End Function

    ''' <summary>
    ''' Fixed-rate tickers such as "5%" get the series that Futures_Contracts computes. A "%" ticker
    ''' with no number gets what Funds_DivAdjPrices gives an unknown symbol.
    ''' </summary>
    Private Function PctDivAdjPrices(ByVal p_sym() As p_cache) As List(Of p_cache)
        Dim rates() As p_cache = p_sym.Where(Function(x) IsNumeric(x.Ticker.Replace("%", "").Trim)).ToArray
        Dim rows() As String = Futures_Contracts(rates.Select(Function(x) x.Ticker).ToArray, False)
        For i = 0 To rates.Count - 1
            rates(i).prices = rows(i).Split("|"c).Select(Function(v) CSng(v)).ToArray
        Next
        For Each x In p_sym.Except(rates)
            x.prices = New Single(JDate.Count - 1) {}
            x.prices(0) = -1500000
            x.prices(1) = -1500000
        Next
        Return p_sym.ToList
    End Function

    ''' <summary>
    ''' Tickers with parentheses are symbols of the data service like any other.
    ''' </summary>
    Private Function ParenDivAdjPrices(ByVal p_sym() As p_cache) As List(Of p_cache)
        Dim prices()() As Single = Funds_DivAdjPrices(p_sym.Select(Function(x) x.Ticker).ToArray)
        For i = 0 To p_sym.Count - 1
            p_sym(i).prices = prices(i)
        Next
        Return p_sym.ToList
    End Function

    ''' <summary>
    ''' A ticker such as "5%" is a series growing at that rate a year, over 252 market days to the
    ''' year: names gives "5% a year", otherwise the series as "p0|p1|…|pN" rows.
    ''' </summary>
    Private Function Futures_Contracts(ByVal strSym() As String, ByVal names As Boolean) As String()
        Dim rslt(strSym.Count - 1) As String
        For i = 0 To strSym.Count - 1
            Dim rate As Double = CDbl(strSym(i).Replace("%", "").Trim)
            If names Then
                rslt(i) = rate & "% a year"
            Else
                Dim p(MaxNumDays()) As String
                p(0) = "0"
                For d = 1 To p.Count - 1
                    p(d) = CSng(100 * (1 + rate / 100) ^ ((d - 1) / 252)).ToString("R")
                Next
                rslt(i) = String.Join("|", p)
            End If
        Next
        Return rslt
    End Function

End Class
