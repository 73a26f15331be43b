' Tests of the library part (AutoprovLibs, HelpersAutoprov) through its public calls, on the test database.
Imports AutoprovLibs.v1
Imports HelpersAutoprov.Enums

''' <summary>
''' Helpers shared by the test classes. Every query here runs through SQL2 on whatever connection
''' string is set at the time, so the caller must have run Db.Use or set SQL2.ConnectionString
''' first.
''' </summary>
Friend Module LibraryData
    ''' <summary>
    ''' Holds the phone rows of each licence key. PhoneRows, StoredStatus and StoredMD5 read their
    ''' checks straight from this table.
    ''' </summary>
    Public Const PhoneTable As String = "ninja_keys_license_codes_phoneids"

    ' The outer class keeps its table names in shared fields, so it always gets the real ones here.
    Public Function Keys() As KeysLicense
        ' A new KeysLicense is built on each call. The last three arguments name the licence code,
        ' phone and params tables.
        Return New KeysLicense(30, "", "ninja_keys_license_codes", PhoneTable, "ninja_keys_license_codes_params")
    End Function

    ''' <summary>
    ''' Makes a full, non-trial key dated today and saves it with a fixed invoice and scheme. Only
    ''' the counter, factor, active flag, end date and customer vary. The Assert means a failed save
    ''' stops the calling test here rather than later.
    ''' </summary>
    Public Function NewKey(ByVal counter As Integer, ByVal factor As Double, ByVal active As Boolean, ByVal validUntil As Date, ByVal customer As String) As String
        Dim key As String = Keys().GenerateLicenseKey(True, Today, False)
        Assert.True(New KeysLicense.Autoprovisioning().SaveKeyJuggler("", "", "", "", customer, "INV-T", "scheme-t", 1, key, counter, factor, active, Today, validUntil, False, "F", "L", "C", ""))
        Return key
    End Function

    ''' <summary>
    ''' Pairs the arguments as name, value. For example, Pars("k", key, "p", phone) gives two
    ''' FieldValues named k and p. An odd count throws IndexOutOfRangeException when the last name
    ''' has no value.
    ''' </summary>
    Public Function Pars(ByVal ParamArray nameValues As Object()) As List(Of HelpersObnorelPublic.SQL2.FieldValue)
        Dim l As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            l.Add(New HelpersObnorelPublic.SQL2.FieldValue(nameValues(i), nameValues(i + 1)))
        Next
        Return l
    End Function

    ''' <summary>
    ''' Counts the rows for one key and phone. Tests use it to see that a duplicate or a renamed row
    ''' is really gone from the table.
    ''' </summary>
    Public Function PhoneRows(ByVal key As String, ByVal phone As String) As Integer
        Return HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(PhoneTable, "LicenseKey=@k AND PhoneId=@p", Pars("k", key, "p", phone))
    End Function

    ''' <summary>
    ''' Reads the stored PhoneStatus as an Integer, so tests compare it with CInt of the enum value.
    ''' </summary>
    Public Function StoredStatus(ByVal key As String, ByVal phone As String) As Integer
        Return HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(PhoneTable, "PhoneStatus", "LicenseKey=@k AND PhoneId=@p", GetType(Integer), Pars("k", key, "p", phone))
    End Function

    ''' <summary>
    ''' Reads the stored MD5 column, which tests compare with the hex MD5 of the phone id.
    ''' </summary>
    Public Function StoredMD5(ByVal key As String, ByVal phone As String) As String
        Return HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(PhoneTable, "MD5", "LicenseKey=@k AND PhoneId=@p", GetType(String), Pars("k", key, "p", phone))
    End Function
End Module

''' <summary>
''' The library's tests run against the test database, through an Autoprovisioning as its callers make one.
''' </summary>
Public MustInherit Class LibraryTestBase
    ''' <summary>
    ''' xUnit makes a new test class instance for each test, so every test gets its own
    ''' Autoprovisioning.
    ''' </summary>
    Protected ReadOnly ap As KeysLicense.Autoprovisioning

    ''' <summary>
    ''' Db.Use runs first so the connection string and request context are in place before the
    ''' Autoprovisioning is made and used.
    ''' </summary>
    Sub New()
        Db.Use()
        ap = New KeysLicense.Autoprovisioning
    End Sub
End Class

