Public Class Admin
    Inherits System.Web.UI.MasterPage

    Const VersionNumber As String = "1.0.3"
    Const VersionDate As String = "4 April 2012"
    Const Build As String = " [Live]"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Me.lblVersionNumber.Text = Admin.VersionNumber & Admin.Build
            Me.lblVersionDate.Text = Admin.VersionDate
        End If

        ' Redirect with True ends the response, so the Session("USER") reads below and a
        ' postback's click never run without a signed-in user.
        If Session("USER") Is Nothing Then Response.Redirect("Index.aspx?M=1", True)

        If Not Page.IsPostBack Then
            ' Menu items are found by position: the developer item must stay second to last and
            ' logout last, or the wrong items are removed or renamed.
            If Session("USER")("strUserGroup") <> "Dev" Then
                'Developer menu item
                mnuAdmin.Items.RemoveAt(mnuAdmin.Items.Count - 2)
            End If

            'Logout Menu Item
            mnuAdmin.Items(mnuAdmin.Items.Count - 1).Text = "Logout: " & Session("USER")("strUserName")
        End If

        'Check for View rights
        If Session("USER")("blnView") <> True Then
            ' A postback is sent back as a plain request, so its click never runs.
            If Page.IsPostBack Then Response.Redirect(Request.RawUrl, True)

            ' Clearing drops the content page's controls so only the rights message is shown.
            ContentPlaceHolder1.Controls.Clear()

            Dim lbl As New Web.UI.WebControls.Label
            lbl.ID = "lblBlank"
            lbl.CssClass = "labelBrand boxError"
            lbl.Text = "You need View rights to access this page. Please contact you systems administrator."

            ContentPlaceHolder1.Controls.Add(lbl)
            Exit Sub
        End If
    End Sub

End Class
