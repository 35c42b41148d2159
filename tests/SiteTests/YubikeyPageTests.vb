''' <summary>The sign-in page's jobs, over HTTP against the started site, each on a fresh scratch store.</summary>
Public Class YubikeyPageTests

    ''' <summary>
    ''' These tests compute the totp and hotp users' codes from this secret, with Otp.NET's defaults
    ''' of SHA-1 and six digits.
    ''' </summary>
    Private Shared ReadOnly RfcSecret As Byte() = Convert.FromHexString("3132333435363738393031323334353637383930")
    Private Const Failed As String = "Login failed - Yubikey Password is incorrect."

    Public Sub New()
        ' A fresh store per test keeps changed settings and counters from leaking into the next
        ' test.
        ScratchStore.Reset()
    End Sub

    <Fact>
    Public Sub OpensWithTitleLogoAndBackgroundFromSettings()
        SetValue("DialogLogoFileName", "company.png")
        SetValue("BackgroundFileName", "wall.jpg")
        Dim html As String = New Site("totp").Open()
        Assert.Matches("<title>\s*Sign In\s*</title>", html)
        Assert.Contains("<span id=""DialogTitleLabel"">Sign In - YubiKey</span>", html)
        Assert.Contains("src=""/images/logos/company.png""", html)
        Assert.Contains("url('/images/logos/wall.jpg')", html)
        ' #1f3447 comes from the sample store's settings, unchanged through ReturnCSSStyling.
        Assert.Contains(".LoginDialogTitleBaseColor { background-color: #1f3447; color: white; }", html)
    End Sub

    ''' <summary>
    ''' Nothing as UserID edits the settings row, and a name edits that user's row; e.g.
    ''' MaintenanceMode True sends this non-admin page to the maintenance page.
    ''' </summary>
    <Theory>
    <InlineData("BuildNo", "", Nothing, "/")>
    <InlineData("AuthenticateUsingOption", "1", Nothing, "/logins/loginad.aspx?site=2")>
    <InlineData("MaintenanceMode", "True", Nothing, "/error/maintenancemode.aspx")>
    <InlineData("YubiSecretKey", "", "totp", "/logins/createyubikeysecretkey.aspx?site=2")>
    Public Sub RedirectsWhenThePageIsNotForTheUser(ByVal column As String, ByVal value As String, ByVal UserID As String, ByVal target As String)
        SetValue(column, value, UserID)
        Assert.Equal("redirect:" & target, New Site("totp").Open("?site=2"))
    End Sub

    <Fact>
    Public Sub LogonAnswersWithTheScriptThatPostsLogonButton2()
        Dim site As New Site("totp")
        site.Open()
        ' LogonButton only answers with a startup script; the sign-in runs when that script posts
        ' LogonButton2, as SignIn does.
        Assert.Equal("clickLogonButton2();", site.PostBack("LogonButton", "123456")("scriptStartupBlock|ScriptContentNoTags"))
    End Sub

    <Fact>
    Public Sub TotpCodeSignsInAndIsAudited()
        Dim reply = New Site("totp").SignIn(New Totp(RfcSecret).ComputeTotp(DateTime.UtcNow), "?site=2")
        Assert.Equal("/default.aspx?site=2", WebUtility.UrlDecode(reply("pageRedirect|")))
        Assert.Contains("Login Attempt Succeeded", Rows("Audit", "Activity"))
        Assert.NotEqual("", GetValue("LastLoginDate", "totp"))
        ' A code of the current 30-second step leaves the stored drift at 0.
        Assert.Equal("0", GetValue("YubiTOTPClockDrift", "totp"))
    End Sub

    <Fact>
    Public Sub TotpCodeThreeMinutesAheadStoresTheDriftStep()
        ' Without a site query the redirect goes to /; a code six 30-second steps ahead still
        ' signs in.
        Dim reply = New Site("totp").SignIn(New Totp(RfcSecret).ComputeTotp(DateTime.UtcNow.AddMinutes(3)))
        Assert.Equal("/", WebUtility.UrlDecode(reply("pageRedirect|")))
        Assert.Equal("2", GetValue("YubiTOTPClockDrift", "totp"))
    End Sub

    <Fact>
    Public Sub HotpCodeSignsInOnceWithinTheLookAheadWindowOnly()
        Assert.Equal("/", WebUtility.UrlDecode(New Site("hotp").SignIn(New Hotp(RfcSecret).ComputeHOTP(5))("pageRedirect|")))
        ' Counter 5 was accepted, so the stored counter becomes one past it.
        Assert.Equal("6", GetValue("YubiHOTPUserCounter", "hotp"))
        ' Code 5 is now behind the counter and is refused.
        Assert.Contains(Failed, New Site("hotp").SignIn(New Hotp(RfcSecret).ComputeHOTP(5))("updatePanel|StatusLabelPanel"))
        ' From counter 6, code 17 lies beyond the sample store's look-ahead window.
        Dim reply = New Site("hotp").SignIn(New Hotp(RfcSecret).ComputeHOTP(17))
        Assert.False(reply.ContainsKey("pageRedirect|"))
        Assert.Contains(Failed, reply("updatePanel|StatusLabelPanel"))
    End Sub

    <Fact>
    Public Sub FailedAttemptsAreShownCountedAndLockTheUserOut()
        ' With a limit of 2, the second failure in one session locks the user out.
        SetValue("BruteForceAttempts", "2")
        Dim site As New Site("totp")
        Dim reply = site.SignIn("000000")
        Assert.Contains("color:Red;", reply("updatePanel|StatusLabelPanel"))
        Assert.Contains(">" & Failed & "<", reply("updatePanel|StatusLabelPanel"))
        Assert.Contains("Failed 'Yubikey Authentication' login for UserID 'totp' from the IP Address '127.0.0.1'.", Rows("Audit", "Description"))
        Assert.Equal("/error/bruteforcelockout.aspx", WebUtility.UrlDecode(site.SignIn("000000")("pageRedirect|")))
        ' The same Site keeps its session cookie, and the count lives in that session, so a plain
        ' open also redirects.
        Assert.Equal("redirect:/error/bruteforcelockout.aspx", site.Open())
    End Sub

    <Fact>
    Public Sub SixTimerTicksAfterAFailurePutTheStatusBackAndStopTheTimer()
        Dim site As New Site("totp")
        ' RadScriptManager reports each Timer on an async postback as [enabled,interval].
        Assert.Equal("[true,1000]", site.SignIn("000000")("dataItemJson|Timer1"))
        For tick As Integer = 1 To 5
            Assert.Contains(Failed, site.PostBack("Timer1")("updatePanel|StatusLabelPanel"))
        Next
        ' The sixth tick puts back the waiting status and disables the timer.
        Dim reply = site.PostBack("Timer1")
        Assert.Contains(">Status: Awaiting Login<", reply("updatePanel|StatusLabelPanel"))
        Assert.Equal("[false,1000]", reply("dataItemJson|Timer1"))
    End Sub

End Class
