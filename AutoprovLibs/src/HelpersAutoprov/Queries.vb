Imports HelpersObnorelPublic

Namespace HelpersAutoprov

    Public Class Queries

        Public Class Licensing
            ''' <summary>
            ''' Renames the key's phone rows from oldID to newID, with the MD5 that goes with the phone ID.
            ''' </summary>
            Public Shared Function UpdatePhoneID(ByVal licenseKey As String, ByVal oldID As String, ByVal newID As String) As Boolean
                Dim pars As New List(Of SQL2.FieldValue)
                pars.Add(New SQL2.FieldValue("newID", newID))
                ' The MD5 is computed from newID, so the MD5 column keeps matching the renamed
                ' phone ID.
                pars.Add(New SQL2.FieldValue("md5", Crypt.MD5.MD5Hash(newID, Crypt.MD5.MD5Format.Hex)))
                pars.Add(New SQL2.FieldValue("licenseKey", licenseKey))
                pars.Add(New SQL2.FieldValue("oldID", oldID))
                ' Only rows of this licence key with the old ID change. Returns whatever
                ' ExecuteCommand reports.
                Return SQL2.ExecuteCommand(String.Format("UPDATE {0} SET PhoneId=@newID, MD5=@md5 WHERE LicenseKey=@licenseKey AND PhoneId=@oldID",
                                                         DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)), pars)
            End Function
        End Class

        Public Class Sync
            ''' <summary>
            ''' Friend so that dbSync.PhoneLicensing reads and updates the same table.
            ''' </summary>
            Friend Const TablePhoneIdsDeleted As String = "ninja_sync_phoneids_deleted"

            ''' <summary>
            ''' Records the deleted phone rows; the phone licence sync sends them on and marks them sent.
            ''' </summary>
            Public Shared Function SetLicensePhoneIdDeleteS(ByVal licenseKey As String, ByVal phoneIDs As List(Of AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID)) As Boolean
                ' Starts True, so an empty list gives True without touching the database.
                Dim ret As Boolean = True
                For Each phoneID In phoneIDs
                    Dim flds As New List(Of SQL2.FieldValue)
                    flds.Add(New SQL2.FieldValue("LicenseKey", licenseKey))
                    flds.Add(New SQL2.FieldValue("PhoneIdGUID", phoneID.GUID))
                    flds.Add(New SQL2.FieldValue("PhoneId", phoneID.PhoneID))
                    ' Saved unsent, so the next SyncLicenses run picks the row up.
                    flds.Add(New SQL2.FieldValue("IsSent", 0))
                    ' Uses And rather than AndAlso, so every phone is saved even after a failure.
                    ' With three phones where the second fails, all three saves run and the result
                    ' is False.
                    ret = SQL2.SaveRow(TablePhoneIdsDeleted, flds, "GUID", Common.NewGUID(32), True) And ret
                Next
                Return ret
            End Function
        End Class

        Public Class GlobalQueries
            Public Shared Function GetFirstAgentGUID() As String
                ' The ORDER BY and LIMIT ride in the condition text, picking the oldest agent by
                ' CreatedDate whose GUID is not empty.
                Return SQL2.SELECT_SCALAR_FROM_TABLE("ninja_agents", "GUID", "LENGTH(GUID)>0 ORDER BY CreatedDate LIMIT 1", GetType(String))
            End Function
        End Class

    End Class

End Namespace
