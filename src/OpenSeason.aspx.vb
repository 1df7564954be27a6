Imports System.Web.UI.WebControls

Public Class OpenSeason
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Cell positions in gvOpenSeason rows whose stored date text is reformatted in RowDataBound;
    ''' they must match the grid's column order.
    ''' </summary>
    Private Const idxDateStart = 2
    Private Const idxDateEnd = 3
    Private Const idxLastEdit = 5

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Fills the session user on demand so the "USER" lookups below find it.
        If Session("User") Is Nothing Then  ' Initialize User Data
            SystemFunctions.LogginUser(Request, Session)
        End If

        If Not Page.IsPostBack Then
            ' Redirect with its default ending stops the response, so the code below runs on first
            ' load only for special users.
            If Not CBool(Session("USER")("blnSpecial")) Then Response.Redirect("Home.aspx?Message=Insufficient rights to access this function.")

            btnSet.Enabled = False

            If Session("USER")("blnSpecial") Then
                btnSet.Enabled = True
                lblMessage.Text = ""
            Else
                btnSet.Enabled = False
                lblMessage.Text = ""
            End If
        End If
    End Sub

    Private Sub OpenSeason_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        If Not Page.IsPostBack Then
            calDateStart.SelectedDate = Date.Today
            ' Day 0 of the next month rolls back to the last day of the current month. For month
            ' 12, month 13 rolls into the next year's month 1, so day 0 gives day 31 of month 12.
            calDateEnd.SelectedDate = DateSerial(Date.Today.Year, Date.Today.Month + 1, 0)
        End If
    End Sub

    Private Sub ShowLoading(blnShow As Boolean)
        Dim imgLoading As Image = Page.Master.FindControl("imgLoading")
        If blnShow Then
            imgLoading.CssClass = "visible"
        Else
            imgLoading.CssClass = "invisible"
        End If
    End Sub

    Private Sub OpenSeason_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        ShowLoading(False)
    End Sub

    Protected Sub btnSet_Click(sender As Object, e As EventArgs) Handles btnSet.Click
        Dim BrandID As Integer = 0
        Dim strUser As String = Session("User")("strUserName")
        ' Last-edit stamp as yyyyMMddHHmm text, e.g. twelve digits from year down to minute.
        Dim strDtCrt As String = Date.Now.ToString("yyyyMMddHHmm")

        ' Stores brand ID 0 with dates as yyyyMMdd text; the grid rebinds only when doQuery
        ' returns more than zero.
        If db.doQuery("INSERT INTO mstOpenSeason (refBrandID, strDateStart, strDateEnd, strLastUser, strLastEdit) VALUES (" & BrandID & ", '" & calDateStart.SelectedDate.ToString("yyyyMMdd") & "', '" & calDateEnd.SelectedDate.ToString("yyyyMMdd") & "', '" & Replace(strUser, "'", "''") & "', '" & strDtCrt & "')") > 0 Then
            lblMessage.Text = "New Season Added"
            gvOpenSeason.DataBind()
        End If
    End Sub

    Protected Sub gvOpenSeason_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvOpenSeason.RowDataBound
        ' Only data rows are reformatted; header and footer cells pass through unchanged.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Cells(idxDateStart).Text = SystemFunctions.DisplayDate(e.Row.Cells(idxDateStart).Text, "")
            e.Row.Cells(idxDateEnd).Text = SystemFunctions.DisplayDate(e.Row.Cells(idxDateEnd).Text, "")
            e.Row.Cells(idxLastEdit).Text = SystemFunctions.DisplayDate(e.Row.Cells(idxLastEdit).Text, "")
        End If
    End Sub
End Class
