' Stands in for NinjaTools (the maker's COM component): salted encryption of strings and buffers and the key buffer, on the framework's AES.
Imports System.Security.Cryptography
Imports HelpersObnorelPublic

Namespace NinjaTools
    Public Enum BufferCryptType
        bctBlowFish
    End Enum

    Public Interface INinjaComTools
        Function CreateBufferBase64(templateFileName As String, allParams As String, ByRef paramsWritten As Integer, salt As String) As String
    End Interface

    Public Class NinjaComTools
        Implements INinjaComTools

        ' Base64 of the AES-CBC encrypted UTF-8 text
        Public Function EncryptString(plainStr As String, salt As String) As String
            Dim b = Text.Encoding.UTF8.GetBytes(plainStr & "")
            Return Convert.ToBase64String(Crypt.Cipher(salt).CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
        End Function

        ' "" when the text is not Base64 or was not encrypted with this salt
        Public Function DecryptString(encryptedStr As String, salt As String) As String
            Try
                Dim b = Convert.FromBase64String(encryptedStr)
                Return Text.Encoding.UTF8.GetString(Crypt.Cipher(salt).CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
            Catch
                Return ""
            End Try
        End Function

        ' AES counter-mode keystream XORed into outBuff: the output is as long as the input, and the same call decrypts;
        ' False for a crypt type it does not know
        Public Function EncryptBuffer(inBuff As Byte(), outBuff As Byte(), salt As String, cryptType As BufferCryptType) As Boolean
            If cryptType <> BufferCryptType.bctBlowFish Then Return False
            Dim aes = Crypt.Cipher(salt)
            aes.Mode = CipherMode.ECB
            Dim enc = aes.CreateEncryptor(), counter(15) As Byte, keyStream(15) As Byte
            For i = 0 To inBuff.Length - 1
                If i Mod 16 = 0 Then BitConverter.GetBytes(CLng(i \ 16)).CopyTo(counter, 0) : enc.TransformBlock(counter, 0, 16, keyStream, 0)
                outBuff(i) = inBuff(i) Xor keyStream(i Mod 16)
            Next
            Return True
        End Function

        Public Function DecryptBuffer(inBuff As Byte(), outBuff As Byte(), salt As String, cryptType As BufferCryptType) As Boolean
            Return EncryptBuffer(inBuff, outBuff, salt, cryptType)
        End Function

        ' the template file's bytes, then the "name=value" lines of allParams (CRLF-separated), encrypted as a buffer with the salt
        Public Function CreateBufferBase64(templateFileName As String, allParams As String, ByRef paramsWritten As Integer, salt As String) As String Implements INinjaComTools.CreateBufferBase64
            Dim lines = Split(allParams & "", vbLf).Select(Function(l) l.TrimEnd(ControlChars.Cr)).Where(Function(l) l.IndexOf("=") > 0).ToList()
            Dim buff = IO.File.ReadAllBytes(templateFileName).Concat(Text.Encoding.UTF8.GetBytes(vbCrLf & String.Join(vbCrLf, lines))).ToArray()
            Dim outBuff(buff.Length - 1) As Byte
            EncryptBuffer(buff, outBuff, salt, BufferCryptType.bctBlowFish)
            paramsWritten = lines.Count
            Return Convert.ToBase64String(outBuff)
        End Function
    End Class
End Namespace
