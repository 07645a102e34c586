Imports HelpersObnorelPublic

Namespace AutoprovLibs.v2.Database
    Public Class Queries2
        Public Class Schemes
            ' The active, non-deleted schemes.
            Public Shared Function GetAllSchemes() As DataTable
                Return SQL2.SELECT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes), "active=1 AND Deleted=0", "Description")
            End Function

            ' The active, non-deleted params rows of every scheme.
            Public Shared Function GetAllParams() As DataTable
                Return SQL2.SELECT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), "active=1 AND Deleted=0", "")
            End Function
        End Class

        Public Class XWCG
            ''' <summary>
            ''' The active params row of this scheme, params type and message type, or Nothing.
            ''' </summary>
            Public Shared Function getParams(schemeGUID As String, lcid As String, paramsType As AutoprovConsts.ParamsTypes, messageType As AutoprovConsts.MessageTypes) As DataRow
                Dim sCriteria As String = "active=1 AND Deleted=0 AND SchemeGUID=@p0 AND paramsType=@p1 AND messageType=@p2"
                Return SQL2.SELECT_ROW_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params), sCriteria, True, schemeGUID, CInt(paramsType), CInt(messageType))
            End Function
        End Class
    End Class
End Namespace
