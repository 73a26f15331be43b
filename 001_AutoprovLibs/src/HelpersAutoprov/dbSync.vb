Namespace HelpersAutoprov.dbSync

    Public Class PhoneLicensing
        Public Shared Function SyncLicenses(ByVal license As XLicense.Lic, ByVal config As AutoprovLibs.v2.Structures.Config) As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
            Return New List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
        End Function
    End Class

End Namespace
