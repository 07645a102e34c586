Imports AutoprovLibs
Imports AutoprovLibs.v2.Structures
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
    ''' <summary>
    ''' A scheme with its parameters: the standard params overwritten by the scheme's own params.
    ''' </summary>
    Public Class Profiles
        ' One profile per scheme row, its params taken from the params rows of that scheme.
        Public Shared Function GetAllProfiles(schemes As DataTable, params As DataTable) As List(Of AutoprovProfile)
            Dim result As New List(Of AutoprovProfile)
            For Each row As DataRow In schemes.Rows
                ' The scheme row becomes a DB.Scheme by matching column names to field names.
                Dim scheme As AutoprovLibs.v2.Structures.DB.Scheme = Data.DataRowToGeneric(Of AutoprovLibs.v2.Structures.DB.Scheme)(row)
                Dim paramsG As String = "", paramsE As String = ""
                ' This is a DataTable.Select filter expression. Doubling single quotes stops a
                ' GUID that contains ' from breaking the expression. The whole params table is
                ' filtered once per scheme.
                For Each p As DataRow In params.Select(String.Format("SchemeGUID='{0}'", Replace(scheme.GUID, "'", "''")))
                    ' If a scheme has several rows of one type, the last one Select returns wins.
                    ' ErrorParams rows (type 2) match neither test and are ignored. Unlike
                    ' GetProfile, rows are not filtered by messageType here.
                    If CInt(p("paramsType")) = AutoprovConsts.ParamsTypes.Standard_Parameters Then paramsG = "" & p("Params")
                    If CInt(p("paramsType")) = AutoprovConsts.ParamsTypes.Non_Standard_Parameters Then paramsE = "" & p("Params")
                Next
                ' The standard params come first and the scheme's own params overwrite the same
                ' names. For example, standard "A=1" and own "A=2" give A=2.
                result.Add(New AutoprovProfile With {.Scheme = scheme, .AprParams = PhoneParams.GetDbAprParams(paramsE, paramsG, "")})
            Next
            Return result
        End Function

        Public Shared Function GetProfile(schemeGUID As String) As AutoprovProfile
            ' This reads the scheme and each of its two params texts with separate queries, while
            ' GetAllProfiles works on tables that were loaded once.
            Dim scheme As AutoprovLibs.v2.Structures.DB.Scheme = Queries.Scheme.GetScheme(schemeGUID)
            Dim paramsE As String = Queries.Params.GetParams(scheme.GUID, "", AutoprovConsts.ParamsTypes.Non_Standard_Parameters, AutoprovConsts.MessageTypes.All)
            Dim paramsG As String = Queries.Params.GetParams(scheme.GUID, "", AutoprovConsts.ParamsTypes.Standard_Parameters, AutoprovConsts.MessageTypes.All)
            Return New AutoprovProfile With {.Scheme = scheme, .AprParams = PhoneParams.GetDbAprParams(paramsE, paramsG, "")}
        End Function
    End Class
End Namespace
