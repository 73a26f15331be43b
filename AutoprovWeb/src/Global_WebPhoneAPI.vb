Imports System.Web

Namespace Global_WebPhoneAPI

    Public Class Handler
        ''' <summary>
        ''' A phone's licence request: cmd=register or cmd=unregister, with the phone's parameters as
        ''' a poll sends them. The answer is the ResponseStatus's name.
        ''' </summary>
        Public Shared Sub HandleRequest()
            Dim context As HttpContext = HttpContext.Current
            ' Also refreshes the brand salt list in Application state before the query is read.
            Dim qs As HelpersAutoprov.IncomingParams.Poll = Global_pages.Poll.ReadPhoneParams()
            Dim autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
            Dim status As HelpersAutoprov.Enums.ResponseStatus = HelpersAutoprov.Enums.ResponseStatus.NotSet

            ' A missing or unknown cmd leaves the status NotSet, and "NotSet" is written.
            Select Case context.Request.QueryString("cmd")
                Case "register"
                    status = autoprov.CheckRegisterPhone(context.Request.QueryString("customer"), qs.LicenseKey, qs.LICID, qs.LICID_Left, "", False)
                    If status = HelpersAutoprov.Enums.ResponseStatus.Phone_new_registeration_succeeded OrElse
                       status = HelpersAutoprov.Enums.ResponseStatus.Phone_reregisteration_succeeded Then
                        ' The key is looked up again for this phone before it is registered. If
                        ' RegPhone fails, the answer becomes NotSet instead of a success.
                        If Not autoprov.RegPhone(autoprov.GetJugglerKey(qs.LicenseKey, qs.LICID, qs.LICID_Left, ""), qs.LICID) Then
                            status = HelpersAutoprov.Enums.ResponseStatus.NotSet
                        End If
                    End If
                Case "unregister"
                    ' Unregistering needs no second step. The status that UnregisterPhone returns
                    ' is the answer.
                    status = autoprov.UnregisterPhone(qs.LicenseKey, qs.LICID, qs.LICID_Left, "")
            End Select

            context.Response.Write(status.ToString)
            ' Ends the response, so nothing else follows the status name.
            context.Response.End()
        End Sub
    End Class

End Namespace
