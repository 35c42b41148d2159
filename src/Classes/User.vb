Namespace Passwordstate

    Public Class User

        Public Shared Sub UpdateLastLoginDate(ByVal UserID As String)
            ' Local time in sortable "s" form, written through one locked store rewrite.
            Store.UpdateUser(UserID, "LastLoginDate", Common.GetCurrentDateTime().ToString("s"))
        End Sub

    End Class

End Namespace
