Namespace HelpersAutoprov

    Public Class Profiles
        ''' <summary>
        ''' The scheme's profile; its parameters are empty where the scheme has none.
        ''' </summary>
        Public Shared Function GetProfile(ByVal schemeGUID As String) As AutoprovLibs.v2.Structures.AutoprovProfile
            Dim pars As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
            pars.Add(New HelpersObnorelPublic.SQL2.FieldValue("schemeGUID", schemeGUID))
            ' Params is one text of path=value lines. Two lines "a=1" and "b=2" give two AprParams
            ' through libParams.
            Dim params As String = HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE("ninja_profiles", "Params", "SchemeGUID=@schemeGUID", GetType(String), pars)
            ' SchemeGUID is taken from the argument, not from the row, so it is set even where the
            ' scheme has no profile row.
            Return New AutoprovLibs.v2.Structures.AutoprovProfile With {.SchemeGUID = schemeGUID, .Params = New AutoprovLibs.v2.libParams(params).AprParams}
        End Function
    End Class

End Namespace
