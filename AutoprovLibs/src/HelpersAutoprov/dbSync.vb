Imports HelpersObnorelPublic

Namespace HelpersAutoprov.dbSync

    Public Class PhoneLicensing
        ''' <summary>
        ''' Sends the phone row deletions not sent yet to the sync peer of the config's PhoneLicensing
        ''' sync, and marks sent those that the peer took. Gives the peer's answer for each.
        ''' </summary>
        Public Shared Function SyncLicenses(ByVal license As XLicense.Lic, ByVal config As AutoprovLibs.v2.Structures.Config) As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
            ' The first ServerSync of type PhoneLicensing in the config is used.
            Dim sync = config.ServerSyncs.Find(Function(x) x.Type = AutoprovLibs.v2.Structures.Sync.SyncType.PhoneLicensing)
            Dim pending As New List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
            ' Only rows not yet sent are read, oldest CreatedDate first. Success stays False on
            ' each one.
            For Each dr As DataRow In SQL2.SELECT_FROM_TABLE(Queries.Sync.TablePhoneIdsDeleted, "IsSent=0", "CreatedDate").Rows
                pending.Add(New AutoprovLibs.v2.Structures.Sync.SyncResult With {.GUID = dr("GUID"), .LicenseKey = dr("LicenseKey"), .PhoneId = dr("PhoneId")})
            Next
            ' With nothing pending, the empty list is returned and no request is made.
            If pending.Count = 0 Then Return pending

            Dim answer As Byte() = Nothing
            Dim statusCode As Net.HttpStatusCode
            Dim ex As Exception = Nothing
            ' A URL without "?" gets "?server_guid=…" and one that has a query gets
            ' "&server_guid=…", so the peer learns which server sent the rows.
            Dim url As String = sync.URL & If(sync.URL.Contains("?"), "&", "?") & "server_guid=" & license.serverGUID
            ' On a failed post, the pending list comes back with every Success False. The rows
            ' stay IsSent=0 and are sent again on the next run.
            If Not HTTP.RequestPostFromURL(url, Data.SerializeList(pending, True, ""), 60, answer, statusCode, ex) Then Return pending

            ' Deserialized with the same arguments the list was serialized with, so both sides of
            ' the exchange must keep them in step.
            Dim results As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = Data.DeserializeObject(Of List(Of AutoprovLibs.v2.Structures.Sync.SyncResult))(answer, True, "")
            ' Only results that the peer marks Success are set sent. Failed ones are retried next
            ' time.
            For Each result In results.FindAll(Function(x) x.Success)
                SQL2.ExecuteCommand("UPDATE " & Queries.Sync.TablePhoneIdsDeleted & " SET IsSent=1 WHERE GUID=@guid", New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("guid", result.GUID)})
            Next
            ' Returns the peer's own list, which may hold different rows from pending.
            Return results
        End Function
    End Class

End Namespace
