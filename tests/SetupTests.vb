Imports System.IO
Imports System.Web
Imports AutoprovLibs
Imports AutoprovLibs.v2
Imports AutoprovLibs.v2.Database
Imports HelpersAutoprov
Imports NinjaTools

' Setup building, crypto helpers, template parameters and resources, each from its public call.
Public Class SetupTests
    ''' <summary>
    ''' Base folder handed to BuildPhoneSfx for on-disk output. The on-disk test finds the results
    ''' in the current directory as file names that begin with this text followed by the scheme
    ''' GUID.
    ''' </summary>
    Private Const Setups As String = "C:\NinjaAutoprovAppData\Setups\"

    ''' <summary>
    ''' Start runs first because it sets the current directory to run/data, which the relative
    ''' "..\templates" source paths below depend on, and sets up the HttpContext and database
    ''' connections that later calls use.
    ''' </summary>
    Public Sub New()
        Start()
        Directory.CreateDirectory(Templates)
        ' res.xml is built so that each XmlParams2 case has input: a brand group and a group
        ' without isBrand, a disabled param, a value that itself holds "=", codecs listed out of
        ' position order with one disabled, and one named and one unnamed list.
        File.WriteAllText(Path.Combine(Templates, "res.xml"),
            "<res><xwcg_group groupId=""g1"" isBrand=""true""><xwcg_param enabled=""1"" value=""portrange=1-9"" /><xwcg_param enabled=""1"" value=""port=5060"" /></xwcg_group>" &
            "<xwcg_group groupId=""g2""><xwcg_param enabled=""0"" value=""off=1"" /><xwcg_param enabled=""1"" value=""video=a=b"" /></xwcg_group>" &
            "<xwcg_codec name=""PCMA"" enabled=""1"" position=""2"" /><xwcg_codec name=""G729"" enabled=""0"" position=""0"" /><xwcg_codec name=""PCMU"" enabled=""1"" position=""1"" />" &
            "<xwcg_video_codec name=""H264"" enabled=""1"" position=""0"" /><xwcg_baseparams_radiobox name=""r1"" />" &
            "<xwcg_list name=""rtp""><list_item key=""RTP"" position=""0"" /><list_item key=""UDPTL"" position=""1"" /></xwcg_list>" &
            "<xwcg_list><list_item key=""AUTO"" position=""0"" /></xwcg_list></res>")
        ' The 8.4.2 and 8.5.1 templates are copied with overwrite set, so repeated runs don't
        ' fail. The template-picking test relies on 8.5.1 being the highest of these.
        For Each version As String In {"8.4.2", "8.5.1"}
            File.Copy(Path.Combine("..", "templates", version, "SetupTemplate.exe"), Path.Combine(Templates, "Tpl_" & version & ".exe"), True)
        Next
    End Sub

    ''' <summary>
    ''' Brand 7 named "Tpl" matches the brandId that NewScheme writes and the "Tpl_" prefix of the
    ''' copied templates, so brand lookups by ID or by name find it.
    ''' </summary>
    Private Shared Function Licence(Optional branding As Boolean = False) As XLicense.Lic
        Dim lic As New XLicense.Lic With {.enableBranding = branding}
        lic.Modules.Add(XLicense.Enums.Modules.Autoprovisioning)
        lic.Brands.Add(New XLicense.LicBrand With {.BrandID = 7, .BrandName = "Tpl", .Enabled = True})
        Return lic
    End Function

    ''' <summary>
    ''' Reads an APR buffer by Blowfish-decrypting it with an empty salt and decoding the result as
    ''' UTF-8. The assertions on GenerateAPR output depend on this matching how the buffer was
    ''' sealed.
    ''' </summary>
    Private Shared Function Text(apr As Byte()) As String
        Return Encoding.UTF8.GetString(HelpersNinjaTools.DecryptBuffer(apr, "", BufferCryptType.bctBlowFish))
    End Function

    ''' <summary>
    ''' Opens the built exe bytes with DotNetZip and lists the entry names. The tests compare these
    ''' names against the files expected inside the setup.
    ''' </summary>
    Private Shared Function Entries(exe As Byte()) As List(Of String)
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(New MemoryStream(exe))
            Return zip.EntryFileNames.ToList()
        End Using
    End Function

    ' As software.aspx goes on behind its licence check, with a licence the test builds.
    <Fact>
    Public Sub A_licensed_request_builds_the_setup_exe()
        ' The scheme's own params carry ArchiveName and BrandFileName, which later become the
        ' output name "PhoneSetup.exe" and the entries "Phone.apr" and "Phone.exe".
        Dim guid As String = NewScheme("build-" & Common.NewGUID(6), "a=1",
                                       "\CompilerValue\ArchiveName=PhoneSetup" & vbCrLf & "\CompilerValue\BrandFileName=Phone" & vbCrLf & "\CompilerValue\AppIDBrand={ABC}")
        Dim scheme = Queries.Scheme.GetScheme(guid)
        ' The non-standard set, which holds the CompilerValue lines, goes to SetValues and
        ' GenerateAPR as the SIP params. The standard set goes as the setup params.
        Dim paramsSIP As String = Queries2.XWCG.getParams(guid, "", ParamsTypes.Non_Standard_Parameters, MessageTypes.All)("Params")
        Dim paramsSetup As String = Queries2.XWCG.getParams(guid, "", ParamsTypes.Standard_Parameters, MessageTypes.All)("Params")
        Dim template As String = "", version As Integer = 0
        ' Fills the template path and the packed version through ByRef arguments. Both are passed
        ' on to BuildPhoneSfx.
        SoftwareNEW.SetSoftwareTemplateInfo(scheme.setupTemplate, "Tpl", template, version)
        Dim brandFile As String = "", archive As String = "", checkExe As String = "", validation As Boolean
        ' Branding is off here, so brandFile and archive come from the CompilerValue lines in
        ' paramsSIP.
        SoftwareNEW.SetValues(Licence(), False, scheme.brandId, paramsSIP, brandFile, archive, checkExe, validation)
        ' The request's own line "\SIP\User=100" must show up in the decrypted APR.
        Dim apr As Byte() = SoftwareNEW.GenerateAPR(Licence(), version, scheme, paramsSIP, paramsSetup, "\SIP\User=100" & vbCrLf, True)
        Assert.Contains("\SIP\User=100", Text(apr))

        Dim err As String = "", exe As Byte() = Nothing, name As String = ""
        ' The EXE output type returns the setup in memory through exe and name. On failure the
        ' message in err becomes the assertion text.
        Assert.True(Setup.BuildPhoneSfx(err, exe, name, False, apr, Setups, template, version, guid, "Tpl", False, brandFile, archive, paramsSIP, Setup.OutputSotwareType.EXE, False), err)
        Assert.Equal("PhoneSetup.exe", name)
        ' "MZ" is the signature that opens every Windows executable.
        Assert.Equal("MZ", Encoding.ASCII.GetString(exe, 0, 2))
        ' Three entries are expected in this build; the on-disk build further down expects only
        ' the first two.
        Assert.Equal({"Phone.apr", "Phone.exe", "setup.ini"}, Entries(exe).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub SetValues_takes_names_from_the_params_or_the_licence_brand()
        ' Worked case: with branding, "CheckExeName=Phone.exe" gives brandFile "Phone" with the
        ' ".exe" dropped. Brand 7 in the licence gives archive "Tpl", checkExe stays "kept", and
        ' LicenseValidation Enabled=1 turns validation on.
        Dim brandFile As String = "", archive As String = "", checkExe As String = "kept", validation As Boolean
        SoftwareNEW.SetValues(Licence(), True, 7, "\Brand\CheckExeName=Phone.exe" & vbCrLf & "\CompilerValue\LicenseValidation\Enabled=1", brandFile, archive, checkExe, validation)
        Assert.Equal({"Phone", "Tpl", "kept"}, {brandFile, archive, checkExe})
        Assert.True(validation)
        ' Only an ".exe" ending is dropped, so "Phone.config" comes through whole.
        SoftwareNEW.SetValues(Licence(), True, 7, "\Brand\CheckExeName=Phone.config", brandFile, archive, checkExe, validation)
        Assert.Equal("Phone.config", brandFile)
        ' Without branding, and for brand 8, which the licence lacks, BrandFileName "Soft" gives
        ' checkExe "Soft.exe" and archive "". Validation stays False even though Enabled=1 is
        ' sent.
        SoftwareNEW.SetValues(Licence(), False, 8, "\CompilerValue\BrandFileName=Soft" & vbCrLf & "\CompilerValue\LicenseValidation\Enabled=1", brandFile, archive, checkExe, validation)
        Assert.Equal({"Soft", "", "Soft.exe"}, {brandFile, archive, checkExe})
        Assert.False(validation)
    End Sub

    <Fact>
    Public Sub GenerateAPR_carries_the_brand_params_or_the_non_brand_values()
        ' The scheme has isBrand 1. The "b" key appears in both param sets, so the APR output
        ' shows which value is carried.
        Dim guid As String = NewScheme("apr-" & Common.NewGUID(6), "a=1" & vbCrLf & "b=1", "b=2", 1)
        Dim scheme = Queries.Scheme.GetScheme(guid)
        Dim branded As String = Text(SoftwareNEW.GenerateAPR(Licence(True), 0, scheme, "b=2", "a=1" & vbCrLf & "b=1", "c=3", False))
        ' The two replacements turn both LF and CRLF endings into CRLF. For example, "\r\n"
        ' becomes "\r\r\n" and then "\r\n", so the check does not depend on how GenerateAPR ends
        ' its lines.
        Assert.Contains("b=2" & vbCrLf & "c=3", branded.Replace(vbLf, vbCrLf).Replace(vbCr & vbCr, vbCr))
        Assert.DoesNotContain("\Brand\CheckExeName", branded)
        ' An unbranded licence makes GenerateAPR add CheckExeName from BrandFileName plus ".exe",
        ' and an ACSAuth switch set to 0, beside the request params.
        Dim plain As String = Text(SoftwareNEW.GenerateAPR(Licence(), 0, scheme, "\CompilerValue\BrandFileName=Soft", "", "c=3", False))
        Assert.Contains("\Brand\CheckExeName=Soft.exe", plain)
        Assert.Contains("\ProjectSpecial\ACSAuth\Enabled=0", plain)
        Assert.Contains("c=3", plain)
    End Sub

    <Fact>
    Public Sub Versions_pack_into_one_number_and_gate_compiling()
        ' Versions pack as major×1,000,000 + minor×1,000 + patch. So "6.5" becomes 6005000, a
        ' non-numeric part counts as 0 ("8.x.0.9" becomes 8000000, with the fourth part dropped),
        ' and "" becomes 0.
        Assert.Equal({6005003, 6005000, 8000000, 0}, {SoftwareNEW.SoftwareVersionToInteger("6.5.3"), SoftwareNEW.SoftwareVersionToInteger("6.5"),
                     SoftwareNEW.SoftwareVersionToInteger("8.x.0.9"), SoftwareNEW.SoftwareVersionToInteger("")})
        ' The overload taking FileVersionInfo reads the file's version, which gives 8005001 for
        ' the 8.5.1 template.
        Assert.Equal(8005001, SoftwareNEW.SoftwareVersionToInteger(Diagnostics.FileVersionInfo.GetVersionInfo(Path.Combine(Templates, "Tpl_8.5.1.exe"))))
        ' The compile gate lies between 6.5.2 and 6.5.3.
        Assert.True(SoftwareNEW.EnableThisVersionToBeCompiled("6.5.3"))
        Assert.False(SoftwareNEW.EnableThisVersionToBeCompiled("6.5.2"))
    End Sub

    <Fact>
    Public Sub The_template_is_picked_by_version_and_build_or_else_the_highest()
        Dim template As String = "", version As Integer = 0
        ' The argument has the form "version/build". An exact match picks its own file and packed
        ' number.
        SoftwareNEW.SetSoftwareTemplateInfo("8.4.2/8.4.2.0", "Tpl", template, version)
        Assert.Equal({"Tpl_8.4.2.exe", "8004002"}, {Path.GetFileName(template), version.ToString})
        ' A version with no matching template falls back to the highest one present, 8.5.1.
        SoftwareNEW.SetSoftwareTemplateInfo("9.9.9/9.9.9.0", "Tpl", template, version)
        Assert.Equal({"Tpl_8.5.1.exe", "8005001"}, {Path.GetFileName(template), version.ToString})
        template = "kept"
        ' An unknown brand with no version leaves the ByRef template as it was.
        SoftwareNEW.SetSoftwareTemplateInfo("", "NoSuchBrand", template, version)
        Assert.Equal("kept", template)
    End Sub

    <Fact>
    Public Sub On_disk_the_setup_goes_to_the_scheme_folder_and_renames_the_older_one()
        ' A fresh GUID with no scheme row is enough for an on-disk build. The three APR bytes are
        ' only packed, never read.
        Dim guid As String = Common.NewGUID(32), err As String = "", exe As Byte() = Nothing, name As String = ""
        Dim apr As Byte() = {1, 2, 3}
        Dim template As String = Path.Combine(Templates, "Tpl_8.4.2.exe")
        ' Output type NotSet writes to disk. Building twice makes the second build rename the
        ' first result with a 14-digit stamp. The pause puts each build in a different second.
        For i As Integer = 1 To 2
            Assert.True(Setup.BuildPhoneSfx(err, exe, name, False, apr, Setups, template, 8004002, guid, "Tpl", False, "Phone", "Arch",
                                            "\CompilerValue\Deployment=2" & vbCrLf & "\CompilerValue\NoDesktopICOs=1", Setup.OutputSotwareType.NotSet, False), err)
            Threading.Thread.Sleep(1100)
        Next
        ' Linux takes the Windows path as one file name, beside the scheme's folder
        Dim folder As String = Setups & guid & "\"
        ' Sorting by length puts the unstamped, current file first and the renamed older one
        ' second.
        Dim files As String() = Directory.GetFiles(".").Select(Function(x) Path.GetFileName(x)).Where(Function(x) x.StartsWith(folder)).OrderBy(Function(x) x.Length).ToArray()
        Assert.Equal(folder & "8.4.2___8.4.2.0___Arch.exe", files(0))
        Assert.Matches("8\.4\.2___8\.4\.2\.0___Arch_\d{14}\.exe$", files(1))
        ' The on-disk build holds only the APR and the exe, with no setup.ini.
        Assert.Equal({"Phone.apr", "Phone.exe"}, Entries(File.ReadAllBytes(files(0))).OrderBy(Function(x) x))
        Dim exeBytes As Byte() = File.ReadAllBytes(files(0)) ' the run parameters stand in the exe as UTF-16 text
        ' Deployment=2 with NoDesktopICOs=1 yields these run parameters. Decoding from byte 0 and
        ' from byte 1 finds the UTF-16 text at either even or odd offsets.
        Assert.Contains("/verysilent /mergetasks=""!desktopicon, !quicklaunchicon""", Encoding.Unicode.GetString(exeBytes) & Encoding.Unicode.GetString(exeBytes, 1, exeBytes.Length - 1))

        ' A Nothing APR fails before any template is read.
        Assert.False(Setup.BuildPhoneSfx(err, exe, name, False, Nothing, Setups, template, 0, guid, "Tpl", False, "Phone", "Arch", "", Setup.OutputSotwareType.EXE, False))
        Assert.Equal("APR buffer is empty!", err)
        err = ""
        ' With no template path given, the name falls back to the templates folder plus the brand
        ' name plus ".exe", and the error names that full path.
        Assert.False(Setup.BuildPhoneSfx(err, exe, name, False, apr, Setups, "", 0, guid, "Missing", False, "Phone", "Arch", "", Setup.OutputSotwareType.EXE, False))
        Assert.Equal("File ""C:\NinjaAutoprovAppData\Templates\Missing.exe"" does not exist!", err)
    End Sub

    <Fact>
    Public Sub Signing_reaches_signtool_with_the_certificate_on_disk()
        Dim message As String = ""
        ' ExecuteCMD returns the program's output in message. The assertion expects that output to
        ' echo the arguments.
        Assert.True(Setup.ExecuteCMD(Path.Combine("C:\NinjaAutoprovAppData\", "signtool.exe"), "one two", message))
        Assert.Contains("arguments: one two", message)
        Dim certificate As String = Path.Combine("C:\NinjaAutoprovAppData\", "commodo_codesigning_2014.pfx")
        ' Logging of signing and of patching, and the password, are changed and saved for this
        ' test. The Finally block puts them back, so later tests see the saved defaults.
        Dim config = AutoprovLibs.v2.Config.GetConfig(True)
        config.LogSoftwareSign = True
        config.LogSoftwarePatchInfo = True
        config.SignCertificatePassword = "pass word"
        AutoprovLibs.v2.Config.SaveConfig(config)
        ' Signing needs a certificate file at this path; its content is not checked here.
        File.WriteAllText(certificate, "certificate")
        File.Delete("C:\NinjaAutoprovAppData\software_sign.log")
        File.Delete("C:\NinjaAutoprovAppData\software_patch_version.log")
        Try
            ' With patch logging enabled, this call is still expected to leave no patch log.
            Setup.PatchSoftwareInfo("setup file.exe", "8.5.1", "8.5.1", "Phone", "Phone", "Phone")
            Assert.False(File.Exists("C:\NinjaAutoprovAppData\software_patch_version.log"))
            Setup.SignSoftware("setup file.exe")
            ' The command line is "sign /v /f", the certificate path, "/p" and the password, which
            ' is passed as written, space included.
            Assert.Contains("arguments: sign /v /f " & certificate & " /p pass word", File.ReadAllText("C:\NinjaAutoprovAppData\software_sign.log"))
            File.Delete(certificate)
            ' Once the certificate file is gone, signing throws.
            Assert.ThrowsAny(Of Exception)(Sub() Setup.SignSoftware("setup file.exe"))
        Finally
            File.Delete(certificate)
            config.LogSoftwareSign = False
            config.LogSoftwarePatchInfo = False
            config.SignCertificatePassword = "CERTIFICATE_PASSWORD"
            AutoprovLibs.v2.Config.SaveConfig(config)
        End Try
    End Sub

    <Fact>
    Public Sub Strings_and_buffers_decrypt_only_with_their_salt()
        ' Each check runs once with a live HttpContext and once with none, so the helpers must
        ' work in both cases.
        For Each context As HttpContext In {HttpContext.Current, Nothing}
            HttpContext.Current = context
            Dim secret As String = HelpersNinjaTools.EncryptString("secret", "s1")
            Assert.Equal("secret", HelpersNinjaTools.DecryptString(secret, "s1"))
            Assert.NotEqual("secret", HelpersNinjaTools.DecryptString(secret, "s2"))
            Dim plain As Byte() = Enumerable.Range(0, 100).Select(Function(x) CByte(x)).ToArray()
            Dim sealed As Byte() = HelpersNinjaTools.EncryptBuffer(plain, "s1", BufferCryptType.bctBlowFish)
            ' Blowfish sealing keeps the 100-byte length and changes the content.
            Assert.Equal(100, sealed.Length)
            Assert.NotEqual(plain, sealed)
            Assert.Equal(plain, HelpersNinjaTools.DecryptBuffer(sealed, "s1", BufferCryptType.bctBlowFish))
            ' An undefined crypt type (9) gives Nothing both ways instead of throwing.
            Assert.Null(HelpersNinjaTools.EncryptBuffer(plain, "s1", CType(9, BufferCryptType)))
            Assert.Null(HelpersNinjaTools.DecryptBuffer(sealed, "s1", CType(9, BufferCryptType)))
        Next
        ' The loop left HttpContext.Current as Nothing, so Start sets it up again.
        Start()
        Dim err As String = "", written As Integer
        ' A key buffer is built from res.xml and two params, and written reports 2.
        Assert.NotNull(HelpersNinjaTools.GenerateKeyBuffer(err, written, Path.Combine(Templates, "res.xml"), "a=1" & vbCrLf & "b=2"))
        Assert.Equal(2, written)
        ' A missing resource file gives Nothing and fills err.
        Assert.Null(HelpersNinjaTools.GenerateKeyBuffer(err, written, "missing.xml", "a=1"))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub Template_params_come_from_res_xml()
        Dim err As String = ""
        ' "PORTR" finds "portrange=1-9" and not "port=5060", so the lookup need not match the full
        ' name or its case.
        Assert.Equal("1-9", XmlParams2.getParamValue("PORTR"))
        ' Only the text after the first "=" is the value, so "video=a=b" gives "a=b".
        Assert.Equal("a=b", XmlParams2.getParamValue("video"))
        ' A disabled param reads as "".
        Assert.Equal("", XmlParams2.getParamValue("off"))
        Assert.Equal(1, XmlParams2.getRadios(err).Rows.Count)
        ' g2 has no isBrand attribute, yet it reads as "0".
        Assert.Equal({"1", "0"}, XmlParams2.getGroups(False, err).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("isBrand"))))
        Assert.Equal({"portrange=1-9", "port=5060"}, XmlParams2.getGroupParams("g1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("value"))))
        Assert.Equal({"video=a=b"}, XmlParams2.getGroupParams("g2").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("value"))))
        Assert.Equal(0, XmlParams2.getGroupParams("none").Rows.Count)
        ' Codecs are ordered by position (PCMU at 1, PCMA at 2), and the disabled G729 is left
        ' out.
        Assert.Equal({"PCMU", "PCMA"}, XmlParams2.getAudioCodecs().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))))
        Assert.Equal("H264", XmlParams2.getVideoCodecs().Rows(0)("name"))
        ' Each list item carries its list's name, and items of the unnamed list carry "".
        Assert.Equal({"rtp", "rtp", ""}, XmlParams2.getLists().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("xwcg_list_Id"))))
        Dim nl As String = Environment.NewLine
        ' Keys from the second set replace or add to the first, lines without "=" are dropped, and
        ' every line ends with a newline.
        Assert.Equal("a=1" & nl & "b=3" & nl & "c=x=4" & nl, XmlParams2.overwriteParams("a=1" & nl & "b=2" & nl & "junk", "b=3" & nl & "c=x=4").ToString)
    End Sub

    ' A request whose answer's bytes are kept.
    Private Class Capture
        Inherits Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' Collects every byte the response sends, for the test to read back.
        ''' </summary>
        Public ReadOnly Body As New MemoryStream
        Public Sub New()
            MyBase.New("x.aspx", "", TextWriter.Null)
        End Sub
        ''' <summary>
        ''' Response bytes are kept in Body instead of being written to the null writer.
        ''' </summary>
        Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
            Body.Write(data, 0, length)
        End Sub
    End Class

    <Fact>
    Public Sub Resources_give_the_placeholder_as_gif_and_no_certificate()
        Dim capture As New Capture
        Dim context As New HttpContext(capture)
        AutoprovLibs.v2.Resources.WriteGifImageToResponse(context, "AutoprovLibs.blank.gif")
        ' Flush pushes the buffered response through SendResponseFromMemory, without which Body
        ' stays empty.
        context.Response.Flush()
        ' "GIF8" opens every GIF file.
        Assert.Equal("GIF8", Encoding.ASCII.GetString(capture.Body.ToArray(), 0, 4))
        ' Asking for the signing certificate resource throws.
        Assert.ThrowsAny(Of Exception)(Function() AutoprovLibs.v2.Resources.GetFile("signtool_certificate", True, BufferCryptType.bctBlowFish))
    End Sub
End Class
