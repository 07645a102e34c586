Namespace HelpersAutoprov
    Public Class Enums
        ' Stored in the PhoneStatus column of the license codes' phone ids table.
        Public Enum PhoneStatus
            NotSet = -1
            Registered = 0
            Unregistered = 1
            Banned = 2
        End Enum

        Public Enum ResponseStatus
            NotSet = 0
            License_is_not_active
            License_is_expired
            Customer_does_not_match
            Max_number_of_licenses_reached
            Phone_new_registeration_succeeded
            Phone_reregisteration_succeeded
            Phone_already_registered
            Phone_banned
            Phone_deregisteration_succeeded
            Phone_already_deregistered
            Phone_license_combination_not_found
        End Enum

        ' The RequestType of the licensing service requests (KeyRequester).
        Public Enum ServiceRequestType
            GetLicenseCodes = 4
            CreateLicenseCode = 5
        End Enum
    End Class
End Namespace
