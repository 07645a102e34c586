' Produces provisioning output for a phone scheme and picks a setup template file for a build,
' with separate branded and non-branded paths. GenerateAPR combines the scheme and license flags
' and calls SetValues to derive the brand file name, archive name, check exe name and validation
' flag from the line-break-delimited parameter text in paramsE. It then passes these to one of two
' Software.GenerateAPR overloads. The version helpers pack a dotted version into one integer so
' versions compare numerically. SetSoftwareTemplateInfo uses that integer to pick the newest exe
' in the templates folder when no exact version and build match.
Imports AutoprovLibs
Imports ObnorelFunctions
Imports AutoprovLibs.AutoprovConsts

Namespace HelpersAutoprov
    Public Class SoftwareNEW
        ''' <summary>
        ''' Fills the ByRef outputs in place. checkExeName is assigned only in the non-brand branch
        ''' and only when a file name is configured; otherwise it keeps whatever the caller passed
        ''' in. Empty brandFileName and archiveName fall back to the brand name looked up from
        ''' license.Brands, which this method indexes at position 0 without a count check.
        ''' </summary>
        Public Shared Sub SetValues(ByVal license As XLicense.Lic _
                            , ByVal isBrand As Boolean _
                            , ByVal brandID As Integer _
                            , ByVal params As String _
                            , ByRef brandFileName As String _
                            , ByRef archiveName As String _
                            , ByRef checkExeName As String _
                            , ByRef licenseValidation As Boolean)

            If isBrand Then
                'Settings for Brand
                'Check Exe and Brand Overwrite Template for Non Brand
                brandFileName = GetParamValue(params, "\Brand\CheckExeName", paramsListDelimiter.LineBreak)
                ' A VB string comparison with "" is true for any non-empty value, so this runs
                ' only when a name containing a dot is configured.
                If brandFileName > "" AndAlso brandFileName.IndexOf(".") > -1 Then
                    ' Right takes everything from the last dot on, including the dot. For
                    ' "App.exe" the length is 7 and the last dot is at 3, so this gives ".exe" (4
                    ' characters) and the name is cut to "App". For "App.config" the extension is
                    ' 7 characters long, so the name is kept whole.
                    Dim ext As String = Microsoft.VisualBasic.Right(brandFileName, brandFileName.Length - brandFileName.LastIndexOf("."))
                    If ext > "" AndAlso ext.Length = 4 Then
                        'partial assumes that there is an extension = 4 characters with a point (.exe)
                        brandFileName = Microsoft.VisualBasic.Left(brandFileName, brandFileName.LastIndexOf("."))
                    End If
                End If

                ' Only the exact text "1" enables validation; any other value, including an empty
                ' one, leaves it off.
                licenseValidation = "1" = GetParamValue(params, "\CompilerValue\LicenseValidation\Enabled", paramsListDelimiter.LineBreak)
            Else
                brandFileName = GetParamValue(params, "\CompilerValue\BrandFileName", paramsListDelimiter.LineBreak)
                If brandFileName > "" Then
                    ' For example, "Phone" becomes "Phone.exe"; the branded branch never sets this
                    ' value.
                    checkExeName = String.Format("{0}.exe", brandFileName)
                End If
                licenseValidation = False
            End If

            'also used as template to retrieve the correct exe file according sorted order
            archiveName = GetParamValue(params, "\CompilerValue\ArchiveName", paramsListDelimiter.LineBreak)

            'Default Value
            Dim brand As String = ""
            ' The scheme's brand id is compared with the first license brand. It is compared with
            ' the second brand only if that brand exists and is enabled. Any other id leaves brand
            ' empty, so the fallbacks below also stay empty.
            If brandID = license.Brands(0).BrandID Then
                brand = license.Brands(0).BrandName
            ElseIf license.Brands.Count > 1 AndAlso license.Brands(1).Enabled AndAlso brandID = license.Brands(1).BrandID Then
                brand = license.Brands(1).BrandName
            End If

            ' A configured value always takes priority over the license brand name.
            If brandFileName = "" Then
                brandFileName = brand
            End If

            If archiveName = "" Then
                archiveName = brand
            End If
        End Sub

        Public Shared Function GenerateAPR(ByVal license As XLicense.Lic _
                                        , ByVal templateVersion As Integer _
                                        , ByVal scheme As AutoprovLibs.v2.Structures.DB.Scheme _
                                        , ByVal paramsE As String _
                                        , ByVal paramsG As String _
                                        , ByVal moreParams As String _
                                        , ByVal isFromRequestURL As Boolean _
                                        ) As Byte()

            ' Both conditions must hold: the scheme must have ACS switched on and the license must
            ' include the ACS provisioning module.
            Dim activeACS As Boolean = scheme.ACSActive And ModuleIsenabled(license, XLicense.Enums.Modules.ACS_Provisioning)

            ' This parameter is used to configure how data will be replaced into PhoneTemplate when FetchURL request is executed (only when a URL exists)
            Dim fetchUrlSequence As fetchUrlSequence = scheme.fetchUrlSequence

            ' Branding needs both the scheme flag and the license flag, so the check at the branch
            ' below is already implied by isBrand.
            Dim isBrand As Boolean = scheme.isBrand And license.enableBranding
            Dim brandFileName As String = ""
            Dim archiveName As String = ""
            Dim checkExeName As String = ""
            Dim licenseValidation As Boolean = False
            ' Only paramsE is read for the brand, archive and validation settings; paramsG and
            ' moreParams do not affect these values.
            SetValues(license _
                        , isBrand _
                        , scheme.brandId _
                        , paramsE _
                        , brandFileName _
                        , archiveName _
                        , checkExeName _
                        , licenseValidation _
                        )

            Dim apr As Byte() = Nothing
            Dim err As String = ""

            If license.enableBranding And isBrand Then
                'parse params from reference and GenerateAPR
                Dim aprParams As List(Of PhoneParams.AprParam) = PhoneParams.GetDbAprParams(paramsE, paramsG, moreParams)
                ' The branded path merges all three parameter sources into one list and lets the
                ' callee read its settings from it. The values derived by SetValues are not passed
                ' on this path.
                apr = Software.GenerateAPR(err _
                                                                    , templateVersion _
                                                                    , False _
                                                                    , scheme.GUID _
                                                                    , aprParams _
                                                                    , license _
                                                                    )
            Else
                'parse params from reference and GenerateAPR : to generate SIPPASSWORD & XCAP for ALL PhoneModels
                Dim skipSIPUserDatainFetchURL As Boolean = "1" = GetParamValue(paramsE, "\CompilerValue\SkipSIPUserDatainFetchURL", paramsListDelimiter.LineBreak)
                Dim skipSIPUserPWDinFetchURL As Boolean = "1" = GetParamValue(paramsE, "\CompilerValue\SkipSIPUserPWDinFetchURL", paramsListDelimiter.LineBreak)

                Dim paramSalt As String = GetParamValue(paramsE, "\WebApp\ParamSalt", paramsListDelimiter.LineBreak)

                ' The non-brand path passes each setting separately. These include the check exe
                ' name, the validation flag, the salt and two skip flags, each flag true only when
                ' its parameter is exactly "1".
                apr = Software.GenerateAPR(err _
                                                , templateVersion _
                                                , False _
                                                , scheme.GUID _
                                                , scheme.brandId _
                                                , license _
                                                , fetchUrlSequence _
                                                , checkExeName _
                                                , licenseValidation _
                                                , paramSalt _
                                                , skipSIPUserDatainFetchURL _
                                                , skipSIPUserPWDinFetchURL _
                                                , activeACS _
                                                , "" _
                                                , "" _
                                                , isFromRequestURL _
                                                , moreParams)
            End If

            Return apr
        End Function