''' <summary>
''' Every class in the Database collection shares one database and the shared SQL2.ConnectionString.
''' xUnit runs a collection's tests one at a time, never in parallel.
''' </summary>
<Collection("Database")>
Public Class LibraryKeyTests
    Inherits LibraryTestBase

    <Fact>
    Public Sub GenerateLicenseKey_LayoutIsPrefixTrialDateAndRandom()
        ' The two calls differ in both flags and in the date, and each gives its own
        ' eight-character prefix.
        Dim full As String = Keys().GenerateLicenseKey(True, New Date(2026, 11, 5), False)
        Dim trial As String = Keys().GenerateLicenseKey(False, New Date(2031, 1, 9), True)
        Assert.Matches("^AA126B05[A-Z0-9]{12}$", full)
        Assert.Matches("^BA031109[A-Z0-9]{12}$", trial)
        ' The prefix depends only on the flags and the date, so the same inputs must still give
        ' different keys from index 8 on.
        Assert.NotEqual(full.Substring(8), Keys().GenerateLicenseKey(True, New Date(2026, 11, 5), False).Substring(8))
    End Sub

    <Fact>
    Public Sub KeyLife_RegisterCheckFindAndUnregister()
        ' The random parts keep the customer and shop identifiers unique across runs on the same
        ' database.
        Dim customer As String = "7107-" & HelpersObnorelPublic.Common.NewGUID(8)
        Dim shop As String = HelpersObnorelPublic.Common.NewGUID(32)
        Dim key As String = Keys().GenerateLicenseKey(True, Today, False)
        ' The key allows 2 phones, has factor 1, is active and has no end date.
        Assert.True(ap.SaveKeyJuggler("cg", shop & "c", shop & "i", shop & "a", customer, "INV-" & shop, "scheme-t", 1, key, 2, 1, True, Today, Nothing, False, "Ada", "Lovelace", "Co", ""))

        ' With its last argument False, CheckRegisterPhone only answers and writes nothing.
        ' RegPhone does the writing, which is why the second check reports the phone as already
        ' registered.
        Assert.Equal(ResponseStatus.Phone_new_registeration_succeeded, ap.CheckRegisterPhone(customer, key, "PH-1", "", "", False))
        Assert.True(ap.RegPhone(ap.GetJugglerKey(key, "PH-1", "", ""), "PH-1"))
        Assert.Equal(ResponseStatus.Phone_already_registered, ap.CheckRegisterPhone(customer, key, "PH-1", "", "", False))

        ' Looks the key up by customer and phone; the next line looks it up by the shop
        ' identifiers used at save time.
        Assert.Equal(key, ap.GetActivationKeyString(customer, "PH-1", "", ""))
        Assert.Equal(key, ap.GetExistingLicenseKey("", shop & "c", shop & "i", shop & "a", customer, "INV-" & shop))

        ' Unregistering twice gives a different status the second time. A phone the key never had
        ' gives a not-found status.
        Assert.Equal(ResponseStatus.Phone_deregisteration_succeeded, ap.UnregisterPhone(key, "PH-1", "", ""))
        Assert.Equal(ResponseStatus.Phone_already_deregistered, ap.UnregisterPhone(key, "PH-1", "", ""))
        Assert.Equal(ResponseStatus.Phone_license_combination_not_found, ap.UnregisterPhone(key, "PH-UNKNOWN", "", ""))
        ' Unregistering keeps the row and only changes its status.
        Assert.Equal(CInt(PhoneStatus.Unregistered), StoredStatus(key, "PH-1"))
    End Sub
End Class

