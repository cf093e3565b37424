Imports Ionic.Zip
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net
Imports System.Threading

<Serializable()> _
<Microsoft.VisualBasic.ComClass("c589812c-9691-4f30-9d2f-7eb6c0fd33b2", "e3022945-c501-446c-972d-3cd0ecccc9ce", "9e9a4c80-96dd-455c-9f33-73b759c19e51")> _
Partial Public Class clssIxleRa
    ''' <summary>
    ''' These three GUIDs repeat the ComClass attribute arguments. COM clients bind to them, so they
    ''' must stay equal to those arguments and unchanged.
    ''' </summary>
    Public Const MaxGet As Integer = 2500
    Public Const ClassId As String = "c589812c-9691-4f30-9d2f-7eb6c0fd33b2"
    Public Const InterfaceId As String = "e3022945-c501-446c-972d-3cd0ecccc9ce"
    Public Const EventsId As String = "9e9a4c80-96dd-455c-9f33-73b759c19e51"

#Region "Globals and other declarations"
    Public GlobalAppID As String
    Public cache_AllTickers As List(Of String)

    Public futurearray() As Date
#End Region

#Region "DBOpen"
    ''' <summary>
    ''' Server function DBOpen
    ''' Opens a connection to the server with login credentials and stores the auth Token string
    ''' Needs to be called prior to any other functions for proper authentication
    ''' Sets Julian date ints array. Size of Julian date array may vary from size of str or int date array because of the header date
    ''' </summary>
    ''' <param name="AccountNumber"></param>
    ''' <param name="Password"></param>
    ''' <param name="ApplicationID"></param>
    ''' <returns></returns>
    ''' <remarks>Populates Token, Julian Date array, int date array, str date array, and URL Codes</remarks>
    Public Function DBOpen(ByVal AccountNumber As String, ByVal Password As String, ByVal ApplicationID As String) As Integer
        Try
            'clear cache
            Call ClearCache()
            'check initial calls
            If String.IsNullOrWhiteSpace(Password) OrElse String.IsNullOrWhiteSpace(AccountNumber) Then
                Call CheckErrorsFromWS(-5100000, "number")
            End If
            GlobalPassword = Password.ToUpper
            GlobalAcctNum = AccountNumber.ToUpper
            GlobalAppID = ApplicationID.ToUpper()
            'get GUID
            Dim guidReader As New MachineGuid
            MUID = guidReader.MGUID_Read()
            'compute GlobalAppID
            GlobalAppID = Split(GlobalAppID, "LEINAD").First & "LEINAD" & MUID.ToString
            Dim ErrorCodes() As String
            ErrorCodes = CType(make_call2([base] & "GetErrorCodes", _
                         New String() {"1"}), String())
            ' These first-element codes are reported as a timeout, and sign-in stops here before
            ' any token is requested.
            If ErrorCodes(0) = "-6000000" Or ErrorCodes(0) = "-4100000" Or ErrorCodes(0) = "-4000000" Then
                Throw New ApplicationException("Timeout error. Please check your internet connection or vist http://status.ixlera.example/ for information on FT Lightning's servers.")
            End If
            'format errors
            FormatErrorCodes(ErrorCodes)
            ' The sign-in request uses AccountNumber and Password exactly as passed, not the
            ' upper-cased copies kept in GlobalAcctNum and GlobalPassword.
            token = CStr(make_call2([base] & "DBOpen/" + AccountNumber + "," + Password + "," + _
                        GlobalAppID, _
                         ""))
            Call CheckErrorsFromWS(token, "str")

            ' The three downloads run at the same time and each writes different fields. If any of
            ' them throws, Parallel.Invoke raises an AggregateException, which the handler below
            ' turns into one message line per failure.
            If token <> "" Then
                ' Call the first Parallel.Invoke method
                Parallel.Invoke(
                    Sub()
                        ' Populate julian array
                        JD = CType(makecalljson([base] + "GetDateArrayjulian/" + token + "," + GlobalAppID.ToUpper(), _
                         New Integer() {1}), Integer())
                        Call CheckErrorsFromWS(JD, "number()")
                    End Sub,
                    Sub()
                        ' Populate date array of type date, str, and ints
                        Dim dateNumbers() As Integer = New Integer() {}
                        dateNumbers = CType(makecalljson([base] + "GetDateArraydte/" + token + "," + GlobalAppID.ToUpper(), _
                         New Integer() {1}), Integer())
                        Call CheckErrorsFromWS(dateNumbers, "number()")

                        ' Pre-resize arrays to avoid multiple resizes
                        ReDim Preserve JDate(dateNumbers.Count - 1)
                        ReDim Preserve strDate(dateNumbers.Count - 1)
                        ReDim Preserve intDate(dateNumbers.Count - 1)

                        Dim defyear As Integer = 0
                        For i As Integer = 0 To dateNumbers.Count - 1
                            ' Calendar dates arrive as integers in month-day-year order, so a
                            ' leading zero on the month is lost. 123199 has six digits and gives
                            ' 12/31/1999, while 10520 has five and gives 01/05/2020. A two-digit
                            ' year above 87 is read as 19xx and any other as 20xx.
                            If dateNumbers(i).ToString.Length = 6 Then
                                'Year is 2 digit: above 87 is in the 1900s, otherwise in the 2000s
                                If CDbl(dateNumbers(i).ToString.Substring(4, 2)) > 87 Then
                                    defyear = CInt(1900 + CDbl(dateNumbers(i).ToString.Substring(4, 2)))
                                Else
                                    defyear = CInt(2000 + CDbl(dateNumbers(i).ToString.Substring(4, 2)))
                                End If
                                Dim tempDate As Date = New Date(defyear, CInt(dateNumbers(i).ToString.Substring(0, 2)), CInt(dateNumbers(i).ToString.Substring(2, 2)))
                                JDate(i) = tempDate
                            Else
                                If CDbl(dateNumbers(i).ToString.Substring(3, 2)) > 87 Then
                                    defyear = CInt(1900 + CDbl(dateNumbers(i).ToString.Substring(3, 2)))
                                Else
                                    defyear = CInt(2000 + CDbl(dateNumbers(i).ToString.Substring(3, 2)))
                                End If
                                Dim tempDate As Date = New Date(defyear, CInt(dateNumbers(i).ToString.Substring(0, 1)), CInt(dateNumbers(i).ToString.Substring(1, 2)))
                                JDate(i) = tempDate
                            End If
                            ' For 12/31/1999 these give "12-31-1999" and 19991231.
                            strDate(i) = Format(JDate(i), "MM-dd-yyyy")
                            intDate(i) = CInt(Format(JDate(i), "yyyyMMdd"))
                        Next
                        ' Set dteExpires to the first element of JDate
                        dteExpires = JDate(0)

                    End Sub,
                    Sub()
                        'URL CODES
                        Dim urlCodeLines() As String = CType(make_call2([base] & "GetURLcodes/" + token + "," + GlobalAppID, _
                            New String() {""}), String())
                        Call CheckErrorsFromWS(urlCodeLines, "str()")
                        For Each symbol As String In urlCodeLines
                            Dim temp As New URLDecode
                            ' Each line is read as old,new. Because First and Last are used, a
                            ' line without a comma maps a code to itself and any middle fields are
                            ' dropped.
                            temp.Old = Trim(symbol.Split(","c).First)
                            temp.Neww = Trim(symbol.Split(","c).Last)
                            UrlCodes.Add(temp)
                        Next
                    End Sub
                    )
                ' JD(0) is read as the free-user flag and then overwritten with 1, so callers
                ' never see the value the server sent there. This must run after Parallel.Invoke
                ' returns, because JD is filled inside it.
                IsFreeUser = JD(0) <> 0
                JD(0) = 1
                Return 1
            Else
                'no auth token found
                'set token to empty string
                token = ""
                Return -1
            End If
        Catch ex As Exception
            ' Every failure leaves DBOpen as an ApplicationException carrying only the message
            ' text, so callers cannot catch the original exception types.
            Dim aex = TryCast(ex, AggregateException)
            If aex IsNot Nothing Then
                Dim sb As New StringBuilder()
                ' Loop through each inner exception
                For i As Integer = 0 To aex.InnerExceptions.Count - 1
                    ' Append the error message for each inner exception
                    sb.AppendLine("Error " & (i + 1).ToString() & ": " & aex.InnerExceptions(i).Message)
                Next
                Throw New ApplicationException(sb.ToString())
            Else
                Throw New ApplicationException(ex.Message)
            End If
        End Try

    End Function
#End Region

#Region "Family"
    ''' <summary>
    ''' Server function Family
    ''' Returns family created by the user in the web UI or using CreateNewFamilyPath or CreateNewFamilyDirect functions
    ''' </summary>
    ''' <param name="strFamily"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Family(ByVal strFamily As String) As String
        If token = "" Then
            Call CheckErrorsFromWS("-5500000", "str")
        End If
        strFamily = CheckStrForRestrictions(strFamily, False, False, True)
        Dim familyMatches() As clssFam_cache = New clssFam_cache() {}
        SyncLock fam_cache
            ' Lookup and insert take the lock separately and the server call runs outside it. Two
            ' threads missing on the same family can therefore each call the server and each add
            ' an entry, and the first match is the one returned.
            familyMatches = fam_cache.Select(Function(f) f).Where(Function(f) f.Family = strFamily).ToArray()
        End SyncLock
        Dim result As String = ""
        If familyMatches.Count < 1 Then
            result = CStr(make_call2([base] + "Family/" + token + "," + GlobalAppID + "," + strFamily, _
                     "1"))
            Call CheckErrorsFromWS(result, "str")
            ' -9000000 makes the request repeat through a recursive call until another result
            ' comes back. That inner call caches its own result as well.
            If result = "-9000000" Then
                result = Family(strFamily)
            End If
            Dim cacheEntry As New clssFam_cache With {.Family = strFamily, .rslt = result}
            SyncLock fam_cache
                fam_cache.Add(cacheEntry)
            End SyncLock
            Return result
        Else
            ' Usage is reported only for answers served from the cache.
            reportusage("Family", strFamily)
            Return familyMatches(0).rslt
        End If
    End Function
