Imports System.Web

Namespace ASP

    ''' <summary>
    ''' This is the runtime page class for ~/software.aspx. It builds on the code-behind class
    ''' software and adds file dependencies, culture setup and a long script timeout.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Friend Class software_aspx
        Inherits Global.software

        Private Shared __initialized As Boolean
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/software.aspx"
            ' The shared flag means only the first instance in the application domain builds the
            ' dependency list, and every later request reuses it.
            If Not __initialized Then
                ' An upper bound of 1 gives two elements, at indexes 0 and 1.
                Dim dependencies As String() = New String(1) {}
                dependencies(0) = "~/software.aspx"
                dependencies(1) = "~/software.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is in seconds, so 30,000,000 lets one request run about 347 days
            ' before ASP.NET aborts it.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' False means handlers such as Page_Load are not wired up by their names, so they
                ' must be attached explicitly.
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            ' The base initialization runs first, then the culture is set. After that the .aspx
            ' and .vb dependencies are registered, so changes to either file are noticed.
            MyBase.FrameworkInitialize()
            Me.InitializeCulture()
            Me.AddWrappedFileDependencies(__fileDependencies)
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 1739046585
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
