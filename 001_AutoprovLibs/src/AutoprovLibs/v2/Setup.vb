Imports System.IO
Imports System.Text
Imports System.Web
Imports HelpersAutoprov
Imports HelpersObnorelPublic

Namespace AutoprovLibs.v2
    Public Class Setup
        Private Class CompilerParam
            Public Property ParamLong As String
            Public Property ParamShort As String
            Public Property ForNonBrand As Boolean ' DESITNED #0 IF USER IS NOT BRAND (is checked to include the param in setup()
            Public Property ForIniFile As Boolean ' DESITNED #1 IF THE PARAM HAS TO BE IN THE setups INI FILE
            Public Property Value As String

        End Class

        ' AutoprovLibs.Setup.BuildPhoneSFX()
        Public Enum OutputSotwareType
            NotSet = 0
            EXE = 1
            MSI = 2
            ZIP = 8
        End Enum

        ''' <summary>
        ''' Patching a phone software
        ''' </summary>
        ''' <param name="err">The error message, empty on success</param>
        ''' <param name="buffSoftware">The built software, when written to a buffer</param>
        ''' <param name="downloadFileName">The file name of the built software</param>
        ''' <param name="msiCreated">True if an MSI pack was created</param>
        ''' <param name="buffAPR">The APR file content</param>
        ''' <param name="bufferOutputType">The type of the software written to the buffer (NotSet keeps the file on disk)</param>
        ''' <param name="doSignSoftware">true or false value</param>
        ''' <returns>return true if was SFX successfully builded or false</returns>
        ''' <remarks>
        ''' Creating an EXE/MSI file.
        ''' </remarks>
        Public Shared Function BuildPhoneSfx(ByRef err As String, ByRef buffSoftware() As Byte, ByRef downloadFileName As String, ByRef msiCreated As Boolean, ByVal buffAPR() As Byte,
                                             ByVal softwareFolderPath As String, ByVal softwareTemplatePath As String, ByVal softwareTemplateVersion As Integer, ByVal schemeGUID As String,
                                             ByVal licenseBrandName As String, ByVal isBrand As Boolean, ByVal brandFileName As String, ByVal archiveName As String, ByVal params As String, ByVal bufferOutputType As OutputSotwareType, ByVal doSignSoftware As Boolean) As Boolean

            If buffAPR Is Nothing OrElse buffAPR.Length = 0 Then
                err = "APR buffer is empty!"
                Return False
            End If

            If softwareFolderPath = "" Then
                softwareFolderPath = "C:\NinjaAutoprovAppData\Setups\"
            End If

            Software.RemoveOldTempFolder(softwareFolderPath)

            'temp folder (for preventing clashes when more users are trying to access this procedure)
            Dim tmpFolderName As String = Common.NewGUID(16)
            Dim tempFolderPath As String = Path.Combine(softwareFolderPath, "Temp\", tmpFolderName)
            Software.CreateTempFolder(err, tempFolderPath)

            ' --------------------------------------------------
            ' 1.st. 
            ' Creating an .SFX file. (the ZIP and the exe are the same file)
            ' --------------------------------------------------

            'software file names
            Dim sfxAPR As String = String.Format("{0}.apr", brandFileName)
            Dim sfxAutorun As String = String.Format("{0}.exe", brandFileName)
            Dim sfxName As String = String.Format("{0}.exe", archiveName)
            Dim msiName As String = String.Format("{0}.msi", archiveName)
            Dim autorunDirPath As String = String.Format("%TMP%\{0}\", IIf(isBrand, "contosovoice", brandFileName))

            'build an executable file name from the software folder. 
            If err = "" Then
                'compiler param for alternative zip name
                Dim alternativeExeName As String = GetParamValue(params, "\CompilerValue\AlternativeSetup", paramsListDelimiter.LineBreak)
                Dim setupTemplate As String = IIf(isBrand, GetParamValue(params, "\CompilerValue\SetupTemplate", paramsListDelimiter.LineBreak), "")
                Dim setupExeName As String = ""
                If alternativeExeName > "" Then
                    ' use alternative setup name
                    setupExeName = alternativeExeName
                ElseIf setupTemplate > "" Then
                    ' use setup template name (old, probe name version of the setup.exe)
                    setupExeName = setupTemplate
                ElseIf softwareTemplatePath > "" AndAlso File.Exists(softwareTemplatePath) Then
                    setupExeName = softwareTemplatePath
                Else
                    setupExeName = String.Format("{0}{1}.exe", "C:\NinjaAutoprovAppData\Templates\", licenseBrandName)
                End If

                'setup template executable
                If File.Exists(setupExeName) Then
                    InOut.CopyFile(err, setupExeName, Path.Combine(tempFolderPath, sfxAutorun))
                Else
                    err = String.Format("File ""{0}"" does not exist!", setupExeName)
                End If

                If err = "" Then

                    'creating the archive with Chilkat
                    Dim zip As New Chilkat.Zip
                    zip.UnlockComponent("CHILKAT_UNLOCK_CODE")

                    If (doSignSoftware) Then
                        SignSoftware(Path.Combine(tempFolderPath, sfxAutorun))
                    End If

                    'add the software-related files
                    zip.AppendOneFileOrDir(Path.Combine(tempFolderPath, sfxAutorun), False)

                    'add the APR to the compressed file
                    zip.AppendData(sfxAPR, buffAPR)

                    'add the INI file creator for the setup
                    'get the params required for the setup.ini
                    Dim compilerParams As New List(Of CompilerParam)
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = False, .ForIniFile = True, .ParamLong = "\CompilerValue\AppIDBrand"}) 'REQUIRED FOR ALL
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\Brand"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandSetup"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandDesktop"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\DelBrandDesktop"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandFileName"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = False, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandMutex"}) 'REQUIRED FOR ALL
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = False, .ForIniFile = False, .ParamLong = "\CompilerValue\CheckLic"}) 'REQUIRED FOR ALL
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\CTIChecked"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\Dir"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\OTL"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\ShowLicForm"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\ShowCustomForm1"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\ShowBuildForm"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\StartSoft"})
                    compilerParams.Add(New CompilerParam With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\TAPI"})
                    'load the values for those compiler params
                    SetCompilerParamsValues(compilerParams, params)

                    'building the */setup.ini (the INI file indicated directly by the setup after instalation as a configuration file)
                    Dim appIDBrandValue As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\AppIDBrand").Value
                    appIDBrandValue = Replace(Replace(appIDBrandValue, "{", ""), "}", "")
                    If (softwareTemplateVersion >= 8005000) Then
                        Dim restSetupIni As New StringBuilder()
                        restSetupIni.AppendLine()
                        restSetupIni.Append("[Brand]")
                        restSetupIni.AppendLine()
                        For Each fileParam In compilerParams.FindAll(Function(x) x.ForIniFile)
                            restSetupIni.AppendLine()
                            restSetupIni.AppendFormat("{0}={1}", fileParam.ParamShort, fileParam.Value)
                        Next
                        zip.AppendString("setup.ini", restSetupIni.ToString)
                    End If

                    'add the DB-related files
                    Dim schemeFiles As List(Of Structures.DB.File) = Queries.DB.Files.GetFiles(schemeGUID, True)
                    For Each schFile As Structures.DB.File In schemeFiles
                        zip.AppendData(schFile.FileName, schFile.FileBytes)
                    Next

                    Dim defaultICOPath As String = ""
                    Dim icoNinja As Structures.DB.File = schemeFiles.Find(Function(x) x.FileName.EndsWith(".ico", True, System.Globalization.CultureInfo.InvariantCulture))
                    Dim icoNinjaBytes As Byte()

                    If (icoNinja Is Nothing) Then
                        ' load the ico from the local app_data folder
                        Dim icoNinjaName As String = "NinjaEnt.ico"
                        Dim icoNinjaPath As String = Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, "App_Data\", icoNinjaName)
                        defaultICOPath = icoNinjaPath
                        Dim tmpErr As String = ""
                        icoNinjaBytes = InOut.FileToByteArray(tmpErr, icoNinjaPath)
                        If icoNinjaBytes IsNot Nothing AndAlso icoNinjaBytes.Length > 0 Then
                            zip.AppendData(icoNinjaName, icoNinjaBytes)
                        End If
                    Else
                        ' we manaaged to read the icon from the db
                        defaultICOPath = Path.Combine(tempFolderPath, icoNinja.FileName)
                        Dim tmpError As String = ""
                        InOut.BytesToFile(tmpError, icoNinja.FileBytes, defaultICOPath)
                    End If

                    'setting the package properties
                    With zip
                        .AutoTemp = False
                        .ExeSilentProgress = True
                        .ExeNoInterface = True
                        .ExeFinishNotifier = False
                        .ExeWaitForSetup = False

                        .TempDir = softwareFolderPath
                        .AutoRun = sfxAutorun
                        .ExeUnzipDir = autorunDirPath
                        .ExeIconFile = defaultICOPath
                        .OemCodePage = 65001

                    End With

                    'setting the runparams of the SFX compresed package
                    Dim withIniFile As Boolean = (softwareTemplateVersion < 8005000)
                    Dim runParams As New StringBuilder
                    For Each rparam In compilerParams.FindAll(Function(x) (x.ForNonBrand OrElse isBrand))
                        If rparam.Value > "" Then
                            If (Not rparam.ForIniFile) Or (rparam.ForIniFile And withIniFile) Then
                                runParams.AppendFormat(" /{0}=""{1}""", rparam.ParamShort, rparam.Value)
                            End If
                        End If
                    Next
                    'setup switches
                    Dim silentParam As String = GetParamValue(params, "\CompilerValue\Deployment", paramsListDelimiter.LineBreak)
                    If silentParam = "1" Then
                        runParams.Append(" /silent")
                    ElseIf silentParam = "2" Then
                        runParams.Append(" /verysilent")
                    End If
                    'setup switches
                    Dim collectTasks As New ArrayList
                    Dim noDesktopIcons As String = GetParamValue(params, "\CompilerValue\NoDesktopICOs", paramsListDelimiter.LineBreak)
                    If noDesktopIcons = "1" Then
                        collectTasks.Add("!desktopicon")
                        collectTasks.Add("!quicklaunchicon")
                    End If
                    Dim noWinStartGroupParam As String = GetParamValue(params, "\CompilerValue\NoWinStartGroup", paramsListDelimiter.LineBreak)
                    If noWinStartGroupParam = "1" Then
                        collectTasks.Add("!createwinstartgroup")
                    End If
                    If collectTasks.Count > 0 Then
                        runParams.AppendFormat(" /mergetasks=""{0}""", Common.ArrayToString(collectTasks, ", "))
                    End If

                    ' IF ITS NOT A BRAND SOFT WE PASS THE APP ID AND THE MUTEX
                    Dim brandFileNameValue As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\BrandFileName").Value
                    If Not (isBrand) And brandFileNameValue > "" Then
                        Dim appIDParam As String = "\CompilerValue\AppIDBrand"
                        Dim mutexParam As String = "\CompilerValue\BrandMutex"
                        If appIDParam > "" AndAlso appIDParam.IndexOf("\") > -1 Then
                            appIDParam = appIDParam.Substring(appIDParam.LastIndexOf("\") + 1)
                        End If

                        If (mutexParam > "" AndAlso mutexParam.IndexOf("\") > -1) Then
                            mutexParam = mutexParam.Substring(mutexParam.LastIndexOf("\") + 1)
                        End If

                        Dim guidPart1 As String = schemeGUID.Substring(0, 8)
                        Dim guidPart2 As String = schemeGUID.Substring(8, 4)
                        Dim guidPart3 As String = schemeGUID.Substring(12, 4)
                        Dim guidPart4 As String = schemeGUID.Substring(16, 4)
                        Dim guidPart5 As String = schemeGUID.Substring(20, 12)

                        Dim guid As String = String.Format("{{{{{0}-{1}-{2}-{3}-{4}}}", guidPart1, guidPart2, guidPart3, guidPart4, guidPart5)
                        runParams.AppendFormat(" /{0}=""{1}""", appIDParam, guid)
                        runParams.AppendFormat(" /{0}=""{1}""", mutexParam, schemeGUID)
                    End If

                    If runParams.Length > 0 Then
                        zip.AutoRunParams = runParams.ToString
                    End If

                    'getting setup-related info version and product information
                    Dim setupVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(setupExeName)
                    Dim versionName As String = ""
                    Dim versionFile As String = ""
                    If setupVersionInfo IsNot Nothing Then
                        versionName = Replace(setupVersionInfo.ProductVersion, " ", "")
                        versionFile = Replace(setupVersionInfo.FileVersion, " ", "")
                    End If

                    ' setup desktop installer
                    Dim setupDescripiton As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\BrandDesktop").Value
                    Dim setupTitle As String = String.Format("{0}.{1}", versionName, versionFile)

                    'writing the archive
                    If bufferOutputType > OutputSotwareType.NotSet Then
                        ' writing on buffer based on the output type
                        downloadFileName = sfxName

                        ' creating a second temp subfolder for the EXE
                        Dim exeTempFolder As String = Path.Combine(softwareFolderPath, "Temp\", Common.NewGUID(16))
                        ' path to the file
                        Dim filePath As String = Path.Combine(exeTempFolder, downloadFileName)
                        ' create directory object
                        Dim dirExe As New DirectoryInfo(exeTempFolder)
                        'set the ZIP pack with properties
                        Try
                            ' 1. create folder
                            dirExe.Create()
                            ' 2. writing the zipped archive to the inner temp folder
                            zip.WriteExe(filePath)

                            ' patches the file with the version information
                            PatchSoftwareInfo(filePath, setupTitle, setupTitle, setupDescripiton, setupDescripiton, setupDescripiton)

                            ' sign the software
                            If (doSignSoftware) Then
                                SignSoftware(filePath)
                            End If

                            If bufferOutputType = OutputSotwareType.EXE Then
                                buffSoftware = InOut.FileToByteArray(err, filePath)
                            ElseIf bufferOutputType = OutputSotwareType.MSI Then
                                If (softwareTemplateVersion < 8005000) Then
                                    err = "Cannot create MSI pack for versions below 8.5.0...!"
                                Else
                                    ' 4. if bufferOutputType is MSI we create and set the msi file
                                    Dim msiFilePath As String = ""
                                    msiCreated = BuildMSI(err, msiFilePath, filePath, appIDBrandValue, doSignSoftware)
                                    downloadFileName = msiName
                                    buffSoftware = InOut.FileToByteArray(err, msiFilePath)
                                End If
                            End If

                            InOut.DeleteDirectory(exeTempFolder)

                        Catch ex1 As Exception
                            err = ex1.Message
                        End Try

                    Else 'keeps the original method running

                        'creating and setting the SFX compresed package subfolder
                        Dim subFolder As String = String.Format("{0}{1}", softwareFolderPath, schemeGUID)
                        Dim di As New DirectoryInfo(subFolder)
                        If Not di.Exists Then
                            Try
                                di.Create()
                            Catch ex As Exception
                                err = "Cannot create sub folder in application folder!"
                            End Try
                        End If
                        'processing the SFX compresed package
                        If err = "" Then
                            ' remove the old msi files
                            Dim oldMSIs() As String = Directory.GetFiles(di.FullName, "*.msi", SearchOption.TopDirectoryOnly)
                            For Each oldMSI As String In oldMSIs
                                InOut.DeleteFile(oldMSI)
                            Next
                            'create a setup that can be used also for .msi generator
                            sfxName = String.Format("{0}___{1}___{2}.exe", versionName, versionFile, archiveName)
                            Dim sfxPath As String = String.Format("{0}\{1}", di.FullName, sfxName)
                            Dim fileSfx As New FileInfo(sfxPath)
                            If fileSfx.Exists Then
                                Dim lastdateModif As Date = fileSfx.LastWriteTime
                                Dim newTargetPath As String = sfxPath.Substring(0, sfxPath.LastIndexOf("."))
                                newTargetPath = String.Format("{0}_{1}{2}", newTargetPath, Format(lastdateModif, "yyyyMMddHHmmss"), fileSfx.Extension)
                                fileSfx.MoveTo(newTargetPath)
                            End If

                            'writing the zipped archive
                            zip.WriteExe(sfxPath)

                            ' patches the file with the version information
                            PatchSoftwareInfo(sfxPath, setupTitle, setupTitle, setupDescripiton, setupDescripiton, setupDescripiton)

                            ' sign the software
                            If (doSignSoftware) Then
                                SignSoftware(sfxPath)
                            End If

                            If softwareTemplateVersion >= 8005000 Then
                                ' for safety and semi performance, we create the MSI here as well...
                                Dim msiPath As String = ""
                                msiCreated = BuildMSI(err, msiPath, sfxPath, appIDBrandValue, doSignSoftware)
                            End If
                        End If
                    End If
                End If
            End If

            InOut.DeleteDirectory(tempFolderPath)
            Return (err = "")

        End Function


        ' AutoprovLibs.Setup.BuildMSI(ref string msiFilePath, string sfxFilePath, string appId)
        Private Shared Function BuildMSI(ByRef cmdMessage As String, ByRef msiFilePath As String, ByVal sfxFilePath As String, ByVal appId As String, ByVal doSignSoftware As Boolean) As Boolean
            ' do nothing here from now
            Return False
        End Function


        ''' <summary>
        ''' Patching a software file with version information
        ''' </summary>
        ''' <param name="filePath">The application path</param>
        ''' <param name="version">The file, product and title's version</param>
        ''' <param name="prodVersion">The product version</param>
        ''' <param name="product">The product name</param>
        ''' <param name="description">The 'description' of the software</param>
        ''' <param name="title">The title of the application</param>
        Public Shared Sub PatchSoftwareInfo(ByVal filePath As String, ByVal version As String, ByVal prodVersion As String, ByVal product As String, ByVal description As String, ByVal title As String)
            Dim langID As String = "1033"
            Dim copyright As String = "Copyright © 2014 Contoso Voice Inc."
            Dim company As String = "Contoso Voice Inc."
            Dim programName As String = Path.Combine("C:\NinjaAutoprovAppData\", "verpatch.exe")
            Dim programArguments As String = String.Format("{0} {1} /pv {2} /langid {3} /s copyright {4} /s product {5} /s desc {6} /s company {7} /s title {8}",
                                                           QuoteArgument(filePath), QuoteArgument(version), QuoteArgument(prodVersion), langID, QuoteArgument(copyright), QuoteArgument(product), QuoteArgument(description), QuoteArgument(company), QuoteArgument(title))

            Dim tmpError As String = ""
            Try
                Dim myProcess As New Process
                Dim myProcessStartInfo As New ProcessStartInfo(programName)
                myProcessStartInfo.Arguments = programArguments
                myProcessStartInfo.UseShellExecute = False
                myProcessStartInfo.RedirectStandardInput = True
                myProcessStartInfo.RedirectStandardOutput = True
                myProcessStartInfo.RedirectStandardError = True
                myProcess.StartInfo = myProcessStartInfo

                myProcess.Start()
                myProcess.WaitForExit()
                myProcess.Dispose()
                myProcess.Close()
            Catch ex As Exception
                tmpError = ex.Message
                If Config.GetConfig(False).LogSoftwarePatchInfo Then Log.SoftwarePatchVersion(tmpError)
            End Try
        End Sub

        ''' <summary>
        ''' Patching an executable file with an 'sign' that identify the described app 
        ''' </summary>
        ''' <param name="pathFileToSign">The path to the application</param>
        Public Shared Sub SignSoftware(ByVal pathFileToSign As String)
            'check if certificate in the app data sitting. if not then we create it from the resources
            ' readying the certificate
            Dim certificatePath As String = Path.Combine("C:\NinjaAutoprovAppData\", "commodo_codesigning_2014.pfx")
            Dim certificateFilePath As String = ""
            Dim certificateOnDisk As Boolean = False
            Dim certificateFileInfo As New FileInfo(certificatePath)
            If certificateFileInfo.Exists Then
                certificateFilePath = certificatePath
                certificateOnDisk = True
            Else
                ' create the certificate file
                Dim certBytes As Byte() = Resources.GetFile("signtool_certificate", True, NinjaTools.BufferCryptType.bctBlowFish)
                certificateFilePath = Common.NewGUID(16)
                certificateFilePath = Path.Combine("C:\NinjaAutoprovAppData\", certificateFilePath)
                Dim tmpErr As String = ""
                InOut.BytesToFile(tmpErr, certBytes, certificateFilePath)
            End If

            Dim signToolFilePath As String = Path.Combine("C:\NinjaAutoprovAppData\", "signtool.exe")
            Dim signToolArgs0 As String = String.Format("/f {0}", QuoteArgument(certificateFilePath))
            Dim signToolArgs1 As String = String.Format("/p {0}", QuoteArgument(Config.GetConfig(False).SignCertificatePassword))
            Dim signToolArgs2 As String = String.Format("/t {0}", "http://timestamp.comodoca.com/authenticode")
            Dim signToolArgs3 As String = QuoteArgument(pathFileToSign)
            Dim signToolArguments As String = String.Format("sign /v {0} {1} {2} {3}", signToolArgs0, signToolArgs1, signToolArgs2, signToolArgs3)
            Dim tmpErrorMessage As String = ""
            ExecuteCMD(signToolFilePath, signToolArguments, tmpErrorMessage)
            If Not (certificateOnDisk) Then InOut.DeleteFile(certificateFilePath)

            'logging the result of the signing process
            If Config.GetConfig(False).LogSoftwareSign Then Log.SoftwareSign(tmpErrorMessage)

        End Sub

        ''' <summary>
        ''' Executes a command line
        ''' </summary>
        ''' <param name="processPath">Process path</param>
        ''' <param name="processArgs">Arguments of the process</param>
        ''' <param name="outMessage">A returned message of the process</param>
        ''' <returns>Returns true if the process was started, otherwise false.</returns>
        Public Shared Function ExecuteCMD(ByVal processPath As String, ByVal processArgs As String, ByRef outMessage As String) As Boolean
            Dim started As Boolean = False
            Try
                Dim myProcess As New Process
                Dim myProcessStartInfo As New ProcessStartInfo(processPath)
                myProcessStartInfo.Arguments = processArgs
                myProcessStartInfo.UseShellExecute = False
                myProcessStartInfo.RedirectStandardInput = True
                myProcessStartInfo.RedirectStandardOutput = True
                myProcessStartInfo.RedirectStandardError = True
                myProcess.StartInfo = myProcessStartInfo

                started = myProcess.Start()
                Dim outputStreamReader As StreamReader = myProcess.StandardOutput
                Dim outputString As String = outputStreamReader.ReadToEnd
                outputStreamReader.Dispose()
                outputStreamReader.Close()

                myProcess.WaitForExit()
                myProcess.Dispose()
                myProcess.Close()

                outMessage = String.Format("Process started: {0}, process response: {1}", started.ToString.ToLower, outputString)
            Catch exNext As Exception

                outMessage = exNext.Message

            End Try

            Return started
        End Function


        ''' <summary>
        ''' Gets and sets the compiler params values, based on its description
        ''' </summary>
        Private Shared Sub SetCompilerParamsValues(ByRef compilerParams As List(Of CompilerParam), ByVal params As String)
            For Each cp In compilerParams
                If cp.ParamLong > "" AndAlso cp.ParamLong.IndexOf("\") > -1 Then
                    cp.ParamShort = cp.ParamLong.Substring(cp.ParamLong.LastIndexOf("\") + 1)
                End If
                cp.Value = GetParamValue(params, cp.ParamLong, paramsListDelimiter.LineBreak)
            Next
        End Sub

        ''' <summary>
        ''' Quotes a value as a single command line argument
        ''' </summary>
        Private Shared Function QuoteArgument(ByVal value As String) As String
            If value Is Nothing Then value = ""
            Dim quoted As New StringBuilder("""")
            Dim slashes As Integer = 0
            For Each ch As Char In value
                If ch = "\"c Then
                    slashes += 1
                Else
                    If ch = """"c Then quoted.Append("\"c, slashes * 2 + 1) Else quoted.Append("\"c, slashes)
                    quoted.Append(ch)
                    slashes = 0
                End If
            Next
            quoted.Append("\"c, slashes * 2)
            Return quoted.Append(""""c).ToString()
        End Function

    End Class
End Namespace
