' Holds the shared state and helpers of the partial class: result holders for indicator arrays,
' per-ticker cache records and caches, the date lookup arrays, the error-code table and the stored
' credentials. The date helpers turn a date, a yyyymmdd integer or a market-day index into a value
' from JD by scanning intDate and JD backwards from fixed starting indexes. JD and intDate must
' therefore be filled, aligned by index and ascending before any conversion runs. Web service
' replies pass through CheckErrorsFromWS, which loads the error table on first use and then either
' throws for a matched code or calls DBOpen again. CheckErrorFromDLL turns a WebException into a
' code shaped like the reply the caller expected. The cache helpers collect the tickers a cache
' lacks, and trim_list caps how many of them are requested at once.
Option Explicit On
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Threading
Imports Ionic.Zip
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Linq.Enumerable

Partial Public Class clssIxleRa


    ''' <summary>
    ''' Result holder with upper, lower, middle, sd and p arrays; nothing here allocates them, so
    ''' each stays Nothing until a caller assigns it.
    ''' </summary>
    Public Class BollBands
        Public upper As Single()
        Public lower As Single()
        Public middle As Single()
        Public sd As Single()
        Public p As Single()
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Result holder for k, d and p arrays, which stay Nothing until assigned.
    ''' </summary>
    Public Class clssStochastic
        Public k As Single()
        Public d As Single()
        Public p As Single()

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a market-day index with a value.
    ''' </summary>
    Private Class maxdrawpair
        Public mktday As Integer
        Public value As Single
        Public Sub New()
        End Sub
    End Class


    Private Class item_pair
        Public dte As Integer
        Public val As Single
        Public Sub New()
        End Sub
    End Class


    ''' <summary>
    ''' One text substitution: CheckStrForRestrictions replaces every occurrence of Old with Neww
    ''' for each entry in UrlCodes.
    ''' </summary>
    Private Class URLDecode
        Private _old As String = ""
        Private _New As String = ""

        Public Property Old() As String
            Get
                Return _old
            End Get
            Set(ByVal value As String)
                _old = value
            End Set
        End Property


        Public Property Neww() As String
            Get
                Return _New
            End Get
            Set(ByVal value As String)
                _New = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' The IXLERA_BASE environment variable overrides the default address. Service names are
    ''' appended directly, as in base &amp; "GetErrorCodes", so the value must end with a slash.
    ''' </summary>
    Private base As String = If(Environment.GetEnvironmentVariable("IXLERA_BASE"), "https://wsrest.service.example/service1/")
    Public token As String = ""
    ''' <summary>
    ''' JD, JDate, strDate and intDate are parallel by index: int2julian reads intDate(t) and
    ''' returns JD(t), and it takes its top index from JDate's length.
    ''' </summary>
    Public JD() As Integer = {}
    Public JDate() As Date = {}
    Public strDate() As String = {}
    Public intDate() As Integer = {}
    Private MUID As String = ""
    ''' <summary>
    ''' The three error arrays are parallel and start empty, so the first CheckErrorsFromWS call
    ''' loads them through FormatErrorCodes.
    ''' </summary>
    Protected Friend ErrorDesript(-1) As String
    Private ErrorCodesStr(-1) As String
    Private ErrorCodesNum(-1) As String
    ''' <summary>
    ''' A stable lock object is needed because ReDim in FormatErrorCodes swaps in new array
    ''' instances.
    ''' </summary>
    Private ReadOnly ErrorCodesLock As New Object
    Private UrlCodes As New List(Of URLDecode)

    ''' <summary>
    ''' These are the credentials CheckErrorsFromWS passes to DBOpen when it signs in again after
    ''' code "-5500000".
    ''' </summary>
    Private GlobalAcctNum As String = ""
    Private GlobalPassword As String = ""


    Public TimeOut As Int32 = 120000
    Public dteExpires As Date = #9/1/1988#
    Public IsFreeUser As Boolean = True
    ''' <summary>
    ''' Caches keyed or searched by ticker; ClearCache empties all seven of them.
    ''' </summary>
    Private fam_cache As New List(Of clssFam_cache)()
    Public p_cacheObj As New SortedList(Of String, clssP_cache)()
    Private yield_Cache As New SortedList(Of String, clssYeild1Y_cache)()
    Public shrsOutstanding_Cache As New SortedList(Of String, clssShrsOut_cache)()
    Public stMktDate_cache As New SortedList(Of String, clssStrtDate_cache)()
    Private relIndex_cache As New SortedList(Of String, clssRelIndex_cache)()
    Public symName_Cache As New SortedList(Of String, clssSymName_cache)()


    Private usagecontainer As New UsageRowSet

    ''' <summary>
    ''' CInt rounds, so "3.7" counts as valid; empty text, non-numbers and values outside Int32
    ''' raise an exception and give False.
    ''' </summary>
    Private Function Validate_Number(ByRef str As String) As Boolean
        Try
            Dim number As Int32 = CInt(str)
            Return True
        Catch ex As System.Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Accepts a Date, a COM wrapper, a yyyymmdd integer, a date serial or a market-day index, and
    ''' returns a JD value. Nothing, unparseable input and any exception all return 32387.
    ''' </summary>
    Private Function Julian(ByRef vDay As Object) As Integer
        Try
            Dim TestDate As Integer  'julian date to be returned
            Dim intTestDate As Integer 'variant date guaranteed to be a long integer
            If vDay Is Nothing Then Return 32387
            ' A COM object is unwrapped through its late-bound value property before the type
            ' tests.
            If vDay.GetType.ToString = "System.__ComObject" Then vDay = vDay.value
            If IsDate(vDay) Then  'valid date entered, find corresponding Julian Date
                Dim vdd As Date = CDate(vDay)
                ' The Double from ToOADate is rounded on assignment to the Integer.
                intTestDate = vdd.ToOADate 'set intTestDate to vDay integer date
            ElseIf IsNumeric(vDay) Then 'The Number of a Julian Date was passed
                ' Clamps the value so the assignment to an Integer cannot overflow.
                If vDay > Integer.MaxValue Then vDay = Integer.MaxValue
                intTestDate = vDay
            Else
                Return 32387 'passed in junk
            End If
            If intTestDate <= 0 Then intTestDate = 1
            Select Case intTestDate
                ' At or above this threshold the number is read as yyyymmdd; for example, 20050315
                ' goes to int2julian and comes back as the JD of the latest market day on or
                ' before it.
                Case Is >= 19880901 'changed 19920901 to 19880901
                    TestDate = int2julian(intTestDate) 'convert the integer date to Julian
                    Return TestDate
                ' A serial past the last table entry is clamped to the last JD value.
                Case Is > JD(Count(JD) - 1)
                    Return JD(Count(JD) - 1)
                Case Is > Count(JD) - 1
                    ' Between the table length and the last JD value, the number is read as a date
                    ' serial. It is snapped down to the latest JD entry not after it by way of its
                    ' index.
                    Return JD(julian2marketdate(intTestDate))

                Case Is >= 0 And (intTestDate <= (Count(JD) - 1))
                    Return JD(intTestDate)
                Case Else
                    Return 32387 'negative number or zero entered.
            End Select
        Catch ex As Exception
            Return 32387
        End Try
    End Function
    ''' <summary>
    ''' Returns the highest index i with JD(i) &lt;= julian, searching only the band picked by the
    ''' thresholds. For example, 34000 scans indexes 2000 down to 1000. This assumes JD is ascending
    ''' and long enough for the fixed start indexes and for MaxNumDays(). It returns 0 when no entry
    ''' in the band qualifies.
    ''' </summary>
    Private Function julian2marketdate(ByVal julian As Integer) As Integer
        If julian < 32387 Then Return 1
        Select Case julian
            Case Is <= 33830
                For i As Integer = 1000 To 1 Step -1
                    If JD(i) = julian Or JD(i) < julian Then Return i
                Next
            Case Is <= 35276
                For i As Integer = 2000 To 1000 Step -1
                    If JD(i) = julian Or JD(i) < julian Then Return i
                Next
            Case Is <= 36724
                For i As Integer = 3000 To 2000 Step -1
                    If JD(i) = julian Or JD(i) < julian Then Return i
                Next
            Case Is <= 38181
                For i As Integer = 4000 To 3000 Step -1
                    If JD(i) = julian Or JD(i) < julian Then Return i
                Next
            Case Is > 38181
                For i As Integer = MaxNumDays() To 4000 Step -1
                    If JD(i) = julian Or JD(i) < julian Then Return i
                Next
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Takes a yyyymmdd integer and returns the JD of the latest intDate entry on or before it. The
    ''' threshold only chooses where the backward scan starts: 20050610 starts at index 5042. A date
    ''' earlier than intDate(0) returns 0.
    ''' </summary>
    Private Function int2julian(ByVal int As Integer) As Integer
        Select Case int
            Case Is <= 19920901
                For t As Integer = 1012 To 0 Step -1
                    If intDate(t) <= int Then Return JD(t)
                Next
            Case Is <= 19980901
                For t As Integer = 2528 To 0 Step -1
                    If intDate(t) <= int Then Return JD(t)
                Next
            Case Is <= 20020901
                For t As Integer = 3532 To 0 Step -1
                    If intDate(t) <= int Then Return JD(t)
                Next
            Case Is <= 20080901
                For t As Integer = 5042 To 0 Step -1
                    If intDate(t) <= int Then Return JD(t)
                Next
            Case Is <= 20180901
                For t As Integer = 7561 To 0 Step -1
                    If intDate(t) <= int Then Return JD(t)
                Next
            Case Is > 20180901
                For t As Integer = JDate.Count - 1 To 0 Step -1
                    If intDate(t) <= int Then Return JD(t)
                Next
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Each entry must read "code|description". A missing "|" or a code CSng cannot parse throws,
    ''' and that exception is swallowed, which leaves the arrays resized but only filled up to the
    ''' failing entry.
    ''' </summary>
    Private Sub FormatErrorCodes(ByVal ErrorCodes() As String)
        Try
            ' The arrays are replaced below, so the lock is taken on an object that stays the same.
            SyncLock ErrorCodesLock
                SyncLock ErrorCodesStr
                    SyncLock ErrorDesript
                        ReDim ErrorCodesNum(Count(ErrorCodes) - 1)
                        ReDim ErrorCodesStr(Count(ErrorCodes) - 1)
                        ReDim ErrorDesript(Count(ErrorCodes) - 1)
                        Dim arrTmp() As String
                        For i As Integer = 0 To Count(ErrorCodes) - 1
                            arrTmp = ErrorCodes(i).Split("|")
                            ' The numeric column holds the code after a round trip through Single,
                            ' stored as text.
                            ErrorCodesNum(i) = CSng(arrTmp(0))
                            ErrorCodesStr(i) = arrTmp(0)
                            ErrorDesript(i) = arrTmp(1)
                        Next
                    End SyncLock
                End SyncLock
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' When IsTicker is set, a trimmed length over five returns "" straight away, even when EmptyOK
    ''' is False, so no error check is raised. An empty result with EmptyOK False goes to
    ''' CheckErrorsFromWS as "-1500000", which throws only if that code is in the table.
    ''' </summary>
    Private Function CheckStrForRestrictions(ByVal str As String, Optional ByVal EmptyOK As Boolean = False, Optional ByVal IsTicker As Boolean = True, Optional ByVal decode As Boolean = True) As String
        If IsTicker AndAlso str.Trim.Length > 5 Then Return ""
        If decode Then
            ' The query is lazy and its lambda reads str itself. Each later entry is therefore
            ' tested against the already replaced text, so entries apply in list order and one
            ' replacement can create or remove a match for a later one.
            For Each DecodeStr In From x In UrlCodes Where str.Contains(x.Old)
                str = str.Replace(DecodeStr.Old, DecodeStr.Neww)
            Next
        End If
        If EmptyOK OrElse str <> "" Then Return str
        CheckErrorsFromWS("-1500000", "str")
        Return str
    End Function

    ''' <summary>
    ''' Loads the error table on first use; a reply of 10 lines or fewer counts as failure. A result
    ''' that matches no code returns quietly, which is how ordinary data passes through. A matched
    ''' code throws, except "-5500000", which signs in again with the stored credentials and
    ''' returns with result set to the "-9000000" retry marker.
    ''' </summary>
    Private Sub CheckErrorsFromWS(ByRef result As Object, ByVal _type As String)
        ' Fewer than 10 loaded codes counts as not loaded, so a partly loaded table triggers
        ' another fetch.
        If ErrorCodesStr Is Nothing OrElse Count(ErrorCodesStr) < 10 Then
            Try
                Dim funct As String = base & "GetErrorCodes"
                Dim params As Object = New String() {"1"}
                Dim rslt() As String = make_call2(funct, params)
                If Count(rslt) > 10 Then
                    FormatErrorCodes(rslt)
                Else
                    Throw New Exception()
                End If
            Catch ex As Exception

                ' Any failure while loading becomes this exception, including a reply that was too
                ' short.
                Throw New ApplicationException("Timeout error on FT Lightning open. Please check your internet conntion or vist www.service.example for information on FT Lightning's servers.")
            End Try
        End If
        Dim errorIndex As Int32 = -1
        Select Case _type
            Case "str"
                ' Only the text before the first "|" is compared, so a "code|detail" reply still
                ' matches on its code.
                Dim code As String = result.ToString.Split("|").First
                For i As Int32 = 0 To Count(ErrorCodesStr) - 1
                    If code.ToString = ErrorCodesStr(i) Then
                        errorIndex = i
                        Exit For
                    End If
                Next
            Case "str()"
                For i As Int32 = 0 To Count(ErrorCodesStr) - 1
                    If result(0) = ErrorCodesStr(i) Then
                        errorIndex = i
                        Exit For
                    End If
                Next
            Case "number"
                For i As Int32 = 0 To Count(ErrorCodesStr) - 1
                    If result = ErrorCodesNum(i) Then
                        errorIndex = i
                        Exit For
                    End If
                Next
            Case "number()"
                For i As Int32 = 0 To Count(ErrorCodesStr) - 1
                    If result(0) = ErrorCodesNum(i) Then
                        errorIndex = i
                        Exit For
                    End If
                Next
            ' An unrecognised _type leaves errorIndex at -1, so the method returns without
            ' throwing.
            Case Else

        End Select
        If errorIndex <> -1 Then
            If ErrorCodesStr(errorIndex) = "-5500000" Then
                ' If DBOpen does not return 1, the check recurses with "-5000000", which throws
                ' when that code exists. Otherwise the caller receives the retry marker below.
                If DBOpen(GlobalAcctNum, GlobalPassword, GlobalAppID) <> 1 Then CheckErrorsFromWS("-5000000", "str")
                ' The marker takes the same shape as _type, so callers can test it the way they
                ' test a normal reply.
                Select Case _type
                    Case "str"
                        result = "-9000000"
                    Case "str()"
                        result = New String() {"-9000000"}
                    Case "number"
                        result = -9000000.0F
                    Case "number()"
                        result = New Single() {-9000000}
                End Select
                Return
            End If
        End If


        If errorIndex <> -1 Then
            ' Any detail after the last "|" of the reply is appended to the message.
            If result.ToString.Split("|").Count > 1 Then
                Throw New ApplicationException("Error " & ErrorCodesStr(errorIndex).ToString & ": " & ErrorDesript(errorIndex).ToString & "|" & result.ToString.Split("|").Last)
            Else
                Throw New ApplicationException("Error " & ErrorCodesStr(errorIndex).ToString & ": " & ErrorDesript(errorIndex).ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns an error code shaped like _type. A timeout gives -6000000. HTTP 400 or 413 gives the
    ''' status times -10000, so 400 gives -4000000 and 413 gives -4130000. Any other WebException
    ''' gives -4100000.
    ''' </summary>
    Private Function CheckErrorFromDLL(ByRef _ex As Exception, ByVal _type As Object) As Object 'special cases, called directly from make_call2 where we don't have a pointer to the dll/lib cls
        Try
            ' A non-WebException makes TryCast return Nothing, and reading Status then throws, so
            ' the Catch returns the -6000000 form. The same happens when the exception carries no
            ' Response.
            If (TryCast(_ex, System.Net.WebException)).Status = System.Net.WebExceptionStatus.Timeout Then
                Select Case _type.GetType.ToString
                    Case "System.String"
                        Return "-6000000"
                    Case "System.String[]"
                        Return New String() {"-6000000"}
                    Case Else
                        ' A type name containing "[" marks an array, so a Single() template still
                        ' receives an Integer array.
                        If _type.GetType.ToString.Contains("[") Then
                            Return New Integer() {-6000000}
                        Else
                            Return -6000000
                        End If
                End Select
            ElseIf (TryCast((DirectCast(_ex, System.Net.WebException)).Response, System.Net.HttpWebResponse)).StatusCode = Net.HttpStatusCode.BadRequest Or (TryCast((DirectCast(_ex, System.Net.WebException)).Response, System.Net.HttpWebResponse)).StatusCode = Net.HttpStatusCode.RequestEntityTooLarge Then
                Dim errNum As Integer = CType((TryCast((DirectCast(_ex, System.Net.WebException)).Response, System.Net.HttpWebResponse)).StatusCode, Int32) * -10000
                Select Case _type.GetType.ToString
                    Case "System.String"
                        Return errNum.ToString
                    Case "System.String[]"
                        Return New String() {errNum.ToString}
                    Case Else
                        If _type.GetType.ToString.Contains("[") Then
                            Return New Integer() {errNum}
                        Else
                            Return errNum
                        End If
                End Select
            Else
                Select Case _type.GetType.ToString
                    Case "System.String"
                        Return "-4100000"
                    Case "System.String[]"
                        Return New String() {"-4100000"}
                    Case Else
                        If _type.GetType.ToString.Contains("[") Then
                            Return New Integer() {-4100000}
                        Else
                            Return -4100000
                        End If
                End Select
            End If
        Catch ex As Exception
            Select Case _type.GetType.ToString
                Case "System.String"
                    Return "-6000000"
                Case "System.String[]"
                    Return New String() {"-6000000"}
                Case Else
                    If _type.GetType.ToString.Contains("[") Then
                        Return New Integer() {-6000000}
                    Else
                        Return -6000000
                    End If
            End Select
        End Try
    End Function


    ''' <summary>
    ''' Trims each entry of the caller's array in place. It adds the upper-cased symbol to List when
    ''' no cache item's late-bound Ticker equals it and it is not empty. Decode failures are
    ''' ignored, and repeated symbols are added repeatedly.
    ''' </summary>
    Private Function checkcache(ByVal strsym() As String, ByVal List As List(Of String), ByVal cache As IEnumerable(Of Object), Optional ByVal decode As Boolean = True) As List(Of String)
        Dim i As Int32 = 0
        ' Locks the cache instance itself, so code that fills the cache must lock the same object
        ' for this scan to see a consistent set.
        SyncLock cache
            For i = 0 To strsym.Count - 1
                strsym(i) = strsym(i).Trim
                If decode Then
                    Try
                        strsym(i) = CheckStrForRestrictions(strsym(i), True, decode)
                    Catch ex As Exception
                    End Try
                End If

                If (From p1 In cache Select p1 Where p1.Ticker = strsym(i)).ToArray.Count < 1 And strsym(i) <> "" Then List.Add(strsym(i).Trim.ToUpper)
            Next
        End SyncLock
        Return List
    End Function

    ''' <summary>
    ''' cache is late-bound and must offer ContainsKey, as the SortedList caches do. The lookup uses
    ''' the trimmed upper-case key, but the symbol is added exactly as given.
    ''' </summary>
    Private Function checkcache2(ByVal strsym() As String, ByVal List As List(Of String), ByRef cache As Object, Optional ByVal decode As Boolean = True) As List(Of String)
        SyncLock cache
            For i As Int32 = 0 To strsym.Count - 1
                If cache.ContainsKey(strsym(i).ToUpper.Trim) = False Then List.Add(strsym(i))
            Next
        End SyncLock
        Return List
    End Function

    ''' <summary>
    ''' Record for one ticker's prices, date range, name, rank, relative index and shares
    ''' outstanding.
    ''' </summary>
    Class p_cache
        Public prices() As Single
        Public intStartDate As Int32
        Public intEndDate As Int32
        Public Name As String
        Public Ticker As String
        Public Rank As String
        Public _RelIndex As String
        Public ShrsOut As Single
        Public key As Int32

        Public Sub New()

        End Sub
    End Class

    Sub New()

    End Sub

    Private Sub CheckvPricesArray(ByRef vPrices As Object)
        ' vPrices must have at least as many elements as JD. For example, with 8000 JD entries, a
        ' 7999-element array is sent to CheckErrorsFromWS as -1550000.
        If vPrices.length - 1 < Count(JD) - 1 Then CheckErrorsFromWS(-1550000, "number")
    End Sub

    ''' <summary>
    ''' Returns 1 on success and 0 if any Clear throws. No lock is taken, and usagecontainer is not
    ''' cleared.
    ''' </summary>
    Public Function ClearCache() As Int32
        Try
            fam_cache.Clear()
            relIndex_cache.Clear()
            p_cacheObj.Clear()
            stMktDate_cache.Clear()
            symName_Cache.Clear()
            shrsOutstanding_Cache.Clear()
            yield_Cache.Clear()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Sub trim_list(ByRef lst As List(Of String), ByRef str_sym() As String)
        ' Keeps the first MaxGet symbols: with a MaxGet of 100 and 130 in lst, entries 100 to 129
        ' are cut. Each cut symbol also loses its first exact-text match in str_sym.
        If lst.Count > MaxGet Then
            Dim str_removedList As List(Of String) = (lst.GetRange(MaxGet, lst.Count - MaxGet))
            lst.RemoveRange(MaxGet, lst.Count - MaxGet)
            Dim strSymList As List(Of String) = str_sym.ToList
            For i As Int32 = str_removedList.Count - 1 To 0 Step -1
                strSymList.Remove(str_removedList(i))
            Next
            str_sym = strSymList.ToArray
        End If
    End Sub

    ''' <summary>
    ''' Cache record for one ticker's price array, stored in p_cacheObj.
    ''' </summary>
    Public Class clssP_cache
        Public Ticker As String
        Public p As Single()
        Public Sub New()
        End Sub
    End Class

    Public Class clssSymName_cache
        Public Ticker As String
        Public Name As String
        Public Sub New()
        End Sub
    End Class

    Public Class clssShrsOut_cache
        Public Ticker As String
        Public Num As Double
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Cache record for one ticker's value at date dte, stored in yield_Cache.
    ''' </summary>
    Public Class clssYeild1Y_cache
        Public Ticker As String
        Public dte As Integer
        Public Value As Double
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Cache record for one ticker's start date, stored in stMktDate_cache.
    ''' </summary>
    Public Class clssStrtDate_cache
        Public Ticker As String
        Public StartDate As Integer
        Public Sub New()
        End Sub
    End Class

    Public Class clssRelIndex_cache
        Public Ticker As String
        Public RelIndex As String
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Cache record mapping a Family string to its stored result text.
    ''' </summary>
    Class clssFam_cache
        Public Family As String
        Public rslt As String
        Public Sub New()
        End Sub
    End Class

End Class
