' Defines serializable usage records, a set that groups them under shared identity fields, and a
' helper that yields a six-digit machine number. MGUID_Read first reads the NRValue string under
' the local-machine Cryptography key. If the value is absent, it generates a random number and
' stores it there; if the value exists, it normalises it to six digits. Any exception in that
' registry step sets the code 999997, which triggers a fallback to an XML file under the local
' application data folder: checkfilekey reads that file and writefilekey creates it. The codes
' 999997 and 999999 signal failures and lie outside the random range.
Option Explicit On
Option Infer Off
Imports System.IO
Imports System.IO.Compression
Imports Ionic.Zip
Imports System.Xml.Serialization
Imports Microsoft.Win32

Imports System.Runtime.InteropServices


Partial Public Class clssIxleRa

End Class

''' <summary>
''' One usage entry: token, software id, machine number, IP, the method and raw command used, a
''' parameter and a connect time.
''' </summary>
<Serializable()> Public Class UsageCacheRow
    ''' <summary>
    ''' Integer 0 is implicitly converted, so every string field here starts as the text "0", not
    ''' Nothing, and an unset row serializes with "0" values.
    ''' </summary>
    Private strToken As String = 0
    Private strSoftwareGUID As String = 0
    Private strMachineNumber As String = 0
    Private strMethodUsed As String = 0
    Private strRawCommand As String = 0
    Private strIPAdddress As String = 0
    Private strParameter As String = 0
    Private dteConnectTime As Date

    Public Property Token() As String
        Get
            Return strToken
        End Get

        Set(ByVal value As String)
            strToken = value
        End Set

    End Property

    Public Property SoftwareGUID() As String
        Get
            Return strSoftwareGUID
        End Get

        Set(ByVal value As String)
            strSoftwareGUID = value
        End Set

    End Property

    Public Property MachineNumber() As String
        Get
            Return strMachineNumber
        End Get

        Set(ByVal value As String)
            strMachineNumber = value
        End Set

    End Property

    Public Property MethodUsed() As String
        Get
            Return strMethodUsed
        End Get

        Set(ByVal value As String)
            strMethodUsed = value
        End Set

    End Property

    Public Property RawCommand() As String
        Get
            Return strRawCommand
        End Get

        Set(ByVal value As String)
            strRawCommand = value
        End Set

    End Property

    Public Property IPAdddress() As String
        Get
            Return strIPAdddress
        End Get

        Set(ByVal value As String)
            strIPAdddress = value
        End Set

    End Property

    Public Property Parameter() As String
        Get
            Return strParameter
        End Get

        Set(ByVal value As String)
            strParameter = value
        End Set

    End Property

    Public Property ConnectTime() As Date
        Get
            Return dteConnectTime
        End Get

        Set(ByVal value As Date)
            dteConnectTime = value
        End Set

    End Property

    Public Sub New()



    End Sub

End Class

