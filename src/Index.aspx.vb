Imports System.Security.Principal
Imports System.Web

Public Class Index
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every load, including postbacks, and Page_Load runs before btnLogin_Click. So each
    ''' login attempt starts from a signed-out, empty session.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Web.Security.FormsAuthentication.SignOut()
        Session.Clear()
        If Not Page.IsPostBack Then
            ' The query value M=1 selects the session-expiry notice.
            If Request.QueryString("M") = "1" Then
                lblMessage.Text = "Your Session has expired and you have been logged out."
            End If
        End If
    End Sub

    Protected Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        Dim strUser As String
        ' The Windows logon name from the server variables is upper-cased, passed through
        ' db.CleanString and echoed in the message label.
        strUser = db.CleanString(Request.ServerVariables("LOGON_USER").ToUpper)

        lblMessage.Text = strUser & "<br>"

        Try
            ' A refused login or any exception leaves the user signed out with the session user
            ' cleared. Success redirects with endResponse False, so the current request is not
            ' aborted mid-handler.
            If Not SystemFunctions.LogginUser(Request, Session) Then
                lblMessage.Text &= "<i>Insufficient Access.</i><BR>Login is controlled through the Active Directory, <BR>Please contact the system administrator if your require access."
                Web.Security.FormsAuthentication.SignOut()
                Session("USER") = Nothing
            Else
                Response.Redirect("Home.aspx", False)
            End If

        Catch ex As Exception
            lblMessage.Text &= "<i>An error has occured, please contact the system administrator.</i>"
            Web.Security.FormsAuthentication.SignOut()
            Session("USER") = Nothing
        End Try


    End Sub
End Class
