' Serves embedded images and byte resources to the web layer. One method decodes an image embedded
' in the executing assembly and writes it to the HTTP response as GIF. The other reads a named
' byte array from a global resource set and decrypts it when asked.
Imports System.Reflection
Imports System.Resources
Imports System.Web
Imports NinjaTools

Namespace AutoprovLibs.v2

    Public Class Resources

        Public Shared Sub WriteGifImageToResponse(ByVal context As HttpContext, ByVal resourcePath As String)
            Dim response As HttpResponse = context.Response
            Dim assembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' Decoding and re-saving means the embedded image need not already be a GIF; both the
            ' stream and the image are disposed after writing.
            Using resourceStream As IO.Stream = assembly.GetManifestResourceStream(resourcePath), image As Drawing.Image = Drawing.Image.FromStream(resourceStream)
                image.Save(context.Response.OutputStream, Drawing.Imaging.ImageFormat.Gif)
            End Using
        End Sub

        Public Shared Function GetFile(ByVal resourceName As String, ByVal encrypted As Boolean, ByVal cryptType As BufferCryptType) As Byte()
            Dim resourceMan As New ResourceManager("Resources.res_files", System.Reflection.Assembly.Load("App_GlobalResources"))
            Dim cachedData As Byte() = Nothing
            Try
                ' Any lookup or cast failure leaves cachedData as Nothing, so the caller gets
                ' Nothing and decryption is skipped.
                cachedData = CType(resourceMan.GetObject(resourceName), Byte())
            Catch ex As Exception
            End Try
            If Not cachedData Is Nothing AndAlso encrypted Then cachedData = HelpersAutoprov.HelpersNinjaTools.DecryptBuffer(cachedData, "", cryptType)
            Return cachedData
        End Function

    End Class

End Namespace
