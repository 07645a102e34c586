Namespace AutoprovLibs
    Public Class AutoprovConsts
        ' Each name is also the name of its database table (HelpersAutoprov.DB.GetTableName).
        Public Enum dbTables
            ninja_agents
            ninja_schemes
            ninja_files
            ninja_groups
            ninja_accounts
            ninja_account_credentials
            ninja_params
            ninja_poll_reload
            ninja_poll_messages
            ninja_message_editor
            ninja_keys_license_codes
            ninja_keys_license_codes_params
            ninja_keys_license_codes_phoneids
            ninja_keys_license_codes_logs
            ninja_keys_license_codes_phoneids_deletes
        End Enum

        ' Stored as the paramsType column of the params table.
        Public Enum ParamsTypes
            Standard_Parameters = 0
            Non_Standard_Parameters = 1
            ErrorParams = 2
        End Enum

        ' Stored as the messageType column of the params table.
        Public Enum MessageTypes
            All = 0
            GlobalError = 1
        End Enum

        Public Enum SyncServiceType
            PhoneLicensesSync = 1
        End Enum

        ' Whether the phone template's own values or the FetchURL data are applied first.
        Public Enum fetchUrlSequence
            TemplateFirst = 0
            FetchUrlFirst = 1
        End Enum
    End Class
End Namespace
