' Turns the query string of a provisioning poll request into typed fields, decrypting the
' protected values with a salt chosen per scheme. The constructor reads the raw parameters, then
' swaps in a brand-specific salt from the "Application_BrandParamSalts" application list when the
' scheme matches. Only after that does it decrypt LICID and the license key, so the salt lookup
' must come first. Finally, LICID is split by LICID.ParseLICID and the profile is loaded for the
' scheme.
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Common

Namespace HelpersAutoprov
Public Class IncomingParams

    Public Class Poll

        Public SaltKey As String

        Public LICID As String
        Public LICID_Left As String
        Public LCID As Integer
        Public SchemeGUID As String
        Public AccountGUID As String
        Public LicenseKey As String
        Public SecureCrypt As Boolean
        Public IsDemo As Boolean

        Public ACSUsername As String
        Public ACSPassword As String

        Public Profile As AutoprovLibs.v2.Structures.AutoprovProfile

        Public Sub New(ByVal queryString As System.Collections.Specialized.NameValueCollection, ByVal LicenseSaltKey As String)

            SaltKey = LicenseSaltKey

            LICID = queryString("lic")
            SchemeGUID = queryString("sch")
            AccountGUID = queryString("acc")
            LicenseKey = queryString("aid")
            LCID = 1033
            ' Missing parameters compare as unequal to "1", so both flags default to False.
            SecureCrypt = queryString("sc") = "1"
            IsDemo = queryString("isdemo") = "1"

            ACSUsername = queryString("acs_username")
            ACSPassword = queryString("acs_password")

            If IsNumeric(queryString("lcid")) Then
                LCID = CType(queryString("lcid"), Integer)
            End If

            Dim brands As List(Of AutoprovLibs.v2.Structures.BrandParamSalt) = Web.HttpContext.Current.Application("Application_BrandParamSalts")

            If brands IsNot Nothing Then

                Web.HttpContext.Current.Application.Lock()

                For Each brand As AutoprovLibs.v2.Structures.BrandParamSalt In brands
                    If SchemeGUID = brand.SchemeGUID Then
                        SaltKey = brand.SaltKey
                        Exit For
                    End If
                Next

                Web.HttpContext.Current.Application.UnLock()

            End If

            ' A Nothing or empty LICID fails this test. A non-numeric value is taken as encrypted.
            ' Any '+' arrives decoded as a space in a query string, so it is restored before
            ' decrypting, and a result that is still not numeric is blanked.
            If LICID > "" Then
                If Not CheckInput(LICID, HelpersObnorelPublic.Enums.CheckInputType.Numeric) Then
                    LICID = HelpersNinjaTools.DecryptString(Replace(LICID, " ", "+"), SaltKey)
                    If Not CheckInput(LICID, HelpersObnorelPublic.Enums.CheckInputType.Numeric) Then
                        LICID = ""
                    End If
                End If
            End If

            HelpersAutoprov.LICID.ParseLICID(LICID, LICID_Left)

            LicenseKey = HelpersNinjaTools.DecryptString(LicenseKey, SaltKey)

            Profile = Profiles.GetProfile(SchemeGUID)

        End Sub

    End Class

End Class
End Namespace
