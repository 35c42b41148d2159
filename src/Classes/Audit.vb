Namespace Passwordstate

    Public Class Audit

        ''' <summary>Stores an audit row with the time and the signed-in user.</summary>
        Public Shared Sub AddAuditing(ByVal Activity As String, ByVal Description As String, ByVal ListID As Integer, ByVal RecordID As Integer)
            Store.AddRow("Audit", "UserID", HttpContext.Current.Session("UserID").ToString(), "Activity", Activity,
                         "Description", Description, "ListID", ListID.ToString(), "RecordID", RecordID.ToString())
        End Sub

    End Class

End Namespace
