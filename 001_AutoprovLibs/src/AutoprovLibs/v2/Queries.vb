' Provides static lookup and update helpers over the provisioning database tables, delegating all
' SQL execution to SQL2 and row mapping to Data. Table names are resolved once, in the nested dbt
' class. Queries are built in two ways: some interpolate values into criteria strings with single
' quotes doubled, and others pass @p0, @p1 placeholders plus values to SQL2. GetParams can call
' itself once to fall back to the global error parameters.
Imports HelpersObnorelPublic

Namespace AutoprovLibs.v2
    Public Class Queries
        ''' <summary>
        ''' The shared field initializers run together in the type initializer, so every table name
        ''' is resolved the first time any dbt field is read.
        ''' </summary>
        Private Class dbt
            Friend Shared Agents As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
            Friend Shared Schemes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
            Friend Shared Files As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files)
            Friend Shared Groups As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
            Friend Shared Accounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
            Friend Shared AccountCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
            Friend Shared Params As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params)
            Friend Shared PollReload As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload)
            Friend Shared PollMessages As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages)
            Friend Shared MessageEditor As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor)

            'Keys
            Friend Shared LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
            Friend Shared LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
            Friend Shared LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
            Friend Shared LicenseCodesLogs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)
            Friend Shared LicenseCodesPhoneIDsDeletes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids_deletes)
        End Class

        Public Class Scheme
            Public Shared Function GetScheme(phoneId As String) As Structures.DB.Scheme
                ' The same value is matched against either GUID or phoneId, so a scheme can be
                ' looked up by either key. Doubling quotes turns "O'Neil" into 'O''Neil' inside
                ' the literal.
                Dim sCriteria As String = String.Format("active=1 AND Deleted=0 AND (GUID='{0}' OR phoneId='{0}')", Replace(phoneId, "'", "''"))
                Dim row = SQL2.SELECT_ROW_FROM_TABLE(dbt.Schemes, sCriteria, True)
                Return Data.DataRowToGeneric(Of Structures.DB.Scheme)(row)
            End Function
        End Class

        Public Class Accounts
            Public Shared Function GetAccountCredentials(accountGUID As String) As List(Of Structures.DB.AccountCredentials)
                ' CredentialsIndex>0 excludes rows with index 0 or below. The empty order string
                ' passes no ordering.
                Dim sCriteria As String = String.Format("accountGUID='{0}' AND CredentialsIndex>0", Replace(accountGUID, "'", "''"))
                Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(dbt.AccountCredentials, sCriteria, "")
                Return Data.DataTableToList(Of Structures.DB.AccountCredentials)(dt)
            End Function
        End Class

        Public Class Params
            Public Shared Function GetGroupParams(groupGUID As String) As String
                Dim sCriteria As String = String.Format("active=1 AND Deleted=0 AND GUID='{0}'", Replace(groupGUID, "'", "''"))
                Return SQL2.SELECT_SCALAR_FROM_TABLE(dbt.Groups, "Params", sCriteria, GetType(String))
            End Function

            ''' <summary>
            ''' Error parameters are chosen by messageType alone and ignore the scheme. Every other
            ''' type is chosen by SchemeGUID.
            ''' </summary>
            Public Shared Function GetParams(schemeGUID As String, lcid As String, paramsType As AutoprovConsts.ParamsTypes, messageType As AutoprovConsts.MessageTypes) As String
                Dim sCriteria As New ArrayList
                sCriteria.Add("Deleted=0")
                sCriteria.Add("active=1")
                sCriteria.Add(String.Format("paramsType={0}", CInt(paramsType)))

                If (paramsType = AutoprovConsts.ParamsTypes.ErrorParams) Then
                    sCriteria.Add(String.Format("messageType={0}", CInt(messageType)))
                Else
                    sCriteria.Add(String.Format("SchemeGUID='{0}'", Replace(schemeGUID, "'", "''")))
                End If
                ' For a non-error type with scheme "abc", the joined criteria read "Deleted=0 AND
                ' active=1 AND paramsType=n AND SchemeGUID='abc'", where n is the enum's integer
                ' value.
                Dim sCriteriaResult As String = Common.ArrayToString(sCriteria, " AND ")
                Dim params As String = SQL2.SELECT_SCALAR_FROM_TABLE(dbt.Params, "Params", sCriteriaResult, GetType(String))
                ' VB string "=" treats Nothing as equal to "", so a missing row also triggers the
                ' fallback. The recursion ends because the inner call passes GlobalError, which
                ' fails this test. An empty global result is returned as "".
                If ((params = "") And paramsType = AutoprovConsts.ParamsTypes.ErrorParams And Not messageType = AutoprovConsts.MessageTypes.GlobalError) Then
                    params = GetParams("", "0", AutoprovConsts.ParamsTypes.ErrorParams, AutoprovConsts.MessageTypes.GlobalError)
                End If

                Return params
            End Function

        End Class

        Public Class Licensing
            ' Renames the phone id (and its MD5) of the phone row with this GUID.
            Public Shared Function UpdatePhoneID(phoneGUID As String, newPhoneId As String) As Boolean
                Dim fieldValues As New List(Of SQL2.FieldValue)
                fieldValues.Add(New SQL2.FieldValue("PhoneId", newPhoneId))
                ' The MD5 column is recomputed from the new id so that it stays consistent with
                ' PhoneId after the rename.
                fieldValues.Add(New SQL2.FieldValue("MD5", Crypt.MD5.MD5Hash(newPhoneId)))
                Return SQL2.SaveRow(dbt.LicenseCodesPhoneIDs, fieldValues, "GUID", phoneGUID, False)
            End Function

            ' Renames every phone row of this license key that has the old phone id.
            Public Shared Function UpdatePhoneID(licenseKey As String, oldPhoneId As String, newPhoneId As String) As Boolean
                Dim result As Boolean = False
                ' LicenseKey and the old PhoneId are bound as @p0 and @p1 rather than
                ' interpolated. Each matching row is renamed through the GUID overload.
                For Each row As DataRow In SQL2.SELECT_FROM_TABLE(dbt.LicenseCodesPhoneIDs, "LicenseKey=@p0 AND PhoneId=@p1", "", licenseKey, oldPhoneId).Rows
                    result = UpdatePhoneID(CStr(row("GUID")), newPhoneId)
                Next
                ' Reflects only the last row's update. It is False when no row matched, and an
                ' earlier failure is hidden by a later success.
                Return result
            End Function
        End Class

        Public Class DB
            Public Class Files
                Public Shared Function GetFiles(schemeGUID As String, activeOnly As Boolean) As List(Of Structures.DB.File)
                    Dim sCriteria As String = "SchemeGUID=@p0"
                    ' Without activeOnly, inactive and deleted files are returned too. Either way
                    ' the results are sorted by FileName.
                    If activeOnly Then sCriteria &= " AND active=1 AND Deleted=0"
                    Dim dt As DataTable = SQL2.SELECT_FROM_TABLE(dbt.Files, sCriteria, "FileName", schemeGUID)
                    Return Data.DataTableToList(Of Structures.DB.File)(dt)
                End Function
            End Class
        End Class
    End Class
End Namespace
