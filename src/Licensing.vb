Imports Microsoft.Win32
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.IO.IsolatedStorage

''' <summary>
''' Holds the receipt, the server-issued authorization key and the licence state derived from them,
''' and fills them from isolated storage and an HTTP licence server. Each constructor starts a
''' background thread that fetches a key, runs LicenseCheck, persists the pair with saveLicDat and
''' finally invokes done_cb. The single-argument constructor first loads and checks the stored pair
''' synchronously, and its thread also queries for updates. LicenseCheck base64-decodes the key,
''' checks its first 40 characters against a SHA1/MD5 digest, then parses the rest into LicState and
''' auth_message. Fields are public and shared across threads.
''' </summary>
Public Class Licensing
    ''' <summary>
    ''' Sent as the app field and appended to the digest input, so it must match what the server
    ''' uses when building keys.
    ''' </summary>
    Private AppIndent As Integer = 1
    Public Version As String = "2.0.1"
    ''' <summary>
    ''' An Object array used only as a lock token; the only code that takes it is NewC's auth_string
    ''' assignment.
    ''' </summary>
    Public SYNC_LOCK As Object = New Object() {}

    ''' <summary>
    ''' Separates state from message in the decoded key and splits the fields of the update reply.
    ''' </summary>
    Private Const SEP As String = "|"

    Public receipt As String = ""
    Public auth_string As String = ""
    Public failmsg As String
    Public auth_message As String = ""
    Public LicState As LicenseState = LicenseState.None
    ''' <summary>
    ''' Invoked on the background thread, not the UI thread, so any WPF work inside it must be
    ''' dispatched.
    ''' </summary>
    Public done_cb As Action
    Public UPDATE_URI As String = ""

    Private start_date As Date

    ''' <summary>
    ''' Does not read storage, so auth_string starts empty and only a server reply can give it a
    ''' key.
    ''' </summary>
    Public Sub New(ByVal done_cb As Action, ByVal Version As String, ByVal receipt As String)
        start_date = Now()
        Me.Version = Version
        Me.receipt = receipt
        Me.done_cb = done_cb

        Dim th As Thread = New Thread(AddressOf newB)
        th.Start()
    End Sub

    Private Sub newB()
        Dim tmp = retrieveLicDat(10000)

        ' An empty reply keeps any key already set and only rechecks it without saving; a fresh
        ' key is checked and persisted; with neither, LicState stays as it was.
        If tmp.Length = 0 AndAlso auth_string.Length > 0 Then
            LicenseCheck()
        ElseIf tmp.Length > 0 Then
            auth_string = tmp
            LicenseCheck()
            saveLicDat()
        End If

        ' Runs on every path, including a failed server call.
        done_cb.Invoke()
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////
    'Retrieves the license data from the licensing server
    'Returns empty string in case of error
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Function retrieveLicDat(Optional ByVal TIME_OUT As Integer = 10000) As String
        Dim tmp As String
        Dim data As New List(Of KeyValuePair(Of String, String))
        data.Add(New KeyValuePair(Of String, String)("receipt", receipt))
        ' AppIndent and ProcessorCount are integers converted implicitly to strings.
        data.Add(New KeyValuePair(Of String, String)("app", AppIndent))
        data.Add(New KeyValuePair(Of String, String)("version", Version))
        data.Add(New KeyValuePair(Of String, String)("user", Environment.UserName))
        data.Add(New KeyValuePair(Of String, String)("os", Environment.OSVersion.ToString))
        data.Add(New KeyValuePair(Of String, String)("pc", Environment.ProcessorCount))

        ' postReq yields an empty string on any failure; otherwise the reply body is taken
        ' verbatim as the base64 key.
        tmp = postReq("http://vendor.example/lic_server/license_check.php", "POST", data)

        Return tmp
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////
    'retrieves license data from isolated storage (hopefully this is in a transparent location :/)
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Private Sub retrieveFromStorage()
        ' Machine-scoped store, so one saved pair serves every user of the machine.
        Dim storeforapp As IsolatedStorageFile = IsolatedStorageFile.GetMachineStoreForDomain()
        If storeforapp.FileExists("user_settings.xml") Then
            ' Line one holds the receipt and line two the key, the layout saveLicDat writes.
            Dim iss As IsolatedStorageFileStream = New IsolatedStorageFileStream("user_settings.xml", FileMode.Open, FileAccess.ReadWrite, storeforapp)
            Dim sr As StreamReader = New StreamReader(iss)
            Me.receipt = sr.ReadLine
            ' Missing lines become empty strings so the ToLower calls in LicenseCheck never meet
            ' Nothing.
            If Me.receipt Is Nothing Then
                Me.receipt = ""
            End If
            Me.auth_string = sr.ReadLine
            If Me.auth_string Is Nothing Then
                Me.auth_string = ""
            End If
            sr.Close()
            iss.Close()
            storeforapp.Close()
        Else
            Me.receipt = ""
            Me.auth_string = ""
            LicState = LicenseState.None
            auth_message = ""
        End If
    End Sub

    Public Sub LicenseCheck()
        Dim is_purchased, tmp As String, splitted() As String
        Dim dat As String
        'base64 decode
        Try
            ' Invalid base64 gives empty data, whose empty 40-character prefix can never equal a
            ' 40-character hex digest, so the check below fails.
            dat = System.Text.ASCIIEncoding.ASCII.GetString(System.Convert.FromBase64String(auth_string))
        Catch ex As FormatException
            dat = ""
        End Try
        'check the string for the auth key and purchase status
        is_purchased = Mid(dat, 1, 40)
        ' Mid is 1-based: the first 40 characters (the length of a SHA1 hex string) are the
        ' expected digest and the payload starts at the 41st, e.g. a decoded "<40 hex>2|48" leaves
        ' "2|48".
        dat = Mid(dat, 41)
        'check if we got some fishy data
        If (Not SHA1(MD5(dat + Me.receipt.ToLower() + Me.receipt.ToLower()) + Me.receipt.ToLower() & AppIndent).ToLower().Equals(is_purchased.ToLower())) Then
            ' The expected digest is SHA1 of (MD5 of payload + receipt + receipt) + receipt +
            ' AppIndent, with the receipt lowercased, compared case-insensitively; on mismatch
            ' auth_message keeps its earlier value.
            LicState = LicenseState.HASH_CHECHK_FAILED
            Return
        End If
        'split the purchased string and the purchased status message
        splitted = dat.Split(SEP)
        ' A payload without the separator leaves auth_message as it was.
        If (splitted.Length >= 2) Then
            Me.auth_message = splitted(1)
        End If
        tmp = splitted(0)
        ' TryParse writes straight into LicState, so the number in the first field becomes the
        ' enum value with no check that it names a defined member; a non-number resets to None.
        If (Int32.TryParse(tmp, LicState)) Then
            'set purchased status according to what is saved
        Else
            'set to no purchased status
            LicState = LicenseState.None
        End If
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////
    'Main constructor, called when program started
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub New(ByRef done_cb As Action)
        Me.done_cb = done_cb
        'Load receipt and authorization string from storage
        retrieveFromStorage()
        'Do a licence check
        LicenseCheck()
        'contact the licence server and get the authorization string
        Dim th As Threading.Thread = New Threading.Thread(AddressOf NewC)
        ' The synchronous load and check above set LicState from storage before the constructor
        ' returns; the thread only refreshes it afterwards.
        th.Start()
    End Sub

    Private Sub NewC()
        'get the authorization string form the licensing server
        Dim tmp As String = retrieveLicDat(20000)
        ' Only a non-empty reply replaces the key, so when offline the stored key stays in force.
        If (tmp.Length > 0) Then
            SyncLock SYNC_LOCK
                auth_string = tmp
            End SyncLock
        End If

        'Do a licence check if a receipt is known
        If (Me.receipt = "") Then
        Else
            ' With no receipt, checking and saving are skipped, but checkUpdate and done_cb still
            ' run.
            LicenseCheck()
            saveLicDat()
        End If

        'check for updates
        checkUpdate()

        'We are done
        done_cb.Invoke()
    End Sub

    '1/3
    Public Function SHA1(ByVal strToHash As String) As String
        ' ASCII encoding turns non-ASCII characters into '?' before hashing; the result is 40
        ' lowercase hex characters.
        Dim sha1CrypoProvider As New SHA1CryptoServiceProvider()

        'Return the SHA1 code as a HEX code string.
        Dim bytesToHash() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(strToHash)
        bytesToHash = sha1CrypoProvider.ComputeHash(bytesToHash)

        Dim sb As New System.Text.StringBuilder()

        For Each b As Byte In bytesToHash
            sb.Append(b.ToString("x2"))
        Next

        Return sb.ToString()
    End Function
    '2/3
    Public Function MD5(ByVal strToHash As String) As String
        ' Same scheme as SHA1, giving 32 lowercase hex characters.
        Dim md5CrypoProvider As New MD5CryptoServiceProvider()

        'Return the MD5 code as a HEX code string.
        Dim bytesToHash() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(strToHash)
        bytesToHash = md5CrypoProvider.ComputeHash(bytesToHash)

        Dim sb As New System.Text.StringBuilder()

        For Each b As Byte In bytesToHash
            sb.Append(b.ToString("x2"))
        Next

        Return sb.ToString()
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////
    'Saves the license data (receipt and authorization key) in the isolated storage.
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub saveLicDat()
        Dim storeforapp As IsolatedStorageFile = IsolatedStorageFile.GetMachineStoreForDomain()
        ' FileMode.Create truncates, so each save replaces both lines.
        Dim iss As IsolatedStorageFileStream = New IsolatedStorageFileStream("user_settings.xml", FileMode.Create, FileAccess.ReadWrite, storeforapp)
        Dim wt As StreamWriter = New StreamWriter(iss)
        wt.AutoFlush = True
        wt.WriteLine(receipt)
        wt.WriteLine(auth_string)
        ' Flushed before the underlying stream is closed, so both lines reach the file.
        wt.Flush()
        iss.Close()
        storeforapp.Close()
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////////////
    'Send a get or post request to a specified uri with optional data.
    'Returns an empty string in case of any error.
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Private Function postReq(ByVal url As String, ByVal method As String, Optional data As List(Of KeyValuePair(Of String, String)) = Nothing)
        Dim tmpstr As StringBuilder, buf() As Byte
        Dim ret
        tmpstr = New StringBuilder()
        ' Builds key=value pairs each ending in an ampersand, e.g. receipt "ab c" gives
        ' "receipt=ab%20c&".
        For Each dat In data
            tmpstr.Append(Me.urlEncode(dat.Key) + "=" + Me.urlEncode(dat.Value) + "&")
        Next
        buf = System.Text.ASCIIEncoding.ASCII.GetBytes(tmpstr.ToString())
        Dim hwrq As HttpWebRequest
        ' Any method name containing "post" in any case sends the data as a form body; otherwise
        ' it goes in the query string.
        If (method.ToLower().Contains("post")) Then
            hwrq = WebRequest.Create(url)
            hwrq.ContentType = "application/x-www-form-urlencoded"
            hwrq.Method = "POST"
            hwrq.AllowAutoRedirect = False
            hwrq.ContentLength = tmpstr.Length
        Else
            hwrq = WebRequest.Create(url + "?" + tmpstr.ToString())
            hwrq.Method = "GET"
            hwrq.AllowAutoRedirect = False
        End If
        Try
            Dim r1 = hwrq.GetRequestStream()
            If (method.ToLower().Contains("post")) Then
                r1.Write(buf, 0, buf.Length)
            End If
            r1.Close()
            'response
            Dim hwrp As HttpWebResponse = hwrq.GetResponse()
            ret = New StreamReader(hwrp.GetResponseStream()).ReadToEnd()
        Catch ex As Exception
            ' Network failures and HTTP error statuses both land here; failmsg keeps the message
            ' and the caller sees an empty string.
            failmsg = ex.Message
            ret = ""
        End Try
        Return ret
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////
    'Encode a string according to the URL encoding forma (in hex)
    'Returns url encoded string.
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Private Function urlEncode(ByVal dat As String) As String
        Dim ret As New StringBuilder
        If (IsNothing(dat)) Then
            Return ""
        End If
        Dim asci As Integer
        For Each c As Char In dat
            ' Letters and digits pass through, and every other character becomes % plus its
            ' unpadded uppercase hex code, e.g. space (32) gives "%20" and tab (9) gives "%9".
            asci = Asc(c)
            If (asci >= Asc("A") AndAlso asci <= Asc("Z")) _
                OrElse (asci >= Asc("a") AndAlso asci <= Asc("z")) _
                OrElse (asci >= Asc("0") AndAlso asci <= Asc("9")) Then
                ret.Append(c)
                Continue For
            End If
            Dim hexStr As String = Hex(asci)
            ret.Append("%" + hexStr)
        Next
        Return ret.ToString
    End Function

    '//////////////////////////////////////////////////////////////////////////////////////////////
    'checks if an update is available
    '//////////////////////////////////////////////////////////////////////////////////////////////
    Public Sub checkUpdate()
        Dim tmp As String, splitted() As String
        Dim data As New List(Of KeyValuePair(Of String, String))
        data.Add(New KeyValuePair(Of String, String)("receipt", receipt))
        data.Add(New KeyValuePair(Of String, String)("app", AppIndent))
        data.Add(New KeyValuePair(Of String, String)("version", Version))
        data.Add(New KeyValuePair(Of String, String)("user", Environment.UserName))
        data.Add(New KeyValuePair(Of String, String)("os", Environment.OSVersion.ToString))
        data.Add(New KeyValuePair(Of String, String)("pc", Environment.ProcessorCount))

        tmp = postReq("http://vendor.example/lic_server/update_check.php", "POST", data)
        ' Only a reply with exactly four fields sets UPDATE_URI to the fourth; any other reply,
        ' including the empty one from a failure, clears it.
        splitted = tmp.Split(SEP)
        If splitted.Length = 4 Then
            Me.UPDATE_URI = splitted(3)
        Else
            Me.UPDATE_URI = ""
        End If
    End Sub

End Class
