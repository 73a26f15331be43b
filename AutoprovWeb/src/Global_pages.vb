Imports System.Web

Namespace Global_pages

    Public Class Poll
        Friend Const EmptyPage As String = "<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>"

        ''' <summary>
        ''' The phone's parameters of the query, read with the licence's salt after the brand salt list
        ''' that IncomingParams.Poll reads from Application state is put there.
        ''' </summary>
        Friend Shared Function ReadPhoneParams() As HelpersAutoprov.IncomingParams.Poll
            Dim salts As New List(Of AutoprovLibs.v2.Structures.BrandParamSalt)
            For Each dr As DataRow In HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE("ninja_brand_salts", "", "").Rows
                salts.Add(New AutoprovLibs.v2.Structures.BrandParamSalt With {.SchemeGUID = dr("SchemeGUID"), .SaltKey = dr("SaltKey")})
            Next
            HttpContext.Current.Application("AppVarName_BrandParamSalts") = salts
            Dim lic As HelpersAutoprov.XLicense.Lic = HttpContext.Current.Application("AppVarName_License")
            Return New HelpersAutoprov.IncomingParams.Poll(HttpContext.Current.Request.QueryString, lic.saltKey)
        End Function

        ''' <summary>
        ''' A phone's poll: its validation and, for a registered phone of an active key, its parameters.
        ''' </summary>
        Public Shared Sub ResponsePage()
            Dim context As HttpContext = HttpContext.Current
            Dim qs As HelpersAutoprov.IncomingParams.Poll = ReadPhoneParams()

            Dim jkKey = New AutoprovLibs.v1.KeysLicense.Autoprovisioning().GetJugglerKey(qs.LicenseKey, qs.SchemeGUID, "")
            Dim status As HelpersAutoprov.Enums.PhoneStatus = HelpersAutoprov.LICID.GetPhoneStatus(jkKey, qs.LICID, qs.LICID_Left, "", True)
            Dim isValid As Boolean = jkKey.IsActive AndAlso status = HelpersAutoprov.Enums.PhoneStatus.Foundfine

            Dim aprPars As New List(Of HelpersAutoprov.PhoneParams.AprParam)
            aprPars.Add(New HelpersAutoprov.PhoneParams.AprParam("\Response\Validation\ComputerID", qs.LICID))
            aprPars.Add(New HelpersAutoprov.PhoneParams.AprParam("\Response\Validation\ValidateStatus", CInt(If(isValid, HelpersAutoprov.Enums.ResponseValidateStatus.Valid, HelpersAutoprov.Enums.ResponseValidateStatus.Invalid)).ToString))
            If isValid Then
                aprPars.AddRange(qs.Profile.Params)
                aprPars.AddRange(jkKey.Params)
            End If
            Dim answer As String = HelpersAutoprov.PhoneParams.SerializeAprParams(aprPars)
            If qs.SecureCrypt Then answer = HelpersAutoprov.HelpersNinjaTools.EncryptString(answer, qs.SaltKey)

            context.Response.Headers.Add("melvarex_provisioning", "valid")
            context.Response.Write(answer)
            context.Response.End()
        End Sub
    End Class

    Public Class Message
        ''' <summary>
        ''' The client's message check: no messages are stored, so the answer is the empty page.
        ''' </summary>
        Public Shared Sub ResponsePage()
            With HttpContext.Current.Response
                .Headers.Add("melvarex_provisioning", "valid")
                .Write(Poll.EmptyPage)
                .End()
            End With
        End Sub
    End Class

    Public Class PhoneCall
        ''' <summary>
        ''' Hands the call event's query on to the URL kept for the interaction that the query names
        ''' in "type"; without a URL it only answers.
        ''' </summary>
        Public Shared Sub ResponsePage()
            Dim context As HttpContext = HttpContext.Current
            Dim url As String = context.Application("AppVarName_Interaction_" & context.Request.QueryString("type"))
            If url > "" Then
                Dim statusCode As System.Net.HttpStatusCode
                HelpersObnorelPublic.HTTP.ReadFromURL(statusCode, url & If(url.Contains("?"), "&", "?") & context.Request.Url.Query.TrimStart("?"c), 20)
            End If
            With context.Response
                .Write(Poll.EmptyPage)
                .End()
            End With
        End Sub
    End Class

End Namespace
