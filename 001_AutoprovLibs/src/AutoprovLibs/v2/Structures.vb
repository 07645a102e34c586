Namespace AutoprovLibs.v2.Structures
    ''' <summary>
    ''' The application settings kept in config.ini (XmlSerializer, root "NinjaAutoprov").
    ''' </summary>
    Public Class Config
        ''' <summary>
        ''' XmlSerializer writes these public fields as elements; an element missing from config.ini
        ''' leaves its field at the type default, False or 0.
        ''' </summary>
        Public AppInit, AppCheckDB, AutoBackup, DbBackupEnabled, LogLicenseValidation, LogSoftwareSign, LogSoftwarePatchInfo As Boolean
        Public AutoBackupTimer, PollCounterTimer, DbBackupTimer, DbBackupMaxCount As Integer
        ''' <summary>
        ''' Both lists start empty, so when config.ini has no entries of either kind they can still
        ''' be iterated without a null check.
        ''' </summary>
        Public dbConnections As New List(Of dbConnection)
        Public ServerSyncs As New List(Of ServerSync)
        ' the password of the code-signing certificate, which signtool is given
        Public SignCertificatePassword As String = "CERTIFICATE_PASSWORD"

        Public Class dbConnection
            Public Index As Integer
            Public ID, Type, ConnectionString As String
        End Class

        Public Class ServerSync
            Public Enabled, IsBgTask, SaveXmlResults As Boolean
            ''' <summary>
            ''' XmlSerializer stores an enum by its member name, so this element holds
            ''' PhoneLicensesSync rather than 1.
            ''' </summary>
            Public Type As AutoprovConsts.SyncServiceType
            ''' <summary>
            ''' TimeStamp is kept as text; a new config.ini gets the one in
            ''' Consts.Config.Sync.PhoneLicenses.
            ''' </summary>
            Public TimeStamp, Description As String
            Public BgTaskTimerInMinutes As Integer
            Public XmlResultsFolder As String
        End Class
    End Class

    ' Rows of the database tables; each field is named as its column.
    Public Class DB
        ''' <summary>
        ''' Profiles.GetAllProfiles builds one of these from each row of the schemes table. The
        ''' field names have to match the column names exactly.
        ''' </summary>
        Public Class Scheme
            Public GUID, phoneId, Description, setupTemplate As String
            Public isBrand, ACSActive As Boolean
            Public brandId As Integer
            Public fetchUrlSequence As AutoprovConsts.fetchUrlSequence
        End Class

        Public Class File
            Public FileName As String
            Public FileBytes As Byte()
        End Class

        Public Class AccountCredentials
            Public accountGUID, Username, Password As String
            Public CredentialsIndex As Integer
        End Class
    End Class

    Public Class AutoprovProfile
        Public Scheme As DB.Scheme
        ''' <summary>
        ''' The merged name/value list that PhoneParams.GetDbAprParams returns, in the order of the
        ''' merged text.
        ''' </summary>
        Public AprParams As List(Of HelpersAutoprov.PhoneParams.AprParam)
    End Class

    Public Class BrandParamSalt
        Public SchemeGUID, SaltKey As String
    End Class
End Namespace
