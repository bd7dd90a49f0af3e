Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Public Module WebUtility

    ' The button disables itself once clicked; the post-back script that the button renders after this still runs.
    Public Sub ClickOnceButton(ByVal page As Page, ByVal button As HtmlButton)
        button.Attributes("onclick") = "this.disabled=true;"
    End Sub

End Module
