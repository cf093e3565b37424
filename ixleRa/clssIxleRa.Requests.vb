' Sends this class's requests to the web service and turns the replies into arrays, names, flags
' or chart URLs. Funds_RelIndex and Funds_SymName first ask checkcache2 which tickers still need
' fetching and post only those. They store the replies in a shared dictionary under SyncLock, then
' answer every input from that dictionary, writing "-1500000" where nothing was found. SymName
' sorts its inputs by shape, runs the lookups in parallel and restores input order by rank. The
' transport helpers take a sample object whose runtime type decides what the reply is deserialized
' into, and they pass any exception to CheckErrorFromDLL.
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Xml

Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Partial Public Class clssIxleRa


    ''' <summary>
    ''' Returns one RelIndex string per input symbol, in input order. Uncached symbols go out
    ''' together in one pipe-joined request, and the reply array is matched to them by position, so
    ''' tmp(i) belongs to list(i).
    ''' </summary>
    Private Function Funds_RelIndex(ByVal strSym() As String) As String()
        ' A blank token is reported with the code "-5500000" before any cache or network work.
        If token = "" Then Call CheckErrorsFromWS("-5500000", "str")


        ' checkcache2 works on this copy, x, while the final loop reads the caller's strSym.
        Dim x(strSym.Count - 1) As String
        Array.Copy(strSym, x, strSym.Count)

        Dim list As New List(Of String)
        Dim strTickers(x.Count - 1) As String


        ' Only the tickers returned by checkcache2 are fetched, so a call whose symbols are all
        ' cached makes no request.
        list = checkcache2(x, list, relIndex_cache, False)


        If list.Count > 0 Then
            ' The pipe-joined tickers travel in the vPrices slot, and the date arguments are
            ' Nothing; the sample {"1"}, a String array, makes the reply deserialize as String().
            Dim tmp As String() = Make_POST2("RelIndex", token, Nothing, Nothing, Nothing, String.Join("|", list), Nothing, {"1"})
            ' The retry marker repeats the same request once.
            If tmp(0) = "-9000000" Then tmp = Make_POST2("RelIndex", token, Nothing, Nothing, Nothing, String.Join("|", list), Nothing, {"1"})

            ' Keys are stored trimmed and uppercased. The ContainsKey test skips a ticker that
            ' another caller cached meanwhile, since Dictionary.Add throws on a duplicate key.
            SyncLock relIndex_cache
                For i = 0 To list.Count - 1
                    Dim v As New clssRelIndex_cache
                    v.Ticker = list(i).ToString.ToUpper.Trim
                    v.RelIndex = tmp(i)
                    If Not relIndex_cache.ContainsKey(v.Ticker.Trim.ToUpper) Then
                        relIndex_cache.Add(v.Ticker, v)
                    End If
                Next
            End SyncLock
        End If


        ' Every input is answered from the cache, so fresh and previously cached values come back
        ' the same way.
        SyncLock relIndex_cache
            Dim n As clssRelIndex_cache = Nothing
            For i = 0 To strSym.Count - 1
                ' The lookup key is trimmed and uppercased to match how entries were stored.
                relIndex_cache.TryGetValue(strSym(i).Trim.ToUpper, n)
                If n IsNot Nothing Then
                    strTickers(i) = n.RelIndex.ToString.ToUpper
                Else
                    ' "-1500000" stands for a symbol that has no entry in the cache after the
                    ' fetch.
                    strTickers(i) = "-1500000"
                End If
            Next
        End SyncLock

        Return strTickers
    End Function

    ''' <summary>
    ''' Wraps the array overload for one symbol and falls back to "-1500000" if the result array is
    ''' empty.
    ''' </summary>
    Public Function SymName(ByVal strSym As String) As String
        Dim s() As String = SymName({strSym})
        If s.Count > 0 Then
            Return s(0)
        End If
        Return "-1500000"
    End Function


    ''' <summary>
    ''' Names each symbol. Inputs are split into three groups by their text, each group is resolved
    ''' by its own batch call in parallel, and the results are put back in input order.
    ''' </summary>
    Public Function SymName(ByVal strSym() As String) As String()

        Dim tickers As New List(Of p_cache)

        For i = 0 To strSym.Count - 1
            Dim item As New p_cache
            ' Rank records the input position, because the three parallel branches add to named in
            ' no fixed order.
            item.Rank = i
            ' Symbols are uppercased here but not trimmed; Funds_SymName trims when it looks them
            ' up.
            item.Ticker = strSym(i).ToUpper
            tickers.Add(item)
        Next

        Dim plainTickers As New List(Of p_cache), rateTickers As New List(Of p_cache), parenTickers As New List(Of p_cache)

        For i = 0 To strSym.Count - 1
            ' For example, "2.5%" is numeric once "%" is removed and so goes to rateTickers.
            ' "ABC(X)" has both parentheses and goes to parenTickers. "ABC" goes to plainTickers.
            If tickers(i).Ticker.Contains("%") AndAlso IsNumeric(tickers(i).Ticker.Replace("%", "").Trim) Then
                rateTickers.Add(tickers(i))
            ElseIf tickers(i).Ticker.Contains("(") AndAlso tickers(i).Ticker.Contains(")") Then
                parenTickers.Add(tickers(i))
            Else
                plainTickers.Add(tickers(i))
            End If
        Next

        Dim named As New List(Of p_cache)

        ' Parallel.Invoke returns only after all three branches finish, so named is complete
        ' before the sort below.
        Parallel.Invoke(Sub()
                            If parenTickers.Count > 0 Then
                                Dim names() As String = Funds_SymName((From c In parenTickers Select c.Ticker).ToArray)
                                ' named is shared by the parallel branches, so every Add is taken
                                ' under this lock.
                                SyncLock named
                                    For n = 0 To parenTickers.Count - 1
                                        parenTickers(n).Name = names(n)
                                        named.Add(parenTickers(n))
                                    Next
                                End SyncLock
                            End If
                        End Sub,
                        Sub()
                            If rateTickers.Count > 0 Then
                                ' Rate-style symbols are named through Futures_Contracts with True
                                ' rather than the fund name lookup.
                                Dim names() As String = Futures_Contracts((From c In rateTickers Select c.Ticker).ToArray, True)
                                SyncLock named
                                    For n = 0 To rateTickers.Count - 1
                                        rateTickers(n).Name = names(n)
                                        named.Add(rateTickers(n))
                                    Next
                                End SyncLock
                            End If
                        End Sub,
                        Sub()
                            If plainTickers.Count > 0 Then
                                Dim names() As String = Funds_SymName((From c In plainTickers Select c.Ticker).ToArray)
                                SyncLock named
                                    For n = 0 To plainTickers.Count - 1
                                        plainTickers(n).Name = names(n)
                                        named.Add(plainTickers(n))
                                    Next
                                End SyncLock
                            End If
                        End Sub)

        ' Sorting by Rank undoes the grouping. For inputs {"ABC", "2.5%", "X(Y)"} with ranks 0, 1
        ' and 2, the names come back in that order whichever branch finished first.
        Return (From x In named Order By CInt(x.Rank) Select x.Name).ToArray

    End Function

    ''' <summary>
    ''' Returns the name for each input symbol, in input order. Uncached symbols are fetched and
    ''' cached first, and any symbol still missing from symName_Cache yields "-1500000".
    ''' </summary>
    Private Function Funds_SymName(ByVal strSym() As String) As String()
        If token = "" Then Call CheckErrorsFromWS("-5500000", "str")

        Dim strSym_List As New List(Of String)

        Dim strTickers() As String
        ReDim strTickers(strSym.Count - 1)

        Dim s(strSym.Count - 1) As String
        Array.Copy(strSym, s, strSym.Count)

        strSym_List = checkcache2(s, strSym_List, symName_Cache, False)

        ' trim_list adjusts strSym_List against s before the fetch decision.
        trim_list(strSym_List, s)


        Dim nameLines As New List(Of String)
        If strSym_List.Count > 0 Then


            ' More than 100 uncached symbols are split into two blocks that SymName_Directo
            ' fetches in parallel; up to 100 go in one Make_POST3 call.
            If strSym_List.Count > 100 Then

                ' The Integer assignment rounds the division. With 101 symbols, (101 - 1) / 2 =
                ' 50, so the first block takes items 0 to 50 (51 items) and the second takes the
                ' remaining 50. The two ranges always cover the list exactly once.
                Dim almostHalfArray As Integer = (strSym_List.Count - 1) / 2
                Dim symNameBlocks(1)() As String
                Parallel.Invoke(Sub() symNameBlocks(0) = SymName_Directo(token, "symName3", strSym_List.GetRange(0, almostHalfArray + 1).ToArray, Nothing),
                                Sub() symNameBlocks(1) = SymName_Directo(token, "symName3", strSym_List.GetRange(almostHalfArray + 1, strSym_List.Count - almostHalfArray - 1).ToArray, Nothing))
                nameLines.AddRange(symNameBlocks(0))
                nameLines.AddRange(symNameBlocks(1))
            Else

                Dim s1() As String = {}

                ' The empty String array s1 is the sample that makes the reply deserialize as
                ' String().
                s1 = Make_POST3(token, "SymName3", strSym_List.ToArray, s1, GlobalAppID)

                ' The retry marker repeats the same request once.
                If s1(0) = "-9000000" Then
                    s1 = Make_POST3(token, "SymName3", strSym_List.ToArray, s1, GlobalAppID)
                End If


                ' Each reply line is expected as "TICKER|Name", which the caching loop below
                ' splits.
                nameLines = s1.ToList

            End If


        End If


        SyncLock symName_Cache
            For i = 0 To nameLines.Count - 1
                Dim q As New clssSymName_cache
                ' For a line "ABC|Some Fund", the ticker is "ABC" and the name is "Some Fund".
                ' Only the text after the last "|" is kept as the name.
                q.Ticker = nameLines(i).Split("|").First.Trim.ToUpper
                q.Name = nameLines(i).Split("|").Last
                ' A ticker already in the cache keeps its first entry; the reply line is ignored.
                If Not symName_Cache.ContainsKey(q.Ticker) Then
                    symName_Cache.Add(q.Ticker.Trim.ToUpper, q)
                End If
            Next
        End SyncLock


        SyncLock symName_Cache
            For i = 0 To strSym.Count - 1
                Dim q As clssSymName_cache = Nothing
                symName_Cache.TryGetValue(strSym(i).Trim.ToUpper, q)
                If q IsNot Nothing Then
                    strTickers(i) = q.Name
                Else
                    strTickers(i) = "-1500000"
                End If
            Next
        End SyncLock


        Return strTickers
    End Function

    ''' <summary>
    ''' A symbol counts as an issue when its name lookup gives real text. Numeric results such as
    ''' "-1500000", the code "-5600000" and "FALSE" all yield False.
    ''' </summary>
    Public Function isIssue(ByVal strSym As String) As Boolean
        Dim s As String = SymName(strSym)
        If Not IsNumeric(s) AndAlso s <> "-5600000" AndAlso s.ToUpper <> "FALSE" Then
            isIssue = True
        Else
            isIssue = False
        End If
    End Function

    ''' <summary>
    ''' Builds and returns a chart URL rather than fetching an image. A bad height, width, palette
    ''' or font size returns an "Invalid ..." message instead, so callers must tell the two kinds of
    ''' string apart.
    ''' </summary>
    Public Function GetChart(ByVal strSym As String, ByVal StartDate As Object, ByVal EndDate As Object, ByVal width As String, ByVal height As String, Optional ByVal ChartType As String = "LOG", Optional ByVal palette As String = "", Optional ByVal legend As Boolean = True, Optional ByVal fontsize As Integer = 8, Optional ByVal ma1_Ticker As String = "", Optional ByVal ma1_Length As Integer = 0, Optional ByVal ma1_Type As String = "", Optional ByVal ma2_Ticker As String = "", Optional ByVal ma2_Length As Integer = 0, Optional ByVal ma2_Type As String = "") As String
        If token = "" Then Call CheckErrorsFromWS("-5500000", "str")

        Dim tickers As New List(Of String)
        Dim u As String
        ' Both dates are turned into market-day numbers by Date2MarketDay, and those numbers are
        ' what the URL carries.
        StartDate = Date2MarketDay(StartDate).ToString
        EndDate = Date2MarketDay(EndDate).ToString

        ' Several tickers may be given comma-separated. Each is trimmed, uppercased and checked by
        ' CheckStrForRestrictions before being joined again.
        tickers = strSym.Split(",").ToList
        For f = 0 To tickers.Count - 1
            tickers(f) = Trim(tickers(f)).ToUpper
            CheckStrForRestrictions(tickers(f), False, True, True)
        Next
        strSym = String.Join(",", tickers)

        u = "https://www.charting.example/ft_chart.aspx?token=" & token & "&ticker=" & strSym & "&dte_start=" & StartDate & "&dte_end=" & EndDate & "&ChartType=" & ChartType.ToString.ToUpper
        ' An empty height defaults to 400 and an empty width to 500; other values must pass
        ' Validate_Number.
        If height = "" Then
            height = "400"
        Else
            If Not Validate_Number(height) Then
                Return "Invalid height: " & height
            End If
        End If
        u = u & "&height=" & height
        If width = "" Then
            width = "500"
        Else
            If Not Validate_Number(width) Then
                Return "Invalid width: " & width
            End If
        End If
        u = u & "&width=" & width
        If palette <> "" Then
            ' Palette is accepted only as a number from 0 to 13; for example, "14" returns
            ' "Invalid palette: 14".
            If Validate_Number(palette) AndAlso CInt(palette) < 14 AndAlso CInt(palette) > -1 Then
                u = u & "&palette=" & palette
            Else
                Return "Invalid palette: " & palette
            End If
        End If
        ' Boolean.ToString writes "True" or "False" into the query.
        u = u & "&legend=" & legend.ToString
        ' A moving-average overlay is added only when its ticker, a non-zero length and a type are
        ' all given, as "ticker,length,type".
        If ma1_Ticker <> "" AndAlso ma1_Length <> 0 AndAlso ma1_Type <> "" Then
            u = u & "&MA1=" & ma1_Ticker & "," & ma1_Length.ToString & "," & ma1_Type
        End If
        If ma2_Ticker <> "" AndAlso ma2_Length <> 0 AndAlso ma2_Type <> "" Then
            u = u & "&MA2=" & ma2_Ticker & "," & ma2_Length.ToString & "," & ma2_Type
        End If
        ' An Integer's text is never empty, so the font size is always validated and appended.
        If fontsize.ToString <> "" Then
            If Not Validate_Number(fontsize) Then Return "Invalid font size: " & fontsize
            u = u & "&FontSize=" & fontsize.ToString
        End If

        Return u
    End Function

    ''' <summary>
    ''' Splits x on "|" and returns the trimmed part at 1-based WhichMember. The rest of the parts
    ''' after it are returned through Tail only when Tail is passed in non-Nothing.
    ''' </summary>
    Public Function HeadTail(ByVal x As String, Optional ByRef Tail As String = Nothing, Optional ByVal WhichMember As Integer = 1) As String

        ' Values below 1 are raised to 1. A WhichMember above the number of parts makes
        ' a(WhichMember - 1) throw.
        If WhichMember < 1 Then WhichMember = 1

        Dim a = x.Split("|")


        ' For x = "A|B|C" with WhichMember 1 and Tail = "", the result is "A" and Tail becomes
        ' "B|C". The tail parts are not trimmed.
        If Tail IsNot Nothing Then
            x = ""
            For i = WhichMember To a.Count - 1
                x = x & a(i) & "|"
            Next

            ' x.Count counts characters here. When nothing follows the chosen member, x stays ""
            ' and Tail is set to Nothing.
            If x.Count > 0 Then
                Tail = x.Remove(x.Count - 1)
            Else
                Tail = Nothing
            End If

        End If

        Return Trim(a(WhichMember - 1))
    End Function

    ''' <summary>
    ''' Returns 1 when the local cache matches the server and the token is still valid, 0 after
    ''' reopening the database, and -1 on any exception.
    ''' </summary>
    Public Function LocalCacheUp2Date() As Integer
        Try


            Dim tmp As Integer
            Dim currSize As Integer = MaxNumDays()
            Dim rqst_str As String = base & "maxnumdays/" & token & "," & GlobalAppID
            ' The Integer sample 1 makes the server's maxnumdays reply deserialize as an Integer
            ' for comparison with the local MaxNumDays.
            tmp = make_call2(rqst_str, 1)

            ' A size mismatch means cached data no longer lines up, so the database is reopened
            ' and the cache cleared before returning 0.
            If currSize <> tmp Then
                Call DBOpen(GlobalAcctNum, GlobalPassword, GlobalAppID)
                Call ClearCache()
                Return 0
            End If

            Dim s As String = base & "PublicCheckToken/" & token & "," & GlobalAppID
            ' Here the String sample "1" makes the token check deserialize as text, which is
            ' compared with "TRUE" regardless of case.
            If CStr(make_call2(s, "1")).ToUpper = "TRUE" Then
                Return 1
            Else
                Call DBOpen(GlobalAcctNum, GlobalPassword, GlobalAppID)
                Return 0
            End If

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sends a GET to rqst_str with optional raw header lines and deserializes the JSON reply into
    ''' the runtime type of _type.
    ''' </summary>
    Function makecalljson(ByRef rqst_str As String, ByRef _type As Object, Optional ByVal headers As List(Of String) = Nothing)
        Dim objRequest As HttpWebRequest = HttpWebRequest.Create(rqst_str)

        If Not IsNumeric(TimeOut) AndAlso TimeOut < 120000 Then
            objRequest.Timeout = 120000
        Else
            objRequest.Timeout = TimeOut
        End If


        If headers IsNot Nothing Then
            For i = 0 To headers.Count - 1
                objRequest.Headers.Add(headers(i))
            Next
        End If

        Try
            Using objResponse As HttpWebResponse = objRequest.GetResponse
                Dim resp As Stream = objResponse.GetResponseStream
                ' DataContractJsonSerializer is built from _type.GetType, so the caller's sample
                ' instance, not a declared type, decides the result's shape.
                Dim reply = New Runtime.Serialization.Json.DataContractJsonSerializer(_type.GetType).ReadObject(resp)


                resp.Close()

                Return reply
            End Using
        Catch ex As Exception
            ' On any failure, the value returned is whatever CheckErrorFromDLL builds from the
            ' exception and the same sample.
            Return CheckErrorFromDLL(ex, _type)
        End Try
    End Function

    Private Sub reportusage(ByVal strCommand As String, ByVal strParameter As String)

    End Sub

    ' Callback method invoked by the asynchronous getting of the Request stream.
    Private Shared Sub GetRequestStreamCallback(ByVal asynchronousResult As System.IAsyncResult)
        Try
            ' AsyncState is indexed as a pair: element 0 is the HttpWebRequest and element 1 is
            ' the body text.
            Dim request = DirectCast(asynchronousResult.AsyncState(0), HttpWebRequest)

            ' End the Asynchronous request.
            Dim streamResponse As Stream = request.EndGetRequestStream(asynchronousResult)

            Dim instruments As String = CStr(asynchronousResult.AsyncState(1))
            ' The body is sent as UTF-8, and the request stream is closed before BeginGetResponse,
            ' which the response step needs.
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(instruments)
            streamResponse.Write(byteArray, 0, byteArray.Length)
            streamResponse.Close()

            ' Perform the asynchronous GetResponse.
            request.BeginGetResponse(New AsyncCallback(AddressOf GetResponseCallback), request)

        Catch ex As Exception
        End Try
    End Sub 'GetRequestStreamCallback

    ' Callback method invoked by the asynchronous getting of the Response stream.
    Private Shared Sub GetResponseCallback(ByVal asynchronousResult As System.IAsyncResult)

        Try
            ' Get the HttpWebRequest and End the Asynchronous request.
            Dim request As HttpWebRequest = CType(asynchronousResult.AsyncState, HttpWebRequest)
            ' The request is passed as the whole AsyncState by GetRequestStreamCallback, so it is
            ' cast directly here.
            Dim response As HttpWebResponse = CType(request.EndGetResponse(asynchronousResult), HttpWebResponse)

            ' Get the response data.
            Dim streamResponse As Stream = response.GetResponseStream()
            Dim streamRead As New StreamReader(streamResponse)
            ' The reply is only written to the console; nothing is returned to a caller.
            Console.WriteLine(streamRead.ReadToEnd())
            ' Close resources.
            streamResponse.Close()
            streamRead.Close()
            response.Close()


        Catch ex As Exception
        End Try
    End Sub 'GetResponseCallback

    ''' <summary>
    ''' Plain GET whose XML reply is read by DataContractSerializer into the runtime type of _type.
    ''' </summary>
    Private Function make_call2(ByRef rqst_str As String, ByRef _type As Object)
        Dim objRequest As HttpWebRequest = HttpWebRequest.Create(rqst_str)

        If Not IsNumeric(TimeOut) AndAlso TimeOut < 120000 Then
            objRequest.Timeout = 120000
        Else
            objRequest.Timeout = TimeOut
        End If

        Try

            Using objResponse As HttpWebResponse = objRequest.GetResponse
                Dim resp As Stream = objResponse.GetResponseStream

                Dim serializer As New DataContractSerializer(_type.GetType)

                Dim customQuotas = New XmlDictionaryReaderQuotas()
                ' Reply strings longer than 100000 characters exceed this quota, so the read
                ' throws and the call returns CheckErrorFromDLL's result instead.
                customQuotas.MaxStringContentLength = 100000

                Dim reply = serializer.ReadObject(XmlDictionaryReader.CreateTextReader(resp, customQuotas))

                resp.Close()

                Return reply
            End Using
        Catch ex As Exception
            Return CheckErrorFromDLL(ex, _type)
        End Try

    End Function


    ''' <summary>
    ''' Posts a hand-built &lt;Table&gt; XML body to base &amp; Method and deserializes the reply
    ''' into the runtime type of _type. Each of vPrices and vBasis is sent either as a Single()
    ''' slice or as escaped text.
    ''' </summary>
    Private Function Make_POST2(ByRef Method As String, ByRef token As String, ByRef smoothdays As String, ByRef enddate As String, _
                      ByRef startdate As String, ByRef vPrices As Object, ByRef vBasis As Object, ByRef _type As Object)
        Dim s As String = ""

        s = s & "<Table>"
        s = s & "<token>" & token & "</token>"
        s = s & "<GUID>" & GlobalAppID & "</GUID>"
        s = s & "<smoothdays>" & smoothdays & "</smoothdays>"
        s = s & "<enddate>" & enddate & "</enddate>"
        s = s & "<startdate>" & startdate & "</startdate>"

        ' Both dates become market-day indexes, which bound the slice taken from Single() price
        ' and basis arrays.
        Dim a As Integer = Date2MarketDay(startdate)
        Dim b As Integer = Date2MarketDay(enddate)

        '-----------------------------------
        If vPrices IsNot Nothing AndAlso vPrices.GetType.ToString = "System.Single[]" Then
            ' A Single() value leaves <symPrices> empty and fills <ArrayPrices> with the elements
            ' from the lower to the higher index inclusive. For days 10 and 12, in either order,
            ' that is vPrices(10)|vPrices(11)|vPrices(12).
            s = s & "<symPrices></symPrices>"
            s = s & "<ArrayPrices>"
            If a <= b Then
                For i = a To b
                    s = s & vPrices(i).ToString & "|"
                Next
                s = s.Remove(s.Count - 1)
            Else
                For i = b To a
                    s = s & vPrices(i).ToString & "|"
                Next
                s = s.Remove(s.Count - 1)
            End If
            s = s & "</ArrayPrices>"

        Else
            ' Any other value is converted to a String and passed through SecurityElement.Escape;
            ' Funds_RelIndex uses this to send its pipe-joined tickers.
            Dim t As String = vPrices
            s = s & "<symPrices>" & System.Security.SecurityElement.Escape(t) & "</symPrices>"
        End If

        If vBasis IsNot Nothing AndAlso vBasis.GetType.ToString = "System.Single[]" Then
            s = s & "<symBasis></symBasis>"
            s = s & "<ArrayBasis>"
            If a <= b Then
                For i = a To b
                    s = s & vBasis(i).ToString & "|"
                Next

                s = s.Remove(s.Count - 1)
            Else
                For i = b To a
                    s = s & vBasis(i).ToString & "|"
                Next

                s = s.Remove(s.Count - 1)
            End If
            s = s & "</ArrayBasis>"
        Else
            Dim t As String = vBasis
            s = s & "<symBasis>" & System.Security.SecurityElement.Escape(t) & "</symBasis>"
        End If


        s = s & "</Table>"


        ' The request goes to base & Method, so Method must be the service operation name.
        Dim objRequest As HttpWebRequest = HttpWebRequest.Create(base & Method)
        objRequest.Method = "POST"
        If Not IsNumeric(TimeOut) AndAlso TimeOut < 120000 Then
            objRequest.Timeout = 120000
        Else
            objRequest.Timeout = TimeOut
        End If
        ' The body is XML but is labelled text/html, and its byte count is set from the UTF-8
        ' encoding.
        objRequest.ContentType = "text/html"

        Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(s)
        objRequest.ContentLength = byteArray.Length

        Try
            Using requestStream As Stream = objRequest.GetRequestStream()
                requestStream.Write(byteArray, 0, byteArray.Length)
            End Using

            Using objResponse As HttpWebResponse = objRequest.GetResponse
                Dim Response As Stream = objResponse.GetResponseStream

                Dim iserializer As New DataContractSerializer(_type.GetType)

                Dim customQuotas = New XmlDictionaryReaderQuotas()
                ' Quotas are raised to Integer.MaxValue so that large replies deserialize in full.
                customQuotas.MaxStringContentLength = Integer.MaxValue
                customQuotas.MaxArrayLength = Integer.MaxValue
                Dim reader = XmlDictionaryReader.CreateTextReader(Response, customQuotas)

                Dim t = iserializer.ReadObject(reader)

                Response.Close()

                Return t
            End Using
        Catch ex As Exception
            Return CheckErrorFromDLL(ex, _type)
        End Try


    End Function

    ''' <summary>
    ''' Serializes obj with XmlSerializer, posts it with token and guid as HTTP headers, and reads
    ''' the reply into expectedType's runtime type.
    ''' </summary>
    Private Function Make_POST3(token As String, method As String, obj As Object, expectedType As Object, guid As String)
        Dim empty(-1) As Single
        Try
            Dim url As String = base & method

            ' The body format follows obj's runtime type; Funds_SymName passes a String(), so a
            ' serialized string array is sent.
            Dim ser As New System.Xml.Serialization.XmlSerializer(obj.GetType)
            Dim sb = New System.Text.StringBuilder()
            Dim writer = New StringWriter(sb)
            ser.Serialize(writer, obj)
            writer.Close()

            Dim request As HttpWebRequest = HttpWebRequest.Create(url)
            request.Headers.Add("token", token)
            ' The guid header is added only when guid is not empty.
            If guid <> "" Then request.Headers.Add("guid", guid)

            request.Method = "POST"
            ' Both the request and read/write timeouts are fixed at 240 seconds, independent of
            ' TimeOut.
            request.Timeout = 240000
            request.ReadWriteTimeout = 240000

            'convert serialized data to byte array
            Dim myByteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(writer.ToString())

            'add content length of byte array
            request.ContentLength = myByteArray.Length
            'write to request stream
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(myByteArray, 0, myByteArray.Length)
            End Using

            'Get Response
            Using objResponse As HttpWebResponse = request.GetResponse
                Dim resp As Stream = objResponse.GetResponseStream

                Dim serializer As New DataContractSerializer(expectedType.GetType)

                Dim customQuotas = New XmlDictionaryReaderQuotas()
                customQuotas.MaxStringContentLength = Integer.MaxValue
                customQuotas.MaxArrayLength = Integer.MaxValue
                Dim reader = XmlDictionaryReader.CreateTextReader(resp, customQuotas)


                Dim reply = serializer.ReadObject(reader)

                resp.Close()

                Return reply
            End Using
        Catch ex As Exception
            ' On failure the sample given to CheckErrorFromDLL is the empty Single array, not
            ' expectedType.
            Return CheckErrorFromDLL(ex, empty)
        End Try

    End Function

    '----------------------------------End of Private Functions-------------------------------

    Private Function convert_date(ByVal strDate As String) As String
        ' Backslashes and slashes both become dashes, so "a\b/c" becomes "a-b-c".
        strDate = strDate.Replace("\", "-")
        Return strDate.Replace("/", "-")
    End Function

End Class
