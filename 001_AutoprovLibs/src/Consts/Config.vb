Namespace Consts
    ' Defaults that v2/Config.vb writes into a new config.ini.
    Public Class Config
        ''' <summary>
        ''' These are the values a new config.ini gives to its phone licenses ServerSync entry: its
        ''' TimeStamp, Description and XmlResultsFolder.
        ''' </summary>
        Public Class Sync
            Public Class PhoneLicenses
                Public Const TimeStamp As String = "1900-01-01T00:00:00"
                Public Const Description As String = "Phone licenses synchronisation"
                Public Const XmlResultsFolder As String = "C:\NinjaAutoprovAppData\Sync\PhoneLicenses\"
            End Class
        End Class
    End Class
End Namespace
