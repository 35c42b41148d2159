Namespace Passwordstate

    ''' <summary>
    ''' The program's store: one XML file, named by the STORE_FILE environment variable, read and
    ''' written whole with a DataSet. It holds a Settings row, the Users, and the Audit and
    ''' DebugInfo rows.
    ''' </summary>
    Friend Class Store

        Private Shared ReadOnly Gate As New Object()

        Shared Function Read() As Data.DataSet
            SyncLock Gate
                Dim data As New Data.DataSet()
                data.ReadXml(Environment.GetEnvironmentVariable("STORE_FILE"))
                Return data
            End SyncLock
        End Function

        Shared Function Settings() As Data.DataRow
            Return Read().Tables("Settings").Rows(0)
        End Function

        ''' <summary>The user's row, or Nothing when there is none.</summary>
        Shared Function User(ByVal data As Data.DataSet, ByVal UserID As String) As Data.DataRow
            For Each row As Data.DataRow In data.Tables("Users").Rows
                If row("UserID").ToString() = UserID Then Return row
            Next
            Return Nothing
        End Function

        ''' <summary>Reads the file, lets change edit it, and writes it back, under one lock.</summary>
        Shared Sub Change(ByVal change As Action(Of Data.DataSet))
            SyncLock Gate
                Dim data As Data.DataSet = Read()
                change(data)
                data.WriteXml(Environment.GetEnvironmentVariable("STORE_FILE"))
            End SyncLock
        End Sub

        Shared Sub UpdateUser(ByVal UserID As String, ByVal column As String, ByVal value As String)
            Change(Sub(data) User(data, UserID)(column) = value)
        End Sub

        ''' <summary>Puts each named column of row into the session, as text.</summary>
        Shared Sub ToSession(ByVal row As Data.DataRow, ByVal ParamArray names() As String)
            For Each name As String In names
                HttpContext.Current.Session(name) = row(name).ToString()
            Next
        End Sub

        ''' <summary>Adds a row of name, value pairs to table, with the time, adding what is missing.</summary>
        Shared Sub AddRow(ByVal table As String, ByVal ParamArray pairs() As String)
            Change(Sub(data)
                       If Not data.Tables.Contains(table) Then data.Tables.Add(table)
                       Dim rows As Data.DataTable = data.Tables(table)
                       Dim row As Data.DataRow = rows.Rows.Add()
                       Dim values As New List(Of String)({"Date", Common.GetCurrentDateTime().ToString("s")})
                       values.AddRange(pairs)
                       For i As Integer = 0 To values.Count - 1 Step 2
                           If Not rows.Columns.Contains(values(i)) Then rows.Columns.Add(values(i))
                           row(values(i)) = values(i + 1)
                       Next
                   End Sub)
        End Sub

    End Class

End Namespace
