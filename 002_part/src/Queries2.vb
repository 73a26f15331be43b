Imports HelpersObnorelPublic

Namespace Queries2

    Public Class XWCG
        Public Shared Function getScheme(ByVal schemeGUID As String) As DataRow
            Dim pars As New List(Of SQL2.FieldValue)
            pars.Add(New SQL2.FieldValue("schemeGUID", schemeGUID))
            Return SQL2.SELECT_ROW_FROM_TABLE("xwcg_schemes", "GUID=@schemeGUID", True, pars)
        End Function

        ''' <summary>
        ''' The scheme's history: one row a licence validation.
        ''' </summary>
        Public Shared Function addLog(ByVal schemeGUID As String, ByVal parentTagStr As String, ByVal licid As String, ByVal langCode As String,
                                      ByVal licenseKey As String, ByVal versionID As String, ByVal windowsUser As String, ByVal localIP As String,
                                      ByVal computerName As String, ByVal user As String, ByVal firstname As String, ByVal lastname As String,
                                      ByVal email As String, ByVal company As String, ByVal errorType As AutoprovConsts.ErrorTypes, ByVal aprParams As String) As Boolean
            Dim flds As New List(Of SQL2.FieldValue)
            flds.Add(New SQL2.FieldValue("SchemeGUID", schemeGUID))
            flds.Add(New SQL2.FieldValue("ParentTagStr", parentTagStr))
            flds.Add(New SQL2.FieldValue("LICID", licid))
            flds.Add(New SQL2.FieldValue("LangCode", langCode))
            flds.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            flds.Add(New SQL2.FieldValue("VersionID", versionID))
            flds.Add(New SQL2.FieldValue("WindowsUser", windowsUser))
            flds.Add(New SQL2.FieldValue("LocalIP", localIP))
            flds.Add(New SQL2.FieldValue("ComputerName", computerName))
            flds.Add(New SQL2.FieldValue("UserName", user))
            flds.Add(New SQL2.FieldValue("Firstname", firstname))
            flds.Add(New SQL2.FieldValue("Lastname", lastname))
            flds.Add(New SQL2.FieldValue("Email", email))
            flds.Add(New SQL2.FieldValue("Company", company))
            flds.Add(New SQL2.FieldValue("ErrorType", CInt(errorType)))
            flds.Add(New SQL2.FieldValue("AprParams", aprParams))
            Return SQL2.SaveRow("xwcg_log", flds, "GUID", Common.NewGUID(32), True)
        End Function
    End Class

    Public Class NinjaLicensing
        Public Shared Function AddLicenseLog(ByVal licenseKey As String, ByVal licid As String, ByVal versionID As String,
                                             ByVal phoneStatus As HelpersAutoprov.Enums.PhoneStatus, ByVal reason As HelpersAutoprov.Enums.RegUnregReason) As Boolean
            Dim flds As New List(Of SQL2.FieldValue)
            flds.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            flds.Add(New SQL2.FieldValue("PhoneId", licid))
            flds.Add(New SQL2.FieldValue("VersionID", versionID))
            flds.Add(New SQL2.FieldValue("PhoneStatus", CInt(phoneStatus)))
            flds.Add(New SQL2.FieldValue("Reason", CInt(reason)))
            Return SQL2.SaveRow("ninja_license_log", flds, "GUID", Common.NewGUID(32), True)
        End Function

        ''' <summary>
        ''' Keeps the phone's software version, address and user on its phone row.
        ''' </summary>
        Public Shared Function UpdateSoftwareVersion(ByVal licenseKey As String, ByVal licid As String, ByVal versionID As String, ByVal localIP As String, ByVal windowsUser As String) As Boolean
            Dim pars As New List(Of SQL2.FieldValue)
            pars.Add(New SQL2.FieldValue("versionID", versionID))
            pars.Add(New SQL2.FieldValue("localIP", localIP))
            pars.Add(New SQL2.FieldValue("windowsUser", windowsUser))
            pars.Add(New SQL2.FieldValue("licenseKey", licenseKey))
            pars.Add(New SQL2.FieldValue("licid", licid))
            Return SQL2.ExecuteCommand(String.Format("UPDATE {0} SET SoftwareVersion=@versionID, LocalIP=@localIP, WindowsUser=@windowsUser, LastVersionUpdate=NOW() WHERE LicenseKey=@licenseKey AND PhoneId=@licid",
                                                     HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)), pars)
        End Function
    End Class

    Public Class ImportExport
        Public Shared Function ExportData(ByVal a As Boolean, ByVal b As Boolean, ByVal c As Boolean, ByVal d As Boolean) As Byte()
            Return Nothing
        End Function

        Public Shared Function ImportData(ByVal data As Byte(), ByVal a As Boolean, ByRef newDeviceCount As Integer, ByRef updatedDeviceCount As Integer, ByRef purgedDevicesCount As Integer) As Boolean
            Return False
        End Function

        Public Shared Sub SaveAutoBackup(ByVal size As Integer, ByVal newDeviceCount As Integer, ByVal updatedDeviceCount As Integer, ByVal purgedDevicesCount As Integer)
        End Sub
    End Class

End Namespace
