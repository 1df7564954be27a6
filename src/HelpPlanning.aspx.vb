Imports System.Web.UI.WebControls

Public Class HelpPlanning
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Swaps the master page's loading image between the "visible" and "invisible" CSS classes.
    ''' </summary>
    Private Sub ShowLoading(blnShow As Boolean)
        Dim imgLoading As Image = Page.Master.FindControl("imgLoading")
        If blnShow Then
            imgLoading.CssClass = "visible"
        Else
            imgLoading.CssClass = "invisible"
        End If
    End Sub

    ''' <summary>
    ''' PreRenderComplete runs after the load and event handlers, so every response goes out with
    ''' the image hidden.
    ''' </summary>
    Private Sub HelpPlanning_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        ShowLoading(False)
    End Sub
End Class
