' Stands in for HTTP of the maker's HelpersObnorelPublic library: a file answer to the current request and a POST to a URL.
Namespace HelpersObnorelPublic
    Public Class HTTP
        Public Enum ResponseType
            RT_octetStream
            RT_xml
        End Enum

        Public Shared Sub ResponseBYTE(bytes As Byte(), fileName As String, type As ResponseType, encoding As Text.Encoding)
            Dim context = Web.HttpContext.Current, r = context.Response
            r.Clear()
            r.ContentType = If(type = ResponseType.RT_xml, "text/xml", "application/octet-stream")
            If encoding IsNot Nothing Then r.ContentEncoding = encoding
            r.AddHeader("content-disposition", "attachment; filename=" & fileName)
            r.BinaryWrite(bytes)
            context.ApplicationInstance?.CompleteRequest()
        End Sub

        ' timeout in milliseconds; a refused request still hands back its status code and body
        Public Shared Sub RequestPostFromURL(url As String, data As Byte(), timeout As Integer, ByRef responseBytes As Byte(), ByRef statusCode As Net.HttpStatusCode, ByRef err As String)
            Dim resp As Net.HttpWebResponse = Nothing
            Try
                Dim req = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
                req.Method = "POST"
                req.Timeout = timeout
                req.ContentType = "application/octet-stream"
                Using s = req.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
                resp = req.GetResponse()
            Catch ex As Exception
                err = ex.Message
                resp = TryCast(TryCast(ex, Net.WebException)?.Response, Net.HttpWebResponse)
            End Try
            If resp Is Nothing Then Return
            statusCode = resp.StatusCode
            Dim ms As New IO.MemoryStream
            Using resp
                resp.GetResponseStream().CopyTo(ms)
            End Using
            responseBytes = ms.ToArray()
        End Sub
    End Class
End Namespace
