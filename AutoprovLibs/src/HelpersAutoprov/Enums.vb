Namespace HelpersAutoprov

    Public Class Enums

        ''' <summary>
        ''' Stored by number in ninja_license_log.PhoneStatus, e.g. NotSet as -1 and Banned as 2, so
        ''' the explicit values must stay fixed.
        ''' </summary>
        Public Enum PhoneStatus
            NotSet = -1
            Registered = 0
            Unregistered = 1
            Banned = 2
            LICIDExchanged = 3
            DifferentLicid = 4
            ' The stored status of a registered phone, as GetPhoneStatus hands it back.
            Foundfine = Registered
        End Enum

        ''' <summary>
        ''' Global_WebPhoneAPI writes the member name as its whole answer, so renaming a member
        ''' changes what phones receive.
        ''' </summary>
        Public Enum ResponseStatus
            NotSet
            Phone_new_registeration_succeeded
            Phone_reregisteration_succeeded
            Phone_already_registered
            Phone_banned
            Max_number_of_licenses_reached
            License_is_not_active
            License_is_expired
            Customer_does_not_match
            Phone_deregisteration_succeeded
            Phone_already_deregistered
            Phone_license_combination_not_found
        End Enum

        ''' <summary>
        ''' Saved by number in ninja_license_log.Reason, e.g. LICID_Different as 11, and written by
        ''' name in the licence validation log.
        ''' </summary>
        Public Enum RegUnregReason
            Unknown = 0
            QS_SchemeGUID_Not_Sent
            QS_LICID_Not_Sent
            QS_LicenseKey_Not_Sent
            Invalid_QS_SchemeGUID
            Scheme_Timeout
            Invalid_QS_LICID_CUSTOMER
            Phone_NotDefinedForThisScheme
            Phone_IsInactive
            Phone_NoLICID
            LICIDExchange
            LICID_Different
        End Enum

        ''' <summary>
        ''' The poll page sends the number: 0 for Valid, 1 for Invalid.
        ''' </summary>
        Public Enum ResponseValidateStatus
            Valid
            Invalid
        End Enum

    End Class

End Namespace
