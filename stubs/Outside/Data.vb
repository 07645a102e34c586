' Stands in for Data of the maker's HelpersObnorelPublic library: XML, DataRow/DataTable and salted binary conversions.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Namespace HelpersObnorelPublic
    Public Class Data
        Public Shared Function GenericToXML(Of T)(obj As T, rootName As String) As Xml.XmlDocument
            Dim ms As New IO.MemoryStream, doc As New Xml.XmlDocument
            Call New XmlSerializer(GetType(T), New XmlRootAttribute(rootName)).Serialize(ms, obj)
            ms.Position = 0
            doc.Load(ms)
            Return doc
        End Function

        Public Shared Function XMLtoGeneric(Of T)(xml As String, rootName As String) As T
            Return DirectCast(New XmlSerializer(GetType(T), New XmlRootAttribute(rootName)).Deserialize(New IO.StringReader(xml)), T)
        End Function

        ' public fields and properties from the same-named columns; no row gives an empty T
        Public Shared Function DataRowToGeneric(Of T As New)(row As DataRow) As T
            Dim obj As New T
            If row Is Nothing Then Return obj
            For Each f In GetType(T).GetFields()
                If row.Table.Columns.Contains(f.Name) AndAlso Not IsDBNull(row(f.Name)) Then f.SetValue(obj, Common.Conv(row(f.Name), f.FieldType))
            Next
            For Each p In GetType(T).GetProperties()
                If p.CanWrite AndAlso row.Table.Columns.Contains(p.Name) AndAlso Not IsDBNull(row(p.Name)) Then p.SetValue(obj, Common.Conv(row(p.Name), p.PropertyType), Nothing)
            Next
            Return obj
        End Function

        Public Shared Function DataTableToList(Of T As New)(dt As DataTable) As List(Of T)
            Return dt.Rows.Cast(Of DataRow)().Select(Function(r) DataRowToGeneric(Of T)(r)).ToList()
        End Function

        ' public fields and properties become columns
        Public Shared Function ListToDataTable(Of T)(list As IEnumerable(Of T), tableName As String) As DataTable
            Dim dt As New DataTable(tableName), fields = GetType(T).GetFields(), props = GetType(T).GetProperties()
            For Each f In fields
                dt.Columns.Add(f.Name, If(Nullable.GetUnderlyingType(f.FieldType), f.FieldType))
            Next
            For Each p In props
                dt.Columns.Add(p.Name, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType))
            Next
            For Each item In list
                dt.Rows.Add(fields.Select(Function(f) f.GetValue(item)).Concat(props.Select(Function(p) p.GetValue(item, Nothing))).ToArray())
            Next
            Return dt
        End Function

        Public Shared Function SerializeDataset(ds As DataSet, binaryFormat As Boolean, salt As String) As Byte()
            If binaryFormat Then ds.RemotingFormat = SerializationFormat.Binary
            Return SerializeObject("", ds, salt)
        End Function

        ' envelope: AES (key from the salt) over SHA-256 of the serialized object followed by the object
        Public Shared Function SerializeObject(ByRef err As String, obj As Object, salt As String) As Byte()
            Try
                Dim ms As New IO.MemoryStream
                Call New BinaryFormatter().Serialize(ms, obj)
                Dim body = SHA256.Create().ComputeHash(ms.ToArray()).Concat(ms.ToArray()).ToArray()
                Return Crypt.Cipher(salt).CreateEncryptor().TransformFinalBlock(body, 0, body.Length)
            Catch ex As Exception
                err = ex.Message
                Return Nothing
            End Try
        End Function

        Public Shared Function DeserializeObject(ByRef err As String, bytes As Byte(), salt As String) As Object
            Try
                Dim body = Crypt.Cipher(salt).CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length), data = body.Skip(32).ToArray()
                If Not SHA256.Create().ComputeHash(data).SequenceEqual(body.Take(32)) Then Throw New CryptographicException("The data is damaged or was sealed with another salt.")
                Return New BinaryFormatter().Deserialize(New IO.MemoryStream(data))
            Catch ex As Exception
                err = ex.Message
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
