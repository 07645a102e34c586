Namespace HelpersAutoprov
    ''' <summary>
    ''' The configuration data file (Consts.ConfigManager.CONFIG_DATA_PATH), e.g. config_data.xml.
    ''' </summary>
    Public Class Config
        ' Nothing when the file is missing or not XML.
        Friend Shared Function ReadConfigData(configDataPath As String) As Xml.XmlDocument
            ' Every exception becomes Nothing: a missing file, a bad path, malformed XML or denied
            ' access. Callers therefore cannot tell which one happened.
            Try
                Dim xml As New Xml.XmlDocument
                xml.Load(configDataPath)
                Return xml
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads the Organization section; False when the file or the section can't be read.
        ''' </summary>
        Public Shared Function GetAppConfiguration(ByRef organizationName As String, ByRef organizationID As String, ByRef maxAgents As Integer, ByRef maxAccounts As Integer,
                                                   ByRef maxSchemes As Integer, ByRef maxGroups As Integer, ByRef maxPhones As Integer, ByRef maxMessages As Integer) As Boolean
            Dim xml As Xml.XmlDocument = ReadConfigData(Consts.ConfigManager.CONFIG_DATA_PATH)
            Dim org As Xml.XmlNode = Nothing
            ' A missing file and a missing Organization section both leave org as Nothing, so both
            ' take the same False path.
            If xml IsNot Nothing Then org = xml.SelectSingleNode("/ConfigData/Organization")
            ' On False none of the ByRef arguments is assigned, so the caller keeps the values it
            ' passed in.
            If org Is Nothing Then Return False
            ' A missing child element reads as "", and the Val calls below turn that into 0.
            Dim value = Function(name As String) If(org.SelectSingleNode(name) Is Nothing, "", org.SelectSingleNode(name).InnerText)
            organizationName = value("Name")
            organizationID = value("ID")
            ' Val reads only the leading number. "25 agents" gives 25, "abc" or "" gives 0, and
            ' "12.7" gives 12.7, which becomes 13 on conversion to Integer. A value outside the
            ' Integer range throws OverflowException, which this method does not catch.
            maxAgents = Val(value("MaxAgents"))
            maxAccounts = Val(value("MaxAccounts"))
            maxSchemes = Val(value("MaxSchemes"))
            maxGroups = Val(value("MaxGroups"))
            maxPhones = Val(value("MaxPhones"))
            maxMessages = Val(value("MaxMessages"))
            Return True
        End Function
    End Class
End Namespace
