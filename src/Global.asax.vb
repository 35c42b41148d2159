Imports Passwordstate

Public Class Global_asax
    Inherits HttpApplication

    ''' <summary>
    ''' Leaves in the session what the larger program's earlier sign-in steps would: the settings,
    ''' no failures yet, and the account that the web server signed in.
    ''' </summary>
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        SystemSetting.QuerySystemSettings()
        Session("LoginFailureCount") = 0
        Session("UserID") = Request.ServerVariables("REMOTE_USER")
    End Sub

End Class

Namespace ASP
    ''' <summary>The name ASP.NET gives the class it compiles from Global.asax, for the build.</summary>
    Public Class global_asax
        Inherits Global.Global_asax
    End Class
End Namespace
