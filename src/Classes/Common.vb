Namespace Passwordstate

    Public Class Common

        ''' <summary>A style block with the sign-in pages' colours from the settings.</summary>
        Public Shared Function ReturnCSSStyling() As String
            ' Store.Settings reads the whole store file on each call, so colour changes show on
            ' the next page load.
            Dim settings As Data.DataRow = Store.Settings()
            ' Setting values go into the rules as stored: a LoginDialogTitleBaseColor of #1f3447
            ' yields the exact rule the page test checks.
            Return "<style type=""text/css"">" &
                ".LoginBaseColor { background-color: " & settings("LoginBaseColor").ToString() & "; } " &
                ".LoginDialogTitleBaseColor { background-color: " & settings("LoginDialogTitleBaseColor").ToString() & "; color: white; }" &
                "</style>" & Environment.NewLine
        End Function

        Public Shared Function GetIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        Public Shared Sub AddDebugInfoData(ByVal DebugType As String, ByVal Message As String, ByVal Level As String)
            Store.AddRow("DebugInfo", "Type", DebugType, "Message", Message, "Level", Level)
        End Sub

        Public Shared Function GetCurrentDateTime() As DateTime
            Return DateTime.Now
        End Function

    End Class

End Namespace