''' <summary>
''' Groups UsageCacheRow entries with token, software id, machine number and IP held once for the
''' whole set.
''' </summary>
<Serializable()> Public Class UsageRowSet

    ''' <summary>
    ''' Created empty at construction, so readers get an empty list rather than Nothing unless the
    ''' setter assigns Nothing.
    ''' </summary>
    Private arrUsageCache As New List(Of UsageCacheRow)
    ''' <summary>
    ''' As in UsageCacheRow, these strings start as "0".
    ''' </summary>
    Private strToken As String = 0
    Private strSoftwareGUID As String = 0
    Private strMachineNumber As String = 0
    Private strIPAdddress As String = 0

    Public Property UsageCacheArray() As List(Of UsageCacheRow)
        Get
            Return arrUsageCache
        End Get

        Set(ByVal value As List(Of UsageCacheRow))
            arrUsageCache = value
        End Set

    End Property

    Public Property Token() As String
        Get
            Return strToken
        End Get

        Set(ByVal value As String)
            strToken = value
        End Set

    End Property

    Public Property SoftwareGUID() As String
        Get
            Return strSoftwareGUID
        End Get

        Set(ByVal value As String)
            strSoftwareGUID = value
        End Set

    End Property

    Public Property MachineNumber() As String
        Get
            Return strMachineNumber
        End Get

        Set(ByVal value As String)
            strMachineNumber = value
        End Set

    End Property

    Public Property IPAdddress() As String
        Get
            Return strIPAdddress
        End Get

        Set(ByVal value As String)
            strIPAdddress = value
        End Set

    End Property

    Public Sub New()

    End Sub

End Class

<Serializable()> Public Class MachineGuid

    Private Const MID_Key As String = "NRValue"

    ''' <summary>
    ''' Returns either a stored or generated machine number, 999999 when a new value could not be
    ''' written to the registry, or 999997 when both the registry and file paths failed.
    ''' </summary>
    Public Function MGUID_Read() As String

        Dim sMsg As String = "999998"

        Try

            ' use CreateSubKey for RW
            Using localMachine As RegistryKey = Registry.LocalMachine, key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Cryptography")
                'the 32-bit view in Windows 7 is: 
                'HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Cryptography
                ' if the value is non-existent 
                ' you get Nothing, not an exception

                sMsg = CStr(key.GetValue(MID_Key))

                ' A missing value reads as Nothing. Next excludes its upper bound, so the new
                ' number falls in 100001..999995 and stays clear of the 9999xx failure codes.
                If sMsg Is Nothing Then
                    sMsg = New Random().Next(100001, 999996).ToString("D6")
                    Try
                        key.SetValue(MID_Key, sMsg, RegistryValueKind.String)

                    Catch ex As Exception
                        ' A write failure returns 999999 directly, and that code does not trigger
                        ' the file fallback below.
                        sMsg = "999999"
                    Finally
                        Registry.LocalMachine.Close()

                    End Try
                Else

                    ' Pads short values with trailing zeros and reparses to drop leading zeros,
                    ' then keeps six characters and re-pads on the left. For example, "007" ->
                    ' "007000" -> 7000 -> "007000", and "1234567" is cut to "123456". A
                    ' non-numeric value throws and ends as 999997.
                    sMsg = Left(CDbl(sMsg.ToString.PadRight(6, "0"c)).ToString, 6)
                    sMsg = CInt(sMsg).ToString("D6")

                End If
            End Using

        Catch ex As Exception
            ' Any registry failure lands here, including a denied CreateSubKey.
            sMsg = "999997"
        End Try

        If sMsg = "999997" Then

            Try
                ' Only in this fallback does the file value replace the registry value, and it is
                ' returned as stored, without the six-digit normalisation.
                sMsg = checkfilekey()

                If sMsg Is Nothing Then
                    sMsg = New Random().Next(100001, 999996).ToString("D6")
                    writefilekey(sMsg)
                End If

            Catch ex As Exception
                ' A failed file read or write also leaves 999997.
                sMsg = "999997"
            End Try

        End If


        Return sMsg

    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist. Otherwise it deserialises the XML and decodes
    ''' the value field as UTF-16, mirroring how writefilekey encodes it. A malformed file throws to
    ''' the caller.
    ''' </summary>
    Private Function checkfilekey() As String

        Dim strHolderFileName As String
        Dim sMsg As String
        Dim MyData As New F18EF7DFD4ACE11192A500112519094X

        strHolderFileName = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Investors TorsaRia")
        Dim fname As String = "02A78476-861D-4F7E-A3EF-23EE4A4BFF3X"

        If File.Exists(IO.Path.Combine(strHolderFileName, fname)) Then
            ' False turns off byte-order-mark detection, so the reader uses its default UTF-8
            ' encoding.
            Using strmreader As StreamReader = New StreamReader(IO.Path.Combine(strHolderFileName, fname), False)
                Dim x As XmlSerializer = New XmlSerializer(MyData.GetType)
                MyData = CType(x.Deserialize(strmreader), F18EF7DFD4ACE11192A500112519094X)
                sMsg = New System.Text.UnicodeEncoding().GetString(MyData.C13DC1F318EE1118B860010183320CE)
            End Using
        Else
            sMsg = Nothing
        End If


        Return sMsg

    End Function
    ''' <summary>
    ''' Stores regval UTF-16-encoded in the field that checkfilekey decodes and fills the other four
    ''' byte fields with the text of Rnd values. It then overwrites the file, creating the folder
    ''' first if needed.
    ''' </summary>
    Private Sub writefilekey(ByVal regval As String)

        Dim mydata As New F18EF7DFD4ACE11192A500112519094X

        Dim encoding As New System.Text.UnicodeEncoding()

        ' Rnd returns a Single, which is implicitly converted to text before encoding.
        mydata.H08C8E6176AA11192A5001125190943 = encoding.GetBytes(Rnd)
        mydata.NA9E006C8099E1119EC7001125190943 = encoding.GetBytes(Rnd)
        mydata.DF6C0104319AE1119EC7001125190943 = encoding.GetBytes(Rnd)
        mydata.E8C6C5605399E1119EC7001125190943 = encoding.GetBytes(Rnd)
        mydata.C13DC1F318EE1118B860010183320CE = encoding.GetBytes(regval)

        Dim xs As XmlSerializer = New XmlSerializer(mydata.GetType)
        Dim mystring As System.Text.StringBuilder = New System.Text.StringBuilder
        Using strmwriter As StringWriter = New StringWriter(mystring)
            xs.Serialize(strmwriter, mydata)

            Dim strHolderFileName As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Investors TorsaRia")

            If My.Computer.FileSystem.DirectoryExists(strHolderFileName) = False Then
                My.Computer.FileSystem.CreateDirectory(strHolderFileName)
            End If

            Dim fname As String = "02A78476-861D-4F7E-A3EF-23EE4A4BFF3X"

            Using fileWriter As StreamWriter = New StreamWriter(IO.Path.Combine(strHolderFileName, fname), False)
                ' Passing the StringWriter writes its ToString result, which is the serialised XML
                ' accumulated in mystring.
                fileWriter.Write(strmwriter)
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Container for the file's contents; XmlSerializer writes each public Byte() field as base64
    ''' text.
    ''' </summary>
    Public Class F18EF7DFD4ACE11192A500112519094X

        Public C13DC1F318EE1118B860010183320CE As Byte()

        Public E8C6C5605399E1119EC7001125190943 As Byte()
        Public NA9E006C8099E1119EC7001125190943 As Byte()
        Public DF6C0104319AE1119EC7001125190943 As Byte()
        Public H08C8E6176AA11192A5001125190943 As Byte()


    End Class



End Class
