Namespace HelpersAutoprov
    ''' <summary>
    ''' What a license says: its modules, branding and signing rights and its brands.
    ''' </summary>
    Public Class XLicense
        Public Class Enums
            Public Enum Modules
                Autoprovisioning = 1
                ACS_Provisioning = 2
            End Enum
        End Class

        Public Class LicBrand
            Public BrandID As Integer
            Public BrandName As String
            Public Enabled As Boolean
        End Class

        Public Class Lic
            Public enableBranding, enableSignSoftware As Boolean
            Public Modules As New List(Of Enums.Modules)
            Public Brands As New List(Of LicBrand)
        End Class

        ' True only when the license holds the module.
        Public Shared Function ModuleIsenabled(license As Lic, licModule As Enums.Modules) As Boolean
            Return license IsNot Nothing AndAlso license.Modules IsNot Nothing AndAlso license.Modules.Contains(licModule)
        End Function
    End Class
End Namespace
