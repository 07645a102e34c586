Imports System.IO
Imports HelpersObnorelPublic
Imports System.Web

Namespace AutoprovLibs.v2
    Public Class Config
        Public Shared Function GetConfigFilePath() As String
            Return "C:\NinjaAutoprovAppData\config.ini"
        End Function

        ''' <summary>
        ''' Any exception is swallowed and turned into False, so False can mean the file was already
        ''' written but the application-state update failed.
        ''' </summary>
        Public Shared Function SaveConfig(configObj As Structures.Config) As Boolean
            Try
                Dim xmlDoc As Xml.XmlDocument = HelpersObnorelPublic.Data.GenericToXML(Of Structures.Config)(configObj, "NinjaAutoprov")
                xmlDoc.Save(GetConfigFilePath())
                Dim Context As HttpContext = HttpContext.Current
                Dim App As HttpApplicationState = Context.Application
                App("Application_Configuration") = configObj
                Return (True)
            Catch ex As Exception

            End Try

            Return (False)
        End Function

        ''' <summary>
        ''' saveConfigFile stays True whenever the file exists, including when the cached object is
        ''' returned, so the backup step below runs on nearly every call.
        ''' </summary>
        Public Shared Function GetConfig(forceReadFromFile As Boolean) As Structures.Config
            Dim Context As HttpContext = HttpContext.Current
            Dim App As HttpApplicationState = Context.Application
            Dim configObj As Structures.Config = App("Application_Configuration")

            Dim configFilePath As String = GetConfigFilePath()
            Dim createConfigFile As Boolean = False
            Dim saveConfigFile As Boolean = True

            If (configObj Is Nothing Or forceReadFromFile) Then
                Dim configFileInfo As New FileInfo(configFilePath)
                ' A missing file skips the backup, since there is nothing to copy, and goes
                ' straight to creating the default.
                If Not (configFileInfo.Exists) Then
                    createConfigFile = True
                    saveConfigFile = False
                Else
                    Try

                        Dim sXmlData As String = InOut.ReadTextData(configFilePath, "")
                        configObj = Data.XMLtoGeneric(Of Structures.Config)(sXmlData, "NinjaAutoprov")

                        If (configObj Is Nothing) Then createConfigFile = True
                    Catch ex As Exception
                        createConfigFile = True
                    End Try

                End If
            End If

            If (saveConfigFile) Then
                ' The extension is swapped for ".bkp.ini", so "C:\NinjaAutoprovAppData\config.ini"
                ' becomes "C:\NinjaAutoprovAppData\config.bkp.ini".
                Dim sConfigBackPath As String = String.Format("{0}.bkp.ini", configFilePath.Substring(0, configFilePath.LastIndexOf(".")))


                ' The copy is made only when no backup exists, so the backup keeps the first file
                ' it saw. Because this runs before the default is created, an unparsable file is
                ' copied aside before SaveConfig overwrites it.
                If (Not (New System.IO.FileInfo(sConfigBackPath).Exists)) Then
                    File.Copy(configFilePath, sConfigBackPath, True)
                End If

            End If

            If (createConfigFile = True) Then configObj = CreateNewDefaultConfig()
            App("Application_Configuration") = configObj
            Return (configObj)
        End Function

        ''' <summary>
        ''' The default has no database connections and a single disabled phone-license sync entry.
        ''' It is saved to disk and cached at once, and SaveConfig's result is ignored.
        ''' </summary>
        Private Shared Function CreateNewDefaultConfig() As Structures.Config
            Dim serverSyncList As New List(Of Structures.Config.ServerSync)
            With serverSyncList
                .Add(New Structures.Config.ServerSync With {.Enabled = False, .Type = AutoprovConsts.SyncServiceType.PhoneLicensesSync, .TimeStamp = Consts.Config.Sync.PhoneLicenses.TimeStamp, .Description = Consts.Config.Sync.PhoneLicenses.Description, .IsBgTask = False, .BgTaskTimerInMinutes = 2, .SaveXmlResults = False, .XmlResultsFolder = Consts.Config.Sync.PhoneLicenses.XmlResultsFolder})
            End With

            Dim ConfigObj As New Structures.Config With {.AppInit = False, .AppCheckDB = True, .dbConnections = New List(Of Structures.Config.dbConnection), .AutoBackup = False, .AutoBackupTimer = 0, .PollCounterTimer = 120, .DbBackupEnabled = True, .DbBackupTimer = 1440, .DbBackupMaxCount = 10, .LogLicenseValidation = False, .LogSoftwareSign = False, .LogSoftwarePatchInfo = False, .ServerSyncs = serverSyncList}
            SaveConfig(ConfigObj)
            Return (ConfigObj)
        End Function

        Public Class GenericConverters
            Public Shared Function ConvertDbConnections(forceReadFromFile As Boolean) As List(Of HelpersObnorelPublic.SQL2.DB_Connection)
                Dim configObj As Structures.Config = Config.GetConfig(forceReadFromFile)
                Dim myList As New List(Of HelpersObnorelPublic.SQL2.DB_Connection)
                ' Returns an empty list rather than Nothing when no configuration is available.
                If (Not configObj Is Nothing) Then
                    For Each oItem As Structures.Config.dbConnection In configObj.dbConnections
                        myList.Add(New SQL2.DB_Connection(oItem.Index, oItem.ID, oItem.Type, oItem.ConnectionString))
                    Next
                End If

                Return (myList)
            End Function
        End Class
    End Class
End Namespace