<Collection("Database")>
Public Class LibraryLicenseCountTests
    Inherits LibraryTestBase

    <Fact>
    Public Sub SetJugglerKey_SavesFactorOneAndNoEndDate()
        Dim key As String = Keys().GenerateLicenseKey(True, Today, False)
        ' Set with counter 2 and no end date. The reads below show factor 1 and a ValidUntil in
        ' year 1899.
        Assert.True(ap.SetJugglerKey("1234", "art", key, 2, True, Today, Nothing, False))
        Dim jk = ap.GetJugglerKey(key, "", "", "")
        Assert.Equal(key, jk.LicenseKey)
        Assert.Equal(1.0, jk.Factor)
        Assert.Equal(1899, jk.ValidUntil.Year)
        Assert.Equal(2, jk.LicenseCounter)
        Assert.True(jk.IsActive)
        Assert.False(jk.IsTestKey)
        Assert.Equal("1234", jk.CustomerNumber)
    End Sub

    <Fact>
    Public Sub LicenseCounter_FactorOnlyWithoutEndDate_EndDateMakesTestKey()
        ' Counter 2 with factor 1.5 and no end date reads back as 3, from 2 × 1.5, with the
        ' original 2 kept in LicenseCounterOrig.
        Dim open = ap.GetJugglerKey(NewKey(2, 1.5, True, Nothing, "1"), "", "", "")
        Assert.Equal(3, open.LicenseCounter)
        Assert.Equal(2, open.LicenseCounterOrig)
        Assert.False(open.IsTestKey)

        ' The same counter and factor with an end date keep the counter at 2 and mark the key as a
        ' test key.
        Dim dated = ap.GetJugglerKey(NewKey(2, 1.5, True, Today.AddDays(30), "1"), "", "", "")
        Assert.Equal(2, dated.LicenseCounter)
        Assert.True(dated.IsTestKey)
    End Sub

    <Fact>
    Public Sub CheckRegisterPhone_CountsOnlyRegisteredPhones()
        ' Counter 1: once P1 is registered, P2 hits the limit. With the last argument True, P2 is
        ' let past the limit.
        Dim key As String = NewKey(1, 1, True, Nothing, "1")
        Assert.True(ap.RegPhone(ap.GetJugglerKey(key, "P1", "", ""), "P1"))
        Assert.Equal(ResponseStatus.Max_number_of_licenses_reached, ap.CheckRegisterPhone("1", key, "P2", "", "", False))
        Assert.Equal(ResponseStatus.Phone_reregisteration_succeeded, ap.CheckRegisterPhone("1", key, "P2", "", "", True))

        ' Only registered phones count. With P1 unregistered it may come back, but once P2 is
        ' registered, P1 is blocked again.
        Assert.Equal(ResponseStatus.Phone_deregisteration_succeeded, ap.UnregisterPhone(key, "P1", "", ""))
        Assert.Equal(ResponseStatus.Phone_reregisteration_succeeded, ap.CheckRegisterPhone("1", key, "P1", "", "", False))
        Assert.True(ap.RegPhone(ap.GetJugglerKey(key, "P2", "", ""), "P2"))
        Assert.Equal(ResponseStatus.Max_number_of_licenses_reached, ap.CheckRegisterPhone("1", key, "P1", "", "", False))
    End Sub

    <Fact>
    Public Sub CheckRegisterPhone_RejectsInactiveExpiredUnknownAndOtherCustomer()
        ' An inactive key and a key that does not exist give the same answer.
        Assert.Equal(ResponseStatus.License_is_not_active, ap.CheckRegisterPhone("1", NewKey(5, 1, False, Nothing, "1"), "P", "", "", False))
        Assert.Equal(ResponseStatus.License_is_not_active, ap.CheckRegisterPhone("1", "NO-SUCH-KEY-" & HelpersObnorelPublic.Common.NewGUID(8), "P", "", "", False))
        ' An end date of yesterday counts as expired.
        Assert.Equal(ResponseStatus.License_is_expired, ap.CheckRegisterPhone("1", NewKey(5, 1, True, Today.AddDays(-1), "1"), "P", "", "", False))
        ' The key belongs to customer 1, so customer 2 is refused.
        Assert.Equal(ResponseStatus.Customer_does_not_match, ap.CheckRegisterPhone("2", NewKey(5, 1, True, Nothing, "1"), "P", "", "", False))
    End Sub

    <Fact>
    Public Sub CustomerNumber_7107PrefixIsIgnoredOnEitherSide()
        ' The 7107- prefix is dropped from either the stored or the sent number, and the spaces
        ' around " 4242 " are ignored.
        Assert.Equal(ResponseStatus.Phone_new_registeration_succeeded, ap.CheckRegisterPhone(" 4242 ", NewKey(5, 1, True, Nothing, "7107-4242"), "P", "", "", False))
        Assert.Equal(ResponseStatus.Phone_new_registeration_succeeded, ap.CheckRegisterPhone("7107-4242", NewKey(5, 1, True, Nothing, "4242"), "P", "", "", False))
        Assert.True(ap.CustomerNumberMatches("7107-4242", "7107-4242"))
        ' Only one prefix is dropped, so 7107-7107-4242 does not match 4242. An empty number
        ' matches nothing.
        Assert.False(ap.CustomerNumberMatches("7107-7107-4242", "4242"))
        Assert.False(ap.CustomerNumberMatches("4242", "4243"))
        Assert.False(ap.CustomerNumberMatches("", "4242"))
    End Sub
