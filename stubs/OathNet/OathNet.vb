' Stand-in for the OathNet library that the page calls, with only the members it calls; the
' HOTP and TOTP work is handed on to the Otp.NET package.
Namespace OathNet

    ''' <summary>A shared secret, written as hex.</summary>
    Public Class Key
        Public ReadOnly Bytes As Byte()

        Public Sub New(ByVal secret As String)
            Bytes = New Byte(secret.Length \ 2 - 1) {}
            For i As Integer = 0 To Bytes.Length - 1
                Bytes(i) = Convert.ToByte(secret.Substring(i * 2, 2), 16)
            Next
        End Sub
    End Class

    Public Class CounterBasedOtpGenerator
        Private ReadOnly Generator As Hotp

        Public Sub New(ByVal key As Key, ByVal digits As Integer)
            Generator = New Hotp(key.Bytes, OtpHashMode.Sha1, digits)
        End Sub

        Public Function GenerateOtp(ByVal counter As Long) As String
            Return Generator.ComputeHOTP(counter)
        End Function
    End Class

    Public Class TimeBasedOtpGenerator
        Private ReadOnly Key As Key
        Private ReadOnly Digits As Integer

        Public Sub New(ByVal key As Key, ByVal digits As Integer)
            Me.Key = key
            Me.Digits = digits
        End Sub

        ''' <summary>
        ''' True when otp is the code of a time step (stepSeconds long, counted from the Unix epoch)
        ''' within window of time, which is in UTC.
        ''' </summary>
        Public Function ValidateOtp(ByVal otp As String, ByVal time As DateTime, ByVal window As TimeSpan, ByVal stepSeconds As Integer) As Boolean
            Dim steps As Integer = CInt(Math.Floor(window.TotalSeconds / stepSeconds))
            Dim matched As Long
            Return New Totp(Key.Bytes, stepSeconds, OtpHashMode.Sha1, Digits).VerifyTotp(time, otp, matched, New VerificationWindow(steps, steps))
        End Function
    End Class

End Namespace
