Namespace Passwordstate

    Public Class Authenticate

        ''' <summary>Puts the sign-in page's settings and the user's YubiKey settings into the session.</summary>
        Public Shared Sub QueryUsersYubikeySettings(ByVal UserID As String)
            Dim data As Data.DataSet = Store.Read()
            Store.ToSession(data.Tables("Settings").Rows(0), "PageTitle", "DialogTitle", "DialogLogoFileName", "YubicoClientID", "YubicoSecretKey", "YubicoAPIUrl")
            Store.ToSession(Store.User(data, UserID), "YubiType", "YubiTOTPClockDrift", "YubiTOTPTimeStep", "YubiHOTPOTPDigits", "YubiHOTPUserCounter")
        End Sub

        ''' <summary>The user's secret key, or "" when there is none.</summary>
        Public Shared Function QueryYubiSecretKey(ByVal UserID As String) As String
            Dim user As Data.DataRow = Store.User(Store.Read(), UserID)
            If user Is Nothing Then Return ""
            Return user("YubiSecretKey").ToString()
        End Function

        Public Shared Sub UpdateUsersYubikeyTOTPClockDrift(ByVal UserID As String, ByVal ClockDrift As String)
            Store.UpdateUser(UserID, "YubiTOTPClockDrift", ClockDrift)
        End Sub

        Public Shared Sub UpdateUsersYubikeyHOTPCounter(ByVal UserID As String, ByVal Counter As String)
            Store.UpdateUser(UserID, "YubiHOTPUserCounter", Counter)
        End Sub

        ''' <summary>
        ''' Loads the user's account into the session and, with LoadSites, the sites they may edit.
        ''' The account comes from the store's user row; there is no directory here to query.
        ''' </summary>
        Public Shared Sub QueryADAuthenticationDetails(ByVal UserID As String, ByVal QueryDirectory As Boolean, ByVal LoadSites As Boolean)
            Dim user As Data.DataRow = Store.User(Store.Read(), UserID)
            HttpContext.Current.Session("UserName") = user("UserName").ToString()
            If LoadSites Then HttpContext.Current.Session("EditSites") = user("EditSites").ToString()
        End Sub

        ''' <summary>Counts the failed attempt in the session and records it as an audit row.</summary>
        Public Shared Sub SendFailedLoginAttemptAlert(ByVal UserID As String, ByVal AuthenticationType As String)
            HttpContext.Current.Session("LoginFailureCount") += 1
            Audit.AddAuditing("Login Attempt Failed", "Failed '" & AuthenticationType & "' login for UserID '" & UserID & "' from the IP Address '" & Common.GetIPAddress() & "'.", 0, 0)
        End Sub

    End Class

End Namespace
