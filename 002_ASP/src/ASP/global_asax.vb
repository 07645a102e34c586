Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class global_asax
        Inherits Global.System.Web.HttpApplication

        Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
            ' No licence is loaded anywhere, so the pages check against an empty one.
            Application("Application_License") = New HelpersAutoprov.XLicense.Lic
            HelpersObnorelPublic.SQL2.Connections = AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(True)
        End Sub

    End Class

End Namespace