#Region "Version Info and Templates"
        ''' <summary>
        ''' Packs major*1,000,000 + minor*1,000 + build, so 6.5.3 becomes 6,005,003. The ordering
        ''' holds only while minor and build stay below 1000. The result stays within Integer range
        ''' only for a major part up to 2147.
        ''' </summary>
        Public Shared Function SoftwareVersionToInteger(versionInfo As System.Diagnostics.FileVersionInfo) As Integer
            Return versionInfo.FileMajorPart * 1000000 + versionInfo.FileMinorPart * 1000 + versionInfo.FileBuildPart
        End Function

        ''' <summary>
        ''' Parts that are missing or not numeric count as 0, and any fourth part is ignored. For
        ''' example, "6.5" gives 6,005,000 and "6.x.3" gives 6,000,003.
        ''' </summary>
        Public Shared Function SoftwareVersionToInteger(version As String) As Integer
            Dim tmp() As String = Split(version, ".")
            Dim versionNumber As Integer = 0
            If tmp.Length > 0 AndAlso IsNumeric(tmp(0)) Then
                versionNumber += CInt(tmp(0)) * 1000000
            End If
            If tmp.Length > 1 AndAlso IsNumeric(tmp(1)) Then
                versionNumber += CInt(tmp(1)) * 1000
            End If
            If tmp.Length > 2 AndAlso IsNumeric(tmp(2)) Then
                versionNumber += CInt(tmp(2))
            End If
            Return versionNumber
        End Function

        Public Shared Function EnableThisVersionToBeCompiled(version As String) As Boolean
            Return EnableThisVersionToBeCompiled(SoftwareVersionToInteger(version))
        End Function

        ''' <summary>
        ''' The threshold is 6,005,003, so "6.5.2" (6,005,002) is rejected and "6.5.3" or later is
        ''' accepted.
        ''' </summary>
        Public Shared Function EnableThisVersionToBeCompiled(version As Integer) As Boolean
            Dim minVersion As Integer = SoftwareVersionToInteger("6.5.3")
            Return version >= minVersion
        End Function

        ''' <summary>
        ''' setupTemplate is expected as "version/build"; only the first two slash-separated parts
        ''' are used. When no candidate file is found, templatePath and versionInt keep their
        ''' incoming values.
        ''' </summary>
        Public Shared Sub SetSoftwareTemplateInfo(setupTemplate As String, brandName As String, ByRef templatePath As String, ByRef versionInt As Integer)
            ' The folder is created if it is missing, so the GetFiles call below can run even
            ' before any template has been stored.
            Dim templateDirectory As New IO.DirectoryInfo("C:\NinjaAutoprovAppData\Templates\")
            If Not System.IO.Directory.Exists(templateDirectory.FullName) Then
                System.IO.Directory.CreateDirectory(templateDirectory.FullName)
            End If

            Dim c_Version As String = ""
            Dim c_Build As String = ""

            If setupTemplate > "" AndAlso setupTemplate.IndexOf("/") > -1 Then
                Dim templateInfo = Split(setupTemplate, "/")
                c_Version = templateInfo(0)
                c_Build = templateInfo(1)
            End If

            Dim lfi As New List(Of FileInformation)
            ' The search pattern can also return files with longer extensions that start with
            ' ".exe". The check below keeps only names that contain the brand, ignoring case, and
            ' end exactly in ".exe".
            For Each fi As IO.FileInfo In templateDirectory.GetFiles(String.Format("{0}*.exe", brandName), IO.SearchOption.TopDirectoryOnly)
                If fi.Name.ToLower().IndexOf(brandName.ToLower()) > -1 And fi.Extension.ToLower() = ".exe" Then
                    ' ProductVersion becomes Version and FileVersion becomes Build, and an exact
                    ' request must match both strings.
                    Dim versionInfo As FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fi.FullName)
                    lfi.Add(New FileInformation() _
                    With {.Name = fi.Name _
                    , .FullName = fi.FullName _
                    , .Version = versionInfo.ProductVersion.Trim() _
                    , .VersionInt = SoftwareVersionToInteger(versionInfo) _
                    , .Build = versionInfo.FileVersion.Trim() _
                    , .LastWriteTime = fi.LastWriteTime _
                    })
                End If
            Next
            Dim templateVersion As FileInformation = Nothing
            If c_Version > "" And c_Build > "" Then
                templateVersion = lfi.Find(Function(x) x.Version = c_Version And x.Build = c_Build)
            End If
            ' With no exact match, the highest VersionInt wins. Ties are broken by the Build text
            ' in descending string order, so "9" sorts ahead of "10".
            If templateVersion Is Nothing And lfi.Count > 0 Then
                'Then we take the max version
                templateVersion = lfi.OrderByDescending(Function(x) x.VersionInt).ThenByDescending(Function(x) x.Build)(0)
            End If

            If Not templateVersion Is Nothing Then
                templatePath = templateVersion.FullName
                versionInt = templateVersion.VersionInt
            End If
        End Sub

        ''' <summary>
        ''' Holds the details read from one candidate file; selection uses only Version, Build and
        ''' VersionInt.
        ''' </summary>
        Public Class FileInformation
            Public Property Name As String
            Public Property FullName As String
            Public Property Version As String
            Public Property VersionInt As Integer
            Public Property Build As String
            Public Property LastWriteTime As DateTime
        End Class
#End Region
    End Class
End Namespace
