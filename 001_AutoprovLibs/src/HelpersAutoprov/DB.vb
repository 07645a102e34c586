Namespace HelpersAutoprov
    Public Class DB
        ' The table of each dbTables member is named as the member.
        Public Shared Function GetTableName(table As AutoprovLibs.AutoprovConsts.dbTables) As String
            Return table.ToString()
        End Function
    End Class
End Namespace