End Class

<Collection("Database")>
Public Class LibraryPhoneRowTests
    Inherits LibraryTestBase

    <Fact>
    Public Sub GetJugglerKey_RemovesOlderDuplicateAndRecordsIt()
        Dim key As String = NewKey(5, 1, True, Nothing, "1")
        Dim older As String = HelpersObnorelPublic.Common.NewGUID(32)
        Dim newer As String = HelpersObnorelPublic.Common.NewGUID(32)
        ' Two rows for phone DUP: the older, dated two days back, and the newer, dated one day
        ' back. An OTHER row shows that other phones are left alone.
        Assert.True(Keys().SaveKeyJugglerPhoneIds(older, key, "DUP", 0, Now.AddDays(-2)))
        Assert.True(Keys().SaveKeyJugglerPhoneIds(newer, key, "DUP", 1, Now.AddDays(-1)))
        Assert.True(Keys().SaveKeyJugglerPhoneIds(HelpersObnorelPublic.Common.NewGUID(32), key, "OTHER", 0, Now.AddDays(-3)))

        ' Loading the key drops the older DUP row, so 2 ids remain: the newer DUP and OTHER.
        Dim jk = ap.GetJugglerKey(key, "DUP", "", "")
        Assert.Equal(2, jk.PhoneIDs.Count)
        Assert.Equal(newer, jk.PhoneIDs.Find(Function(x) x.PhoneID = "DUP").GUID)
        Assert.Equal(1, PhoneRows(key, "DUP"))
        Assert.Equal(0, HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(PhoneTable, "GUID=@g", Pars("g", older)))
        ' The removed row is recorded with IsSent=0, waiting to be sent by the phone licence sync.
        Assert.Equal(1, HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE("ninja_sync_phoneids_deleted", "LicenseKey=@k AND PhoneIdGUID=@g AND PhoneId='DUP' AND IsSent=0", Pars("k", key, "g", older)))
    End Sub

    <Fact>
    Public Sub GetJugglerKey_RenamesLeftAndPreviousIdToLicId()
        Dim key As String = NewKey(5, 1, True, Nothing, "1")
        ' The row is stored under the left part only.
        Assert.True(Keys().SaveKeyJugglerPhoneIds(HelpersObnorelPublic.Common.NewGUID(32), key, "AB-CD", 0, Now))
        ' Sending the full id with that left part renames the row and stores the MD5 of the new
        ' id.
        Dim jk = ap.GetJugglerKey(key, "AB-CD-1234", "AB-CD", "")
        Assert.Equal("AB-CD-1234", jk.PhoneIDs.Single.PhoneID)
        Assert.Equal(0, PhoneRows(key, "AB-CD"))
        Assert.Equal(HelpersObnorelPublic.Crypt.MD5.MD5Hash("AB-CD-1234", HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex), StoredMD5(key, "AB-CD-1234"))

        ' The fourth argument names a previous id, and that row is renamed to NEW-ID.
        jk = ap.GetJugglerKey(key, "NEW-ID", "", "AB-CD-1234")
        Assert.Equal("NEW-ID", jk.PhoneIDs.Single.PhoneID)
        Assert.Equal(0, PhoneRows(key, "AB-CD-1234"))
        Assert.Equal(HelpersObnorelPublic.Crypt.MD5.MD5Hash("NEW-ID", HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex), StoredMD5(key, "NEW-ID"))
    End Sub

    <Fact>
    Public Sub RegUnregByGuid_TestPhones_ForceAdd()
        Dim key As String = NewKey(5, 1, True, Nothing, "1")
        Dim g As String = HelpersObnorelPublic.Common.NewGUID(32)
        ' Registering and unregistering by row GUID flip the status of one row without adding
        ' rows.
        Assert.True(ap.RegPhone(g, key, "G1"))
        Assert.Equal(CInt(PhoneStatus.Registered), StoredStatus(key, "G1"))
        Assert.True(ap.UnregPhone(g, key, "G1"))
        Assert.Equal(CInt(PhoneStatus.Unregistered), StoredStatus(key, "G1"))
        Assert.Equal(1, PhoneRows(key, "G1"))

        ' One test phone is stored with status 0 and one with status 2. After UnregisterTestPhones
        ' the first reads back 1 and the second stays 2.
        Assert.True(Keys().SaveKeyJugglerPhoneIds(HelpersObnorelPublic.Common.NewGUID(32), key, "T0", 0, Now))
        Assert.True(Keys().SaveKeyJugglerPhoneIds(HelpersObnorelPublic.Common.NewGUID(32), key, "T2", 2, Now))
        Assert.True(Keys().UnregisterTestPhones(key))
        Assert.Equal(1, StoredStatus(key, "T0"))
        Assert.Equal(2, StoredStatus(key, "T2"))

        ' For an unknown phone, a new Unregistered row is added with its MD5.
        Assert.Equal(ResponseStatus.Phone_deregisteration_succeeded, ap.UnregisterPhoneForceAdd(key, "F1"))
        Assert.Equal(CInt(PhoneStatus.Unregistered), StoredStatus(key, "F1"))
        Assert.Equal(HelpersObnorelPublic.Crypt.MD5.MD5Hash("F1", HelpersObnorelPublic.Crypt.MD5.MD5Format.Hex), StoredMD5(key, "F1"))
        ' A second call adds another row rather than reusing the first, giving 2 rows.
        Assert.Equal(ResponseStatus.Phone_deregisteration_succeeded, ap.UnregisterPhoneForceAdd(key, "F1"))
        Assert.Equal(2, PhoneRows(key, "F1"))
    End Sub
