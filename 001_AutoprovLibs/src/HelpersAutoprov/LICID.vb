' Normalises phone LICID strings and resolves a phone's status from an activation key, matching
' the full LICID first and then its left part.
Imports HelpersObnorelPublic
Imports AutoprovLibs.v1.KeysLicense.Autoprovisioning
Imports HelpersAutoprov.Enums

Namespace HelpersAutoprov
Public Class LICID

    ''' <summary>
    ''' Splits at the last dash: "12-34-0000" sets both LICID and LICID_Left to "12-34", while
    ''' "12-34-56" keeps LICID and sets LICID_Left to "12-34". Without a dash, LICID_Left is left
    ''' unchanged.
    ''' </summary>
    Public Shared Sub ParseLICID(ByRef LICID As String, ByRef LICID_Left As String)

        If LICID > "" Then

            If LICID.Contains("-") Then

                Dim JigParts As String() = Split(LICID, "-")

                If JigParts(JigParts.Length - 1) = "0000" Then
                    LICID = LICID.Substring(0, LICID.LastIndexOf("-"))
                    LICID_Left = LICID
                Else
                    LICID_Left = LICID.Substring(0, LICID.LastIndexOf("-"))
                End If

            End If

        End If

    End Sub

    Public Shared Function GetPhoneStatus(ByVal activationKey As JugglerKey, ByVal LICID As String, ByVal LICID_Left As String) As PhoneStatus

        Dim PhoneStatus As PhoneStatus = PhoneStatus.NotSet

        If activationKey IsNot Nothing Then

            Dim ExactPhoneID As JugglerKey.JugglerKeyPhoneID = activationKey.PhoneIDs.Find(Function(x) x.PhoneID = LICID)

            If ExactPhoneID IsNot Nothing Then
                PhoneStatus = ExactPhoneID.PhoneStatus
            Else
                ' A match on the left part alone means the key holds the shorter form. The stored
                ' phone ID is therefore rewritten to the full LICID before its status is returned,
                ' and NotSet remains when nothing matches.
                Dim LeftPhoneID As JugglerKey.JugglerKeyPhoneID = activationKey.PhoneIDs.Find(Function(x) x.PhoneID = LICID_Left)
                If LeftPhoneID IsNot Nothing Then
                    'found the older LICID (without 0000), update the LicKey
                    Queries.Licensing.UpdatePhoneID(activationKey.LicenseKey, LICID_Left, LICID)
                    PhoneStatus = LeftPhoneID.PhoneStatus
                End If
            End If

        End If

        Return PhoneStatus

    End Function

End Class
End Namespace
