Imports System
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Net
Imports System.Text
Imports System.Web
Imports OathNet
Imports Telerik.Web.UI
Imports System.Web.UI
Imports Passwordstate


Partial Class logins_yubikey
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Kept in the session, so each user's failures and timer ticks act on their own Counter.
    ''' </summary>
    Public Property Counter As Integer
        Get
            Return CInt(Session("Counter"))
        End Get
        Set(value As Integer)
            Session("Counter") = value
        End Set
    End Property



    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' Every check below runs on first load only; postbacks go straight to the button handlers.
        If Page.IsPostBack = False Then

            ' Session.Timeout is in minutes, so this is 24 hours.
            Session.Timeout = 1440 ' Extend the session timeout so we don't lose the session variables  

            Dim litHeadString As String = Environment.NewLine
            litHeadString &= Common.ReturnCSSStyling()


            ' Set custom logon logo
            If Not Session("BackgroundFileName") Is Nothing AndAlso Session("BackgroundFileName") <> "" Then
                Dim BackgroundStyle As String = "<style type=""text/css"">body { background: url('/images/logos/" & Session("BackgroundFileName") & "') no-repeat center center fixed; -webkit-background-size: cover; -moz-background-size: cover; -o-background-size: cover; background-size: cover; }</style>"
                litHeadString &= BackgroundStyle
            End If

            litHead.Text = litHeadString


            SystemSetting.CheckMaintenanceModeStatus(False)

            ' Redirect without a second argument ends the response, so nothing after it runs when
            ' the earlier sign-in steps did not fill the session.
            If Session("BuildNo") = "" Then Response.Redirect("/")

            If Session("InitialADAuthOkay") = "False" Then Response.Redirect("/")

            CheckCorrectAuthenticationPage()

            ' Lockout is checked before the secret key lookup, so a locked-out user never reaches
            ' code entry.
            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then ' User has been locked out, so redirect them to an error page..
                System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            Dim SecretCode As String = CheckYubikeySecretKeyExists()
            If SecretCode = "" Then
                ' Redirect the user to setup a secret code
                System.Web.HttpContext.Current.Response.Redirect("/logins/createyubikeysecretkey.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Else
                ' We'll use this later for ensuring that the first 12 characters of their Yubikey OTP matches their secret code
                Session("YubiSecretKey") = SecretCode
            End If

            ' PageTitle, DialogTitle and DialogLogoFileName, read below, are expected to be filled
            ' by this call; DialogLogoFileName.ToString() throws if that value is still Nothing.
            Authenticate.QueryUsersYubikeySettings(Session("UserID")) ' This will populate a bunch of key Session variables for the user

            Page.Title = HttpUtility.HtmlEncode(Session("PageTitle"))
            DialogTitleLabel.Text = HttpUtility.HtmlEncode(Session("DialogTitle"))

            If Session("DialogLogoFileName").ToString() <> "" Then ' Check to see if they've setup a logo

                Logo.Attributes("src") = "/images/logos/" & Session("DialogLogoFileName").ToString()

            End If

            YubiKeyPassword.Focus()

        End If

    End Sub


    ''' <summary>
    ''' Registered under the key CloseWindow; ScriptManager ignores a second script with the same
    ''' type and key in one response. The code itself is checked in LogonButton2_Click.
    ''' </summary>
    Protected Sub LogonButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogonButton.Click

        Dim myScript As String = "clickLogonButton2();"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "CloseWindow", myScript, True)

    End Sub


    ''' <summary>
    ''' Every option except "23", this page's own flow, redirects and keeps the query string. "23"
    ''' and unknown values fall through and the page loads.
    ''' </summary>
    Sub CheckCorrectAuthenticationPage()

        Select Case CStr(Session("AuthenticateUsingOption"))
            Case "1"
                ' AD Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/loginad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "2"
                ' Google Authentication Flow (non-SAML)
                System.Web.HttpContext.Current.Response.Redirect("/logins/googlead.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "3"
                ' SecurID Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/securidad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "4"
                ' Scramble Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/scramblead.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "5"
                ' Google Authentication Flow (without AD authentication first)
                System.Web.HttpContext.Current.Response.Redirect("/logins/google.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "6"
                ' SecurID Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/securid.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "7"
                ' Scramble Authentication Flow (without AD authentication first)
                System.Web.HttpContext.Current.Response.Redirect("/logins/scramble.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "8"
                ' Password Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/password.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "9"
                ' Pin Code Flow - With AD Auth First
                System.Web.HttpContext.Current.Response.Redirect("/logins/temppincodead.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "10"
                ' Pin Code Flow - Without AD Auth First
                System.Web.HttpContext.Current.Response.Redirect("/logins/temppincode.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "11"
                ' AuthAnvil Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/authanvilad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "12"
                ' AuthAnvil Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/authanvil.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "13"
                ' Duo Authentication Flow (using AD)
                System.Web.HttpContext.Current.Response.Redirect("/logins/duoad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "14"
                ' Duo Authentication Flow (without AD Authentication)
                System.Web.HttpContext.Current.Response.Redirect("/logins/duo.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "15"
                ' SafeNet Authentication Flow (using AD)
                System.Web.HttpContext.Current.Response.Redirect("/logins/safenetad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "16"
                ' SafeNet Authentication Flow (without AD)
                System.Web.HttpContext.Current.Response.Redirect("/logins/safenet.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "17"
                ' OneLogin OTP Authentication Flow
                System.Web.HttpContext.Current.Response.Redirect("/logins/otpad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "18"
                ' OneLogin OTP Authentication Flow (without AD Authentication)
                System.Web.HttpContext.Current.Response.Redirect("/logins/otp.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "19"
                ' Local End User account
                System.Web.HttpContext.Current.Response.Redirect("/default.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "20"
                ' Radius Authentication Flow (using AD)
                System.Web.HttpContext.Current.Response.Redirect("/logins/radiusad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "21"
                ' Radius Authentication Flow (without AD Authentication)
                System.Web.HttpContext.Current.Response.Redirect("/logins/radius.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "22"
                ' Yubikey Authentication Flow  (with AD Authentication)
                System.Web.HttpContext.Current.Response.Redirect("/logins/yubikeyad.aspx?" & System.Web.HttpContext.Current.Request.QueryString.ToString(), True)
            Case "23"
                ' Yubikey Authentication Flow  (without AD Authentication)

        End Select

    End Sub


    ''' <summary>
    ''' YubiType picks one path; any value other than "0", "1" or "2" does nothing and records no
    ''' failure.
    ''' </summary>
    Protected Sub LogonButton2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogonButton2.Click

        ' Validate MFA Details

        If System.Web.HttpContext.Current.Session("YubiType") = "0" Then
            YubicoOTPAuthentication(Session("YubicoClientID"), Session("YubicoSecretKey"), Session("YubicoAPIUrl"), YubiKeyPassword.Text)
        End If

        If System.Web.HttpContext.Current.Session("YubiType") = "1" Then
            TOTPAuthentication()
        End If

        If System.Web.HttpContext.Current.Session("YubiType") = "2" Then
            HOTPAuthentication()
        End If

    End Sub

    Sub YubicoOTPAuthentication(ByVal ClientID As String, ByVal APIKey As String, ByVal YubicoAPIUrl As String, MyYubiKeyPassword As String)

        Dim ErrorMessage As String = ""
        Dim Successfull As Boolean = False
        Dim ErrorInfo As String = ""
        Dim IPAddress As String = ""

        ' Left returns the whole string when it has fewer than 12 characters, so a short entry is
        ' compared as is. When the prefix differs, no request is sent to the service.
        Dim FirstTwelveCharsMatch As Boolean = False

        ' Firstly, let's check the first 12 characters of OTP matches what's stored for the user
        If Left(MyYubiKeyPassword, 12) = Session("YubiSecretKey") Then
            FirstTwelveCharsMatch = True
        Else
            ErrorInfo = "First 12 characters of OTP does not match what's stored for the user."
        End If


        If FirstTwelveCharsMatch Then

            ' From: http://forum.developers.yubico.com/t/example-call-to-cloud-verification-service-in-c/1091

            ' Enable TLS 1.2
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Dim nonce As String = GenerateNonce() 'make something up with 16++ random alphanumeric chars
            ' Throws FormatException when the stored API key is not valid base64.
            Dim apiKeyBytes As Byte() = Convert.FromBase64String(APIKey)

            ' The keys id, nonce and otp are in alphabetical order, the same ordering
            ' IsAuthenticResponse uses when it rebuilds a signed string.
            Dim message As String = "id=" + ClientID + "&nonce=" + nonce + "&otp=" + MyYubiKeyPassword
            ' Base64 output can contain "+", "/" and "=", which must be escaped to survive in the
            ' query string.
            Dim encodedSignature As String = Uri.EscapeDataString(DoSignature(message, apiKeyBytes))
            Dim requestUrl As String = YubicoAPIUrl & "?" & message & "&h=" & encodedSignature

            Using client As HttpClient = New HttpClient()
                ' Result blocks the request thread until the reply arrives; a network failure surfaces
                ' here as an AggregateException.
                Using httpResponse As HttpResponseMessage = client.GetAsync(requestUrl).Result

                    Dim responseMessage As String = ""
                    ' Any status other than 200 counts as a wrong password and writes no debug entry.
                    If httpResponse.StatusCode = HttpStatusCode.OK Then

                        responseMessage = httpResponse.Content.ReadAsStringAsync().Result

                        Select Case True
                            ' Select Case True takes the first case that holds. A reply with status=OK
                            ' whose signature or echoed values fail the check drops to Case Else and is
                            ' logged with its full text.
                            Case responseMessage.ToLower.Contains("status=ok") AndAlso IsAuthenticResponse(responseMessage, apiKeyBytes, nonce, MyYubiKeyPassword)
                                Successfull = True
                            Case responseMessage.ToLower.Contains("status=bad_signature")

                                Successfull = False
                                ErrorInfo = "Login failed - Error = The HMAC signature verification failed."
                                IPAddress = Common.GetIPAddress()
                                Common.AddDebugInfoData("General Error", "Failed YubiKey Authentication attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = " & ErrorInfo, "Error")

                            Case Else

                                Successfull = False
                                ErrorInfo = "Login failed - Error = " & responseMessage
                                IPAddress = Common.GetIPAddress()
                                Common.AddDebugInfoData("General Error", "Failed YubiKey Authentication attempt for UserID '" & Session("UserID") & "' from the IP Address '" & IPAddress & "'. Error = " & ErrorInfo, "Error")

                        End Select

                    Else
                        Successfull = False
                        ErrorInfo = "YubiKey Password is incorrect."
                    End If
                End Using
            End Using

        End If

        If Successfull Then

            ' Set to Boolean True here but to "" on failure.
            Session("Authenticated") = True ' Very important line
            Session("LoginFailureCount") = 0

            Audit.AddAuditing("Login Attempt Succeeded", "Successful 'Yubikey Authentication' login for UserID '" & Session("UserID") & "' from the IP Address '" & Common.GetIPAddress() & "'.", 0, 0)

            Authenticate.QueryADAuthenticationDetails(Session("UserID"), False, True) ' This will give them rights to edit the listed sites
            SystemSetting.QuerySystemSettings()

            Passwordstate.User.UpdateLastLoginDate(Session("UserID")) ' Very important line

            ' With no query string the user goes to the root; otherwise the query string is
            ' carried to default.aspx.
            If Request.QueryString.ToString() = "" Then
                Page.Response.Redirect("/")
            Else
                Page.Response.Redirect("/default.aspx?" & Request.QueryString.ToString())
            End If

        Else
            ' The lockout redirect used in the TOTP and HOTP failure paths is not repeated here.
            Authenticate.SendFailedLoginAttemptAlert(Session("UserID"), "YubiKey Authentication")

            ErrorMessage = ErrorInfo
            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing
            ' Restarts the six-tick countdown in Timer1_Tick that clears this error.
            Counter = 0
            StatusLabel.ForeColor = System.Drawing.Color.Red
            Timer1.Enabled = True
        End If

        ' Reached only on failure, since every success path redirects. ErrorInfo can hold the
        ' service's reply text, which is why it is encoded.
        StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)

    End Sub

    Sub TOTPAuthentication()

        Dim ErrorMessage As String = ""
        Dim Successfull As Boolean = False


        ' For time-based OTPs, we accept the OTP if it is correct for this timestamp, or one of the previous or next ones.
        ' This we can increase our "clock drift", which is the acceptable variance until we notice a discrepancy and fail the validation.

        'For example, if the client sends a correct OTP, but we're currently at counter T = 102, then we may accept any client OTP that is valid if it were generated when the counter 
        'was either 101, 102 (correct), or 103.
        'The adjustment factor is how "lenient" we will be when there is a difference. If the adjustment factor is set to 0, then we will only accept an OTP when we are both on the 
        'same page. If it is 5, then we will accept an OTP if we were generated 5 steps in the past, or if the client generated it 5 steps in the past or in future.

        Dim MaxClockDrift As Integer = CInt(Session("TOTPMaxClockDrift"))
        Dim OriginalDrift As Integer = CInt(Session("YubiTOTPClockDrift"))
        Dim TOTPTimeStep = CInt(Session("YubiTOTPTimeStep"))

        ' Each step i is passed as i * 60 seconds of drift. With a stored drift of 2 and a maximum
        ' of 3, i runs from 2 to 5 and shifts the clock by 120, 180, 240 and 300 seconds. A
        ' negative maximum runs no steps and the login fails.
        For i = OriginalDrift To MaxClockDrift + OriginalDrift

            Dim res As Boolean = TOTPPasswordValid(TOTPTimeStep, i * 60)
            If res = True Then

                ' The stored value is the step count i, not seconds. It is rewritten only when the
                ' match is two or more steps past the stored one, e.g. stored 2 and a match at 4
                ' saves "4".
                If i = OriginalDrift Or i = OriginalDrift + 1 Then
                    ' Do nothing
                Else
                    ' Update users stored Clock Drift Value
                    Authenticate.UpdateUsersYubikeyTOTPClockDrift(Session("UserID"), i.ToString())
                End If

                Successfull = True
                Exit For

            End If

        Next


        If Successfull Then

            Session("Authenticated") = True ' Very important line
            Session("LoginFailureCount") = 0

            Authenticate.QueryADAuthenticationDetails(Session("UserID"), False, True) ' This will give them rights to edit the listed sites
            SystemSetting.QuerySystemSettings()

            Audit.AddAuditing("Login Attempt Succeeded", "Successful 'Yubikey Authentication' login for UserID '" & Session("UserID") & "' from the IP Address '" & Common.GetIPAddress() & "'.", 0, 0)
            Passwordstate.User.UpdateLastLoginDate(Session("UserID")) ' Very important line

            If Request.QueryString.ToString() = "" Then
                Response.Redirect("/")
            Else
                Response.Redirect("/default.aspx?" & Request.QueryString.ToString())
            End If

        Else
            Authenticate.SendFailedLoginAttemptAlert(Session("UserID"), "Yubikey Authentication")

            ErrorMessage = "Login failed - Yubikey Password is incorrect."
            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing

            ' LoginFailureCount is compared here, not changed.
            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then ' User has been locked out, so redirect them to an error page..
                System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            Counter = 0
            StatusLabel.ForeColor = System.Drawing.Color.Red
            Timer1.Enabled = True
        End If

        StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)

    End Sub


    Public Function TOTPPasswordValid(ByVal TimeStep As Integer, ByVal ClockDrift As Integer) As Boolean

        ' The secret key is read again on every call, once for each drift step TOTPAuthentication
        ' tries.
        Dim APISecretKey As String = Authenticate.QueryYubiSecretKey(Session("UserID"))
        Dim client_otp As String = YubiKeyPassword.Text
        ' Fixed at six digits here, while the HOTP path reads its length from the session.
        Dim totp_length As Integer = 6 ' Can change this to eight if they want
        Dim successful As Boolean = False
        Dim TimeStepSeconds As Integer = 0


        ' Configure key and window size for TOTP
        Dim key As OathNet.Key = New OathNet.Key(APISecretKey)
        Dim time_based_otp_generator As OathNet.TimeBasedOtpGenerator = New OathNet.TimeBasedOtpGenerator(key, totp_length)

        ' Reference Value: 
        ' Inside the OathNet.TimeBasedOtpGenerator class is the following code to generate a timestamp:  
        'Math.Floor((T0 - UNIX_EPOCH) / X)
        ' The math above assumes the following values:
        'Constant time X: 30 seconds (which is TimeStep variable, and comes from TOTPSettings file)
        'Initial time T0: 0.
        ' Since the TimeBasedOtpGenerator class doesn't give us an option, we have to offset our DateTime values by an X number of seconds in order to
        'force it into generating another timestamp (either forward or backward) - Clients need time to generate and then enter Codes from their devices. 
        ' So this number needs to be a reasonable figure. Initially I was calculating the maximum number of seconds someone could take to enter their OTP/Password into URL,
        ' but this is a minuite figure - so right now I've put my own arbitary value of 60 seconds as a reference vaue.

        TimeStepSeconds = 60

        ' The current time in UTC, shifted forward by ClockDrift seconds.
        Dim TimeBasedForToday As System.DateTime = Common.GetCurrentDateTime().ToUniversalTime.AddSeconds(ClockDrift) ' Convert to universal time (UTC), and account for clock drift that has been tracked for the user
        Dim TimeBasedMinusTimeStep As System.TimeSpan = System.TimeSpan.FromSeconds(TimeStep)

        ' This block of code is used to "advance" the moving factor of the validation if need be, so we get the correct OTP code to match against. 
        ' Have moved TimeStepSeconds by 15 seconds lower than the max, just to try an reduce the amount of processing on each calc
        For i = -TimeStepSeconds To TimeStepSeconds Step 15
            successful = time_based_otp_generator.ValidateOtp(client_otp, TimeBasedForToday.AddSeconds(i), TimeBasedMinusTimeStep, TimeStep)
            If successful = True Then
                Exit For
            End If
        Next


        Return successful

    End Function


    Sub HOTPAuthentication()

        Dim ErrorMessage As String = ""
        Dim Successfull As Boolean = False

        ' Setup our configuration
        Dim APISecretKey As String = Authenticate.QueryYubiSecretKey(Session("UserID"))
        Dim client_otp As String = YubiKeyPassword.Text
        Dim successful As Boolean = False

        ' Configure key and window size for HOTP
        Dim key As New OathNet.Key(APISecretKey)
        Dim hotp_length As Integer = CInt(Session("YubiHOTPOTPDigits")) ' Usually 6 digits
        Dim hotp_look_ahead_window_size As Integer = CInt(Session("HOTPLookAheadWindowSize")) ' Increase window size 
        Dim current_user_counter As Integer = CInt(Session("YubiHOTPUserCounter"))

        Dim counter_based_otp_generator As OathNet.CounterBasedOtpGenerator
        Dim server_otp As String = ""
        ' The range is inclusive: a counter of 5 with a window of 10 tries counters 5 through 15,
        ' eleven values in all.
        For i As Integer = current_user_counter To hotp_look_ahead_window_size + current_user_counter
            If successful = False Then ' Need this here so if we do reach an exact match in the value, we immediately exit and don't loop anymore

                counter_based_otp_generator = New OathNet.CounterBasedOtpGenerator(key, hotp_length)
                server_otp = counter_based_otp_generator.GenerateOtp(i)

                ' This is an exact comparison, so spaces around the entered code make it fail.
                If client_otp = server_otp Then
                    Successfull = True
                    successful = True

                    ' Stores the counter after the one that matched, so a used code is not accepted again.
                    Authenticate.UpdateUsersYubikeyHOTPCounter(Session("UserID"), (i + 1).ToString())
                    Exit For

                End If

            End If
        Next

        If Successfull Then

            Session("Authenticated") = True ' Very important line
            Session("LoginFailureCount") = 0

            Audit.AddAuditing("Login Attempt Succeeded", "Successful 'Yubikey Authentication' login for UserID '" & Session("UserID") & "' from the IP Address '" & Common.GetIPAddress() & "'.", 0, 0)
            Authenticate.QueryADAuthenticationDetails(Session("UserID"), False, True) ' This will give them rights to edit the listed sites
            SystemSetting.QuerySystemSettings()

            Passwordstate.User.UpdateLastLoginDate(Session("UserID")) ' Very important line

            If Request.QueryString.ToString() = "" Then
                Response.Redirect("/")
            Else
                Response.Redirect("/default.aspx?" & Request.QueryString.ToString())
            End If

        Else
            Authenticate.SendFailedLoginAttemptAlert(Session("UserID"), "Yubikey Authentication")

            ErrorMessage = "Login failed - Yubikey Password is incorrect."
            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing

            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then ' User has been locked out, so redirect them to an error page..
                System.Web.HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            Counter = 0
            StatusLabel.ForeColor = System.Drawing.Color.Red
            Timer1.Enabled = True
        End If

        StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)

    End Sub


    Public Function CheckYubikeySecretKeyExists() As String

        Return Authenticate.QueryYubiSecretKey(Session("UserID"))

    End Function


    ''' <summary>
    ''' Counter counts ticks after a failure resets it to 0. Only the tick that makes it exactly 6
    ''' puts the status back to "Awaiting Login".
    ''' </summary>
    Protected Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick

        Counter += 1
        If Counter = 6 Then
            StatusLabel.Text = "Status: Awaiting Login"
            StatusLabel.ForeColor = System.Drawing.Color.FromArgb(119, 119, 119)
            Timer1.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' The message is hashed as ASCII, so any non-ASCII character is hashed as "?".
    ''' </summary>
    Private Shared Function DoSignature(message As String, key As Byte()) As String
        Using hmac = New HMACSHA1(key)
            Dim hash = hmac.ComputeHash(Encoding.ASCII.GetBytes(message))
            Return Convert.ToBase64String(hash)
        End Using
    End Function

    ''' <summary>
    ''' A reply is accepted only when it has an h signature, status OK, and the same otp and nonce
    ''' that were sent, so a reply to a different request cannot be reused. All other name=value
    ''' lines are signed too: they are sorted by ordinal key order and joined with "&amp;", e.g.
    ''' nonce=ab&amp;otp=cc&amp;status=OK&amp;t=x.
    ''' </summary>
    Private Shared Function IsAuthenticResponse(responseMessage As String, key As Byte(), nonce As String, otp As String) As Boolean
        Dim values As New System.Collections.Generic.SortedDictionary(Of String, String)(StringComparer.Ordinal)
        Dim signature As String = Nothing
        For Each line As String In responseMessage.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim separator As Integer = line.IndexOf("="c)
            ' Splitting at the first "=" keeps the padding "=" at the end of a base64 h value.
            ' Lines with no "=" or an empty name are skipped, and a repeated name keeps its last
            ' value.
            If separator > 0 Then
                Dim name As String = line.Substring(0, separator).Trim()
                Dim value As String = line.Substring(separator + 1).Trim()
                If name = "h" Then
                    signature = value
                Else
                    values(name) = value
                End If
            End If
        Next

        If signature Is Nothing Then Return False

        Dim statusValue As String = Nothing
        Dim otpValue As String = Nothing
        Dim nonceValue As String = Nothing
        If Not values.TryGetValue("status", statusValue) OrElse Not String.Equals(statusValue, "OK", StringComparison.OrdinalIgnoreCase) Then Return False
        If Not values.TryGetValue("otp", otpValue) OrElse Not String.Equals(otpValue, otp, StringComparison.Ordinal) Then Return False
        If Not values.TryGetValue("nonce", nonceValue) OrElse Not String.Equals(nonceValue, nonce, StringComparison.Ordinal) Then Return False

        Dim signedParts As New System.Collections.Generic.List(Of String)
        For Each pair As System.Collections.Generic.KeyValuePair(Of String, String) In values
            signedParts.Add(pair.Key & "=" & pair.Value)
        Next

        ' The HMAC is recomputed over the sorted pairs with the key used to sign the request, then
        ' compared as exact base64 text.
        Return String.Equals(DoSignature(String.Join("&", signedParts), key), signature, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' New Byte(16) sets an upper bound, so this fills 17 random bytes; as lowercase hex without
    ''' dashes that is 34 characters.
    ''' </summary>
    Private Shared Function GenerateNonce() As String
        Using rng = RandomNumberGenerator.Create()
            Dim bytes = New Byte(16) {}
            rng.GetBytes(bytes)
            Return BitConverter.ToString(bytes).Replace("-", "").ToLower()
        End Using
    End Function
End Class
