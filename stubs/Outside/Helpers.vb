' Stands in for InOut, Log, Common, Crypt and Enums of the maker's HelpersObnorelPublic library: files, logs, strings, values and hashes.
Imports System.Security.Cryptography

Namespace HelpersObnorelPublic
    Public Class Enums
        Public Enum CheckInputType
            Numeric
        End Enum

        Public Enum RamdomType
            All_AllLetters_AllNumbers
        End Enum
    End Class

    Public Class InOut
        Public Shared Function StreamToByteArray(stream As IO.Stream, length As Integer) As Byte()
            Return New IO.BinaryReader(stream).ReadBytes(length)
        End Function

        Public Shared Function ReadTextData(path As String, encodingName As String) As String
            Return If(encodingName > "", IO.File.ReadAllText(path, Text.Encoding.GetEncoding(encodingName)), IO.File.ReadAllText(path))
        End Function

        Public Shared Function CopyFile(ByRef err As String, source As String, target As String) As Boolean
            Try
                IO.File.Copy(source, target, True)
                Return True
            Catch ex As Exception
                err = ex.Message
                Return False
            End Try
        End Function

        Public Shared Function FileToByteArray(ByRef err As String, path As String) As Byte()
            Try
                Return IO.File.ReadAllBytes(path)
            Catch ex As Exception
                err = ex.Message
                Return Nothing
            End Try
        End Function

        Public Shared Function BytesToFile(ByRef err As String, bytes As Byte(), path As String) As Boolean
            Try
                IO.File.WriteAllBytes(path, bytes)
                Return True
            Catch ex As Exception
                err = ex.Message
                Return False
            End Try
        End Function

        Public Shared Function DeleteDirectory(path As String) As Boolean
            Try
                IO.Directory.Delete(path, True)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Shared Function DeleteFile(path As String) As Boolean
            Try
                IO.File.Delete(path)
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

    Public Class Log
        ' appends "time [source] message" to the file; no path, no log
        Public Shared Sub WriteLine(path As String, source As String, message As String)
            If path = "" Then Return
            Try
                IO.File.AppendAllText(path, String.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2}{3}", Now, source, message, Environment.NewLine))
            Catch
            End Try
        End Sub

        Public Shared Sub SoftwarePatchVersion(message As String)
            WriteLine("C:\NinjaAutoprovAppData\software_patch_version.log", "SoftwarePatchVersion", message)
        End Sub

        Public Shared Sub SoftwareSign(message As String)
            WriteLine("C:\NinjaAutoprovAppData\software_sign.log", "SoftwareSign", message)
        End Sub
    End Class

    Public Class Common
        Public Shared Function NewGUID(length As Integer) As String
            Return Guid.NewGuid().ToString("N").Substring(0, length)
        End Function

        Public Shared Function ArrayToString(list As IEnumerable, separator As String, Optional before As String = "", Optional after As String = "") As String
            Return String.Join(separator, list.Cast(Of Object)().Select(Function(x) before & x & after))
        End Function

        Public Shared Function GetRandomString(length As Integer, type As Enums.RamdomType) As String
            Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
            Dim b(length - 1) As Byte
            RandomNumberGenerator.Create().GetBytes(b)
            Return New String(b.Select(Function(x) chars(x Mod chars.Length)).ToArray())
        End Function

        ' Nothing/DBNull give the type's empty value ("" for String), anything else is converted to the type
        Public Shared Function NotNullValue(value As Object, type As Type) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return If(type Is GetType(String), "", If(type.IsValueType, Activator.CreateInstance(type), Nothing))
            Return Conv(value, type)
        End Function

        ' Numeric: digit groups, optionally joined by "-" (the phones' licence IDs, e.g. 12-34-0000)
        Public Shared Function CheckInput(value As String, type As Enums.CheckInputType) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(value & "", "^[0-9]+(-[0-9]+)*$")
        End Function

        Friend Shared Function Conv(value As Object, type As Type) As Object
            type = If(Nullable.GetUnderlyingType(type), type)
            If type.IsInstanceOfType(value) Then Return value
            If type.IsEnum Then Return [Enum].ToObject(type, value)
            Return Convert.ChangeType(value, type)
        End Function
    End Class

    Public Class Crypt
        Public Class MD5
            ' lower-case hex of the MD5 of the UTF-8 text
            Public Shared Function MD5Hash(value As String) As String
                Return String.Concat(Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(value & "")).Select(Function(b) b.ToString("x2")))
            End Function
        End Class

        ' AES with key SHA-256(salt) and IV MD5(key)
        Friend Shared Function Cipher(salt As String) As Aes
            Dim a = Aes.Create()
            a.Key = SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(salt & ""))
            a.IV = Security.Cryptography.MD5.Create().ComputeHash(a.Key)
            Return a
        End Function
    End Class
End Namespace
