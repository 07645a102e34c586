Namespace HelpersAutoprov
    Public Class SystemConfig
        ' The setups folder named in the configuration data file; left as it was when unreadable.
        Public Shared Sub SetVariables(ByRef softwareFolder As String, configDataPath As String)
            Dim xml As Xml.XmlDocument = Config.ReadConfigData(configDataPath)
            If xml IsNot Nothing AndAlso xml.SelectSingleNode("/ConfigData/SetupsFolder") IsNot Nothing Then
                softwareFolder = xml.SelectSingleNode("/ConfigData/SetupsFolder").InnerText
            End If
        End Sub
    End Class
End Namespace