#End Region

#Region "Families"
    ''' <summary>
    ''' Server function Families
    ''' Returns families created by the user in the web UI or using CreateNewFamilyPath or CreateNewFamilyDirect functions
    ''' </summary>
    ''' <param name="FamType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Families(ByVal FamType As String) As String
        If token = "" Then
            Call CheckErrorsFromWS("-5500000", "str")
        End If
        Dim rslt As String = CStr(make_call2([base] + "Families/" + token + "," + GlobalAppID + "," + FamType.ToString, _
                          ""))
        Call CheckErrorsFromWS(rslt, "str")
        ' -9000000 repeats the request recursively, as in Family.
        If rslt = "-9000000" Then
            rslt = Families(FamType)
        End If
        Return rslt
    End Function
#End Region

#Region "WriteFamily"
    ''' <summary>
    ''' Local function WriteFamily
    ''' Creates a family file which can be used locally and as a data array to pass into other functions
    ''' </summary>
    ''' <param name="tickers"></param>
    ''' <param name="_path"></param>
    ''' <param name="FamName"></param>
    ''' <param name="FamDesc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteFamily(ByVal tickers() As String, ByVal _path As String, ByVal FamName As String, ByVal FamDesc As String)
        Dim nameOnly As String = FamName.ToString.Replace(" ", "")
        FamName = Left(FamName.Trim, 8).Replace(" ", "")
        FamDesc = Left(FamDesc.Trim, 72)
        If Not (Directory.Exists(_path)) Then
            Directory.CreateDirectory(_path)
        End If

        ' The file is named from the full name with spaces removed, while the header holds at most
        ' its first 8 characters. The writer is used only for its BaseStream, so all fields below
        ' are raw bytes. Creating the writer replaces any existing file of that name.
        Using sw = New StreamWriter(Path.Combine(_path, nameOnly + ".FAM"))
            Dim nList As New List(Of String)
            For p_index = 0 To tickers.Count - 1
                Dim utf8Enc As UTF8Encoding = New UTF8Encoding
                Dim encodedBytes As Byte() = utf8Enc.GetBytes(tickers(p_index).PadRight(19))
                Dim originalString As String = utf8Enc.GetString(encodedBytes)
                nList.Add(originalString)
            Next
            Dim byteArray() As Byte = {}

            ' File layout is an 8-byte name, a 72-byte description, a 4-byte ticker count, 32
            ' blank bytes, then one 19-character record per ticker. With 3 ASCII tickers of up to
            ' 19 characters, the file is 8+72+4+32+57 = 173 bytes.
            sw.BaseStream.Write(Encoding.UTF8.GetBytes(FamName.PadRight(8)), 0, Encoding.UTF8.GetBytes(FamName.PadRight(8)).Length)
            'write 72 byte description
            FamDesc = FamDesc & " " & DateTime.Now.ToShortDateString.ToString
            FamDesc = FamDesc.PadRight(72)
            ' Only the first 72 bytes are written, since the date can take the description past 72.
            sw.BaseStream.Write(Encoding.UTF8.GetBytes(FamDesc), 0, 72)
            'write size
            byteArray = BitConverter.GetBytes(nList.Count)
            ' BitConverter writes the count as a 32-bit integer in machine byte order.
            sw.BaseStream.Write(byteArray, 0, byteArray.Length)
            'write version
            byteArray = Encoding.UTF8.GetBytes("".PadRight(32))
            sw.BaseStream.Write(byteArray, 0, byteArray.Length)
            'write 19-byte array tickers
            For i = 0 To nList.Count - 1
                sw.BaseStream.Write(Encoding.UTF8.GetBytes(nList(i)), 0, Encoding.UTF8.GetBytes(nList(i)).Length)
            Next
        End Using
        Return True
    End Function
#End Region

#Region "BulkFamily"


    Public Function BulkFamily(ByVal strSym() As String) As String()
        Dim zdata() As Byte = New Byte() {}
        ' The reply is a zip archive whose first entry holds an XML-serialized string array. The
        ' empty Byte array only tells MakePOSTRequest which type to read back.
        zdata = CType(MakePOSTRequest(token, "bulkfamilies", strSym, [base], GlobalAppID, zdata), Byte())
        Dim zMemStream As Stream = New MemoryStream()
        Dim retunstr() As String = New String() {}

        Using memstream As Stream = New MemoryStream(zdata)
            Using z As ZipFile = ZipFile.Read(memstream)
                z.Entries(0).Extract(zMemStream)
                zMemStream.Seek(0, SeekOrigin.Begin)
                Dim xz As XmlSerializer
                xz = New XmlSerializer(retunstr.GetType)
                Using txtReader As StreamReader = New StreamReader(zMemStream)
                    retunstr = CType(xz.Deserialize(txtReader), String())
                End Using
            End Using
        End Using
        Return retunstr
    End Function
#End Region

#Region "MakePostRequest"
    ''' <summary>
    ''' Local function MakePOSTRequest
    ''' Serializes the object, makes a POST call to the server and deserializes the returned XML into the type of expectedType.
    ''' </summary>
    ''' <param name="token"></param>
    ''' <param name="method"></param>
    ''' <param name="obj"></param>
    ''' <param name="lightningbase"></param>
    ''' <param name="guid"></param>
    ''' <param name="expectedType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakePOSTRequest(ByVal token As String, ByVal method As String, ByVal obj As Object, _
                           Optional ByVal lightningbase As String = "", _
                           Optional ByVal guid As String = "", Optional ByVal expectedType As Object = "") As Object
        Try
            Dim xmlbase As String = [base]
            If lightningbase <> "" Then
                xmlbase = lightningbase
            End If
            'Init the XmlSerializer with the (base) type 
            Dim serializer As XmlSerializer = New XmlSerializer(obj.GetType())
            'Init the StringBuilder that will receive the serialized object and the StringWriter
            Dim sb As New System.Text.StringBuilder
            Dim wr As New System.IO.StringWriter(sb)
            'Serializes the object
            serializer.Serialize(wr, obj)
            wr.Close()
            'create request
            Dim req As HttpWebRequest = HttpWebRequest.Create(xmlbase + method)
            req.Headers.Add("token", token)
            If guid <> "" Then
                req.Headers.Add("guid", guid)
            End If
            req.Method = "POST"
            ' 60000 ms is a fixed 60-second limit; the TimeOut field is not used here.
            req.Timeout = 60000
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(wr.ToString)
            req.ContentLength = bytes.Length
            Dim os As Stream = req.GetRequestStream()
            os.Write(bytes, 0, bytes.Length)
            os.Close()
            'get response
            Using resp As HttpWebResponse = req.GetResponse()
                Dim responseStream As System.IO.Stream = resp.GetResponseStream()
                Dim serializer2 As System.Runtime.Serialization.DataContractSerializer = New System.Runtime.Serialization.DataContractSerializer(expectedType.GetType)
                ' Raising the quotas to Integer.MaxValue keeps the reader from rejecting long strings
                ' and large arrays such as full price histories.
                Dim quotas = New XmlDictionaryReaderQuotas()
                quotas.MaxStringContentLength = Integer.MaxValue
                quotas.MaxArrayLength = Integer.MaxValue
                Dim xdr = XmlDictionaryReader.CreateTextReader(responseStream, quotas)
                Dim returnobj = serializer2.ReadObject(xdr)
                responseStream.Close()
                Return returnobj
            End Using

        Catch ex As Exception
            ' Any failure, from serialization to a network error, is passed on to the caller
            ' with its own message.
            Throw
        End Try

    End Function
#End Region

#Region "GetAllAvailableTickers"
    ''' <summary>
    ''' Server function GetAllAvailableTickers
    ''' Returns all tickers the user has access too based off of account product.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllAvailableTickers() As String
        If token = "" Then
            Call CheckErrorsFromWS("-5500000", "str")
        End If
        Dim rslt As String = CStr(make_call2([base] & "GetAllAvailableTickers/" + token + "," + GlobalAppID, _
                                                  ""))
        Call CheckErrorsFromWS(rslt, "str")
        Try
            ' Tickers are pipe-separated. An empty reply caches a list holding one empty string.
            cache_AllTickers = rslt.Split("|"c).ToList
        Catch ex As Exception

        End Try
        Return rslt
    End Function
