Imports System.IO

Namespace HelpersAutoprov
    Public Class XmlParamsReader
        ' The templates folder's res.xml: the parameter template of the phone software.
        Friend Shared ReadOnly TemplateXmlPath As String = Path.Combine("C:\NinjaAutoprovAppData\Templates\", "res.xml")

        ''' <summary>
        ''' res.xml as a DataSet. When it is missing, an empty one is written if createIfNotFound,
        ''' otherwise err is set and Nothing returned.
        ''' </summary>
        Public Shared Function ReadTemplateXml(createIfNotFound As Boolean, ByRef err As String) As DataSet
            Dim ds As New DataSet("res")
            Try
                If File.Exists(TemplateXmlPath) Then
                    Using stream As FileStream = File.OpenRead(TemplateXmlPath)
                        ds.ReadXml(stream)
                    End Using
                ElseIf createIfNotFound Then
                    Directory.CreateDirectory(Path.GetDirectoryName(TemplateXmlPath))
                    ds.WriteXml(TemplateXmlPath)
                Else
                    err = String.Format("File ""{0}"" does not exist!", TemplateXmlPath)
                    Return Nothing
                End If
            Catch ex As Exception
                err = ex.Message
                Return Nothing
            End Try
            Return ds
        End Function
    End Class
End Namespace
