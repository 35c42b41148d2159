' Stand-in for the Yubico OTP validation service (protocol 2.0 verify), on 127.0.0.1:8081, for
' one client: its ID and base64 API key are the command line's two arguments. It checks each
' request's signature, the OTP's form and whether it was seen before, and answers signed.
Module YubicoValidation

    Private ReadOnly Seen As New HashSet(Of String)

    Sub Main(ByVal args() As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:8081/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim query As Specialized.NameValueCollection = context.Request.QueryString
            Dim reply As String = Answer(query, args(0), Convert.FromBase64String(args(1)))
            Console.WriteLine(context.Request.Url.Query & " -> " & reply.Replace(vbCrLf, " "))
            Dim body As Byte() = Encoding.ASCII.GetBytes(reply)
            context.Response.ContentType = "text/plain"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Function Answer(ByVal query As Specialized.NameValueCollection, ByVal clientID As String, ByVal key As Byte()) As String
        Dim reply As New Dictionary(Of String, String) From {
            {"otp", query("otp")}, {"nonce", query("nonce")}, {"t", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ0000")}}
        Dim signed = query.AllKeys.Where(Function(name) name <> "h").ToDictionary(Function(name) name, Function(name) query(name))
        Dim otp As String = If(query("otp"), "")
        If query("id") <> clientID Then
            reply("status") = "NO_SUCH_CLIENT"
            Return Lines(reply)
        ElseIf Sign(signed, key) <> query("h") Then
            reply("status") = "BAD_SIGNATURE"
        ElseIf otp.Length < 32 OrElse otp.Length > 48 OrElse otp.Any(Function(c) Not "cbdefghijklnrtuv".Contains(c)) Then
            reply("status") = "BAD_OTP"
        ElseIf Not Seen.Add(otp) Then
            reply("status") = "REPLAYED_OTP"
        Else
            reply("status") = "OK"
        End If
        reply("h") = Sign(reply, key)
        Return Lines(reply)
    End Function

    ''' <summary>Base64 HMAC-SHA1 over the pairs sorted by name and joined as name=value with "&amp;".</summary>
    Function Sign(ByVal pairs As Dictionary(Of String, String), ByVal key As Byte()) As String
        Dim text As String = String.Join("&", pairs.OrderBy(Function(pair) pair.Key, StringComparer.Ordinal).Select(Function(pair) pair.Key & "=" & pair.Value))
        Using hmac As New HMACSHA1(key)
            Return Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(text)))
        End Using
    End Function

    Function Lines(ByVal pairs As Dictionary(Of String, String)) As String
        Return String.Join(vbCrLf, pairs.Select(Function(pair) pair.Key & "=" & pair.Value)) & vbCrLf
    End Function

End Module
