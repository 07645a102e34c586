' Stands in for SQL2 of the maker's HelpersObnorelPublic library: runs the given criteria and SQL on MariaDB through MySqlConnector.
Imports MySqlConnector

Namespace HelpersObnorelPublic
    Public Class SQL2
        Public Class DB_Connection
            Public Index As Integer, ID As String, Type As String, ConnectionString As String
            Public Sub New(index As Integer, id As String, type As String, connectionString As String)
                Me.Index = index : Me.ID = id : Me.Type = type : Me.ConnectionString = connectionString
            End Sub
        End Class

        Public Class FieldValue
            Public Name As String, Value As Object
            Public Sub New(name As String, value As Object)
                Me.Name = name : Me.Value = value
            End Sub
        End Class

        Public Shared Connections As New List(Of DB_Connection)

        ' runs sql on the first connection, the values given as parameters @p0, @p1, ...
        Private Shared Function Run(Of T)(sql As String, values As IList, work As Func(Of MySqlCommand, T)) As T
            Using cn As New MySqlConnection(Connections(0).ConnectionString), cmd As New MySqlCommand(sql, cn)
                If values IsNot Nothing Then
                    For i = 0 To values.Count - 1
                        cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                    Next
                End If
                cn.Open()
                Return work(cmd)
            End Using
        End Function

        Private Shared Function Where(criteria As String) As String
            Return If(criteria > "", " WHERE " & criteria, "")
        End Function

        ' values: those of the criteria, written there as @p0, @p1, ...
        Public Shared Function SELECT_FROM_TABLE(table As String, criteria As String, orderBy As String, ParamArray values() As Object) As DataTable
            Return Run(String.Format("SELECT * FROM {0}{1}{2}", table, Where(criteria), If(orderBy > "", " ORDER BY " & orderBy, "")), values,
                       Function(cmd)
                           Dim dt As New DataTable(table)
                           Call New MySqlDataAdapter(cmd).Fill(dt)
                           Return dt
                       End Function)
        End Function

        ' firstRow: the first of several matching rows; otherwise a row only when exactly one matches
        Public Shared Function SELECT_ROW_FROM_TABLE(table As String, criteria As String, firstRow As Boolean, ParamArray values() As Object) As DataRow
            Dim dt = SELECT_FROM_TABLE(table, criteria, "", values)
            If dt.Rows.Count = 1 OrElse (firstRow AndAlso dt.Rows.Count > 0) Then Return dt.Rows(0)
            Return Nothing
        End Function

        Public Shared Function SELECT_SCALAR_FROM_TABLE(table As String, column As String, criteria As String, type As Type) As Object
            Return SELECT_SCALAR_FROM_TABLE(String.Format("SELECT {0} FROM {1}{2} LIMIT 1", column, table, Where(criteria)), type)
        End Function

        Public Shared Function SELECT_SCALAR_FROM_TABLE(sql As String, type As Type) As Object
            Return Common.NotNullValue(Run(sql, Nothing, Function(cmd) cmd.ExecuteScalar()), type)
        End Function

        Public Shared Function SELECT_COUNT_FROM_TABLE(table As String, criteria As String) As Integer
            Return SELECT_SCALAR_FROM_TABLE(String.Format("SELECT COUNT(*) FROM {0}{1}", table, Where(criteria)), GetType(Integer))
        End Function

        Public Shared Function ExecuteCommand(sql As String) As Boolean
            Try
                Run(sql, Nothing, Function(cmd) cmd.ExecuteNonQuery())
                Return True
            Catch
                Return False
            End Try
        End Function

        ' updates the row whose keyName is keyValue, else (or always, with alwaysInsert) inserts one with that key
        Public Shared Function SaveRow(table As String, fieldValues As List(Of FieldValue), keyName As String, keyValue As Object, alwaysInsert As Boolean) As Boolean
            Dim values = fieldValues.Select(Function(f) f.Value).ToList()
            values.Add(keyValue)
            Dim key = "@p" & fieldValues.Count, sql As String
            Try
                If Not alwaysInsert AndAlso Run(String.Format("SELECT COUNT(*) FROM {0} WHERE {1}={2}", table, keyName, key), values, Function(cmd) cmd.ExecuteScalar()) > 0 Then
                    sql = String.Format("UPDATE {0} SET {1} WHERE {2}={3}", table, String.Join(",", fieldValues.Select(Function(f, i) f.Name & "=@p" & i)), keyName, key)
                Else
                    Dim names = fieldValues.Select(Function(f) f.Name).ToList(), params = names.Select(Function(f, i) "@p" & i).ToList()
                    If Not names.Contains(keyName, StringComparer.OrdinalIgnoreCase) Then names.Add(keyName) : params.Add(key)
                    sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, String.Join(",", names), String.Join(",", params))
                End If
                Return Run(sql, values, Function(cmd) cmd.ExecuteNonQuery()) > 0
            Catch
                Return False
            End Try
        End Function
    End Class
End Namespace
