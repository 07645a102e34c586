' Stands in for the licensing service KeyRequester posts to (services.aspx?phone_licensing&sessionid=SALT): it reads the request with the salt and always refuses.
Imports HelpersObnorelPublic

Module Program
    ' usage: LicensingService.exe [port]   (listens on http://127.0.0.1:port/, default 8089)
    Sub Main(args As String())
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", If(args.Length > 0, args(0), "8089")))
        listener.Start()
        Do
            Dim ctx = listener.GetContext(), salt = ctx.Request.QueryString("sessionid"), err = "", answer As Byte() = Nothing
            Try
                Dim body As New IO.MemoryStream
                ctx.Request.InputStream.CopyTo(body)
                Dim request As DataSet = Data.DeserializeObject(err, body.ToArray(), salt)
                Select Case If(err = "", CInt(request.Tables("Data").Rows(0)("RequestType")), 0)
                    Case HelpersAutoprov.Enums.ServiceRequestType.GetLicenseCodes : answer = Data.SerializeObject(err, New DataTable("LicenseCodes"), salt) ' no licence codes
                    Case HelpersAutoprov.Enums.ServiceRequestType.CreateLicenseCode
                        answer = AutoprovLibs.v1.KeyRequester.BuildResponse(salt, HelpersAutoprov.Enums.ServiceRequestType.CreateLicenseCode, False, "", False) ' no licence code created
                End Select
            Catch
            End Try
            If answer Is Nothing Then ctx.Response.StatusCode = 400 Else ctx.Response.OutputStream.Write(answer, 0, answer.Length)
            ctx.Response.Close()
        Loop
    End Sub
End Module
