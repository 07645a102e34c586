Imports System.Configuration

Namespace Consts
    ''' <summary>
    ''' The site's appSettings (web.config); a missing key gives "" or False.
    ''' </summary>
    Public Class ConfigManager
        ''' <summary>
        ''' Concatenating with "" turns a missing key, which AppSettings returns as Nothing, into
        ''' "". So no property of this class returns Nothing.
        ''' </summary>
        Private Shared Function Setting(key As String) As String
            Return "" & ConfigurationManager.AppSettings(key)
        End Function

        ' "true" (any case) or "1" is True.
        Private Shared Function Flag(key As String) As Boolean
            ' "True" lowercases to "true", which gives True. "yes", "" and " 1" give False,
            ' because "1" must match exactly, with no trimming.
            Return LCase(Setting(key)) = "true" Or Setting(key) = "1"
        End Function

        Public Shared ReadOnly Property CONFIG_DATA_PATH As String
            Get
                ' GetAppConfiguration loads this path. An empty or missing value makes the load
                ' fail, so that method returns False.
                Return Setting("CONFIG_DATA_PATH")
            End Get
        End Property

        Public Shared ReadOnly Property LOG_REQUESTS As Boolean
            Get
                Return Flag("LOG_REQUESTS")
            End Get
        End Property

        Public Shared ReadOnly Property LOG_REQUESTS_ACS As Boolean
            Get
                Return Flag("LOG_REQUESTS_ACS")
            End Get
        End Property

        Public Shared ReadOnly Property LOG_REQUESTS_FOLDER As String
            Get
                Return Setting("LOG_REQUESTS_FOLDER")
            End Get
        End Property
    End Class
End Namespace
