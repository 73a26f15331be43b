Imports System.Web

Namespace HelpersAutoprov

    ''' <summary>
    ''' The program's values in Application state.
    ''' </summary>
    Public Class Application

        ''' <summary>
        ''' Only the three list names are created on first use. Any other name returns Nothing until
        ''' SetApplicationGlobalVariable has stored it.
        ''' </summary>
        Public Shared Function GetApplicationGlobalVariable(ByVal name As String) As Object
            Dim app As HttpApplicationState = HttpContext.Current.Application
            ' Locked so that two requests seeing Nothing cannot both create a list, with one
            ' replacing the list the other already filled.
            app.Lock()
            If app(name) Is Nothing Then
                Select Case name
                    Case "Application_HTTPIncomingRequests", "Application_HTTPIncomingRequests_Page"
                        app(name) = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                    Case "Application_TokenList"
                        app(name) = New List(Of AutoprovLibs.v2.Structures.Application.Token)
                End Select
            End If
            app.UnLock()
            ' Read after UnLock. The stored object is the shared list itself, so callers add to it
            ' in place.
            Return app(name)
        End Function

        ''' <summary>
        ''' Sets the value where it is not set yet, or always when force is True.
        ''' </summary>
        Public Shared Sub SetApplicationGlobalVariable(ByVal name As String, ByVal force As Boolean)
            Dim app As HttpApplicationState = HttpContext.Current.Application
            ' Without force, a value that is already set is kept. With force, it is always
            ' rebuilt.
            If app(name) IsNot Nothing AndAlso Not force Then Exit Sub
            Select Case name
                Case "Application_NinjaToolsHelper" : app(name) = New NinjaTools.NinjaComTools
                ' Reads license.xml from disk each time this runs, so a forced set picks up a
                ' rewritten licence.
                Case "AppVarName_License" : app(name) = XLicense.GetLicense()
                ' force is passed on as reload, so a forced set also rereads config_0.xml.
                ' Otherwise the cached settings of index 0 are used.
                Case "AppAllowCloseDbConnection" : app(name) = AutoprovLibs.v2.Config.GetConfig(force, 0).AllowCloseDbConnection
                Case "Application_AutoBackup" : app(name) = AutoprovLibs.v2.Config.GetConfig(force, 0).AutoBackup
                Case "Application_AutoBackupTimer" : app(name) = AutoprovLibs.v2.Config.GetConfig(force, 0).AutoBackupTimer
                Case "Application_PollCounterTimer" : app(name) = AutoprovLibs.v2.Config.GetConfig(force, 0).PollCounterTimer
                Case "Application_Context" : app(name) = BackgroundContext()
            End Select
        End Sub

        ''' <summary>
        ''' The context that the background tasks run in: this request's address, and a session of its own.
        ''' </summary>
        Private Shared Function BackgroundContext() As HttpContext
            ' The URL keeps only scheme, host and path, e.g. a request to page.aspx?x=1 gives
            ' page.aspx. Output is sent to TextWriter.Null. HttpContext.Current must exist, so
            ' this runs only during a request.
            Dim context As New HttpContext(New HttpRequest("", HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Path), ""), New HttpResponse(IO.TextWriter.Null))
            ' The session has an empty ID, a 20-minute timeout and in-process storage, is marked
            ' new and is writable. Code that reads Session from this context therefore finds a
            ' session.
            SessionState.SessionStateUtility.AddHttpSessionStateToContext(context, New SessionState.HttpSessionStateContainer("", New SessionState.SessionStateItemCollection, Nothing, 20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
            Return context
        End Function

        ''' <summary>
        ''' The database connections of config.ini: a section [dbN] a connection, N its index,
        ''' with ServerID= and ConnectionString= lines.
        ''' </summary>
        Public Shared Sub SetDbConnectionsII(ByVal force As Boolean)
            Dim app As HttpApplicationState = HttpContext.Current.Application
            ' Without force, connections that are already loaded are kept.
            If app("AppDbConnections") IsNot Nothing AndAlso Not force Then Exit Sub
            Dim connections As New List(Of HelpersObnorelPublic.SQL2.DB_Connection)
            Dim connection As HelpersObnorelPublic.SQL2.DB_Connection = Nothing
            ' Read relative to the working folder. A missing config.ini throws before any state
            ' changes.
            For Each line As String In IO.File.ReadAllLines("config.ini")
                line = line.Trim
                If line.StartsWith("[db") AndAlso line.EndsWith("]") Then
                    ' "[db3]" gives Substring(3, 5 - 4) = "3", so Index is 3. A non-numeric
                    ' section such as "[dbx]" makes CInt throw. ServerID starts as "" in case the
                    ' section has no ServerID line.
                    connection = New HelpersObnorelPublic.SQL2.DB_Connection With {.Index = CInt(line.Substring(3, line.Length - 4)), .ServerID = ""}
                    connections.Add(connection)
                ElseIf connection IsNot Nothing AndAlso line.IndexOf("=") > 0 Then
                    ' Only the first "=" splits the line. So "ConnectionString=Server=x;Port=3306"
                    ' keeps "Server=x;Port=3306" as the value.
                    Dim value As String = line.Substring(line.IndexOf("=") + 1)
                    ' Keys are compared case-sensitively. Any key other than these two is ignored.
                    Select Case line.Substring(0, line.IndexOf("="))
                        Case "ServerID" : connection.ServerID = value
                        Case "ConnectionString" : connection.ConnectionString = value
                    End Select
                End If
            Next
            ' The list is stored only after the whole file is read, so a failure above leaves the
            ' previous connections in place.
            app("AppDbConnections") = connections
        End Sub

        Public Class v2
            ''' <summary>
            ''' Keeps the URL of the interaction ("" where none is set) for phonecall.aspx.
            ''' </summary>
            Public Shared Sub SetApplicationGlobalVariable(ByVal config As AutoprovLibs.v2.Structures.Config, ByVal interactionType As AutoprovLibs.v2.Structures.Config.Enums.InteractionType)
                ' Find returns the first interaction of this type. Later entries of the same type
                ' are ignored.
                Dim interaction = config.Interactions.Find(Function(x) x.Type = interactionType)
                ' Stored under e.g. "AppVarName_Interaction_IncomingCalls". PhoneCall treats "" as
                ' having no URL to forward to.
                HttpContext.Current.Application("AppVarName_Interaction_" & interactionType.ToString) = If(interaction Is Nothing, "", interaction.URL)
            End Sub
        End Class

    End Class

End Namespace
