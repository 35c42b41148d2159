' Stand-in for the Telerik.Web.UI controls that the page's markup names, with only what the markup
' sets; the AJAX work is handed on to ASP.NET's ScriptManager and UpdatePanel.
Namespace Telerik.Web.UI

    ''' <summary>Renders what it holds, as markup in the page's head.</summary>
    Public Class RadCodeBlock
        Inherits Control
    End Class

    ''' <summary>
    ''' The page's ScriptManager. On an asynchronous postback it also tells the browser whether each
    ''' Timer on the page is enabled and at what interval, as ASP.NET's Timer does and Mono's doesn't.
    ''' </summary>
    Public Class RadScriptManager
        Inherits ScriptManager

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If IsInAsyncPostBack Then RegisterTimers(Page)
        End Sub

        Private Sub RegisterTimers(ByVal parent As Control)
            For Each child As Control In parent.Controls
                Dim timer As Timer = TryCast(child, Timer)
                If timer IsNot Nothing Then
                    RegisterDataItem(timer, "[" & timer.Enabled.ToString().ToLower() & "," & timer.Interval & "]", True)
                End If
                RegisterTimers(child)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Makes each AjaxSetting's control post back asynchronously, refreshing its UpdatedControls:
    ''' each updated control is moved into an UpdatePanel triggered by those controls.
    ''' </summary>
    <ParseChildren(True)>
    Public Class RadAjaxManager
        Inherits Control

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        Public Property AsyncPostBackTimeout As Integer

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            AddHandler Page.InitComplete, AddressOf WrapUpdatedControls
        End Sub

        Private Sub WrapUpdatedControls(ByVal sender As Object, ByVal e As EventArgs)
            Dim panels As New Dictionary(Of String, UpdatePanel)
            For Each setting As AjaxSetting In AjaxSettings
                For Each updated As AjaxUpdatedControl In setting.UpdatedControls
                    Dim panel As UpdatePanel = Nothing
                    If Not panels.TryGetValue(updated.ControlID, panel) Then
                        Dim target As Control = Page.FindControl(updated.ControlID)
                        panel = New UpdatePanel With {.ID = updated.ControlID & "Panel", .UpdateMode = UpdatePanelUpdateMode.Conditional}
                        target.Parent.Controls.AddAt(target.Parent.Controls.IndexOf(target), panel)
                        panel.ContentTemplateContainer.Controls.Add(target)
                        panels.Add(updated.ControlID, panel)
                    End If
                    panel.Triggers.Add(New AsyncPostBackTrigger With {.ControlID = setting.AjaxControlID})
                Next
            Next
        End Sub
    End Class

    <ParseChildren(True)>
    Public Class AjaxSetting
        Public Property AjaxControlID As String

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    Public Class AjaxUpdatedControl
        Public Property ControlID As String
    End Class

End Namespace
