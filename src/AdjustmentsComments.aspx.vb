''' <summary>
''' Code-behind page whose load handler does nothing on any request.
''' </summary>
Public Class AdjustmentsComments
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub

End Class
