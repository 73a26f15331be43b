Namespace HelpersAutoprov

    Public Class DB
        ''' <summary>
        ''' dbTables.LicenseKeys gives "LicenseKeys". A number outside the enum gives Nothing.
        ''' </summary>
        Public Shared Function GetTableName(ByVal table As AutoprovConsts.dbTables) As String
            Return [Enum].GetName(GetType(AutoprovConsts.dbTables), table)
        End Function
    End Class

End Namespace
