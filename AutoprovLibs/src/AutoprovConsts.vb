Namespace AutoprovConsts

    ''' <summary>
    ''' Member names are the table names, because DB.GetTableName returns the name. Renaming a
    ''' member changes the table that the queries use.
    ''' </summary>
    Public Enum dbTables
        ninja_keys_license_codes
        ninja_keys_license_codes_phoneids
        ninja_keys_license_codes_params
        LicenseKeys
        Manufacturers
        LicenseBatches
    End Enum

    ''' <summary>
    ''' Queries2.XWCG.addLog stores these by number, so reordering members changes what saved rows
    ''' mean.
    ''' </summary>
    Public Enum ErrorTypes
        General = 0
        Mandatory_TagStr
        Mandatory_LICID
        Mandatory_AID
        TAGSTR_Invalid
        TAGSTR_TimeOut
        AID_NotFound
        AID_InvalidForThisTAGSTR
        AID_Inactive
        AID_Invalid
        LICID_NotFound
        LICID_Exchanged
    End Enum

End Namespace
