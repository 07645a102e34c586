Imports System.IO
Imports System.Web
Imports AutoprovLibs
Imports HelpersObnorelPublic
Imports System.Text
Imports AutoprovLibs.v2.Database
Imports AutoprovLibs.v2.Structures

Partial Public Class simulator
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each uploaded file with a nonzero length is read whole and forwarded separately; files of
    ''' length zero, including an empty file input, are skipped, so nothing is written for them.
    ''' </summary>
    Protected Sub btn_request_Click(sender As Object, e As EventArgs) Handles btn_request.Click

        Dim files As HttpFileCollection = Request.Files
        ' Iterate through the collection and process each file.
        For Each fileID As String In files.AllKeys
            ' Get a reference to the file.
            If files.Item(fileID).ContentLength > 0 Then
                Dim SourceFileName As String = files.Item(fileID).FileName
                Dim SourceContentLength As Integer = files.Item(fileID).ContentLength
                Dim uplInputStream As Stream = files.Item(fileID).InputStream
                ' Reads exactly ContentLength bytes from the upload stream into memory.
                Dim xmlBytes As Byte() = InOut.StreamToByteArray(uplInputStream, SourceContentLength)

                RequestSoftphone(xmlBytes)
            End If

        Next

    End Sub

    Private Sub RequestSoftphone(ByVal xmlBytes As Byte())

        Dim loading_result As String = ""
        If loading_result > "" Then
            Response.Write(loading_result)
        Else
            ' Null or empty input produces a plain-text message instead of a request.
            If xmlBytes Is Nothing Then
                Response.Write("XML is null")
            ElseIf xmlBytes.Length = 0 Then
                Response.Write("XML is empty")
            Else
                ' software.aspx of this server, at the address the request came in on, whatever host name the browser sent
                Dim page_url As String = New UriBuilder(Request.Url.Scheme, Request.ServerVariables("LOCAL_ADDR"), Request.Url.Port, Request.Path).Uri.ToString()
                Dim full_url As String = page_url.Substring(0, page_url.LastIndexOf("/"))
                Dim req_url As String = String.Format("{0}/software.aspx", full_url)
                Dim webRequest As System.Net.WebRequest = System.Net.WebRequest.Create(req_url)
                webRequest.Method = "POST"
                webRequest.ContentType = "application/xml"
                ' The length must be set before GetRequestStream; the uploaded bytes are posted
                ' unchanged as the XML body.
                webRequest.ContentLength = xmlBytes.Length
                Dim requestStream = webRequest.GetRequestStream()
                requestStream.Write(xmlBytes, 0, xmlBytes.Length)
                requestStream.Flush()
                requestStream.Close()

                Dim res As System.Net.WebResponse = Nothing
                Try
                    res = webRequest.GetResponse()
                Catch ex As System.Net.WebException
                    res = ex.Response
                    If res Is Nothing Then Response.Write(ex.Message)
                End Try

                If Not res Is Nothing Then

                    Dim resp_stream As IO.Stream = res.GetResponseStream()
                    Dim reader As BinaryReader = New BinaryReader(resp_stream)
                    Try
                        Dim content_length As Integer = Convert.ToInt32(res.ContentLength)
                        ' Reads as many bytes as the remote response declared in its length.
                        Dim filedata As Byte() = reader.ReadBytes(content_length)

                        ' Download name used unless the reply's content-disposition header
                        ' supplies one.
                        Dim exe_name As String = "NinjaEnt.exe"

                        Dim headers As System.Net.WebHeaderCollection = res.Headers
                        If Not headers Is Nothing Then

                            Dim content_header As String = headers.Get("content-disposition")
                            If Not content_header Is Nothing AndAlso content_header.Length > 0 Then
                                ' Keeps what follows the first "filename=". For example,
                                ' "attachment;filename=setup.exe" gives "setup.exe"; any quotes
                                ' around the name are kept.
                                Dim split As String() = content_header.Split(New String() {"filename="}, StringSplitOptions.None)
                                If split.Length > 1 Then
                                    exe_name = split(1)
                                End If

                            End If

                        End If


                        ' When the body is empty nothing is relayed, and the page renders as
                        ' usual.
                        If filedata.Length > 0 Then
                            ' Clearing buffered output and headers ensures only the relayed file
                            ' reaches the browser, typed with the remote content type.
                            Response.Clear()
                            Response.ClearHeaders()
                            Response.Charset = "utf-8"
                            Response.Expires = 0
                            Response.ContentType = res.ContentType


                            Response.BinaryWrite(filedata)
                            Response.AddHeader("content-length", Convert.ToString(res.ContentLength))
                            Response.AddHeader("content-disposition", "attachment;filename=" & exe_name)
                            Response.AddHeader("content-description", "File Transfer")
                            Response.AddHeader("content-transfer-encoding", "binary")
                            Response.AddHeader("expires", "0")
                            Response.Flush()
                            ' Closing after the flush ends the response, so no page markup follows
                            ' the file.
                            Response.Close()
                        End If
                    Finally
                        ' Runs even if reading fails, releasing the reader, the stream and the
                        ' remote response in that order.
                        reader.Close()
                        resp_stream.Close()
                        res.Close()
                    End Try

                End If

            End If

        End If

    End Sub

    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' Runs on every request, GET or postback; output is produced only when the query string
        ' has dothis=load_schemes_all.
        Dim ActionCommand As String = Request.QueryString("dothis")

        If ActionCommand = "load_schemes_all" Then

            Dim sb As New StringBuilder()
            sb.AppendFormat("Request start on: {0}", Now())

            sb.Append("<table>")
            Dim schemes_db As DataTable = Queries2.Schemes.GetAllSchemes()
            Dim params_db As DataTable = Queries2.Schemes.GetAllParams()
            ' Schemes and their parameters are loaded as two tables and then combined into one
            ' profile list.
            Dim profiles As List(Of AutoprovProfile) = HelpersAutoprov.Profiles.GetAllProfiles(schemes_db, params_db)

            For Each profile As AutoprovProfile In profiles
                ' Description and GUID are HTML-encoded before being placed in the table; the
                ' parameter count is numeric.
                sb.AppendFormat("<tr><td>Profile</td><td><b>{0}</b></td><td>{1}</td><td>Params count:</td><td><b>{2}</b></td></tr>", HttpUtility.HtmlEncode(profile.Scheme.Description), HttpUtility.HtmlEncode(profile.Scheme.GUID), profile.AprParams.Count)
            Next
            sb.Append("</table>")
            sb.AppendFormat("Request end on: {0}", Now())
            ' Written during Init, so the listing sits in the buffer before the page's own markup,
            ' which is rendered afterwards.
            Response.Write(sb)
        End If

    End Sub


End Class
