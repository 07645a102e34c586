Imports System.Xml
Imports Consts
Imports AutoprovLibs.v2.Setup
Imports HelpersObnorelPublic
Imports HelpersAutoprov.XLicense

Partial Class software
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each member's numeric value is sent as ErrorCode and its name, with underscores turned into
    ''' spaces, as ErrorString, so Empty_phone_id goes out as 701 and "Empty phone id"; renaming or
    ''' renumbering a member changes what clients receive.
    ''' </summary>
    Private Enum ResponseErrorType
        Not_set = 0
        Exception = 111
        Service_is_not_available = 404
        You_are_not_allowed_to_use_this_service = 505
        Empty_input_stream = 611
        Expected_data_tables_not_found = 621
        Empty_phone_id = 701
        Wrong_phone_id = 711
        Parsing_white_list = 721
        APR_buffer_is_empty = 801
        Error_while_compiling_brand = 811
        Software_buffer_is_empty = 821
        Can_not_read_the_configuration_data = 901
    End Enum

    ''' <summary>
    ''' Read from application state in Page_Init before any processing; it supplies the branding,
    ''' autoprovisioning and signing switches and the brand list used to pick the brand name.
    ''' </summary>
    Private _license As HelpersAutoprov.XLicense.Lic
    ''' <summary>
    ''' Filled by initSession and handed to BuildPhoneSfx as the folder that holds the setup
    ''' templates.
    ''' </summary>
    Private _softwareFolder As String

    ''' <summary>
    ''' path to TMP log file
    ''' </summary>
    ''' <remarks></remarks>
    Private _tmp_log_path As String

    Private Structure IncomingData
        Public Name As String
        Public Value As String
        Public Sub New(ByVal dataName As String, ByVal dataValue As String)
            Name = dataName
            Value = dataValue
        End Sub
    End Structure

    ''' <summary>
    ''' Must run before BuildPhoneSfx so that _softwareFolder is set; if the system configuration
    ''' yields an empty string, a fixed default folder is used instead.
    ''' </summary>
    Private Sub initSession()
        HelpersAutoprov.SystemConfig.SetVariables(_softwareFolder, ConfigManager.CONFIG_DATA_PATH)
        If _softwareFolder = "" Then _softwareFolder = "C:\NinjaAutoprovAppData\Setups\"
    End Sub

    ''' <summary>
    ''' The whole request is handled during Init; only a non-empty request body starts processing,
    ''' while an empty body sends no error XML and at most writes a log line.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' The temporary log path is built under the application's physical root only when request
        ' logging is switched on.
        If ConfigManager.LOG_REQUESTS Then _tmp_log_path = System.IO.Path.Combine(Request.PhysicalApplicationPath, "logs\tmp.log")
        If Request.InputStream.Length = 0 Then
            If ConfigManager.LOG_REQUESTS Then HelpersObnorelPublic.Log.WriteLine(_tmp_log_path, "software.aspx", "InputStream is empty")
        Else
            ' The license must be loaded here, ahead of ManageRequestInputStream, because that
            ' method reads _license for its access checks and brand lookup.
            _license = Application("Application_License")
            ManageRequestInputStream()
        End If
    End Sub

    ''' <summary>
    ''' Parses the posted XML, validates phone_id, checks the license, filters the incoming params
    ''' through the white list, generates the APR, builds the executable and streams it back; each
    ''' failure branch sends error XML through ResponseErrorXML and exits, so a request gets either
    ''' the file or one error document.
    ''' </summary>
    Private Sub ManageRequestInputStream()
        HelpersObnorelPublic.Log.WriteLine(_tmp_log_path, "Request.InputStream.Length", Request.InputStream.Length)
        Dim acsLogSave As Boolean = ConfigManager.LOG_REQUESTS_ACS
        Dim acsLogSaveFolder As String = ConfigManager.LOG_REQUESTS_FOLDER
        ' A non-empty folder setting has "%App_Path%\" replaced by the physical root, which
        ' already ends in a backslash; for example "%App_Path%\acs\" becomes the root followed by
        ' "acs\".
        If "" < acsLogSaveFolder AndAlso acsLogSaveFolder.IndexOf("%App_Path%\") > -1 Then acsLogSaveFolder = Replace(acsLogSaveFolder, "%App_Path%\", Request.PhysicalApplicationPath)
        ' Saving to disk is switched off rather than creating the folder when the setting is empty
        ' or the folder does not exist.
        If acsLogSaveFolder = "" OrElse Not System.IO.Directory.Exists(acsLogSaveFolder) Then acsLogSave = False
        Try
            Dim request_param_dt As DataTable
            Dim ninja_param_dt As DataTable
            Dim param_dt As DataTable
            Dim request_param_dr As DataRow()
            Dim request_phone_id As String
            Dim request_brand_id As String
            Dim request_phoneGUID As String
            Dim LicenseModuleEnabledForBranding As Boolean
            Dim LicenseModuleEnabledForMainApp As Boolean
            Dim paramsSetup As DataRow
            Dim paramsSIP As DataRow
            Dim _autoprovParameters As Text.StringBuilder
            Dim _organizationName As String
            Dim _softwareBuffer As Byte()
            Dim _setupTemplate As String
            Dim _setupTemplateSoftwareType As Integer
            Dim _setupIsBrand As Boolean
            Dim _phoneDisplayName As String
            Dim _fileName As String
            Dim _compileOutput As String
            Dim _downloadFileName As String
            Dim _appliedTemplateName As String
            Dim _acsEnabled As Boolean
            Dim _apr As Byte()
            Dim incomingParams As DataSet
            Dim logFile As String
            Dim brandName As String
            Try
                incomingParams = Nothing : request_param_dt = Nothing : ninja_param_dt = Nothing
                Try
                    Dim parsedStream As New Xml.XmlTextReader(Request.InputStream)
                    ' With no resolver, external references in the posted XML are not fetched.
                    parsedStream.XmlResolver = Nothing
                    incomingParams = New DataSet()
                    ' InferSchema turns each repeated element into a table named after it, with
                    ' its attributes or child elements as columns, so repeated request_param
                    ' elements carrying name and value become a request_param table with those two
                    ' columns.
                    incomingParams.ReadXml(parsedStream, XmlReadMode.InferSchema)
                    'Save incoming stream for debug\log purposes.
                    If acsLogSave Then
                        Try
                            ' File names have one-second resolution, so two requests in the same
                            ' second share a name; failures while saving are swallowed so logging
                            ' cannot stop the request.
                            logFile = System.IO.Path.Combine(acsLogSaveFolder, String.Format("{0}_REQUEST_external.xml", Format(Now, "yyyyMMdd_HHmmss")))
                            incomingParams.WriteXml(logFile, XmlWriteMode.IgnoreSchema)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                    ' Any parse failure, including malformed XML and not just an empty body, is
                    ' reported as code 611 with the parser's message.
                    ResponseErrorXML(ResponseErrorType.Empty_input_stream, acsLogSave, acsLogSaveFolder, ex.Message)
                    Exit Sub
                Finally

                End Try

                If incomingParams IsNot Nothing Then
                    ' A table is accepted only when it has both a name and a value column;
                    ' otherwise its variable stays Nothing.
                    If incomingParams.Tables.Contains("request_param") AndAlso (incomingParams.Tables("request_param").Columns.Contains("name") And incomingParams.Tables("request_param").Columns.Contains("value")) Then
                        request_param_dt = incomingParams.Tables("request_param")
                    End If
                    If incomingParams.Tables.Contains("ninja_param") AndAlso (incomingParams.Tables("ninja_param").Columns.Contains("name") And incomingParams.Tables("ninja_param").Columns.Contains("value")) Then
                        ninja_param_dt = incomingParams.Tables("ninja_param")
                    End If
                End If
                ' Both tables are required, so if either one is missing the request is answered
                ' with code 621.
                If request_param_dt Is Nothing Or ninja_param_dt Is Nothing Then
                    ResponseErrorXML(ResponseErrorType.Expected_data_tables_not_found, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End If

                ' Only the first row named phone_id is used; further rows with the same name are
                ' ignored.
                request_param_dr = request_param_dt.Select("name='phone_id'")
                request_phone_id = "" : If request_param_dr.Length > 0 Then request_phone_id = request_param_dr(0)("value")
                If request_phone_id = "" Then
                    ResponseErrorXML(ResponseErrorType.Empty_phone_id, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End If

                initSession()

                ' The scheme looked up by phone id supplies the GUID, brand id, brand flag and
                ' setup template used by every later step.
                Dim currentScheme As AutoprovLibs.v2.Structures.DB.Scheme = AutoprovLibs.v2.Queries.Scheme.GetScheme(request_phone_id)
                ' An empty GUID means no scheme exists for this phone id, which is answered with
                ' code 711.
                If currentScheme.GUID = "" Then
                    'Phone not added to wizard
                    ResponseErrorXML(ResponseErrorType.Wrong_phone_id, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End If

                ' Access is refused only when both checks fail; for example, a scheme that is not
                ' a brand on a license without autoprovisioning gets code 505.
                LicenseModuleEnabledForBranding = currentScheme.isBrand And _license.enableBranding
                LicenseModuleEnabledForMainApp = ModuleIsenabled(_license, HelpersAutoprov.XLicense.Enums.Modules.Autoprovisioning)
                If Not LicenseModuleEnabledForBranding And Not LicenseModuleEnabledForMainApp Then
                    ResponseErrorXML(ResponseErrorType.You_are_not_allowed_to_use_this_service, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End If

                'Check incoming params for white list items
                Dim filePath = System.IO.Path.Combine(Request.PhysicalApplicationPath, "App_Data\white_list_params.xml")
                ' Clone copies only the columns, so param_dt starts empty and receives only the
                ' rows whose names appear in the white list.
                param_dt = ninja_param_dt.Clone
                Try
                    Dim _dsWhiteList As New DataSet
                    ' An unreadable or missing white list file gives code 721; a readable file
                    ' without a ninja_param table lets no parameter through, and that is not
                    ' treated as an error.
                    _dsWhiteList.ReadXml(filePath)
                    If _dsWhiteList.Tables.Contains("ninja_param") Then
                        For Each param As DataRow In ninja_param_dt.Rows
                            ' Single quotes are doubled so the filter stays valid; a name O'x is
                            ' searched as 'O''x'.
                            If _dsWhiteList.Tables("ninja_param").Select(String.Format("name='{0}'", param("name").ToString().Replace("'", "''"))).Length > 0 Then _
                                param_dt.ImportRow(param)
                        Next
                    End If
                Catch ex As Exception
                    ResponseErrorXML(ResponseErrorType.Parsing_white_list, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End Try
                Dim _machineWideSettingsAccessACS As Boolean = False
                Dim _machineWideSettingsAccessACS_Username As String = ""
                Dim _machineWideSettingsAccessACS_Password As String = ""
                _autoprovParameters = New System.Text.StringBuilder
                ' Each white-listed row becomes one name=value line; CR and LF are stripped from
                ' the value so it cannot span lines, and "a", CR, LF, "b" is written as "ab".
                For Each param As DataRow In param_dt.Rows
                    ' The three ACS authentication names are matched case-insensitively by
                    ' lowering both sides of the comparison.
                    If param("name") > "" AndAlso param("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Enabled".ToLower Then
                        ' A value of "1" sets the flag to True; any other value sets it to False.
                        _machineWideSettingsAccessACS = (param("value") = 1)
                    End If
                    If param("name") > "" AndAlso param("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Username".ToLower Then
                        _machineWideSettingsAccessACS_Username = param("value")
                    End If
                    If param("name") > "" AndAlso param("name").ToString.ToLower = "\ProjectSpecial\ACSAuth\Password".ToLower Then
                        _machineWideSettingsAccessACS_Password = param("value")
                    End If
                    _autoprovParameters.AppendFormat("{0}={1}{2}", param("name"), param("value").ToString().Replace(vbCr, "").Replace(vbLf, ""), Environment.NewLine)
                Next

                ' The ACS access flag survives only when the main autoprovisioning module is
                ' licensed.
                _machineWideSettingsAccessACS = _machineWideSettingsAccessACS And LicenseModuleEnabledForMainApp

                request_phoneGUID = currentScheme.GUID
                request_brand_id = currentScheme.brandId

                ' Standard parameters feed the setup text and non-standard ones the SIP text; a
                ' missing row leaves the matching string empty instead of failing.
                paramsSetup = Queries2.XWCG.getParams(request_phoneGUID, "", AutoprovConsts.ParamsTypes.Standard_Parameters, AutoprovConsts.MessageTypes.All)
                paramsSIP = Queries2.XWCG.getParams(request_phoneGUID, "", AutoprovConsts.ParamsTypes.Non_Standard_Parameters, AutoprovConsts.MessageTypes.All)

                Dim paramsSetup_params As String = ""
                Dim paramsSIP_params As String = ""


                If paramsSetup IsNot Nothing Then
                    paramsSetup_params = paramsSetup("Params")
                End If
                If paramsSIP IsNot Nothing Then
                    paramsSIP_params = paramsSIP("Params")
                End If

                _organizationName = ""
                ' The organization name is returned by reference; a False result is answered with
                ' code 901.
                If Not HelpersAutoprov.Config.GetAppConfiguration(_organizationName, "", 0, 0, 0, 0, 0, 0) Then 'Get Organization Section
                    'Can not read the configuration data.
                    ResponseErrorXML(ResponseErrorType.Can_not_read_the_configuration_data, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End If

                ' This defaults to the first licensed brand, so the license must hold at least one
                ' brand; it is replaced only by an enabled brand whose positive ID equals the
                ' scheme's brand id.
                brandName = _license.Brands(0).BrandName
                Dim x As HelpersAutoprov.XLicense.LicBrand
                For Each x In _license.Brands
                    If x.Enabled And x.BrandID > 0 And x.BrandID = request_brand_id Then
                        brandName = x.BrandName
                        Exit For
                    End If
                Next

                _softwareBuffer = Nothing
                _setupTemplate = "" : _setupTemplateSoftwareType = 0
                ' The template path and the software type are returned by reference, based on the
                ' scheme's template and the chosen brand name.
                HelpersAutoprov.SoftwareNEW.SetSoftwareTemplateInfo(currentScheme.setupTemplate, brandName, _setupTemplate, _setupTemplateSoftwareType)

                _downloadFileName = ""

                _setupIsBrand = currentScheme.isBrand And _license.enableBranding

                _phoneDisplayName = ""
                _fileName = ""
                _appliedTemplateName = ""
                _acsEnabled = False
                _compileOutput = ""

                ' Display name, file name, template name and ACS flag are filled by reference; a
                ' non-numeric brand id makes CInt throw, which the outer handler reports as code
                ' 111.
                HelpersAutoprov.SoftwareNEW.SetValues(
                        _license, _setupIsBrand, CInt(request_brand_id), paramsSIP_params,
                    _phoneDisplayName, _fileName, _appliedTemplateName, _acsEnabled
                    )
                ' The APR combines the stored SIP and setup parameters with the white-listed
                ' incoming lines; a Nothing or zero-length result gives code 801.
                _apr = HelpersAutoprov.SoftwareNEW.GenerateAPR(_license,
                                                               _setupTemplateSoftwareType, currentScheme, paramsSIP_params, paramsSetup_params, _autoprovParameters.ToString, True)
                If _apr Is Nothing OrElse _apr.Length = 0 Then
                    ResponseErrorXML(ResponseErrorType.APR_buffer_is_empty, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End If
                Try
                    Dim signSoftware = _license.enableSignSoftware
                    ' Compile output, the software bytes and the download name come back by
                    ' reference, and any non-empty compile output counts as failure even when
                    ' bytes were produced.
                    BuildPhoneSfx(_compileOutput, _softwareBuffer, _downloadFileName, False, _apr,
                                  _softwareFolder, _setupTemplate, _setupTemplateSoftwareType, request_phoneGUID,
                                  brandName, _setupIsBrand, _phoneDisplayName, _fileName, paramsSIP_params,
                                  OutputSotwareType.EXE, signSoftware)
                    If _compileOutput > "" Then
                        'Error while compiling brand
                        ResponseErrorXML(ResponseErrorType.Error_while_compiling_brand, acsLogSave, acsLogSaveFolder, _compileOutput)
                        Exit Sub
                    End If
                Catch ex As Exception
                    ' Thrown errors are reported with any partial compile output, two carriage
                    ' returns and then the exception text.
                    ResponseErrorXML(ResponseErrorType.Error_while_compiling_brand, acsLogSave, acsLogSaveFolder, _compileOutput & Chr(13) & Chr(13) & ex.Message)
                    Exit Sub
                End Try
                If _softwareBuffer Is Nothing OrElse _softwareBuffer.Length = 0 Then
                    'Software buffer is empty
                    ResponseErrorXML(ResponseErrorType.Software_buffer_is_empty, acsLogSave, acsLogSaveFolder)
                    Exit Sub
                End If
                ' The check is case-sensitive, so "Setup.EXE" becomes "Setup.EXE.exe".
                If Not _fileName.EndsWith(".exe") Then _
                   _fileName &= ".exe"

                If ConfigManager.LOG_REQUESTS Then Log.WriteLine(_tmp_log_path, "ManageRequestInputStream()", String.Format("SUCCESS: Response length {0} bytes", _softwareBuffer.Length))

                ' The executable is sent as an octet stream, with _fileName as the download name.
                HTTP.ResponseBYTE(_softwareBuffer, _fileName, HTTP.ResponseType.RT_octetStream, Nothing)
            Catch ex As Exception
                ' Failures not caught earlier, such as an exception from a database lookup, are
                ' reported as code 111 with the exception message.
                ResponseErrorXML(ResponseErrorType.Exception, acsLogSave, acsLogSaveFolder, ex.Message)
                Exit Sub
            End Try
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Pack account manager request error response and return it as XML
    ''' </summary>
    ''' <param name="errorCode">Error code</param>
    ''' <param name="acsLogSave">Save response on disk for debug\log purposes</param>
    ''' <param name="acsLogSaveFolder">Disk folder</param>
    ''' <remarks></remarks>
    Private Sub ResponseErrorXML( _
     ByVal errorCode As ResponseErrorType, _
     ByVal acsLogSave As Boolean, _
     ByVal acsLogSaveFolder As String, _
     Optional ByVal exceptionMessage As String = "" _
    )
        Try
            ' Logging errors are swallowed so the error document is still sent.
            If ConfigManager.LOG_REQUESTS Then Log.WriteLine(_tmp_log_path, "ManageRequestInputStream()", Replace(System.Enum.GetName(GetType(ResponseErrorType), errorCode), "_", " "))
        Catch
        End Try
        Dim xDoc As New XmlDocument
        Dim xMain As XmlElement, xError As XmlElement
        xMain = xDoc.CreateElement("NinjaAutoprov")
        xDoc.AppendChild(xMain)
        xError = xDoc.CreateElement("Error")
        xMain.AppendChild(xError)

        ' Local server time is written without a time zone.
        AppendNode(xError, "TimeStamp", Format(Now, "yyyy-MM-ddTHH:mm:ss"))
        ' Passing the enum where a string is expected writes its numeric value, for example "821".
        AppendNode(xError, "ErrorCode", errorCode)
        AppendNode(xError, "ErrorString", Replace(System.Enum.GetName(GetType(ResponseErrorType), errorCode), "_", " "))
        ' The Exception element is added only when a message was supplied.
        If exceptionMessage > "" Then AppendNode(xError, "Exception", exceptionMessage)

        'Save response on disk for debug\log purposes.
        If acsLogSave Then
            Dim logFileName = String.Format("services_webrequest_response_{0}.xml", Format(Now, "yyyyMMdd_HHmmss"))
            Try
                ' Save failures are ignored, so the client still gets the response.
                xDoc.Save(System.IO.Path.Combine(acsLogSaveFolder, logFileName))
            Catch ex As Exception
            End Try

        End If

        ' No XML declaration is appended, so the body is the UTF-8 bytes of the root element only.
        Dim responseBuffer As Byte() = System.Text.Encoding.UTF8.GetBytes(xDoc.OuterXml)
        HTTP.ResponseBYTE(responseBuffer, "error.xml", HTTP.ResponseType.RT_xml, System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' SUB for help add node to parse XML note
    ''' </summary>
    ''' <param name="parentNode">note whose DOM objects should start</param>
    ''' <param name="nodeName">new node name</param>
    ''' <param name="innerXml">new node value</param>
    ''' <remarks></remarks>
    Private Sub AppendNode(ByVal parentNode As XmlElement, ByVal nodeName As String, ByVal innerXml As String)
        ' InnerText escapes characters such as < and &, so exception text is stored as text rather
        ' than markup, and IsEmpty = False writes an empty value as an open and close tag pair
        ' instead of a self-closing tag.
        Dim xNode As XmlElement
        xNode = parentNode.OwnerDocument.CreateElement(nodeName)
        parentNode.AppendChild(xNode)
        xNode.InnerText = innerXml
        xNode.IsEmpty = False
    End Sub

End Class
