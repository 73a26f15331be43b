Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Caching
Imports System.Web.SessionState
Imports System.Data
Imports System.Data.SqlClient

Imports System.Net
Imports System.IO

Imports HelpersObnorelPublic.Crypt.AES


''' <summary>
''' Hooks the ASP.NET application pipeline. It adds no-cache headers to responses, drops repeated
''' requests that arrive within seconds of each other, and serves a token-protected dump of the
''' request buffer. It routes some pages to shared handlers and keeps recurring background jobs
''' alive through expiring cache entries.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Records a message for the database-access and agent-lookup failures found in BeginRequest. A
    ''' later request that passes those checks does not reset it to empty.
    ''' </summary>
    Private pApplicationErrorString As String = ""

    ''' <summary>
    ''' With this handler in place, ASP.NET keeps one session ID for the whole session, even before
    ''' anything is stored in Session.
    ''' </summary>
    Sub Session_OnStart()
        Dim sessionID As String = Session.SessionID
    End Sub

    ''' <summary>
    ''' Runs after the page or handler has produced its output. It marks dynamic pages and the
    ''' listed static types as uncacheable by browsers, proxies and the server. The empty Catch
    ''' swallows any failure, such as an error once headers can no longer be changed.
    ''' </summary>
    Private Sub Global_PostRequestHandlerExecute(sender As Object, e As EventArgs) Handles Me.PostRequestHandlerExecute
        Try
            ' Path.GetExtension returns the extension with its dot, for example ".aspx" for
            ' "/dir/license.aspx", or an empty string when there is none.
            Dim ext As String = Path.GetExtension(HttpContext.Current.Request.Path)
            If ext.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) Or
                ext.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase) Or
               ext.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) Or
               ext.EndsWith(".js", StringComparison.InvariantCultureIgnoreCase) Or
               ext.EndsWith(".css", StringComparison.InvariantCultureIgnoreCase) Or
               ext.EndsWith(".jpg", StringComparison.InvariantCultureIgnoreCase) Or
               ext.EndsWith(".png", StringComparison.InvariantCultureIgnoreCase) Then

                ' NoCache, NoStore and AllCaches revalidation together stop every cache layer from
                ' reusing the response. The one-minute expiry only gives clients a concrete
                ' Expires value.
                Me.Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
                Me.Response.Cache.SetExpires(DateAndTime.Now.AddMinutes(1))
                Me.Response.Cache.SetNoStore()
                Me.Response.Cache.SetNoServerCaching()
                Me.Response.Cache.SetAllowResponseInBrowserHistory(False)
                Me.Response.Cache.SetValidUntilExpires(False)
                Me.Response.Cache.SetRevalidation(System.Web.HttpCacheRevalidation.AllCaches)
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Runs first for every request. Steps are ordered on purpose: renames, then the duplicate
    ''' filter, then the token service and handlers that need no loaded application state. After
    ''' that come the application-state refresh, the handlers that need it, the license and database
    ''' checks, and last the scheduling of background tasks.
    ''' </summary>
    Private Sub Global_BeginRequest(sender As Object, e As EventArgs) Handles Me.BeginRequest
        Dim reqPath As String = HttpContext.Current.Request.Path
        Dim reqQuery As String = HttpContext.Current.Request.Url.Query
        Dim reqLPPath As String = HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Path)
        Dim req As System.Web.HttpRequest = HttpContext.Current.Request
        Dim reqPathAndQuery As String = reqPath & reqQuery

        Dim isCheck As Boolean = False
        Boolean.TryParse(req.Headers.Item("is_check"), isCheck)

        ' Static files and every extension other than .aspx and .ashx leave here untouched. None
        ' of the work below runs for them.
        Dim ext As String = Path.GetExtension(reqPath)
        If Not ext.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) And
            Not ext.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase) Then
            Exit Sub
        End If

        ' These old page names are kept working by forwarding them with their query string. For
        ' example, "temp02.aspx?a=1" goes to "license2.aspx?a=1". Response.Redirect ends the
        ' response by raising ThreadAbortException, so nothing below runs for these requests.
        If reqPath.EndsWith("temp01.aspx") Or
            reqPath.EndsWith("temp02.aspx") Or
            reqPath.EndsWith("temp03.aspx") Then
            HttpContext.Current.Response.Redirect("license2.aspx" & reqQuery)
        End If
        If reqPath.EndsWith("temp11.aspx") Or
            reqPath.EndsWith("temp12.aspx") Or
            reqPath.EndsWith("temp13.aspx") Then
            HttpContext.Current.Response.Redirect("yoda.aspx" & reqQuery)
        End If

        ' A shared list of recent requests, kept across all requests of the application. Each
        ' access below happens inside SyncLock on this same list object, so concurrent requests
        ' see a consistent buffer.
        Dim http_incoming_requests As List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest) = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_HTTPIncomingRequests")

        Try
            SyncLock http_incoming_requests
                ' Converts ticks to whole seconds. The Double from "/" is rounded when it is
                ' stored in the Long. Every timestamp in the buffer uses this unit, so "- 60" and
                ' "- 5" below mean seconds.
                Dim timestamp As Long = DateAndTime.Now.Ticks / TimeSpan.TicksPerSecond
                ' Keeps only the last 60 seconds of requests. This bounds the list's size and is
                ' the window the svc.aspx dump reports.
                http_incoming_requests.RemoveAll(Function(x As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest) (x.timestamp < timestamp - 60))

                ' License pages are filtered by path plus query string and also by the full
                ' left-part URL, which includes scheme and host. Every other page is filtered by
                ' path plus query only.
                If reqPath.EndsWith("license.aspx", StringComparison.InvariantCultureIgnoreCase) Or
                    reqPath.EndsWith("license2.aspx", StringComparison.InvariantCultureIgnoreCase) Or
                    reqPath.EndsWith("yoda.aspx", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Collects the same path and query seen in the last 5 seconds, whatever host
                    ' they came in through.
                    Dim sameRequests As List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest) = http_incoming_requests.FindAll(Function(x As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest) (x.pathAndQuery = reqPathAndQuery And x.timestamp > timestamp - 5))
                    ' A repeat within 5 seconds that came only through a different scheme or host
                    ' gets an empty page at once. For the same URL, two hits are admitted and the
                    ' third gets the empty page. Trace: hits at seconds 100 and 102 are added, and
                    ' the hit at 103 finds two matches and is stopped. Response.End raises
                    ' ThreadAbortException. The Catch filter lets that pass, so the request ends
                    ' here.
                    If sameRequests.Count > 0 AndAlso sameRequests.Find(Function(x As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest) (x.uri = reqLPPath)) Is Nothing Then
                        With HttpContext.Current.Response
                            .Headers.Add("melvarex_provisioning", "valid")
                            .Write("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>")
                            .End()
                        End With
                        Exit Sub
                    End If
                    '--- TOO MANY REQUESTS ON HEAD ----------------------
                    If sameRequests.FindAll(Function(x As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest) (x.uri = reqLPPath)).Count > 1 Then
                        With HttpContext.Current.Response
                            .Headers.Add("melvarex_provisioning", "valid")
                            .Write("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>")
                            .End()
                        End With
                        Exit Sub
                    End If
                    ' Only admitted requests are recorded, so the empty-page replies do not add
                    ' entries of their own.
                    http_incoming_requests.Add(New AutoprovLibs.v2.Structures.Application.HttpIncomingRequest() With {.timestamp = timestamp, .uri = reqLPPath, .pathAndQuery = reqPathAndQuery})
                Else
                    ' Any other page repeated with the same path and query within 5 seconds gets
                    ' an empty 200 page. These entries carry no uri, so the license-page filter
                    ' never counts them.
                    Dim sameRequest As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest = http_incoming_requests.Find(Function(x As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest) (x.pathAndQuery = reqPathAndQuery And x.timestamp > timestamp - 5))
                    If Not sameRequest Is Nothing Then
                        With HttpContext.Current.Response
                            .StatusCode = 200
                            .Write("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>")
                            .End()
                        End With
                        Exit Sub
                    Else
                        ' The first hit is recorded here, and each repeat within 5 seconds is then
                        ' stopped above.
                        http_incoming_requests.Add(New AutoprovLibs.v2.Structures.Application.HttpIncomingRequest() With {.timestamp = timestamp, .pathAndQuery = reqPathAndQuery})
                    End If
                End If
            End SyncLock
        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException

        End Try

        ' A failure in the token service other than a thread abort is swallowed. The request then
        ' goes on through the rest of BeginRequest as an ordinary page.
        Try

            ' The buffer dump takes two calls. A call without a token returns a fresh one-time
            ' token, encrypted with a key from the shared secret. A call with that token within 10
            ' seconds returns the serialized buffer, encrypted with a key from the secret plus the
            ' token.
            If reqPath.EndsWith("svc.aspx", StringComparison.InvariantCultureIgnoreCase) Then
                Dim cmd As String = req.Params("cmd")
                Dim aToken As String = req.Params("token")

                If cmd = "ShowBufferHttpIncomingRequests" And String.IsNullOrEmpty(aToken) Then
                    Dim newtoken As String = "_" + HelpersObnorelPublic.Common.NewGUID(32)

                    Dim tokens As List(Of AutoprovLibs.v2.Structures.Application.Token) = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_TokenList")
                    SyncLock tokens
                        ' Tokens older than 10 seconds are purged before the new one is added. The
                        ' list therefore holds only tokens that are still usable.
                        tokens.RemoveAll(Function(x As AutoprovLibs.v2.Structures.Application.Token) (x.timestamp < DateAndTime.Now.AddSeconds(-10).Ticks))
                        tokens.Add(New AutoprovLibs.v2.Structures.Application.Token() With {.token = newtoken, .timestamp = DateAndTime.Now.Ticks})
                    End SyncLock

                    Dim sha_pwd_for_token As String = HelpersObnorelPublic.Crypt.SHA.GenerateSHAString("YOUR_TOKEN_SECRET", HelpersObnorelPublic.Crypt.SHA.SHALength.SHA256)
                    ' The key is the first 32 characters of the hash string. The IV is the 16
                    ' characters from index 31, so key and IV share the character at index 31. The
                    ' second step derives its key the same way and must match on the client.
                    Dim key As String = sha_pwd_for_token.Substring(0, 32)
                    Dim iv As String = sha_pwd_for_token.Substring(31, 16)
                    Dim ae As New HelpersObnorelPublic.Crypt.AES(key, iv, HelpersObnorelPublic.Crypt.AES.Length.n256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)

                    Dim byteData As Byte() = ae.EncryptData(System.Text.Encoding.UTF8.GetBytes(newtoken))
                    ' Sends the encrypted token as a binary download named token.bin. The client
                    ' must decrypt it with the same derived key and IV to obtain the token for the
                    ' second call.
                    HelpersObnorelPublic.HTTP.ResponseBYTE(byteData, "token.bin", HelpersObnorelPublic.HTTP.ResponseType.HttpHeader, System.Text.Encoding.UTF8, False)

                ElseIf cmd = "ShowBufferHttpIncomingRequests" And Not String.IsNullOrEmpty(aToken) Then
                    ' The token list is the same application-wide list used in the first step, and
                    ' it is locked for each access.
                    Dim tokens As List(Of AutoprovLibs.v2.Structures.Application.Token) = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_TokenList")
                    Dim tokenExists As Boolean
                    SyncLock tokens
                        ' A token is accepted only if it matches exactly and was issued less than
                        ' 10 seconds ago.
                        tokenExists = tokens.Find(Function(x As AutoprovLibs.v2.Structures.Application.Token) (x.token = aToken And x.timestamp > DateAndTime.Now.AddSeconds(-10).Ticks)) IsNot Nothing
                    End SyncLock

                    If tokenExists Then
                        ' remove used tokens too
                        SyncLock tokens
                            ' Removing the token makes it single-use. A second call with the same
                            ' token gets an empty response.
                            tokens.RemoveAll(Function(x As AutoprovLibs.v2.Structures.Application.Token) (x.token = aToken))
                        End SyncLock

                        Dim bData As Byte()
                        SyncLock http_incoming_requests
                            ' Serializes the buffer under its lock so that no concurrent request
                            ' changes it during the copy.
                            bData = HelpersObnorelPublic.Data.SerializeList(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)(http_incoming_requests, False, "")
                        End SyncLock

                        ' Mixing the token into the hash gives each dump a different key and IV.
                        ' Only the holder of that token can decrypt it.
                        Dim sha_pwd_for_token As String = HelpersObnorelPublic.Crypt.SHA.GenerateSHAString("YOUR_TOKEN_SECRET" & aToken, HelpersObnorelPublic.Crypt.SHA.SHALength.SHA256)
                        Dim key As String = sha_pwd_for_token.Substring(0, 32)
                        Dim iv As String = sha_pwd_for_token.Substring(31, 16)
                        Dim ae As New HelpersObnorelPublic.Crypt.AES(key, iv, HelpersObnorelPublic.Crypt.AES.Length.n256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)

                        bData = ae.EncryptData(bData)
                        HelpersObnorelPublic.HTTP.ResponseBYTE(bData, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.HttpHeader, System.Text.Encoding.UTF8, False)
                    End If

                End If

                ' Every svc.aspx request ends here. If the command is unknown or the token is
                ' rejected, the response is empty.
                System.Web.HttpContext.Current.Response.End()
                Exit Sub
            End If

        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException

        End Try

        ' This page is answered before the application-state refresh below, so it relies only on
        ' state that is already loaded.
        If reqPath.EndsWith("phonecall.aspx", StringComparison.InvariantCultureIgnoreCase) Then
            Global_pages.PhoneCall.ResponsePage()
            Exit Sub
        End If

        ' These steps run for every .aspx or .ashx request that reaches this point, passing False
        ' to each setter. The license item set here is the one read into lic further down.
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppAllowCloseDbConnection", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackup", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackupTimer", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollCounterTimer", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Context", False)
        HelpersAutoprov.Application.SetDbConnectionsII(False)

        ' This API is answered after the state refresh but before the configuration is loaded.
        If reqPath.EndsWith("webphoneapi.aspx", StringComparison.InvariantCultureIgnoreCase) Then
            Global_WebPhoneAPI.Handler.HandleRequest()
            Exit Sub
        End If

        ' The configuration is loaded on each request that gets here. It is pushed into
        ' application variables for the four interaction types before the poll pages and later
        ' code use it.
        Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.IncomingCalls)
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.OutgoingCalls)
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ActionURLs)
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.RcUrl)

        ' Both poll pages share one handler and leave before the database and license checks and
        ' the task scheduling.
        If reqPath.EndsWith("poll.aspx", StringComparison.InvariantCultureIgnoreCase) Or
            reqPath.EndsWith("poll2.aspx", StringComparison.InvariantCultureIgnoreCase) Then
            Global_pages.Poll.ResponsePage()
            Exit Sub
        End If

        ' Only records the message. The request still goes on.
        If HelpersObnorelPublic.SQL2.DbIsAccessible() = False Then pApplicationErrorString = "Data base is not accessible!<br>Please start the autoprovisioning editor to difine database connection or chech the config.ini file!"

        Dim lic As HelpersAutoprov.XLicense.Lic
        ' Reads the license set earlier in this method. For a standalone server, finding no agent
        ' GUID is reported as a database connector problem.
        lic = Application.Item("AppVarName_License")
        If lic.serverType = HelpersAutoprov.XLicense.Enums.ServerType.SERVER_TYPE_STANDALONE Then
            If HelpersAutoprov.Queries.GlobalQueries.GetFirstAgentGUID() = "" Then pApplicationErrorString = "No data could be requested from database<br>DevArt connector is not registered!"
        End If

        If reqPath.EndsWith("message.aspx", StringComparison.InvariantCultureIgnoreCase) Then
            '// !---NOTICE----!
            '// DO NOT make redirection here or even authetification checking
            '// Redirection here will stall the process and make autoprovisioning 
            '// throw mandatory updates in every 5 minutes
            Global_pages.Message.ResponsePage()
            Exit Sub
        End If

        ' The timer is given in minutes and DoBgTask takes seconds. For example, 15 minutes
        ' becomes 900 seconds. Because DoBgTask does nothing while the task's cache entry exists,
        ' calling it on every request schedules each task only once per cycle.
        If lic.MasterLicenseOnlineCheck.Enabled Then
            DoBgTask(BgTasks.MasterLicenseOnlineCheck, lic.MasterLicenseOnlineCheck.TimerMinutes * 60)
        End If

        ' Imports from primary servers only when auto backup is on and its timer is positive. The
        ' timer value is passed to DoBgTask unchanged, as seconds.
        If CBool(Application.Item("Application_AutoBackup")) And CInt(Application.Item("Application_AutoBackupTimer")) > 0 Then
            DoBgTask(BgTasks.ImportFromPrimary, Application.Item("Application_AutoBackupTimer"))
        End If

        ' Phone-license sync is scheduled only if a PhoneLicensing entry exists and is marked as a
        ' background task.
        If Not config.ServerSyncs Is Nothing Then
            Dim sync As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x As AutoprovLibs.v2.Structures.Config.ServerSync) (x.Type = AutoprovLibs.v2.Structures.Sync.SyncType.PhoneLicensing))
            If Not sync Is Nothing AndAlso sync.IsBgTask Then
                DoBgTask(BgTasks.SyncPhoneLicenses, sync.BgTaskTimerInMinutes * 60)
            End If
        End If

        ' A database backup once a day: 1*24*60*60 = 86400 seconds.
        DoBgTask(BgTasks.DbBackup, 1 * 24 * 60 * 60)

    End Sub

    ''' <summary>
    ''' Runs once session state is available. It stores the chosen primary server and selects the
    ''' database connection index that later code reads from Session.
    ''' </summary>
    Private Sub Global_PostAcquireRequestState(sender As Object, e As EventArgs) Handles Me.PostAcquireRequestState
        Try
            Dim server_guid As String = Request.QueryString("server_guid")
            ' A missing parameter yields Nothing, which VB compares as an empty string. In that
            ' case the session value keeps what an earlier request stored.
            If server_guid > "" Then Session("Session_PrimaryServerGUID") = server_guid

            Dim idx As Integer = 0
            ' Only a primary server chooses among several connections. Every other server type,
            ' and any GUID with no matching connection, uses index 0.
            Dim serverType As Integer = CType(HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License"), HelpersAutoprov.XLicense.Lic).serverType
            If serverType = HelpersAutoprov.XLicense.Enums.ServerType.SERVER_TYPE_PRIMARY Then
                ' get DB index for primary server
                For Each o As HelpersObnorelPublic.SQL2.DB_Connection In Application.Item("AppDbConnections")
                    If o.ServerID = server_guid Then
                        idx = o.Index
                        Exit For
                    End If
                Next
            End If
            ' Written on every request, so each request names its connection from its own
            ' server_guid parameter, or 0 without one.
            Session("SessDbConnectionIndex") = idx
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Global_EndRequest(sender As Object, e As EventArgs) Handles Me.EndRequest
    End Sub

    Private Sub Global_Error(sender As Object, e As EventArgs) Handles Me.Error
    End Sub

    ''' <summary>
    ''' Clears the cached license and helper object when this application instance is disposed. The
    ''' Application lock keeps other instances from reading them half-cleared.
    ''' </summary>
    Private Sub Global_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Application.Lock()
        Application("Application_NinjaToolsHelper") = Nothing
        Application("AppVarName_License") = Nothing
        Application.UnLock()
    End Sub

#Region "Background Tasks"

    ''' <summary>
    ''' Shared across all HttpApplication instances, so background tasks never overlap, even when
    ''' started from different instances.
    ''' </summary>
    Private Shared ReadOnly BgTasksLock As New Object

    Private Enum BgTasks
        MasterLicenseOnlineCheck
        DbBackup
        ImportFromPrimary
        SyncPhoneLicenses
    End Enum

    ''' <summary>
    ''' Schedules one run of a task by inserting a cache entry that expires after the given number
    ''' of seconds. The removal callback runs the task, and the task then calls DoBgTask again. This
    ''' keeps the task repeating for as long as the application lives.
    ''' </summary>
    Private Sub DoBgTask(bgTask As BgTasks, seconds As Integer, Optional bgTaskExtension As String = "")
        ' The tag identifies the task. For example, DbBackup gives "BG_TASK_DbBackup", and an
        ' extension "x" gives "BG_TASK_DbBackup&x". Equal tags share one schedule.
        Dim tag As String = "BG_TASK_" & System.Enum.GetName(GetType(BgTasks), bgTask)
        If bgTaskExtension > "" Then tag &= "&" & bgTaskExtension

        ' An existing entry means the task is already waiting. This stops the many requests that
        ' call DoBgTask from stacking up runs.
        If System.Web.HttpRuntime.Cache(tag) Is Nothing Then
            Dim callback As CacheItemRemovedCallback = Nothing
            Select Case bgTask
                Case BgTasks.MasterLicenseOnlineCheck : callback = AddressOf CacheItemRemoved_MasterLicenseOnlineCheck
                Case BgTasks.DbBackup : callback = AddressOf CacheItemRemoved_DbBackup
                Case BgTasks.ImportFromPrimary : callback = AddressOf CacheItemRemoved_ImportFromPrimary
                Case BgTasks.SyncPhoneLicenses : callback = AddressOf CacheItemRemoved_SyncPhoneLicenses
            End Select

            ' The cache value is the interval itself, and each callback passes it back to
            ' DoBgTask. NotRemovable keeps memory pressure from evicting the entry early. The
            ' callback is moved to the thread pool so that the task does not run on the thread
            ' raising the removal.
            System.Web.HttpRuntime.Cache.Insert(tag, seconds, Nothing,
                                                DateTime.Now.AddSeconds(seconds), System.Web.Caching.Cache.NoSlidingExpiration,
                                                CacheItemPriority.NotRemovable, Sub(k, v, r) Threading.ThreadPool.QueueUserWorkItem(Sub() RunBgTask(callback, k, v, r)))
            ' Mono's cache can leave its expiry timer off after one expiry: a read past the expiry removes the item all the same.
            Threading.Tasks.Task.Delay((seconds + 1) * 1000).ContinueWith(Sub(t) System.Web.HttpRuntime.Cache.Get(tag))
        End If
    End Sub

    ''' <summary>
    ''' The tasks run one at a time on the thread pool, outside the lock that the cache holds while it calls back.
    ''' </summary>
    Private Shared Sub RunBgTask(callback As CacheItemRemovedCallback, key As String, value As Object, reason As CacheItemRemovedReason)
        SyncLock BgTasksLock
            callback(key, value, reason)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on a pool thread where no HttpContext is current. The stored application context is
    ''' installed first so that helpers reading HttpContext.Current work. The task is then
    ''' rescheduled with the same interval taken from the cache value.
    ''' </summary>
    Private Sub CacheItemRemoved_MasterLicenseOnlineCheck(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
        System.Web.HttpContext.Current = Application.Item("Application_Context")

        ' do background task HERE
        MasterLicenseOnlineCheck_V2017()

        DoBgTask(BgTasks.MasterLicenseOnlineCheck, value)
    End Sub

    ''' <summary>
    ''' Installs the stored application context, runs the backup, and reschedules it with the
    ''' interval read back from the cache value.
    ''' </summary>
    Private Sub CacheItemRemoved_DbBackup(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
        System.Web.HttpContext.Current = Application.Item("Application_Context")

        ' do background task HERE
        GenerateDbBackup()

        DoBgTask(BgTasks.DbBackup, value)
    End Sub

    ''' <summary>
    ''' The next import is scheduled even if this one fails, because ImportData handles its own
    ''' errors.
    ''' </summary>
    Private Sub CacheItemRemoved_ImportFromPrimary(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
        System.Web.HttpContext.Current = Application.Item("Application_Context")

        ' do background task HERE
        ImportData()

        DoBgTask(BgTasks.ImportFromPrimary, value)
    End Sub

    Private Sub CacheItemRemoved_SyncPhoneLicenses(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
        ' Unlike the other tasks, this one re-reads the configuration, using a first argument of
        ' True, and reschedules only if the sync is still a background task. Turning the sync off
        ' ends the chain, and BeginRequest will not restart it.
        System.Web.HttpContext.Current = Application.Item("Application_Context")

        Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(True, 0)
        If Not config Is Nothing AndAlso Not config.ServerSyncs Is Nothing Then
            Dim sync As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x As AutoprovLibs.v2.Structures.Config.ServerSync) (x.Type = AutoprovLibs.v2.Structures.Sync.SyncType.PhoneLicensing))
            If Not sync Is Nothing AndAlso sync.IsBgTask Then
                SyncPhoneLicenses(config)
                ' The interval is taken from the freshly read configuration, so a changed timer
                ' takes effect from the next run.
                DoBgTask(BgTasks.SyncPhoneLicenses, sync.BgTaskTimerInMinutes * 60)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks that the license server is reachable and asks it whether this customer is enabled. It
    ''' updates the demo flag and failure counter in the license file, and on a change of state it
    ''' asks the editor to reload the license.
    ''' </summary>
    Private Sub MasterLicenseOnlineCheck_V2017()
        Dim lic As HelpersAutoprov.XLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
        Dim statusCode As System.Net.HttpStatusCode = System.Net.HttpStatusCode.OK
        Dim URL As String = lic.MasterLicenseOnlineCheck.URL

        ' The configured URL must contain a query string, because the probe is built from the part
        ' before "?". A URL without "?" skips the check entirely.
        If Not lic.MasterLicenseOnlineCheck.Enabled OrElse URL = "" OrElse URL.IndexOf("?") < 0 Then Exit Sub

        Dim e_hasChanges As Boolean = False
        Dim e_hasError As Boolean = False

        URL = Left(URL, URL.IndexOf("?"))
        ' This setting applies process-wide, so every later outgoing request in the process uses
        ' TLS 1.1 or 1.2.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

        Dim checkURL As String = String.Format("{0}?timestamp", URL)
        HelpersObnorelPublic.HTTP.ReadFromURL(statusCode, checkURL, 20)
        ' Only a 404 from the probe counts as offline. Any other status goes on to the enabled
        ' query.
        If statusCode = System.Net.HttpStatusCode.NotFound Then
            '--- if server is offline, increment the counter
            lic.MasterLicenseOnlineCheck.FailuresCounter += 1
            e_hasChanges = True

            ' The counter is increased before the check. With MaxFailuresEnabled = 3, the third
            ' 404 in a row switches the license to demo.
            If lic.MasterLicenseOnlineCheck.FailuresCounter >= lic.MasterLicenseOnlineCheck.MaxFailuresEnabled Then
                lic.forceIsDemo = True
                e_hasError = True
            End If
        Else
            '--- server gives response as online
            If lic.MasterLicenseOnlineCheck.FailuresCounter <> 0 Then
                '--- if we were offline, reset the failure counter but only if we were offline
                lic.MasterLicenseOnlineCheck.FailuresCounter = 0
                e_hasChanges = True
            End If


            Try
                '--- ask the master server whether the customer is enabled
                Dim masterRequest As New AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterRequest() With {.CustomerGUID = lic.customerGUID}
                ' The request carries only the customer GUID. It is serialized and then encrypted
                ' with the shared cloud AES helper, and the reply is decrypted the same way.
                Dim byteData As Byte() = HelpersObnorelPublic.Data.SerializeObject(Of AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterRequest)(masterRequest, False, "")
                byteData = AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.Bytes2Bytes(byteData)

                Dim buff As Byte() = Nothing
                Dim e_ex As System.Exception = Nothing
                ' Posts to the full configured URL, query string included, not to the stripped
                ' probe URL.
                HelpersObnorelPublic.HTTP.RequestPostFromURL(lic.MasterLicenseOnlineCheck.URL, byteData, 60, buff, statusCode, e_ex)

                buff = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.Bytes2Bytes(buff)

                Dim masterResponse As AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterResponse = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterResponse)(buff, False, "")
                ' The reply is applied only when it names this customer and reports an entry. The
                ' demo flag changes only when it disagrees with Enabled, so repeated checks in the
                ' same state write nothing. Any failure here leaves the license untouched.
                If masterResponse.CustomerGUID = lic.customerGUID AndAlso masterResponse.CustomerEntryFound Then
                    If Not masterResponse.Enabled And Not lic.forceIsDemo Then
                        lic.forceIsDemo = True
                        e_hasChanges = True
                        e_hasError = True
                    ElseIf masterResponse.Enabled And lic.forceIsDemo Then
                        lic.forceIsDemo = False
                        e_hasChanges = True
                        e_hasError = True
                    End If
                End If

            Catch ex As Exception

            End Try

        End If

        ' The license file is rewritten only when the counter or flag changed. The application
        ' copy is then refreshed with True.
        If e_hasChanges Then
            HelpersAutoprov.XLicense.RewriteLicense(lic)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", True)
        End If

        If e_hasError Then
            ' The editor's path segment depends on the customer GUID. For a GUID of
            ' "local_windows_10", "interface" in the autoprov URL becomes "editor".
            Dim editorStr As String = IIf(lic.customerGUID = "local_windows_10", "interface", "NinjaAutoprov")
            Dim nrEditorStr As String = IIf(lic.customerGUID = "local_windows_10", "editor", "NinjaAutoprovEditor")

            Dim editorURL As String = Replace(lic.autoprovURL, editorStr, nrEditorStr)
            If editorURL > "" AndAlso Not editorURL.EndsWith("/") Then editorURL &= "/"
            editorURL &= "index.aspx?reload_license"

            HelpersObnorelPublic.HTTP.ReadFromURL(statusCode, editorURL, 60)
        End If
    End Sub

    ''' <summary>
    ''' Downloads a customer DataSet and forces demo when a row for this GUID has the action
    ''' "forceisdemo" with value "1". Here any exception counts as a failure. The counter is checked
    ''' before it is increased, so with a maximum of 3 the fourth failure in a row forces demo.
    ''' </summary>
    Private Sub MasterLicenseOnlineCheck___BEFORE_20170313()
        Dim lic As HelpersAutoprov.XLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")

        Dim URL As String = lic.MasterLicenseOnlineCheck.URL
        If lic.MasterLicenseOnlineCheck.Enabled And URL > "" Then
            Try
                Dim errStr As String = ""
                Dim i() As Byte = HelpersObnorelPublic.HTTP.RequestBytes(URL, "", "", "", 240, errStr)
                Dim ds As DataSet = HelpersObnorelPublic.Data.DeserializeDataset(i, True, "YOUR_TOKEN_SECRET")

                ' After a forcing row, the loop stops at the first match, so later rows are not
                ' examined.
                For Each dr As DataRow In ds.Tables("Customer").Rows
                    If (dr.Item("GUID") = lic.customerGUID And dr.Item("Action") > "") AndAlso dr.Item("Action").ToString.ToLower = "forceisdemo" And dr.Item("Value") = "1" Then
                        lic.forceIsDemo = True
                        HelpersAutoprov.XLicense.RewriteLicense(lic)
                        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", True)

                        Dim statusCode As New System.Net.HttpStatusCode
                        HelpersObnorelPublic.HTTP.ReadFromURL(statusCode, Replace(lic.autoprovURL, "NinjaAutoprov", "NinjaAutoprovEditor") & "index.aspx?reload_license", 60)
                        Exit For
                    End If
                Next

                ' reset failures counter to 0 if needed and rewrite the license file
                If lic.MasterLicenseOnlineCheck.FailuresCounter <> 0 Then
                    lic.MasterLicenseOnlineCheck.FailuresCounter = 0
                    HelpersAutoprov.XLicense.RewriteLicense(lic)
                End If

            Catch ex As Exception
                ' A failure at the limit forces demo and tells the editor to reload the license. A
                ' failure below the limit only increases and saves the counter.
                If lic.MasterLicenseOnlineCheck.FailuresCounter >= lic.MasterLicenseOnlineCheck.MaxFailuresEnabled Then
                    lic.forceIsDemo = True
                    HelpersAutoprov.XLicense.RewriteLicense(lic)
                    HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", True)

                    Dim statusCode As New System.Net.HttpStatusCode
                    HelpersObnorelPublic.HTTP.ReadFromURL(statusCode, Replace(lic.autoprovURL, "NinjaAutoprov", "NinjaAutoprovEditor") & "index.aspx?reload_license", 60)
                Else
                    lic.MasterLicenseOnlineCheck.FailuresCounter += 1
                    HelpersAutoprov.XLicense.RewriteLicense(lic)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Keeps at most DbBackupMaxCount backups in a fixed folder. It removes the oldest first and
    ''' then writes a new export file.
    ''' </summary>
    Private Sub GenerateDbBackup()
        Try
            ' This task runs on a pool thread, and this configuration read happens before the
            ' catch block installs the application context.
            Dim maxCount As Integer = AutoprovLibs.v2.Config.GetConfig(False, 0).DbBackupMaxCount

            Const dirName As String = "C:\NinjaAutoprovAppData\db_backups\"
            Dim dirInfo As New System.IO.DirectoryInfo(dirName)
            If Not dirInfo.Exists Then
                System.IO.Directory.CreateDirectory(dirName)
            End If

            ' DirectoryInfo caches Exists from its first check. A folder just created here still
            ' reads as missing, so pruning is skipped, and the new folder has nothing to prune
            ' anyway.
            If dirInfo.Exists Then
                Dim fileInfo() As System.IO.FileInfo = dirInfo.GetFiles
                Array.Sort(fileInfo, New HelpersObnorelPublic.Comparers.FileInfo.CreationTime_DESC)
                ' Files are sorted newest first. Deleting from index maxCount-1 leaves maxCount-1
                ' files, and the new backup makes maxCount. For example, with maxCount = 5 and 7
                ' files, indexes 4 to 6 are deleted. With maxCount = 0 the loop starts at -1, the
                ' i > -1 guard skips that index, and every file is removed.
                If fileInfo.Length >= maxCount Then
                    For i As Integer = (maxCount - 1) To fileInfo.Length - 1
                        If i > -1 Then fileInfo(i).Delete()
                    Next
                End If
            End If

            Dim buff() As Byte = Queries2.ImportExport.ExportData(True, True, True, True)

            ' The name follows ninja_autoprov_backup_yyyyMMdd_HHmmss.bin. Names are unique unless
            ' two backups fall in the same second.
            Dim fName As String = String.Format("ninja_autoprov_backup_{0}.bin", Format(Now, "yyyyMMdd_HHmmss"))
            fName = System.IO.Path.Combine(dirName, fName)
            Dim errStr As String = ""
            HelpersObnorelPublic.InOut.BytesToFile(errStr, buff, fName)

        Catch ex As Exception
            ' The context is installed again before logging, because the log helper runs on this
            ' pool thread.
            System.Web.HttpContext.Current = Application.Item("Application_Context")
            HelpersAutoprov.Log.WriteLog("Global.asax_DbBackup", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Pulls a full dump from each primary server listed in the license. Each dump is imported into
    ''' every local connection whose ServerID matches that server's GUID. A successful import is
    ''' logged as an auto backup.
    ''' </summary>
    Private Sub ImportData()
        Try
            Dim lic As HelpersAutoprov.XLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
            Dim newDeviceCount As Integer = 0
            Dim updatedDeviceCount As Integer = 0
            Dim purgedDevicesCount As Integer = 0

            ' When fallback is on and the license has a server GUID, it is appended to the
            ' request. For example, "abc" gives "&server_guid=abc".
            Dim serverGuidQuery As String = IIf(lic.enableFallback And lic.serverGUID > "", String.Format("&server_guid={0}", lic.serverGUID), "")
            For Each o As HelpersAutoprov.XLicense.LicPrimaryServer In lic.PrimaryServers
                Dim url As String = String.Format("{0}{1}?get_dump{2}", o.AutoprovURL, "services.aspx", serverGuidQuery)

                Dim errStr As String = ""
                Dim responsebytes As Byte() = HelpersObnorelPublic.HTTP.RequestBytes(url, "", "", "", 240, errStr)
                ' A failure while importing into one connection is logged, and the loop goes on
                ' with the next connection and server.
                For Each db As HelpersObnorelPublic.SQL2.DB_Connection In Application.Item("AppDbConnections")
                    If db.ServerID = o.ServerGUID Then
                        Try
                            ' The import code picks its connection and primary server from
                            ' Session. These two values must be set before each ImportData call.
                            HttpContext.Current.Session("SessDbConnectionIndex") = db.Index : HttpContext.Current.Session("Session_PrimaryServer") = o
                            If Queries2.ImportExport.ImportData(responsebytes, True, newDeviceCount, updatedDeviceCount, purgedDevicesCount) Then
                                Queries2.ImportExport.SaveAutoBackup(responsebytes.Length, newDeviceCount, updatedDeviceCount, purgedDevicesCount)
                            End If
                        Catch ex As Exception
                            HelpersAutoprov.Log.WriteLog("Global.asax_ImportData()", ex.Message)
                        End Try
                    End If
                Next
            Next
            ' Resets the session to the default connection after all imports, so later work on
            ' this context does not stay on a primary's database.
            HttpContext.Current.Session("SessDbConnectionIndex") = 0

        Catch ex As Exception
            System.Web.HttpContext.Current = Application.Item("Application_Context")
            HelpersAutoprov.Log.WriteLog("Global.asax_ImportData()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the phone-license sync with the current license and configuration. When the
    ''' PhoneLicensing sync entry asks for it, the results are also written as indented XML into its
    ''' results folder.
    ''' </summary>
    Private Sub SyncPhoneLicenses(ByVal config As AutoprovLibs.v2.Structures.Config)
        Try
            Dim e_license As HelpersAutoprov.XLicense.Lic = Application.Item("AppVarName_License")

            Dim results As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(e_license, config)
            Dim syncCfg As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x As AutoprovLibs.v2.Structures.Config.ServerSync) (x.Type = AutoprovLibs.v2.Structures.Sync.SyncType.PhoneLicensing))

            ' syncCfg is looked up again from the configuration passed in. The caller has already
            ' checked that this entry exists.
            If syncCfg.SaveXmlResults Then
                ' rewrite to disk xml results file
                Try
                    Dim xml As String = HelpersObnorelPublic.XML.Converts.IndentXML(HelpersObnorelPublic.Data.GenericToXML(Of List(Of AutoprovLibs.v2.Structures.Sync.SyncResult))(results, "SyncResults"))

                    ' The file follows sync_result_yyyyMMdd_HHmmss.xml, and the folder is created
                    ' on demand. A write failure is reported through e_ex and logged instead of
                    ' thrown.
                    Dim fName As String = System.IO.Path.Combine(syncCfg.XmlResultsFolder, String.Format("sync_result_{0:yyyyMMdd_HHmmss}.xml", Now))
                    Dim dir As New System.IO.DirectoryInfo(syncCfg.XmlResultsFolder)
                    If Not dir.Exists Then dir.Create()

                    Dim e_ex As System.Exception = Nothing
                    HelpersObnorelPublic.InOut.WriteTextData(fName, xml, e_ex)
                    If e_ex IsNot Nothing Then HelpersAutoprov.Log.WriteLog("Global.asax_SyncPhoneLicenses()", e_ex.Message)
                Catch ex As Exception
                    HelpersAutoprov.Log.WriteLog("Global.asax_SyncPhoneLicenses()", ex.Message)
                End Try
            End If

        Catch ex As Exception
            HelpersAutoprov.Log.WriteLog("Global.asax_SyncPhoneLicenses()", ex.Message)
        End Try
    End Sub

#End Region

End Class
