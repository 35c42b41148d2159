''' <summary>Yubico OTP sign-in (YubiType "0") through the started validation stand-in.</summary>
Public Class YubicoOtpTests

    Public Sub New()
        ' Each test starts from the sample store, so Audit and DebugInfo rows left by earlier
        ' tests don't reach these assertions.
        ScratchStore.Reset()
    End Sub

    ''' <summary>A new OTP: the public ID and 32 random modhex characters.</summary>
    Private Shared Function NewOtp(ByVal PublicID As String) As String
        ' Each random byte mod 16 picks a modhex letter, so the OTP is 12 plus 32, 44 characters,
        ' within the 32 to 48 the validation service accepts.
        Return PublicID & New String(Array.ConvertAll(RandomNumberGenerator.GetBytes(32), Function(b) "cbdefghijklnrtuv"(b Mod 16)))
    End Function

    <Fact>
    Public Sub FreshOtpSignsInAndTheSameOtpAgainIsRefused()
        ' The same OTP is used twice: the first sign-in spends it, and the second gets
        ' REPLAYED_OTP from the service.
        Dim otp As String = NewOtp("cccccckdvfeg")
        Assert.Equal("/default.aspx?site=2", WebUtility.UrlDecode(New Site("yubico").SignIn(otp, "?site=2")("pageRedirect|")))
        Assert.Contains("Login Attempt Succeeded", Rows("Audit", "Activity"))
        Assert.NotEqual("", GetValue("LastLoginDate", "yubico"))

        Dim status As String = WebUtility.HtmlDecode(New Site("yubico").SignIn(otp)("updatePanel|StatusLabelPanel"))
        Assert.Matches(">Login failed - Error = otp=" & otp & "\s+nonce=\w+\s+t=\S+\s+status=REPLAYED_OTP\s+h=\S+\s*<", status)
        Assert.Contains("status=REPLAYED_OTP", Rows("DebugInfo", "Message").Single())
    End Sub

    <Fact>
    Public Sub OtpOfAnotherPublicIdFailsBeforeTheService()
        Dim status As String = New Site("yubico").SignIn(NewOtp("ccccccbbbbbb"))("updatePanel|StatusLabelPanel")
        Assert.Contains(">First 12 characters of OTP does not match what&#39;s stored for the user.<", status)
        ' The public-ID check refuses the OTP before any request reaches the service, so nothing
        ' is written to DebugInfo.
        Assert.Empty(Rows("DebugInfo", "Message"))
    End Sub

    <Fact>
    Public Sub RequestSignedWithAnotherKeyFailsTheSignatureCheck()
        SetValue("YubicoSecretKey", Convert.ToBase64String(RandomNumberGenerator.GetBytes(20)))
        Dim status As String = New Site("yubico").SignIn(NewOtp("cccccckdvfeg"))("updatePanel|StatusLabelPanel")
        Assert.Contains(">Login failed - Error = The HMAC signature verification failed.<", status)
    End Sub

End Class
