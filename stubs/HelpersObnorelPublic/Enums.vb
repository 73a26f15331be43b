' Stand-in for the maker's helper library HelpersObnorelPublic (not available): Enums, only the members the project calls.
Namespace HelpersObnorelPublic
    Public Class Enums
        Public Enum RamdomType
            NumericLetters
        End Enum

        Public Enum CheckInputType
            GUID
        End Enum
    End Class
End Namespace
