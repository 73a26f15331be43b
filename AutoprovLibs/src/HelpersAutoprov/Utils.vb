' Turns a provisioning poll's query string into typed fields and decrypts its phone identifier and
' license key. Decryption goes through a COM crypto object, using a per-scheme salt looked up in
' application state. ParseLICID splits the phone identifier into a full value and a prefix.
' GetPhoneStatus uses both to match a phone against an activation key's registered IDs, renaming
' stored IDs when they change and registering new phones within a capacity limit. The COM object
' is created once and cached in HttpContext application state, so these helpers need a live
' HttpContext.
Imports System.Collections.Specialized
Imports System.Web

Namespace HelpersAutoprov

    Public Class IncomingParams

        Public Class Poll

            ''' <summary>
            ''' Starts as the license salt passed to the constructor and is replaced by a brand salt
            ''' when one matches the scheme; it must be final before any decryption below.
            ''' </summary>
            Public SaltKey As String

            Public LICID As String
            Public LICID_Left As String
            Public LCID As Integer
            Public SchemeGUID As String
            Public AccountGUID As String
            Public LicenseKey As String
            Public SecureCrypt As Boolean
            Public IsDemo As Boolean

            Public ACSUsername As String
            Public ACSPassword As String

            Public Profile As AutoprovLibs.v2.Structures.AutoprovProfile

            ''' <summary>
            ''' Requires HttpContext.Current and a brand salt list stored under the application key,
            ''' because Find is called on that list directly.
            ''' </summary>
            Public Sub New(ByVal queryString As NameValueCollection, ByVal LicenseSaltKey As String)

                SaltKey = LicenseSaltKey
                LICID = queryString("lic")

                SchemeGUID = queryString("sch")
                AccountGUID = queryString("acc")
                LicenseKey = queryString("aid")
                LCID = 1033 'en-US'

                ' Only the exact value "1" sets these flags; any other value or a missing
                ' parameter gives False.
                SecureCrypt = (queryString("sc") = "1")
                IsDemo = (queryString("isdemo") = "1")

                ACSUsername = queryString("acs_username")
                ACSPassword = queryString("acs_password")

                ' Keeps the default when lcid is missing or not numeric.
                If IsNumeric(queryString("lcid")) Then
                    LCID = CInt(queryString("lcid"))
                End If

                ' Brand salt lookup must come before both decryptions below, since they use
                ' whatever SaltKey holds at that point.
                Dim lst_brandSalts As List(Of AutoprovLibs.v2.Structures.BrandParamSalt) = CType(HttpContext.Current.Application("AppVarName_BrandParamSalts"), List(Of AutoprovLibs.v2.Structures.BrandParamSalt))
                Dim brandSalt As AutoprovLibs.v2.Structures.BrandParamSalt = lst_brandSalts.Find(Function(x) x.SchemeGUID = Me.SchemeGUID)
                If Not brandSalt Is Nothing Then
                    SaltKey = brandSalt.SaltKey
                End If

                'working with phone sn's
                If LICID > "" Then
                    ' A LICID already in GUID form is kept as is. Otherwise it is treated as
                    ' encrypted: spaces are turned back into plus signs, because a plus in a query
                    ' string arrives as a space, then it is decrypted and blanked if the result is
                    ' still not a GUID.
                    If Not HelpersObnorelPublic.Common.CheckInput(LICID, HelpersObnorelPublic.Enums.CheckInputType.GUID) Then
                        LICID = HelpersNinjaTools.DecryptString(Replace(LICID, " ", "+"), SaltKey)
                        If Not HelpersObnorelPublic.Common.CheckInput(LICID, HelpersObnorelPublic.Enums.CheckInputType.GUID) Then
                            LICID = ""
                        End If
                    End If
                    HelpersAutoprov.LICID.ParseLICID(LICID, LICID_Left)
                End If

                Profile = Profiles.GetProfile(SchemeGUID)

                ' Runs after the salt is resolved; dashes and outer spaces are stripped so the key
                ' is held without group separators.
                LicenseKey = HelpersNinjaTools.DecryptString(LicenseKey, SaltKey)
                LicenseKey = Replace(LicenseKey, "-", "")
                LicenseKey = Trim(LicenseKey)
            End Sub

        End Class

    End Class

    Public Class LICID
        ''' <summary>
        ''' Changes nothing unless the identifier contains a dash. Example: "ABC-DEF-0000" ends in
        ''' "0000", so both LICID and LICID_Left become "ABC-DEF". With "ABC-DEF-1234", LICID stays
        ''' and LICID_Left becomes "ABC-DEF". Without a dash, LICID_Left is left untouched.
        ''' </summary>
        Public Shared Sub ParseLICID(ByRef LICID As String, ByRef LICID_Left As String)
            If LICID > "" Then
                If LICID.Contains("-") Then
                    Dim t = Split(LICID, "-")
                    If t(t.Length - 1) = "0000" Then
                        LICID = LICID.Substring(0, LICID.LastIndexOf("-"))
                        LICID_Left = LICID
                    Else
                        LICID_Left = LICID.Substring(0, LICID.LastIndexOf("-"))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns NotSet when the key is Nothing or no ID matches. A different, non-empty previous
        ''' LICID is first renamed to LICID in storage and in the in-memory list. An exact match
        ''' then gives the status. Failing that, a match on LICID_Left is renamed to LICID in
        ''' storage and its status is returned.
        ''' </summary>
        Public Shared Function GetPhoneStatus(ByRef activationKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey,
                                              ByVal LICID As String,
                                              ByVal LICID_Left As String,
                                              ByVal previousLICID As String,
                                              ByVal registerIfLICIDNotFound As Boolean) As Enums.PhoneStatus

            Dim result As Enums.PhoneStatus = Enums.PhoneStatus.NotSet
            Dim Item As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID

            If Not activationKey Is Nothing Then

                If previousLICID > "" And previousLICID <> LICID Then
                    Queries.Licensing.UpdatePhoneID(activationKey.LicenseKey, previousLICID, LICID)
                    For Each Item In activationKey.PhoneIDs.FindAll(Function(x) x.PhoneID = previousLICID)
                        Item.PhoneID = LICID
                    Next
                End If

                Item = activationKey.PhoneIDs.Find(Function(x) x.PhoneID = LICID)
                If Not Item Is Nothing Then
                    result = Item.PhoneStatus
                Else
                    Item = activationKey.PhoneIDs.Find(Function(x) x.PhoneID = LICID_Left)
                    If Not Item Is Nothing Then
                        'Its there just with different firmware
                        'Lets add new one and reset states
                        Queries.Licensing.UpdatePhoneID(activationKey.LicenseKey, LICID_Left, LICID)
                        result = Item.PhoneStatus
                    End If
                End If
            End If

            ' Registration looks up the exact LICID again in the in-memory list, whose entries
            ' were only renamed for the previous-LICID case above.
            If registerIfLICIDNotFound AndAlso Not activationKey Is Nothing Then
                Item = activationKey.PhoneIDs.Find(Function(x) x.PhoneID = LICID)

                If Item Is Nothing Then
                    ' The limit is the license counter times the factor, rounded up. With counter
                    ' 10 and factor 1.5 the limit is 15, and because the test is <=, registration
                    ' still runs when 15 IDs are already present.
                    If activationKey.PhoneIDs.Count <= Math.Ceiling(activationKey.LicenseCounter * activationKey.Factor) Then
                        Dim autoprov As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
                        autoprov.RegPhone(activationKey, LICID)
                    End If
                End If
            End If
            Return result

        End Function
    End Class

    Public Class HelpersNinjaTools
        ''' <summary>
        ''' Reuses the COM instance cached in application state. Errors reading or writing that
        ''' state are swallowed, so if caching fails a new instance is created on each call.
        ''' </summary>
        Private Shared Function GetNinjaToolsFromSession() As NinjaTools.NinjaComTools
            Dim ap As NinjaTools.NinjaComTools = Nothing
            Try
                ap = CType(HttpContext.Current.Application("Application_NinjaToolsHelper"), NinjaTools.NinjaComTools)
            Catch ex As Exception 'dont report, cuz we realy dont care...
            End Try
            If ap Is Nothing Then
                ' The COM class is located by its fixed CLSID and created late-bound.
                Dim t As Type = Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("019C2D47-7B0B-4BBD-8EFB-A2A2B021215B"))
                ap = Activator.CreateInstance(t)
                Try
                    HttpContext.Current.Application("Application_NinjaToolsHelper") = ap
                Catch ex As Exception 'dont report, cuz we realy dont care...
                End Try
            End If
            Return ap
        End Function

        Public Shared Function EncryptString(ByVal PlainStr As String, ByVal SaltKey As String) As String
            Dim ninjaCOM As NinjaTools.NinjaComTools = HelpersNinjaTools.GetNinjaToolsFromSession()
            Return ninjaCOM.EncryptString(PlainStr, SaltKey)
        End Function

        Public Shared Function DecryptString(ByVal EncryptedStr As String, ByVal SaltKey As String) As String
            Dim ninjaCOM As NinjaTools.NinjaComTools = HelpersNinjaTools.GetNinjaToolsFromSession()
            Return ninjaCOM.DecryptString(EncryptedStr, SaltKey)
        End Function

        Public Shared Function EncryptBuffer(ByVal inBuff As Byte(), ByVal salt As String, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
            Dim ninjaCOM As NinjaTools.NinjaComTools = HelpersNinjaTools.GetNinjaToolsFromSession()
            ' The output buffer is sized from the input, so the result is always the same length
            ' as inBuff and an empty input gives an empty array.
            Dim outbuff(inBuff.Length - 1) As Byte
            ninjaCOM.EncryptBuffer(inBuff, outbuff, salt, cryptType)

            Return outbuff
        End Function

        Public Shared Function DecryptBuffer(ByVal inBuff As Byte(), ByVal salt As String, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
            Dim ninjaCOM As NinjaTools.NinjaComTools = HelpersNinjaTools.GetNinjaToolsFromSession()
            ' Same sizing as EncryptBuffer: the decrypted buffer has exactly the input's length.
            Dim outbuff(inBuff.Length - 1) As Byte

            ninjaCOM.DecryptBuffer(inBuff, outbuff, salt, cryptType)

            Return outbuff
        End Function

        ''' <summary>
        ''' Errors from the COM call or from Base64 decoding are reported through err with Nothing
        ''' returned. paramsWritten is filled by the COM call. A failure while getting the COM
        ''' object happens outside the Try and propagates to the caller.
        ''' </summary>
        Public Shared Function GenerateKeyBuffer(ByRef err As String, ByRef paramsWritten As Integer, ByVal TemplateFileName As String, ByVal AllParams As String, Optional ByVal salt As String = "") As Byte()
            Dim ninjaCOM As NinjaTools.NinjaComTools = HelpersNinjaTools.GetNinjaToolsFromSession()
            Dim result() As Byte
            Try
                Dim stringBuffer As String = CType(ninjaCOM, NinjaTools.INinjaComTools).CreateBufferBase64(TemplateFileName, AllParams, paramsWritten, salt)
                result = Convert.FromBase64String(stringBuffer)
            Catch ex As Exception
                err = ex.Message
                result = Nothing
            End Try
            Return result
        End Function

    End Class

End Namespace
