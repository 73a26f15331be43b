' Tests of the web program over HTTP, as a phone or client would call it (the program must run at Base).
Imports HelpersAutoprov.Enums

''' <summary>
''' The Database collection keeps this class from running in parallel with other test classes in the
''' same collection, since they all write to and read from the same database rows and tables.
''' </summary>
<Collection("Database")>
Public Class WebTests
    ''' <summary>
    ''' Every request goes to this address, so the tests need the program listening here before they
    ''' start.
    ''' </summary>
    Private Const Base As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' Default salt for encrypting the key in requests and for decrypting answers asked for with
    ''' sc=1; the server must use the same salt for schemes without a brand salt, or the poll test
    ''' cannot decrypt.
    ''' </summary>
    Private Const Salt As String = "1b4ad3abca9c448da6b52dd8e527148f"
    ''' <summary>
    ''' Compared byte for byte with Assert.Equal, so any change to the markup the server writes
    ''' breaks the message, phone call and repeated-URL tests.
    ''' </summary>
    Private Const EmptyPage As String = "<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>"
    ''' <summary>
    ''' The line carries the enum's numeric value rather than its name, so it follows
    ''' ResponseValidateStatus; tests match it as a whole split line or as a substring.
    ''' </summary>
    Private Shared ReadOnly ValidLine As String = "\Response\Validation\ValidateStatus=" & CInt(ResponseValidateStatus.Valid)
    Private Shared ReadOnly InvalidLine As String = "\Response\Validation\ValidateStatus=" & CInt(ResponseValidateStatus.Invalid)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the shared connection string is set before any
    ''' SaveRow or SELECT_SCALAR call a test makes.
    ''' </summary>
    Sub New()
        HelpersObnorelPublic.SQL2.ConnectionString = Db.ConnectionString
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Returns the raw body for any status: a WebException that carries a response (404, 500 and
    ''' the like) is read like a success, while one without a response (refused connection, timeout)
    ''' propagates and fails the test. Headers and status come back ByRef.
    ''' </summary>
    Private Shared Function Fetch(ByVal pathAndQuery As String, ByRef headers As System.Net.WebHeaderCollection, Optional ByRef status As Integer = 0) As Byte()
        ' With a request context on the thread, Mono reads the web configuration for WebRequest.Create and fails.
        System.Web.HttpContext.Current = Nothing
        Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(Base & pathAndQuery), System.Net.HttpWebRequest)
        ' Redirects are not followed, so the 302 status and its Location header reach the redirect
        ' test.
        req.AllowAutoRedirect = False
        req.Timeout = 60000
        Dim resp As System.Net.HttpWebResponse
        Try
            resp = CType(req.GetResponse(), System.Net.HttpWebResponse)
        Catch ex As System.Net.WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, System.Net.HttpWebResponse)
        End Try
        ' Headers and status are taken before the response is disposed, and the body is copied
        ' fully into memory before the connection closes.
        Using resp
            headers = resp.Headers
            status = CInt(resp.StatusCode)
            Using ms As New IO.MemoryStream
                resp.GetResponseStream().CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Decodes the body as UTF-8 and discards the headers, for tests that only look at the text.
    ''' </summary>
    Private Shared Function Text(ByVal pathAndQuery As String) As String
        Dim h As System.Net.WebHeaderCollection = Nothing
        Return System.Text.Encoding.UTF8.GetString(Fetch(pathAndQuery, h))
    End Function

    ''' <summary>
    ''' A random extra parameter makes every URL unique, which matters because the server answers an
    ''' identical URL repeated within a short window with something else (see the five-second test).
    ''' </summary>
    Private Shared Function Uniq() As String
        Return "n=" & HelpersObnorelPublic.Common.NewGUID(32)
    End Function

    ''' <summary>
    ''' The encrypted string is URL-encoded so it survives being placed in a query string.
    ''' </summary>
    Private Shared Function Enc(ByVal plain As String, Optional ByVal saltKey As String = Salt) As String
        Return System.Web.HttpUtility.UrlEncode(New NinjaTools.NinjaComTools().EncryptString(plain, saltKey))
    End Function

    ''' <summary>
    ''' Builds the semicolon-separated request and encrypts all of it into str. A Nothing scheme
    ''' leaves tagstr out entirely, which the error test relies on. Uniq stays outside the
    ''' encryption, in plain text.
    ''' </summary>
    Private Shared Function YodaUrl(ByVal key As String, ByVal phone As String, ByVal scheme As String) As String
        Dim str As String = "aid=" & key & ";licid=" & phone & If(scheme Is Nothing, "", ";tagstr=" & scheme) & ";vid=1.0;winuser=u;localip=1.2.3.4;user=u"
        Return "yoda.aspx?str=" & Enc(str) & "&" & Uniq()
    End Function

    Private Shared Function Yoda(ByVal key As String, ByVal phone As String, ByVal scheme As String) As String
        Return Text(YodaUrl(key, phone, scheme))
    End Function

    ''' <summary>
    ''' Only the key is encrypted; phone and scheme travel in plain text. The optional salt lets the
    ''' brand test encrypt with a brand salt instead.
    ''' </summary>
    Private Shared Function PollUrl(ByVal page As String, ByVal key As String, ByVal phone As String, ByVal scheme As String, Optional ByVal saltKey As String = Salt) As String
        Return page & "?lic=" & phone & "&aid=" & Enc(key, saltKey) & "&sch=" & scheme & "&" & Uniq()
    End Function

    ' db is "" for security or "security_backup." for the backup database (qualified names keep SQL2 pointed at security).
    Private Shared Function NewScheme(Optional ByVal validUntil As Object = Nothing, Optional ByVal db As String = "", Optional ByVal guid As String = "") As String
        ' A fixed GUID may be passed so a test can hit a scheme the server treats specially.
        If guid = "" Then guid = HelpersObnorelPublic.Common.NewGUID(32)
        Assert.True(HelpersObnorelPublic.SQL2.SaveRow(db & "xwcg_schemes", Pars("Description", "web test", "ValidUntil", validUntil), "GUID", guid, False))
        Return guid
    End Function

    ' The key's row GUID is the key without its "WT" prefix.
    Private Shared Function NewKey(ByVal scheme As String, ByVal counter As Integer, ByVal active As Boolean, Optional ByVal db As String = "") As String
        ' The tests treat counter as the number of phones the key allows: 1 admits a single
        ' registration, and 3 with one phone already present leaves room for another.
        Dim guid As String = HelpersObnorelPublic.Common.NewGUID(32)
        Assert.True(HelpersObnorelPublic.SQL2.SaveRow(db & "ninja_keys_license_codes", Pars("LicenseKey", "WT" & guid, "SchemeGUID", scheme, "LicenseCounter", counter, "Factor", 1.0, "IsActive", active, "IsTestKey", False, "LicenseDate", Today), "GUID", guid, True))
        Return "WT" & guid
    End Function

    Private Shared Function NewPhone(ByVal key As String, Optional ByVal db As String = "") As String
        Dim phone As String = HelpersObnorelPublic.Common.NewGUID(32)
        ' Each phone row gets its own random row GUID and starts with PhoneStatus 0; the returned
        ' value is the phone ID the requests send.
        Assert.True(HelpersObnorelPublic.SQL2.SaveRow(db & PhoneTable, Pars("LicenseKey", key, "PhoneId", phone, "PhoneStatus", 0), "GUID", HelpersObnorelPublic.Common.NewGUID(32), True))
        Return phone
    End Function

    Private Shared Function LoggedError(ByVal key As String, ByVal phone As String) As Integer
        ' Reads the ErrorType of the log row for this key and phone; even a successful request is
        ' expected to leave a row, with type General.
        Return HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE("xwcg_log", "ErrorType", "LicenseKey=@k AND LICID=@p", GetType(Integer), Pars("k", key, "p", phone))
    End Function
#End Region

    <Fact>
    Public Sub Yoda_RegisteredPhoneIsValid_WithNoCacheHeaders()
        Dim scheme As String = NewScheme()
        Dim key As String = NewKey(scheme, 2, True)
        Dim phone As String = NewPhone(key)
        Dim h As System.Net.WebHeaderCollection = Nothing
        Dim body As String = System.Text.Encoding.UTF8.GetString(Fetch(YodaUrl(key, phone, scheme), h))

        ' The answer is sent as a file attachment named yoda.apr.
        Assert.Contains("yoda.apr", h("Content-Disposition"))
        Assert.Contains("attachment", h("Content-Disposition"))
        Assert.Equal("valid", h("melvarex_provisioning"))
        Assert.Contains("no-cache", h("Cache-Control"))
        Assert.Contains("no-store", h("Cache-Control"))
        Assert.StartsWith("[Response]", body)
        ' CRLF is normalised to LF before splitting, so Contains compares whole lines, and the
        ' ComputerID line echoes the phone ID that was sent.
        Dim lines As String() = body.Replace(vbCr, "").Split(ControlChars.Lf)
        Assert.Contains("\Response\Validation\ComputerID=" & phone, lines)
        Assert.Contains(ValidLine, lines)
        ' An ordinary scheme gets no CreatedAt line, in contrast to the next test.
        Assert.DoesNotContain("\License\CreatedAt=", body)
        Assert.Equal(CInt(AutoprovConsts.ErrorTypes.General), LoggedError(key, phone))
    End Sub

    <Fact>
    Public Sub Yoda_SpecialSchemeAddsCreatedAt()
        Dim scheme As String = NewScheme(Nothing, "", "b45c9d00c8b7478083eb4c58fb73e6bf")
        Dim key As String = NewKey(scheme, 2, True)
        Dim phone As String = NewPhone(key)
        Dim body As String = Yoda(key, phone, scheme)
        Assert.Contains(ValidLine, body)
        ' LicenseDate was saved as Today, which has no time part, so CreatedAt reads as the date
        ' followed by T00-00-00, for example yyyy-MM-ddT00-00-00.
        Assert.Contains("\License\CreatedAt=" & Format(Today, "yyyy-MM-dd") & "T00-00-00", body)
    End Sub

    <Fact>
    Public Sub Yoda_NewPhoneOnKeyWithRoomIsRegistered()
        Dim scheme As String = NewScheme()
        Dim key As String = NewKey(scheme, 3, True)
        NewPhone(key)
        ' This phone ID has no row yet; the key allows three phones and holds one, so the server
        ' should add a row itself.
        Dim phone As String = HelpersObnorelPublic.Common.NewGUID(32)
        Yoda(key, phone, scheme)
        Assert.Equal(1, PhoneRows(key, phone))
        Assert.Equal(CInt(PhoneStatus.Registered), StoredStatus(key, phone))
        ' The second call finds the registered row and still answers Valid.
        Assert.Contains(ValidLine, Yoda(key, phone, scheme))
    End Sub

    <Fact>
    Public Sub Yoda_Errors_AnswerInvalidAndLogTheErrorType()
        Dim good As String = NewScheme()
        Dim expired As String = NewScheme(Today.AddDays(-1))
        ' Each case is key, tagstr and expected error: an unknown scheme, a scheme that expired
        ' yesterday, a key with no row, and an inactive key.
        Dim cases As New List(Of Object()) From {
            New Object() {NewKey(good, 2, True), "NOSCHEME" & HelpersObnorelPublic.Common.NewGUID(24), AutoprovConsts.ErrorTypes.TAGSTR_Invalid},
            New Object() {NewKey(expired, 2, True), expired, AutoprovConsts.ErrorTypes.TAGSTR_TimeOut},
            New Object() {"WTNOKEY" & HelpersObnorelPublic.Common.NewGUID(16), good, AutoprovConsts.ErrorTypes.AID_NotFound},
            New Object() {NewKey(good, 2, False), good, AutoprovConsts.ErrorTypes.AID_Inactive}}
        For Each c As Object() In cases
            ' A phone row is saved even for the unknown key, so only the missing key row can cause
            ' the error.
            Dim phone As String = NewPhone(c(0))
            Dim body As String = Yoda(c(0), phone, c(1))
            Assert.Contains(InvalidLine, body)
            Assert.Contains("\Response\Validation\ComputerID=" & phone, body)
            Assert.Equal(CInt(c(2)), LoggedError(c(0), phone))
        Next

        ' Without tagstr the page writes the error into the license_check_yoda log.
        Dim key As String = NewKey(good, 2, True)
        Dim body2 As String = Yoda(key, NewPhone(key), Nothing)
        Assert.StartsWith("[Response]", body2)
        ' On Windows the rooted third part makes Path.Combine drop the first two parts; elsewhere
        ' it is not rooted and is appended under run as a single file name.
        Dim logFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(WebTests).Assembly.Location), "../../../../run", "C:\NinjaAutoprovAppData\logs\Licensing\license_check_yoda_" & Format(Now, "yyyy-MM-dd") & ".log")
        Dim log As String = IO.File.ReadAllText(logFile)
        ' The log entry is expected to name the missing tagstr, followed by a tab-indented
        ' LicenseKey line carrying the key.
        Assert.Contains("Mandatory_TagStr" & Environment.NewLine & vbTab & "LicenseKey:" & vbTab & key, log)
    End Sub

    <Fact>
    Public Sub TempAndLicensePages_Redirect()
        ' Each pair is an old page and the page it must redirect to.
        Dim pages As String()() = {
            New String() {"license.aspx", "licensing/default/license.aspx"},
            New String() {"temp01.aspx", "license2.aspx"}, New String() {"temp02.aspx", "license2.aspx"}, New String() {"temp03.aspx", "license2.aspx"},
            New String() {"temp11.aspx", "yoda.aspx"}, New String() {"temp12.aspx", "yoda.aspx"}, New String() {"temp13.aspx", "yoda.aspx"}}
        For Each p As String() In pages
            Dim q As String = "?" & Uniq()
            Dim h As System.Net.WebHeaderCollection = Nothing
            Dim status As Integer
            Fetch(p(0) & q, h, status)
            Assert.Equal(302, status)
            ' The redirect must keep the query unchanged, so Location ends with the target page
            ' followed by the same ?n=... part.
            Assert.EndsWith("/" & p(1) & q, h("Location"))
        Next
    End Sub

    <Fact>
    Public Sub Yoda_SameUrlWithinFiveSeconds_AnswersEmptyPage()
        Dim scheme As String = NewScheme()
        Dim key As String = NewKey(scheme, 2, True)
        Dim url As String = YodaUrl(key, NewPhone(key), scheme)
        ' The first call is answered normally.
        Assert.Contains(ValidLine, Text(url))
        Dim h As System.Net.WebHeaderCollection = Nothing
        ' The second gets nothing from the page's own check; the third is stopped before it with the empty page.
        Assert.Equal("", System.Text.Encoding.UTF8.GetString(Fetch(url, h)))
        Dim again As String = System.Text.Encoding.UTF8.GetString(Fetch(url, h))
        Assert.Equal(EmptyPage, again)
        ' Even the empty page carries the provisioning header.
        Assert.Equal("valid", h("melvarex_provisioning"))
    End Sub

    ''' <summary>
    ''' The SHA-256 hex string supplies both the key and the IV: characters 0 to 31 form the key and
    ''' characters 31 to 46 the IV, so the two share character 31.
    ''' </summary>
    Private Shared Function TokenAes(ByVal secret As String) As HelpersObnorelPublic.Crypt.AES
        Dim sha As String = HelpersObnorelPublic.Crypt.SHA.GenerateSHAString(secret, HelpersObnorelPublic.Crypt.SHA.SHALength.SHA256)
        Return New HelpersObnorelPublic.Crypt.AES(sha.Substring(0, 32), sha.Substring(31, 16), HelpersObnorelPublic.Crypt.AES.Length.n256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)
    End Function

    <Fact>
    Public Sub Svc_TokenGivesTheRequestBufferOnce()
        Dim h As System.Net.WebHeaderCollection = Nothing
        ' A call without a token returns only a new token, encrypted with the bare secret; it must
        ' be an underscore followed by 32 hex characters.
        Dim token As String = System.Text.Encoding.UTF8.GetString(TokenAes("YOUR_TOKEN_SECRET").DecryptData(Fetch("svc.aspx?cmd=ShowBufferHttpIncomingRequests&" & Uniq(), h)))
        Assert.Matches("^_[0-9a-f]{32}$", token)

        ' A unique message request puts a known entry into the buffer of incoming requests.
        Dim marker As String = "message.aspx?" & Uniq()
        Text(marker)
        ' With the token, the buffer comes back encrypted with the secret plus the token appended,
        ' as a serialized list of incoming requests.
        Dim data As Byte() = TokenAes("YOUR_TOKEN_SECRET" & token).DecryptData(Fetch("svc.aspx?cmd=ShowBufferHttpIncomingRequests&token=" & token, h))
        Dim list = HelpersObnorelPublic.Data.DeserializeObject(Of List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest))(data, False, "")
        Assert.Contains(list, Function(x) x.pathAndQuery = "/" & marker)

        ' A second use of the same token yields an empty body, so each token works once.
        Assert.Equal("", Text("svc.aspx?cmd=ShowBufferHttpIncomingRequests&token=" & token & "&" & Uniq()))
    End Sub

    <Fact>
    Public Sub Yoda_ServerGuidSelectsTheBackupDatabase()
        ' The scheme, key and phone exist only in the backup database.
        Dim scheme As String = NewScheme(Nothing, "security_backup.")
        Dim key As String = NewKey(scheme, 2, True, "security_backup.")
        Dim phone As String = NewPhone(key, "security_backup.")
        ' Adding server_guid makes the server look in the backup database and answer Valid;
        ' without it, the next line finds no rows and answers Invalid.
        Assert.Contains(ValidLine, Text(YodaUrl(key, phone, scheme) & "&server_guid=32b2798c19234957a66378a01298c293"))
        Assert.Contains(InvalidLine, Yoda(key, phone, scheme))
    End Sub

    <Fact>
    Public Sub Poll_AnswersStatusAndParams_PlainEncryptedAndWithBrandSalt()
        Dim scheme As String = NewScheme()
        Dim key As String = NewKey(scheme, 2, True)
        Dim phone As String = NewPhone(key)
        Assert.True(HelpersObnorelPublic.SQL2.SaveRow("ninja_profiles", Pars("Params", "\Profile\A=1" & vbCrLf & "\Profile\B=two"), "SchemeGUID", scheme, True))
        ' Key parameters are keyed by the key row GUID, which is the key with its two-character
        ' prefix removed.
        Assert.True(HelpersObnorelPublic.SQL2.SaveRow("ninja_keys_license_codes_params", Pars("Params", "\Key\C=3"), "LicenseCodeGUID", key.Substring(2), True))
        ' The expected answer is ComputerID, then the status line, then the profile lines in
        ' order, then the key lines, joined by CRLF and compared exactly.
        Dim expected As String = String.Join(vbCrLf, "\Response\Validation\ComputerID=" & phone, ValidLine, "\Profile\A=1", "\Profile\B=two", "\Key\C=3")

        Dim h As System.Net.WebHeaderCollection = Nothing
        Assert.Equal(expected, System.Text.Encoding.UTF8.GetString(Fetch(PollUrl("poll.aspx", key, phone, scheme), h)))
        Assert.Equal("valid", h("melvarex_provisioning"))
        ' sc=1 asks the server to encrypt the whole answer with the licence salt.
        Dim secret As String = Text(PollUrl("poll.aspx", key, phone, scheme) & "&sc=1")
        Assert.Equal(expected, New NinjaTools.NinjaComTools().DecryptString(secret, Salt))

        ' An unknown key answers Invalid and leaks neither profile nor key parameters.
        Dim unknown As String = Text(PollUrl("poll.aspx", "WTNOKEY" & HelpersObnorelPublic.Common.NewGUID(16), phone, scheme))
        Assert.Contains(InvalidLine, unknown)
        Assert.DoesNotContain("\Profile\A", unknown)
        Assert.DoesNotContain("\Key\C", unknown)

        ' A brand salt for the scheme replaces the licence's salt.
        Dim brandScheme As String = NewScheme()
        Dim brandKey As String = NewKey(brandScheme, 2, True)
        Dim brandPhone As String = NewPhone(brandKey)
        Dim brandSalt As String = HelpersObnorelPublic.Common.NewGUID(32)
        Assert.True(HelpersObnorelPublic.SQL2.SaveRow("ninja_brand_salts", Pars("SaltKey", brandSalt), "SchemeGUID", brandScheme, True))
        ' Both the key in the request and the decryption of the answer use the brand salt, so the
        ' answer only reads as Valid when the server switches salts.
        Assert.Contains(ValidLine, New NinjaTools.NinjaComTools().DecryptString(Text(PollUrl("poll.aspx", brandKey, brandPhone, brandScheme, brandSalt) & "&sc=1"), brandSalt))
    End Sub

    <Fact>
    Public Sub Message_AnswersEmptyPage()
        Dim h As System.Net.WebHeaderCollection = Nothing
        Assert.Equal(EmptyPage, System.Text.Encoding.UTF8.GetString(Fetch("message.aspx?" & Uniq(), h)))
        Assert.Equal("valid", h("melvarex_provisioning"))
    End Sub

    <Fact>
    Public Sub PhoneCall_HandsQueryToTheInteractionUrl()
        Text("message.aspx?" & Uniq())
        Using listener As New System.Net.HttpListener
            ' The assertions require the server to send OutgoingCalls to /outgoing on this local
            ' port.
            listener.Prefixes.Add("http://127.0.0.1:8094/")
            listener.Start()
            ' Takes exactly one request and closes its response so the server's outgoing call
            ' completes, then returns the raw URL it saw.
            Dim seen = System.Threading.Tasks.Task.Run(Function()
                                                             Dim ctx As System.Net.HttpListenerContext = listener.GetContext()
                                                             Dim raw As String = ctx.Request.RawUrl
                                                             ctx.Response.Close()
                                                             Return raw
                                                         End Function)
            Dim x As String = HelpersObnorelPublic.Common.NewGUID(32)
            Assert.Equal(EmptyPage, Text("phonecall.aspx?type=OutgoingCalls&x=" & x))
            ' Waits up to ten seconds for the server's call to arrive.
            Assert.True(seen.Wait(10000))
            Assert.StartsWith("/outgoing?", seen.Result)
            Assert.Contains("x=" & x, seen.Result)

            ' An RcUrl call must not reach the listener within one second.
            Dim other = listener.GetContextAsync()
            Assert.Equal(EmptyPage, Text("phonecall.aspx?type=RcUrl&" & Uniq()))
            Assert.False(other.Wait(1000))
        End Using
    End Sub

    <Fact>
    Public Sub WebPhoneApi_RegisterAndUnregister()
        Dim scheme As String = NewScheme()
        Dim key As String = NewKey(scheme, 1, True)
        Dim phone As String = HelpersObnorelPublic.Common.NewGUID(32)
        ' Answers are compared with the enum member names, so renaming a ResponseStatus member
        ' changes the expected bodies.
        Assert.Equal(ResponseStatus.Phone_new_registeration_succeeded.ToString, Text(PollUrl("webphoneapi.aspx", key, phone, scheme) & "&cmd=register"))
        Assert.Equal(1, PhoneRows(key, phone))
        ' With a limit of one phone, a second phone ID is refused.
        Assert.Equal(ResponseStatus.Max_number_of_licenses_reached.ToString, Text(PollUrl("webphoneapi.aspx", key, HelpersObnorelPublic.Common.NewGUID(32), scheme) & "&cmd=register"))
        Assert.Equal(ResponseStatus.Phone_deregisteration_succeeded.ToString, Text(PollUrl("webphoneapi.aspx", key, phone, scheme) & "&cmd=unregister"))
        Assert.Equal(CInt(PhoneStatus.Unregistered), StoredStatus(key, phone))
        ' Unregistering a phone ID that was never registered on the key reports that the
        ' combination was not found.
        Assert.Equal(ResponseStatus.Phone_license_combination_not_found.ToString, Text(PollUrl("webphoneapi.aspx", key, HelpersObnorelPublic.Common.NewGUID(32), scheme) & "&cmd=unregister"))
    End Sub
End Class