End Class

<Collection("Database")>
Public Class LibraryLicidTests
    Inherits LibraryTestBase

    <Fact>
    Public Sub ParseLICID_SplitsFirmwareSuffix()
        ' The -0000 suffix is cut from the LICID itself, and both values become AB-CD.
        Dim licid As String = "AB-CD-0000", left As String = ""
        HelpersAutoprov.LICID.ParseLICID(licid, left)
        Assert.Equal("AB-CD", licid)
        Assert.Equal("AB-CD", left)

        ' Any other suffix keeps the full LICID, and only the left part is set.
        licid = "AB-CD-1234" : left = ""
        HelpersAutoprov.LICID.ParseLICID(licid, left)
        Assert.Equal("AB-CD-1234", licid)
        Assert.Equal("AB-CD", left)

        ' Without a dash, neither value changes, so the preset left value is kept.
        licid = "ABCD" : left = "KEEP"
        HelpersAutoprov.LICID.ParseLICID(licid, left)
        Assert.Equal("ABCD", licid)
        Assert.Equal("KEEP", left)
    End Sub

    <Fact>
    Public Sub GetPhoneStatus_FoundByLicidOrRenamedFromLeft()
        ' REG is found as stored. AB-CD-5678 with left AB-CD is found through the stored AB-CD
        ' row, which is renamed.
        Dim key As String = NewKey(5, 1, True, Nothing, "1")
        Assert.True(Keys().SaveKeyJugglerPhoneIds(HelpersObnorelPublic.Common.NewGUID(32), key, "REG", 0, Now))
        Assert.True(Keys().SaveKeyJugglerPhoneIds(HelpersObnorelPublic.Common.NewGUID(32), key, "AB-CD", 0, Now))
        Dim jk = ap.GetJugglerKey(key, "", "", "")
        Assert.Equal(PhoneStatus.Foundfine, HelpersAutoprov.LICID.GetPhoneStatus(jk, "REG", "", "", False))
        Assert.Equal(PhoneStatus.Registered, HelpersAutoprov.LICID.GetPhoneStatus(jk, "AB-CD-5678", "AB-CD", "", False))
        Assert.Equal(1, PhoneRows(key, "AB-CD-5678"))
        Assert.Equal(0, PhoneRows(key, "AB-CD"))
        ' With the last argument False, an unknown phone gets NotSet and no row is added.
        Assert.Equal(PhoneStatus.NotSet, HelpersAutoprov.LICID.GetPhoneStatus(jk, "NONE", "", "", False))
        Assert.Equal(0, PhoneRows(key, "NONE"))
    End Sub

    <Fact>
    Public Sub GetPhoneStatus_RegistersUnknownPhoneWhileCountWithinLimit()
        ' Counter 1 with factor 1.5 and an end date: limit Ceiling(1 * 1.5) = 2, so 3 phones get in.
        Dim key As String = NewKey(1, 1.5, True, Today.AddDays(30), "1")
        ' The key is loaded once before the loop, and its PhoneIDs list grows as each phone gets
        ' in, ending at 3.
        Dim jk = ap.GetJugglerKey(key, "", "", "")
        For Each phone As String In {"N1", "N2", "N3"}
            Assert.Equal(PhoneStatus.NotSet, HelpersAutoprov.LICID.GetPhoneStatus(jk, phone, "", "", True))
            Assert.Equal(CInt(PhoneStatus.Registered), StoredStatus(key, phone))
        Next
        ' N4 returns the same NotSet as the accepted phones, so only the missing row shows it was
        ' refused.
        Assert.Equal(PhoneStatus.NotSet, HelpersAutoprov.LICID.GetPhoneStatus(jk, "N4", "", "", True))
        Assert.Equal(0, PhoneRows(key, "N4"))
        Assert.Equal(3, jk.PhoneIDs.Count)
    End Sub
