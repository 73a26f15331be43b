' Tests of the background tasks' parts and of the tasks as the started program runs them on its timers.
Imports HelpersObnorelPublic

<Collection("Database")>
Public Class BackgroundTaskTests
    Private Const TestDb As String = "Server=127.0.0.1;Port=3306;Database=security_test;User ID=security;Password=security"
    Private Const PrimaryDb As String = "Server=127.0.0.1;Port=3306;Database=security_primary;User ID=security;Password=security"
    Private Const BackupDb As String = "Server=127.0.0.1;Port=3306;Database=security_backup;User ID=security;Password=security"
    Private Shared ReadOnly RunFolder As String = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(BackgroundTaskTests).Assembly.Location), "..", "..", "..", "..", "run"))

    ' Without a request context: Mono reads the serializers' settings through the web configuration when there is one.
    Sub New()
        System.Web.HttpContext.Current = Nothing
    End Sub

    Private Shared Function AddPhone(ByVal key As String) As String
        Dim guid As String = Common.NewGUID(32)
        Assert.True(SQL2.SaveRow("ninja_keys_license_codes_phoneids", LibraryData.Pars("LicenseKey", key, "PhoneId", guid, "MD5", "", "PhoneStatus", 0), "GUID", guid, True))
        Return guid
    End Function

    ''' <summary>
    ''' Waits up to the given seconds for the condition, asking again each second.
    ''' </summary>
    Private Shared Function Eventually(ByVal seconds As Integer, ByVal condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To seconds
            If condition() Then Return True
            Threading.Thread.Sleep(1000)
        Next
        Return condition()
    End Function

    <Fact>
    Public Sub ExportThenImport_CopiesRowsAndCountsNewUpdatedPurged()
        SQL2.ConnectionString = PrimaryDb
        Dim key As String = "EXP" & Common.NewGUID(12)
        Dim phone1 As String = AddPhone(key), phone2 As String = AddPhone(key)
        Dim dump As Byte() = Queries2.ImportExport.ExportData(True, True, True, True)
        Dim devices As Integer = SQL2.SELECT_COUNT_FROM_TABLE("ninja_keys_license_codes_phoneids", "")

        SQL2.ConnectionString = TestDb
        SQL2.ExecuteCommand("DELETE FROM ninja_keys_license_codes_phoneids")
        Dim stray As String = AddPhone("STRAY")
        Dim newCount, updatedCount, purgedCount As Integer
        Assert.True(Queries2.ImportExport.ImportData(dump, True, newCount, updatedCount, purgedCount))
        Assert.Equal({devices, 0, 1}, {newCount, updatedCount, purgedCount})
        Assert.Equal(2, SQL2.SELECT_COUNT_FROM_TABLE("ninja_keys_license_codes_phoneids", "LicenseKey=@k", LibraryData.Pars("k", key)))
        Assert.Equal(0, SQL2.SELECT_COUNT_FROM_TABLE("ninja_keys_license_codes_phoneids", "GUID=@g", LibraryData.Pars("g", stray)))

        Assert.True(Queries2.ImportExport.ImportData(dump, False, newCount, updatedCount, purgedCount))
        Assert.Equal({0, devices, 0}, {newCount, updatedCount, purgedCount})
    End Sub

    <Fact>
    Public Sub SyncLicenses_SendsARecordedDeletionOnce()
        SQL2.ConnectionString = TestDb
        Dim key As String = "SYN" & Common.NewGUID(12)
        Dim deleted As New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID With {.GUID = Common.NewGUID(32), .LicenseKey = key, .PhoneID = "DUP-PHONE"}
        Assert.True(HelpersAutoprov.Queries.Sync.SetLicensePhoneIdDeleteS(key, New List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID) From {deleted}))

        Dim config As New AutoprovLibs.v2.Structures.Config With {.ServerSyncs = New List(Of AutoprovLibs.v2.Structures.Config.ServerSync) From {
            New AutoprovLibs.v2.Structures.Config.ServerSync With {.Type = AutoprovLibs.v2.Structures.Sync.SyncType.PhoneLicensing, .URL = "http://127.0.0.1:8093/"}}}
        Dim license As New HelpersAutoprov.XLicense.Lic With {.serverGUID = Common.NewGUID(32)}

        Dim first = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(license, config)
        Assert.Contains(first, Function(x) x.LicenseKey = key AndAlso x.PhoneId = "DUP-PHONE" AndAlso x.Success)
        Assert.Equal(1, SQL2.SELECT_COUNT_FROM_TABLE("ninja_sync_phoneids_deleted", "LicenseKey=@k AND IsSent=1", LibraryData.Pars("k", key)))
        Assert.DoesNotContain(HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(license, config), Function(x) x.LicenseKey = key)
    End Sub

    <Fact>
    Public Sub StartedProgram_RunsMasterCheckImportAndSyncOnItsTimers()
        SQL2.ConnectionString = PrimaryDb
        Dim imported As String = AddPhone("IMP" & Common.NewGUID(12))
        SQL2.ConnectionString = Db.ConnectionString
        Dim key As String = "BGS" & Common.NewGUID(12)
        Assert.True(HelpersAutoprov.Queries.Sync.SetLicensePhoneIdDeleteS(key, New List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID) From {
            New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID With {.GUID = Common.NewGUID(32), .PhoneID = "BG-PHONE"}}))

        ' One page that gets through the pipeline starts the timers; the tasks then run on their own.
        Try
            System.Net.WebRequest.Create("http://127.0.0.1:8080/index.aspx?n=" & Common.NewGUID(32)).GetResponse().Close()
        Catch ex As System.Net.WebException
        End Try

        ' The master licence server refuses the customer: the licence file is rewritten in demo mode.
        Assert.True(Eventually(60, Function() IO.File.ReadAllText(IO.Path.Combine(RunFolder, "license.xml")).Contains("<forceIsDemo>true</forceIsDemo>")))
        ' The primary server's dump is imported into the connection of its ServerID, after a primary server that does not answer.
        SQL2.ConnectionString = BackupDb
        Assert.True(Eventually(60, Function() SQL2.SELECT_COUNT_FROM_TABLE("ninja_keys_license_codes_phoneids", "GUID=@g", LibraryData.Pars("g", imported)) = 1))
        Assert.True(SQL2.SELECT_COUNT_FROM_TABLE("ninja_auto_backups", "ServerGUID='32b2798c19234957a66378a01298c293'") > 0)
        ' The recorded deletion is sent to the sync peer and its result written as XML.
        Assert.True(Eventually(60, Function() IO.Directory.GetFiles(IO.Path.Combine(RunFolder, "sync_results")).Any(Function(f) IO.File.ReadAllText(f).Contains(key))))
    End Sub
End Class