#End Region

#Region "DivAdjPrices"
    Public Function DivAdjPrices(ByVal strSym As String) As Single()
        Dim t() = DivAdjPrices(New String() {strSym})
        If t.Count > 0 Then
            Return t(0)
        End If
        ' With no series returned, the caller gets a one-element array holding -1500000, the same
        ' code the string overload returns as text.
        Return New Single()() {New Single() {-1500000}}(0)
    End Function

    ''' <summary>
    '''  DivAdjPrices Server function
    '''  Returns Adjusted closing price data for indexes/stocks based off of the symbols the user requests.
    ''' </summary>
    ''' <param name="strSym"></param>
    ''' <param name="strDelimiter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DivAdjPrices(ByVal strSym As String, ByVal strDelimiter As String) As String
        Dim t() = DivAdjPrices(New String() {strSym})
        If t.Count > 0 Then
            Return String.Join(strDelimiter, t(0))
        End If
        Return "-1500000"
    End Function

    Public Function DivAdjPrices(ByVal strSym() As String) As Single()()

        Dim p_sym As New List(Of p_cache)
        For i As Integer = 0 To strSym.Count - 1
            Dim t As New p_cache
            t.Rank = CStr(i)
            ' Tickers are upper-cased and trimmed before routing, so " ibm" and "IBM" are the same
            ' symbol.
            t.Ticker = strSym(i).ToUpper.Trim
            p_sym.Add(t)
        Next

        Dim p_sym_RegSym As New List(Of p_cache)
        Dim p_sym_pctSym As New List(Of p_cache)
        Dim p_sym_parenSym As New List(Of p_cache)

        ' A ticker containing % goes to the percentage branch even if it also has parentheses. A
        ' ticker needs both ( and ) to count as parenthesised, and all others are fetched as plain
        ' symbols.
        For i As Integer = 0 To p_sym.Count - 1
            If p_sym(i).Ticker.Contains("%") Then
                p_sym_pctSym.Add(p_sym(i))
            ElseIf p_sym(i).Ticker.Contains("(") AndAlso p_sym(i).Ticker.Contains(")") Then
                p_sym_parenSym.Add(p_sym(i))
            Else
                p_sym_RegSym.Add(p_sym(i))
            End If
        Next
        Dim rslts As New List(Of p_cache)

        Parallel.Invoke(
            Sub()
                ' Regular Symbols Logic
                Dim regPrices()() As Single = Funds_DivAdjPrices(p_sym_RegSym.Select(Function(x) x.Ticker).ToArray())
                SyncLock rslts
                    For i As Integer = 0 To p_sym_RegSym.Count - 1
                        rslts.Add(New p_cache With {.Rank = p_sym_RegSym(i).Rank, .Ticker = p_sym_RegSym(i).Ticker, .prices = regPrices(i)})
                    Next
                End SyncLock
            End Sub,
            Sub()
                ' Percentage Symbols Logic
                Dim pctResults = PctDivAdjPrices(p_sym_pctSym.ToArray())
                SyncLock rslts
                    rslts.AddRange(pctResults)
                End SyncLock
            End Sub,
            Sub()
                ' Parentheses Symbols Logic
                Dim parenResults = ParenDivAdjPrices(p_sym_parenSym.ToArray())
                SyncLock rslts
                    rslts.AddRange(parenResults)
                End SyncLock
            End Sub
        )

        ' Each ticker carries its input position in Rank. Ordering by it gives back one series per
        ' result in the caller's order, whichever of the three branches produced it.
        Return rslts.OrderBy(Function(x) CInt(x.Rank)).Select(Function(x) x.prices).ToArray
    End Function

    Private Function Funds_DivAdjPrices(ByVal strSym As String()) As Single()()
        'create new string array to manipulate
        Dim tstr(strSym.Count - 1) As String
        Array.Copy(strSym, tstr, strSym.Count)
        Dim p_sym As New List(Of String)
        ' p_sym is whatever checkcache2 returns, and it is the only list sent to the server. tstr
        ' keeps every requested symbol for the read-back below.
        p_sym = checkcache2(tstr, p_sym, p_cacheObj, False)
        Call trim_list(p_sym, strSym)

        Dim rslt_sng(tstr.Count - 1)() As Single

        Dim tempstr As New List(Of String)
        If p_sym.Count > 0 Then

            'convert numeric string value to single for portfolios and summary level data
            Dim strresults()() As String = New String(1)() {}
            ' Above 100 symbols the request is split into two GET calls that run in parallel. With
            ' 101 symbols half is 50, so the first call takes 50 and the second takes 51. Take and
            ' Skip keep the order and the second result is appended after the first, so tempstr
            ' stays aligned with p_sym.
            If p_sym.Count > 100 Then
                Dim half As Integer = CInt((p_sym.Count - 1) / 2)
                Parallel.Invoke(
                    Sub()
                        strresults(0) = CType(makecalljson([base] & "strDivAdjPrices/" + token + "," + String.Join(",", p_sym.Take(half)) + _
                                                 "," + GlobalAppID, _
                                                 New String() {""}), String())
                    End Sub,
                    Sub()
                        strresults(1) = CType(makecalljson([base] & "strDivAdjPrices/" + token + "," + String.Join(",", p_sym.Skip(half)) + _
                                                 "," + GlobalAppID, _
                                                 New String() {""}), String())
                    End Sub
                    )
                tempstr.AddRange(strresults(0))
                tempstr.AddRange(strresults(1))
            Else
                Dim zdata() As Byte = New Byte() {}
                zdata = CType(Make_POST3(token, "DivAdjPriceszip3", p_sym.ToArray(), zdata, GlobalAppID), Byte())
                Dim zMemStream As Stream = New MemoryStream()
                Dim zresults() As String = New String() {}
                Using memstream As Stream = New MemoryStream(zdata)
                    Using z As ZipFile = ZipFile.Read(memstream)
                        z.Entries(0).Extract(zMemStream)
                        zMemStream.Seek(0, SeekOrigin.Begin)
                        Dim xz As XmlSerializer
                        xz = New XmlSerializer(zresults.GetType)
                        Using txtReader As StreamReader = New StreamReader(zMemStream)
                            zresults = CType(xz.Deserialize(txtReader), String())
                        End Using
                    End Using
                End Using
                tempstr.AddRange(zresults)
            End If

            Dim dtevalues As Integer = MaxNumDays()

            ' Row i of tempstr is taken as the series for p_sym(i), so the server must answer with
            ' one row per symbol in request order.
            For i As Integer = 0 To tempstr.Count - 1
                Dim astring() As String = tempstr(i).Split("|"c)
                ReDim Preserve rslt_sng(i)(dtevalues)
                ' A first value at or below -1500000 is treated as an error code. Only element 0
                ' is set and the rest of the row stays zero.
                If CSng(astring(0)) > -1500000 Then
                    For ii As Integer = 0 To dtevalues
                        rslt_sng(i)(ii) = CSng(astring(ii))
                    Next
                Else
                    rslt_sng(i)(0) = CSng(astring(0))
                End If

                SyncLock (p_cacheObj)
                    'add to cache
                    If Not p_cacheObj.ContainsKey(p_sym(i).ToUpper.Trim) Then
                        Dim tempcache As New clssP_cache
                        tempcache.Ticker = p_sym(i).ToString.ToUpper
                        tempcache.p = rslt_sng(i)
                        p_cacheObj.Add(tempcache.Ticker, tempcache)
                    End If
                End SyncLock

            Next
        End If


        ' Every requested symbol is read back from p_cacheObj, so a fetched series reaches the
        ' result only through the cache. A symbol that is already cached is returned without a
        ' request.
        SyncLock (p_cacheObj)
            For i = 0 To tstr.Count - 1
                Dim rslt As clssP_cache = Nothing
                p_cacheObj.TryGetValue(tstr(i).ToString.ToUpper, rslt)
                If rslt IsNot Nothing Then
                    rslt_sng(i) = rslt.p
                Else
                    ' A symbol with no cache entry gets an array as long as the calendar, with
                    ' -1500000 in its first two slots. This relies on JDate having been filled by
                    ' DBOpen.
                    Dim e As Single() = New Single(JDate.Count - 1) {}
                    e(0) = -1500000
                    e(1) = -1500000
                    rslt_sng(i) = e
                End If
            Next


        End SyncLock
        Return rslt_sng
    End Function

    ''' <summary>
    '''  DivAdjPrices Server function
    '''  Returns Adjusted closing price data for indexes/stocks based off of the symbols the user requests.
    ''' </summary>
    ''' <param name="strSym"></param>
    ''' <param name="strDelimiter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DivAdjPrices(ByVal strSym() As String, ByVal strDelimiter As String) As String()
        Dim t()() As Single = DivAdjPrices(strSym)
        Dim rslt_sngString(t.Count - 1) As String
        For i As Integer = 0 To t.Count - 1
            ' For a series {1.5, 2} and delimiter "," the entry is "1.5,2".
            rslt_sngString(i) = String.Join(strDelimiter, t(i))
        Next
        Return rslt_sngString
    End Function

#End Region

End Class
