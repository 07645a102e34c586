Imports System.Net
Imports System.Web

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Joins the library as the site's start does: an HttpContext for Application state and SQL2's connections from
' config.ini. The tests run in run/data, where scripts/start.sh put config.ini and started MariaDB, the site and
' the licensing stand-in.
Public Module Support
    Public ReadOnly SiteUrl As String = String.Format("http://127.0.0.1:{0}/", If(Environment.GetEnvironmentVariable("SITE_PORT"), "8088"))
    Public ReadOnly LicensingUrl As String = String.Format("http://127.0.0.1:{0}/", If(Environment.GetEnvironmentVariable("LICENSING_PORT"), "8089"))
    Public Const Templates As String = "C:\NinjaAutoprovAppData\Templates\"

    Public Sub Start()
        Environment.CurrentDirectory = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Support).Assembly.Location), "../../../../run/data")
        ' the application paths a web host sets; without them Mono's configuration (XmlSerializer reads it) fails
        AppDomain.CurrentDomain.SetData(".appPath", Environment.CurrentDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("x.aspx", "", IO.TextWriter.Null))
        SQL2.Connections = AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(True)
    End Sub

    ' Inserts a row of name, value pairs under a new GUID and returns the GUID.
    Public Function NewRow(table As String, ParamArray fields() As Object) As String
        Dim guid As String = Common.NewGUID(32)
        Dim values As New List(Of SQL2.FieldValue)
        For i As Integer = 0 To fields.Length - 1 Step 2
            values.Add(New SQL2.FieldValue(fields(i), fields(i + 1)))
        Next
        Assert.True(SQL2.SaveRow(table, values, "GUID", guid, True))
        Return guid
    End Function

    ' A scheme with its standard (G) and own (E) params rows.
    Public Function NewScheme(phoneId As String, paramsG As String, paramsE As String, Optional isBrand As Integer = 0) As String
        Dim guid As String = NewRow("ninja_schemes", "phoneId", phoneId, "Description", "Profile " & phoneId, "isBrand", isBrand, "brandId", 7)
        NewRow("ninja_params", "SchemeGUID", guid, "paramsType", 0, "Params", paramsG)
        NewRow("ninja_params", "SchemeGUID", guid, "paramsType", 1, "Params", paramsE)
        Return guid
    End Function

    Public Function RequestXml(phoneId As String) As Byte()
        Return Text.Encoding.UTF8.GetBytes(String.Format("<request><request_param><name>phone_id</name><value>{0}</value></request_param>" &
            "<ninja_param><name>\SIP\User</name><value>100</value></ninja_param></request>", phoneId))
    End Function

    Public Function Http(url As String, Optional body As Byte() = Nothing, Optional contentType As String = "application/xml", Optional host As String = Nothing) As String
        Dim req As HttpWebRequest = WebRequest.Create(url)
        If host IsNot Nothing Then req.Host = host
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = contentType
            Using s = req.GetRequestStream() : s.Write(body, 0, body.Length) : End Using
        End If
        Using res = req.GetResponse(), reader As New IO.StreamReader(res.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Function ErrorCode(answer As String) As String
        Return Xml.Linq.XElement.Parse(answer).Element("Error").Element("ErrorCode").Value
    End Function
End Module
