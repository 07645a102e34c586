Imports System.Text.RegularExpressions

' The site's three jobs, through the running site (scripts/start.sh).
Public Class SiteTests
    ''' <summary>
    ''' Start gives the database connections that NewScheme and NewRow need.
    ''' </summary>
    Public Sub New()
        Start()
    End Sub

    <Fact>
    Public Sub Software_answers_a_known_scheme_with_the_licence_refusal()
        ' The phone ID is known and the request is well formed, so the answer comes from the
        ' licence check: code 505.
        NewScheme("site-505", "a=1", "b=2")
        Dim answer As String = Http(SiteUrl & "software.aspx", RequestXml("site-505"))
        Assert.Equal("505", ErrorCode(answer))
        Assert.Contains("You are not allowed to use this service", answer)
        ' a schema sent inline is not taken: the tables come from the request's own data
        Dim schema As String = "<request><xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">" &
            "<xs:element name=""request"" msdata:IsDataSet=""true""><xs:complexType><xs:choice maxOccurs=""unbounded""><xs:element name=""request_param""><xs:complexType>" &
            "<xs:sequence><xs:element name=""name"" type=""xs:string"" /><xs:element name=""value"" type=""xs:string"" /></xs:sequence></xs:complexType></xs:element>" &
            "</xs:choice></xs:complexType></xs:element></xs:schema>"
        ' The schema string begins with "<request>", so the replacement keeps the document well
        ' formed. The answer is still 505, so the inline schema has no effect.
        Assert.Equal("505", ErrorCode(Http(SiteUrl & "software.aspx", Text.Encoding.UTF8.GetBytes(Text.Encoding.UTF8.GetString(RequestXml("site-505")).Replace("<request>", schema)))))
    End Sub

    <Fact>
    Public Sub Software_answers_each_request_error_with_its_code()
        ' An inactive scheme row. Its GUID, not "site-off", is sent as the phone ID below.
        Dim inactive As String = NewRow("ninja_schemes", "phoneId", "site-off", "active", 0)
        Dim post = Function(xml As String) ErrorCode(Http(SiteUrl & "software.aspx", Text.Encoding.UTF8.GetBytes(xml)))
        ' Malformed XML gives 611.
        Assert.Equal("611", post("<request><unclosed>"))
        ' A phone_id with no ninja_param gives 621.
        Assert.Equal("621", post("<request><request_param><name>phone_id</name><value>x</value></request_param></request>"))
        ' Params with no phone_id give 701.
        Assert.Equal("701", post("<request><request_param><name>other</name><value>x</value></request_param><ninja_param><name>a</name><value>1</value></ninja_param></request>"))
        ' An unknown phone ID and an inactive scheme both give 711.
        Assert.Equal("711", post(Text.Encoding.UTF8.GetString(RequestXml("no-such-phone"))))
        Assert.Equal("711", ErrorCode(Http(SiteUrl & "software.aspx", RequestXml(inactive))))
    End Sub

    <Fact>
    Public Sub Simulator_shows_the_form_and_relays_an_uploaded_request()
        NewScheme("site-sim", "a=1", "b=2")
        Dim form As String = Http(SiteUrl & "simulator.aspx")
        Assert.Contains("Request Phone", form)
        Dim boundary As String = "----b" & Common.NewGUID(8)
        Dim body As New Text.StringBuilder
        ' The page's hidden fields, such as view state, are posted back HTML-decoded so that the
        ' postback is accepted.
        For Each m As Match In Regex.Matches(form, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            body.AppendFormat("--{0}{1}Content-Disposition: form-data; name=""{2}""{1}{1}{3}{1}", boundary, vbCrLf, m.Groups(1).Value, Web.HttpUtility.HtmlDecode(m.Groups(2).Value))
        Next
        ' Posting the button's name and caption selects the request action.
        body.AppendFormat("--{0}{1}Content-Disposition: form-data; name=""btn_request""{1}{1}Request Phone{1}", boundary, vbCrLf)
        ' The uploaded file holds the request XML, and this part closes the multipart body.
        body.AppendFormat("--{0}{1}Content-Disposition: form-data; name=""upl_configXml""; filename=""r.xml""{1}Content-Type: text/xml{1}{1}{2}{1}--{0}--{1}",
                          boundary, vbCrLf, Text.Encoding.UTF8.GetString(RequestXml("site-sim")))
        ' The simulator relays the upload, so the software page's 505 comes back.
        Dim answer As String = Http(SiteUrl & "simulator.aspx", Text.Encoding.UTF8.GetBytes(body.ToString), "multipart/form-data; boundary=" & boundary)
        Assert.Equal("505", ErrorCode(answer))
        ' the relay goes to this server, whatever host name the browser used
        answer = Http(SiteUrl & "simulator.aspx", Text.Encoding.UTF8.GetBytes(body.ToString), "multipart/form-data; boundary=" & boundary, "127.0.0.2")
        Assert.Equal("505", ErrorCode(answer))
    End Sub

    <Fact>
    Public Sub Simulator_lists_the_profiles_with_their_parameter_counts()
        ' Worked count: "a" and "b" in the first set plus "b" and "c" in the second give 3, since
        ' the shared "b" counts once. The second scheme counts 1.
        Dim first As String = NewScheme("site-list-1", "a=1" & vbCrLf & "b=2", "b=3" & vbCrLf & "c=4")
        Dim second As String = NewScheme("site-list-2", "a=1", "")
        Dim page As String = Http(SiteUrl & "simulator.aspx?dothis=load_schemes_all")
        Assert.Matches("<b>Profile site-list-1</b></td><td>" & first & "</td><td>Params count:</td><td><b>3</b>", page)
        Assert.Matches("<b>Profile site-list-2</b></td><td>" & second & "</td><td>Params count:</td><td><b>1</b>", page)
    End Sub
End Class
