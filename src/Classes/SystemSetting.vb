Namespace Passwordstate

    Public Class SystemSetting

        Public Shared Sub QuerySystemSettings()
            Dim settings As Data.DataRow = Store.Settings()
            Store.ToSession(settings, "BuildNo", "AuthenticateUsingOption", "BackgroundFileName", "TOTPMaxClockDrift", "HOTPLookAheadWindowSize")
            HttpContext.Current.Session("BruteForceAttempts") = CInt(settings("BruteForceAttempts"))
        End Sub

        ''' <summary>
        ''' Sends the user to the maintenance page while the settings have maintenance mode on; an
        ''' administration page passes True and stays open.
        ''' </summary>
        Public Shared Sub CheckMaintenanceModeStatus(ByVal AdminPage As Boolean)
            If CBool(Store.Settings()("MaintenanceMode")) AndAlso Not AdminPage Then
                HttpContext.Current.Response.Redirect("/error/maintenancemode.aspx", True)
            End If
        End Sub

    End Class

End Namespace