End Class

<Collection("Database")>
Public Class LibraryNinjaToolsTests
    ''' <summary>
    ''' xUnit makes an instance per test, so this setup runs again before each test whatever another
    ''' test left set.
    ''' </summary>
    Sub New()
        Db.Use()
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
    End Sub

    <Fact>
    Public Sub StringAndBuffer_RoundTrip()
        Dim enc As String = HelpersAutoprov.HelpersNinjaTools.EncryptString("LIC-ID 42", "salt-1")
        Assert.NotEqual("LIC-ID 42", enc)
        Assert.Equal("LIC-ID 42", HelpersAutoprov.HelpersNinjaTools.DecryptString(enc, "salt-1"))

        ' The 37 bytes are two full 16-byte blocks plus 5, so the length check also covers a
        ' partial last block.
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes("a buffer of thirty-seven bytes long..")
        Dim encB As Byte() = HelpersAutoprov.HelpersNinjaTools.EncryptBuffer(data, "salt-2", NinjaTools.BufferCryptType.AES_CTR)
        Assert.Equal(data.Length, encB.Length)
        Assert.NotEqual(data, encB)
        Assert.Equal(data, HelpersAutoprov.HelpersNinjaTools.DecryptBuffer(encB, "salt-2", NinjaTools.BufferCryptType.AES_CTR))
    End Sub

    <Fact>
    Public Sub GenerateKeyBuffer_FillsTemplate()
        Dim template As String = IO.Path.GetTempFileName()
        Try
            ' The template keeps its trailing line break, so it ends in an empty line.
            IO.File.WriteAllText(template, "a=1" & vbCrLf & "b=2" & vbCrLf)
            Dim params As String = HelpersAutoprov.PhoneParams.SerializeAprParams(New List(Of AutoprovLibs.v2.libParams.AprParam) From {
                New AutoprovLibs.v2.libParams.AprParam("a", "X"), New AutoprovLibs.v2.libParams.AprParam("c", "Y")})
            Dim err As String = "", written As Integer = -1

            ' a=X replaces a=1, c=Y is added and b=2 stays. Both given params count, so written is
            ' 2.
            Dim plain As Byte() = HelpersAutoprov.HelpersNinjaTools.GenerateKeyBuffer(err, written, template, params)
            Dim text As String = System.Text.Encoding.UTF8.GetString(plain)
            Assert.Equal(2, written)
            Assert.Equal("", err)
            Assert.Contains("a=X", text)
            Assert.Contains("b=2", text)
            Assert.Contains("c=Y", text)
            Assert.DoesNotContain("a=1", text)

            ' With a salt the buffer comes back encrypted, and decrypting it with the same salt
            ' gives the plain one.
            Dim sealed As Byte() = HelpersAutoprov.HelpersNinjaTools.GenerateKeyBuffer(err, written, template, params, "salt-3")
            Assert.NotEqual(plain, sealed)
            Assert.Equal(plain, HelpersAutoprov.HelpersNinjaTools.DecryptBuffer(sealed, "salt-3", NinjaTools.BufferCryptType.AES_CTR))
        Finally
            IO.File.Delete(template)
        End Try

        ' By now the template file has been deleted, so this call finds no file: it gives Nothing
        ' and sets the error text.
        Dim missingErr As String = ""
        Assert.Null(HelpersAutoprov.HelpersNinjaTools.GenerateKeyBuffer(missingErr, 0, template, "a=1"))
        Assert.NotEqual("", missingErr)
    End Sub
