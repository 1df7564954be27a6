Public Class Comments
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtNotes As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblLog As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnCommentsSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCommentsClose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblLastEdit As Global.System.Web.UI.WebControls.Literal

    ''' <summary>
    ''' Page_Load sets these three keys from the query string, and they pick the one dwfQFAdjustment
    ''' row that both loading and saving use.
    ''' </summary>
    Private strPeriod As String
    Private strBrandID As String
    Private strCustomerNo As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Read on every request, before Save's click: a postback keeps this page's address.
        strPeriod = db.CleanString(Request("P"))
        Dim lngBrandID As Long
        ' A BID that is missing or not a whole number becomes the text NULL, which goes unquoted
        ' into the WHERE clauses; a valid one becomes plain digits.
        If Long.TryParse(Request("BID"), lngBrandID) Then
            strBrandID = lngBrandID.ToString(Globalization.CultureInfo.InvariantCulture)
        Else
            strBrandID = "NULL"
        End If
        strCustomerNo = db.CleanString(Request("c"))
    End Sub

    Private Sub Comments_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        ' Runs only on the first request, after Page_Load has set the keys; on a postback the box
        ' keeps the typed text, and Save reloads after its update.
        If Me.Page.IsPostBack = False Then
            Call LoadComments()
        End If
    End Sub

    Private Sub LoadComments()
        Dim rsData As DataRow

        If Session("User") Is Nothing Then SystemFunctions.LogginUser(Request, Session)

        rsData = db.getRow("SELECT * FROM dwfQFAdjustment WHERE strPeriod = '" & strPeriod & "' AND refBrandID = " & strBrandID & " AND strCustomerNo = '" & strCustomerNo & "'", False)
        ' When no row matches, the controls keep their markup defaults.
        If rsData IsNot Nothing Then
            txtNotes.Text = rsData("strNotes")

            ' The log is stored as CR-separated lines, so "a<CR>b" renders as "<li>a<BR /><li>b".
            lblLog.Text = "<li>" & rsData("strLog").ToString.Replace(vbCr, "<BR /><li>")

            lblLastEdit.Text = "Last Edit: " & rsData("strLastUser") & " - " & SystemFunctions.DisplayDate(rsData("dtStamp"), "")
        End If

    End Sub

    Private Sub btnCommentsSave_Click(sender As Object, e As EventArgs) Handles btnCommentsSave.Click
        If Session("User") Is Nothing Then SystemFunctions.LogginUser(Request, Session)

        ' Writing the cleaned text back into the box makes it show what will be stored.
        txtNotes.Text = db.CleanString(txtNotes.Text)

        ' The stamp is a 12-digit yyyyMMddHHmm string, so it is precise only to the minute.
        db.doQuery("UPDATE dwfQFAdjustment SET strNotes = '" & txtNotes.Text & "', strLastUser = '" & Session("USER")("strUserName") & "', dtStamp = '" & Date.Now.ToString("yyyyMMddHHmm") & "' WHERE strPeriod = '" & strPeriod & "' AND refBrandID = " & strBrandID & " AND strCustomerNo = '" & strCustomerNo & "'")

        ' The reload refreshes the log and the last-edit line from the row just updated.
        Call LoadComments()
    End Sub

End Class

''' <summary>
''' Adds no members and only inherits db.
''' </summary>
Public Class xdb
    Inherits db

End Class
