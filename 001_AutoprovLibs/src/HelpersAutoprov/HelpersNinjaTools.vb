' Exposes string and byte-buffer encryption, decryption and key-buffer generation by delegating to
' one NinjaTools.NinjaComTools instance cached in ASP.NET application state under
' "Application_NinjaToolsHelper". Each public method first fetches that instance through
' GetNinjaToolsFromSession and then forwards its arguments, so all requests in the application
' share it. Failures surface in different ways: the buffer methods return Nothing when the
' component reports false, while GenerateKeyBuffer returns Nothing and passes the exception
' message out through err.
Imports System.Runtime.InteropServices
Imports NinjaTools.BufferCryptType
Imports NinjaTools.NinjaComTools

Namespace HelpersAutoprov
Public Class HelpersNinjaTools

    ''' <summary>
    ''' Any exception while reading the cache, such as there being no current HttpContext, is
    ''' swallowed and treated as a miss. The store is guarded the same way, so without a request
    ''' context each call builds a new instance.
    ''' </summary>
    Private Shared Function GetNinjaToolsFromSession() As NinjaTools.NinjaComTools
        Dim comTools As NinjaTools.NinjaComTools = Nothing

        Try
            comTools = Web.HttpContext.Current.Application("Application_NinjaToolsHelper")
        Catch ex As Exception

        End Try

        If comTools Is Nothing Then
            comTools = New NinjaTools.NinjaComTools()
            Try
                Web.HttpContext.Current.Application("Application_NinjaToolsHelper") = comTools
            Catch ex As Exception

            End Try
        End If

        Return comTools

    End Function


    Public Shared Function EncryptString(ByVal PlainStr As String, ByVal SaltKey As String) As String
        Dim ninjaHelper As NinjaTools.NinjaComTools = GetNinjaToolsFromSession()
        Return ninjaHelper.EncryptString(PlainStr, SaltKey)
    End Function

    Public Shared Function DecryptString(ByVal EncryptedStr As String, ByVal SaltKey As String) As String
        Dim ninjaHelper As NinjaTools.NinjaComTools = GetNinjaToolsFromSession()
        Return ninjaHelper.DecryptString(EncryptedStr, SaltKey)
    End Function

    Public Shared Function EncryptBuffer(ByVal inBuff() As Byte, ByVal salt As String, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
        Dim ninjaHelper As NinjaTools.NinjaComTools = GetNinjaToolsFromSession()
        ' The component fills a preallocated buffer, so the output is always exactly as long as
        ' the input; Nothing when the component reports failure.
        Dim outBuff(inBuff.Length - 1) As Byte
        Dim ret As Boolean = ninjaHelper.EncryptBuffer(inBuff, outBuff, salt, cryptType)
        If Not ret Then Return Nothing
        Return outBuff
    End Function

    Public Shared Function DecryptBuffer(ByVal inBuff() As Byte, ByVal salt As String, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
        Dim ninjaHelper As NinjaTools.NinjaComTools = GetNinjaToolsFromSession()
        Dim outBuff(inBuff.Length - 1) As Byte
        Dim ret As Boolean = ninjaHelper.DecryptBuffer(inBuff, outBuff, salt, cryptType)
        If Not ret Then Return Nothing
        Return outBuff
    End Function

    ''' <summary>
    ''' The component writes paramsWritten through its ByRef argument. err is assigned only on
    ''' failure, so on success it keeps whatever value the caller passed in.
    ''' </summary>
    Public Shared Function GenerateKeyBuffer(ByRef err As String, ByRef paramsWritten As Integer, ByVal TemplateFileName As String, ByVal AllParams As String, Optional ByVal salt As String = "") As Byte()
        Dim ninjaHelper As NinjaTools.NinjaComTools = GetNinjaToolsFromSession()
        Try
            Dim KeyBufferBase64 As String = DirectCast(ninjaHelper, NinjaTools.INinjaComTools).CreateBufferBase64(TemplateFileName, AllParams, paramsWritten, salt)
            ' A malformed Base64 result throws here and is caught below, just like a component
            ' failure.
            Return Convert.FromBase64String(KeyBufferBase64)
        Catch ex As Exception
            err = ex.Message
            Return Nothing
        End Try
    End Function

End Class
End Namespace
