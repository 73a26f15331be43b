Imports HelpersObnorelPublic

Namespace Queries2

    Public Class XWCG
        ''' <summary>
        ''' The row can feed Structures.DB.Scheme, whose constructor keeps its initial values when
        ''' given Nothing.
        ''' </summary>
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
            ' Each argument goes to its own column. The user argument is stored as UserName.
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
            ' Stored as a number, e.g. LICID_NotFound is 10 and LICID_Exchanged is 11.
            flds.Add(New SQL2.FieldValue("ErrorType", CInt(errorType)))
            flds.Add(New SQL2.FieldValue("AprParams", aprParams))
            ' Each call saves under a fresh GUID, so every validation adds a row and none is
            ' updated.
            Return SQL2.SaveRow("xwcg_log", flds, "GUID", Common.NewGUID(32), True)
        End Function
    End Class

    Public Class NinjaLicensing
        Public Shared Function AddLicenseLog(ByVal licenseKey As String, ByVal licid As String, ByVal versionID As String,
                                             ByVal phoneStatus As HelpersAutoprov.Enums.PhoneStatus, ByVal reason As HelpersAutoprov.Enums.RegUnregReason) As Boolean
            Dim flds As New List(Of SQL2.FieldValue)
            flds.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
            ' The licid argument is stored in the PhoneId column.
            flds.Add(New SQL2.FieldValue("PhoneId", licid))
            flds.Add(New SQL2.FieldValue("VersionID", versionID))
            ' Both enums are stored by number, e.g. PhoneStatus.NotSet as -1 and
            ' RegUnregReason.Phone_IsInactive as 8.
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
            ' LastVersionUpdate takes the database server's clock through NOW(). Only the row of
            ' this key and phone changes.
            Return SQL2.ExecuteCommand(String.Format("UPDATE {0} SET SoftwareVersion=@versionID, LocalIP=@localIP, WindowsUser=@windowsUser, LastVersionUpdate=NOW() WHERE LicenseKey=@licenseKey AND PhoneId=@licid",
                                                     HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)), pars)
        End Function
    End Class

    ''' <summary>
    ''' The licence data as a dump: the chosen tables in a DataSet, compressed.
    ''' </summary>
    Public Class ImportExport
        ''' <summary>
        ''' ExportData pairs its four flags with these entries by position: licence codes, devices,
        ''' licence params, schemes. The entry order and the flag order must match. The params table
        ''' is keyed by LicenseCodeGUID, so an import saves its rows by licence code.
        ''' </summary>
        Private Shared ReadOnly KeyFields As New Dictionary(Of String, String) From {
            {"ninja_keys_license_codes", "GUID"}, {"ninja_keys_license_codes_phoneids", "GUID"},
            {"ninja_keys_license_codes_params", "LicenseCodeGUID"}, {"xwcg_schemes", "GUID"}}
        ''' <summary>
        ''' Only this table is counted and purged on import.
        ''' </summary>
        Private Const DevicesTable As String = "ninja_keys_license_codes_phoneids"

        Public Shared Function ExportData(ByVal licenseCodes As Boolean, ByVal devices As Boolean, ByVal licenseParams As Boolean, ByVal schemes As Boolean) As Byte()
            Dim ds As New DataSet("dump")
            Dim wanted() As Boolean = {licenseCodes, devices, licenseParams, schemes}
            ' wanted has four items, one per KeyFields entry, so adding a table needs a new flag
            ' as well.
            For i As Integer = 0 To KeyFields.Count - 1
                If wanted(i) Then
                    Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(KeyFields.Keys(i), "", "")
                    ' The name is set so that ImportData can find the key field with
                    ' KeyFields(dt.TableName).
                    dt.TableName = KeyFields.Keys(i)
                    ds.Tables.Add(dt)
                End If
            Next
            ' Serialized with the same arguments ImportData deserializes with, so change both
            ' together.
            Return Data.SerializeObject(Of DataSet)(ds, True, "")
        End Function

        ''' <summary>
        ''' Writes the dump's rows into the current connection, counting the devices (phone rows)
        ''' that are new and updated and, with purgeDevices, deleting and counting those that the
        ''' dump no longer holds.
        ''' </summary>
        Public Shared Function ImportData(ByVal data As Byte(), ByVal purgeDevices As Boolean, ByRef newDeviceCount As Integer, ByRef updatedDeviceCount As Integer, ByRef purgedDevicesCount As Integer) As Boolean
            Dim ds As DataSet = HelpersObnorelPublic.Data.DeserializeObject(Of DataSet)(data, True, "")
            Dim ret As Boolean = True
            ' ByRef results start at zero, so a dump without the devices table reports 0 for all
            ' three.
            newDeviceCount = 0 : updatedDeviceCount = 0 : purgedDevicesCount = 0
            For Each dt As DataTable In ds.Tables
                ' A table not listed in KeyFields throws KeyNotFoundException, so only dumps of
                ' these four tables can be imported.
                Dim keyField As String = KeyFields(dt.TableName)
                Dim keys As New ArrayList
                For Each dr As DataRow In dt.Rows
                    Dim flds As New List(Of SQL2.FieldValue)
                    For Each col As DataColumn In dt.Columns
                        ' The key column is left out of the fields and passed to SaveRow as the
                        ' key instead.
                        If col.ColumnName <> keyField Then flds.Add(New SQL2.FieldValue(col.ColumnName, dr(col)))
                    Next
                    ' Every key in the dump is collected for the purge below.
                    keys.Add(dr(keyField))
                    If dt.TableName = DevicesTable Then
                        ' Counted before the save, while the table still shows the old state. A
                        ' dump of 5 phone rows, 3 of them already stored, gives 3 updated and 2
                        ' new.
                        If SQL2.SELECT_COUNT_FROM_TABLE(DevicesTable, "GUID=@guid", New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("guid", dr(keyField))}) > 0 Then
                            updatedDeviceCount += 1
                        Else
                            newDeviceCount += 1
                        End If
                    End If
                    ' And rather than AndAlso keeps saving the remaining rows after a failure. Any
                    ' failure makes the result False.
                    ret = SQL2.SaveRow(dt.TableName, flds, keyField, dr(keyField), False) And ret
                Next
                ' The purge runs only for the devices table, after all of its rows are saved.
                If purgeDevices AndAlso dt.TableName = DevicesTable Then
                    ' Keys a and b give GUID NOT IN ('a','b'). A devices table with no rows gives
                    ' an empty condition, so every stored device is counted and deleted.
                    Dim where As String = If(keys.Count > 0, "GUID NOT IN (" & Common.ArrayToString(keys, ",", "'", "'") & ")", "")
                    ' Counted before the delete, so the count reports how many rows the delete
                    ' removes.
                    purgedDevicesCount = SQL2.SELECT_COUNT_FROM_TABLE(DevicesTable, where)
                    ' The delete runs only when there is something to remove.
                    If purgedDevicesCount > 0 Then ret = SQL2.ExecuteCommand("DELETE FROM " & DevicesTable & If(where > "", " WHERE " & where, "")) And ret
                End If
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Records an import from the primary server that Global keeps in Session("Session_PrimaryServer").
        ''' </summary>
        Public Shared Function SaveAutoBackup(ByVal size As Integer, ByVal newDeviceCount As Integer, ByVal updatedDeviceCount As Integer, ByVal purgedDevicesCount As Integer) As Boolean
            ' The caller must have stored the primary server in the session first. Without it,
            ' server is Nothing and reading ServerGUID throws NullReferenceException.
            Dim server As HelpersAutoprov.XLicense.LicPrimaryServer = System.Web.HttpContext.Current.Session("Session_PrimaryServer")
            Dim flds As New List(Of SQL2.FieldValue)
            flds.Add(New SQL2.FieldValue("ServerGUID", server.ServerGUID))
            flds.Add(New SQL2.FieldValue("Size", size))
            flds.Add(New SQL2.FieldValue("NewDevices", newDeviceCount))
            flds.Add(New SQL2.FieldValue("UpdatedDevices", updatedDeviceCount))
            flds.Add(New SQL2.FieldValue("PurgedDevices", purgedDevicesCount))
            ' Every call adds a row under a fresh GUID, keeping one record for each import.
            Return SQL2.SaveRow("ninja_auto_backups", flds, "GUID", Common.NewGUID(32), True)
        End Function
    End Class

End Namespace
