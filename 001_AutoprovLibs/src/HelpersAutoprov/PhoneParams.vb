Namespace HelpersAutoprov
    ''' <summary>
    ''' A params text of name=value lines as a list; lines without "=" are left out.
    ''' </summary>
    Public Class PhoneParams
        Public Class AprParam
            Public Name, Value As String
        End Class

        Public AprParams As New List(Of AprParam)

        Public Sub New(params As String)
            For Each line As String In Split(Replace("" & params, vbCr, ""), vbLf)
                If line.IndexOf("=") > 0 Then
                    AprParams.Add(New AprParam With {.Name = line.Substring(0, line.IndexOf("=")), .Value = line.Substring(line.IndexOf("=") + 1)})
                End If
            Next
        End Sub

        ''' <summary>
        ''' The scheme's standard params (paramsG), overwritten by its own params (paramsE), then by
        ''' moreParams.
        ''' </summary>
        Public Shared Function GetDbAprParams(paramsE As String, paramsG As String, moreParams As String) As List(Of AprParam)
            Return New PhoneParams(MergeParams(paramsG, paramsE, moreParams)).AprParams
        End Function

        ' Each text overwrites the same names in the texts before it (XmlParams2.overwriteParams).
        Friend Shared Function MergeParams(ParamArray texts() As String) As String
            Dim result As String = ""
            For Each text As String In texts
                result = XmlParams2.overwriteParams(result, Replace(Replace("" & text, vbCrLf, vbLf), vbLf, Environment.NewLine)).ToString
            Next
            Return result
        End Function
    End Class
End Namespace