End Class

<Collection("Database")>
Public Class LibraryPollTests
    ''' <summary>
    ''' A new scheme for each instance keeps this test's profile row and brand salt apart from those
    ''' of other runs.
    ''' </summary>
    Private ReadOnly scheme As String = "scheme-" & HelpersObnorelPublic.Common.NewGUID(16)

    Sub New()
        Db.Use()
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
        ' Maps this scheme to its own salt, which Poll is expected to prefer over the salt passed
        ' to it.
        System.Web.HttpContext.Current.Application("AppVarName_BrandParamSalts") = New List(Of AutoprovLibs.v2.Structures.BrandParamSalt) From {
            New AutoprovLibs.v2.Structures.BrandParamSalt With {.SchemeGUID = scheme, .SaltKey = "brand-salt"}}
    End Sub

    <Fact>
    Public Sub Poll_BrandSaltDecryptsLicidAndKey_ProfileFromTable()
        ' The profile's params are stored as CRLF-separated path=value lines.
        Assert.True(HelpersObnorelPublic.SQL2.ExecuteCommand("INSERT INTO ninja_profiles (SchemeGUID, Params) VALUES (@s, @p)", Pars("s", scheme, "p", "x.y=1" & vbCrLf & "x.z=2")))
        ' A LICID whose ciphertext has a '+', sent with spaces as a query string delivers it.
        Dim licid As String, enc As String
        ' Base64 output only sometimes contains a '+', so new GUIDs are tried until one does.
        Do
            licid = Guid.NewGuid().ToString()
            enc = HelpersAutoprov.HelpersNinjaTools.EncryptString(licid, "brand-salt")
        Loop Until enc.Contains("+")
        Dim qs As New Specialized.NameValueCollection From {
            {"lic", enc.Replace("+", " ")}, {"sch", scheme},
            {"aid", HelpersAutoprov.HelpersNinjaTools.EncryptString(" AA1-26B0-5XYZ ", "brand-salt")}}

        ' The given salt is replaced by the scheme's brand salt, which both decrypts the LICID and
        ' the key.
        Dim p As New HelpersAutoprov.IncomingParams.Poll(qs, "given-salt")
        Assert.Equal("brand-salt", p.SaltKey)
        Assert.Equal(licid, p.LICID)
        ' LICID_Left is the LICID up to its last dash.
        Assert.Equal(licid.Substring(0, licid.LastIndexOf("-")), p.LICID_Left)
        ' The sent key " AA1-26B0-5XYZ " is decrypted, trimmed and stripped of its dashes, giving
        ' AA126B05XYZ.
        Assert.Equal("AA126B05XYZ", p.LicenseKey)
        Assert.Equal(scheme, p.Profile.SchemeGUID)
        ' The profile's params come from the table in their stored order.
        Assert.Equal({"x.y=1", "x.z=2"}, p.Profile.Params.Select(Function(x) x.Path & "=" & x.Value).ToArray)
    End Sub

    <Fact>
    Public Sub Poll_LicidNotDecryptingToGuidIsCleared_PlainGuidKept()
        Dim qs As New Specialized.NameValueCollection From {
            {"lic", HelpersAutoprov.HelpersNinjaTools.EncryptString("NOT-A-GUID", "given-salt")}, {"sch", "other-scheme"},
            {"aid", HelpersAutoprov.HelpersNinjaTools.EncryptString("AB-12", "given-salt")}}
        ' The scheme has no brand salt, so the given salt is used.
        Dim p As New HelpersAutoprov.IncomingParams.Poll(qs, "given-salt")
        Assert.Equal("given-salt", p.SaltKey)
        ' The LICID decrypts to something that is not a GUID, so it is cleared, while the key
        ' becomes AB12.
        Assert.Equal("", p.LICID)
        Assert.Equal("AB12", p.LicenseKey)

        ' A plain GUID with no dashes, sent without encryption, is kept as the LICID.
        Dim plain As String = Guid.NewGuid().ToString("N")
        qs("lic") = plain
        Assert.Equal(plain, New HelpersAutoprov.IncomingParams.Poll(qs, "given-salt").LICID)
    End Sub
End Class
