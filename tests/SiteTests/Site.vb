<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The page as a browser sees it, signed in through the web server's basic auth as one sample user,
''' with a session of its own.
''' </summary>
Public Class Site

    Public Const Address As String = "http://127.0.0.1:8080/yubikey.aspx"
    Private ReadOnly Client As HttpClient
    Private ReadOnly Fields As New Dictionary(Of String, String)

    Public Sub New(ByVal UserID As String)
        Client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
        Client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(UserID & ":secret")))
    End Sub

    ''' <summary>Opens the page: its markup, or "redirect:" and where it sends the browser.</summary>
    Public Function Open(Optional ByVal query As String = "") As String
        Dim response As HttpResponseMessage = Client.GetAsync(Address & query).Result
        If response.StatusCode = HttpStatusCode.Found Then Return "redirect:" & response.Headers.Location.OriginalString
        Dim html As String = response.Content.ReadAsStringAsync().Result
        For Each field As Match In Regex.Matches(html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]+"" value=""([^""]*)""")
            Fields(field.Groups(1).Value) = WebUtility.HtmlDecode(field.Groups(2).Value)
        Next
        Return html
    End Function

    ''' <summary>
    ''' Posts control back asynchronously, as the browser's script does, and returns the reply's
    ''' parts by type and id, e.g. "pageRedirect|" or "updatePanel|StatusLabelPanel".
    ''' </summary>
    Public Function PostBack(ByVal control As String, Optional ByVal password As String = "", Optional ByVal query As String = "") As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)(Fields)
        form("RadScriptManager1") = "StatusLabelPanel|" & control
        form("__EVENTTARGET") = control
        form("YubiKeyPassword") = password
        form("__ASYNCPOST") = "true"
        Dim request As New HttpRequestMessage(HttpMethod.Post, Address & query) With {.Content = New FormUrlEncodedContent(form)}
        request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Dim reply As String = Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
        Dim parts As New Dictionary(Of String, String)
        Dim at As Integer = 0
        While at < reply.Length
            Dim header As String() = reply.Substring(at).Split("|"c, 4)
            Dim start As Integer = at + header(0).Length + header(1).Length + header(2).Length + 3
            parts(header(1) & "|" & header(2)) = reply.Substring(start, CInt(header(0)))
            If header(1) = "hiddenField" Then Fields(header(2)) = parts(header(1) & "|" & header(2))
            at = start + CInt(header(0)) + 1
        End While
        Return parts
    End Function

    ''' <summary>Types password and presses Enter: Logon, then the LogonButton2 that its reply clicks.</summary>
    Public Function SignIn(ByVal password As String, Optional ByVal query As String = "") As Dictionary(Of String, String)
        Open(query)
        PostBack("LogonButton", password, query)
        Return PostBack("LogonButton2", password, query)
    End Function

End Class

''' <summary>The scratch copy of the store that the started site runs on, named by STORE_FILE.</summary>
Public Module ScratchStore

    Private ReadOnly StoreFile As String = Environment.GetEnvironmentVariable("STORE_FILE")

    ''' <summary>Puts the sample store back in place of the scratch copy.</summary>
    Public Sub Reset()
        File.Copy("store.xml", StoreFile, True)
    End Sub

    ''' <summary>Sets column on the settings row, or on the user's row when UserID is given.</summary>
    Public Sub SetValue(ByVal column As String, ByVal value As String, Optional ByVal UserID As String = Nothing)
        Dim data As DataSet = Read()
        Row(data, UserID)(column) = value
        data.WriteXml(StoreFile)
    End Sub

    Public Function GetValue(ByVal column As String, Optional ByVal UserID As String = Nothing) As String
        Return Row(Read(), UserID)(column).ToString()
    End Function

    ''' <summary>Column of each row of table (Audit or DebugInfo), in order.</summary>
    Public Function Rows(ByVal table As String, ByVal column As String) As List(Of String)
        Dim values As New List(Of String)
        Dim data As DataSet = Read()
        If data.Tables.Contains(table) Then
            For Each row As DataRow In data.Tables(table).Rows
                values.Add(row(column).ToString())
            Next
        End If
        Return values
    End Function

    Private Function Read() As DataSet
        Dim data As New DataSet()
        data.ReadXml(StoreFile)
        Return data
    End Function

    Private Function Row(ByVal data As DataSet, ByVal UserID As String) As DataRow
        If UserID Is Nothing Then Return data.Tables("Settings").Rows(0)
        Return data.Tables("Users").Select("UserID = '" & UserID & "'")(0)
    End Function

End Module
