Imports System.IO
Imports AutoprovLibs
Imports AutoprovLibs.AutoprovConsts

Namespace HelpersAutoprov
    ''' <summary>
    ''' Builds the APR (the phone's provisioning parameters) and keeps the setup temp folders.
    ''' </summary>
    Public Class Software
        ' The APR of a branded scheme: its parameter list, then the values below.
        Public Shared Function GenerateAPR(ByRef err As String, templateVersion As Integer, secureCrypt As Boolean, schemeGUID As String, aprParams As List(Of PhoneParams.AprParam), license As XLicense.Lic) As Byte()
            Dim params As New Text.StringBuilder
            For Each p As PhoneParams.AprParam In aprParams
                params.AppendFormat("{0}={1}{2}", p.Name, p.Value, Environment.NewLine)
            Next
            Return BuildAPR(err, params.ToString, schemeGUID, secureCrypt)
        End Function

        ''' <summary>
        ''' The APR of a non-brand scheme: the scheme's params, the request's moreParams, then the
        ''' values its flags give (these win, so a license without ACS never enables ACS).
        ''' </summary>
        Public Shared Function GenerateAPR(ByRef err As String, templateVersion As Integer, secureCrypt As Boolean, schemeGUID As String, brandID As Integer, license As XLicense.Lic,
                                           fetchUrlSequence As fetchUrlSequence, checkExeName As String, licenseValidation As Boolean, paramSalt As String,
                                           skipSIPUserDatainFetchURL As Boolean, skipSIPUserPWDinFetchURL As Boolean, activeACS As Boolean,
                                           acsUsername As String, acsPassword As String, isFromRequestURL As Boolean, moreParams As String) As Byte()
            Dim values As New List(Of String) From {
                "\Brand\BrandID=" & brandID,
                "\Brand\CheckExeName=" & checkExeName,
                "\CompilerValue\LicenseValidation\Enabled=" & Bit(licenseValidation),
                "\WebApp\ParamSalt=" & paramSalt,
                "\WebApp\FetchUrlSequence=" & CInt(fetchUrlSequence),
                "\WebApp\FromRequestURL=" & Bit(isFromRequestURL),
                "\CompilerValue\SkipSIPUserDatainFetchURL=" & Bit(skipSIPUserDatainFetchURL),
                "\CompilerValue\SkipSIPUserPWDinFetchURL=" & Bit(skipSIPUserPWDinFetchURL),
                "\ProjectSpecial\ACSAuth\Enabled=" & Bit(activeACS)}
            If acsUsername > "" Then values.Add("\ProjectSpecial\ACSAuth\Username=" & acsUsername)
            If acsPassword > "" Then values.Add("\ProjectSpecial\ACSAuth\Password=" & acsPassword)

            Dim paramsE As String = Queries.Params.GetParams(schemeGUID, "", ParamsTypes.Non_Standard_Parameters, MessageTypes.All)
            Dim paramsG As String = Queries.Params.GetParams(schemeGUID, "", ParamsTypes.Standard_Parameters, MessageTypes.All)
            Dim params As String = PhoneParams.MergeParams(paramsG, paramsE, moreParams, String.Join(vbLf, values))
            Return BuildAPR(err, params, schemeGUID, secureCrypt)
        End Function

        Private Shared Function Bit(value As Boolean) As String
            Return IIf(value, "1", "0")
        End Function

        ' Adds the scheme GUID and the crypt flag the phone sends back (sch, sc) and gets the bytes.
        Private Shared Function BuildAPR(ByRef err As String, params As String, schemeGUID As String, secureCrypt As Boolean) As Byte()
            params = PhoneParams.MergeParams(params, "\WebApp\SchemeGUID=" & schemeGUID & vbLf & "\WebApp\SecureCrypt=" & Bit(secureCrypt))
            Dim apr As Byte() = Nothing
            Try
                apr = HelpersNinjaTools.GenerateKeyBuffer(err, 0, XmlParamsReader.TemplateXmlPath, params)
            Catch ex As Exception
                err = ex.Message
            End Try
            If apr Is Nothing OrElse apr.Length = 0 Then
                If err = "" Then err = "APR buffer is empty!"
                Return Nothing
            End If
            Return apr
        End Function

        ' Deletes the temp folders of earlier builds; one written to in the last hour may be in use.
        Public Shared Sub RemoveOldTempFolder(softwareFolderPath As String)
            Dim tempDir As New DirectoryInfo(Path.Combine(softwareFolderPath, "Temp\"))
            If Not tempDir.Exists Then Return
            For Each di As DirectoryInfo In tempDir.GetDirectories()
                If di.LastWriteTime < Now.AddHours(-1) Then
                    Try
                        di.Delete(True)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End Sub

        Public Shared Sub CreateTempFolder(ByRef err As String, tempFolderPath As String)
            Try
                Directory.CreateDirectory(tempFolderPath)
            Catch ex As Exception
                err = ex.Message
            End Try
        End Sub
    End Class
End Namespace
