' A web page lets a user pick report filters and builds a BrandReport into the phReport
' placeholder, either on screen or as an Excel download. RunReport is the one path that gathers
' the selections, creates the report and fills the placeholder, and the run, export and
' query-string paths all go through it. Two link buttons open a new window whose query string
' carries the selections. On that window's first request, PreRenderComplete and the DataBound
' handlers restore those selections and can run the report.
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Web.HttpApplication
Partial Public Class ReportConsole
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Only RunReport creates this, for the current request, and the export handler reads it for
    ''' the file name. Each new page instance starts with it unset.
    ''' </summary>
    Private Report As BrandReport


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub
    Private Function RunReport() As PlaceHolder
        Dim rptParms As New Collection


        ' Restores the user record into the session before Session("USER")("UserID") is read
        ' below.
        If Session("User") Is Nothing Then
            SystemFunctions.LogginUser(Request, Session)
        End If

        ' Index 0 counts as no year chosen, so no report is built and export is turned off.
        If ddlFinYear.SelectedIndex > 0 Then
            ' The Collection is keyed by these names, so adding a key twice would throw. Each key
            ' is added once per call.
            rptParms.Add(ddlFinYear.SelectedValue, "FinYear")
            rptParms.Add(ddlBrand.SelectedValue, "BrandID")
            rptParms.Add(ddlPrincipal.SelectedValue, "PrincipalID")
            rptParms.Add(ddlBrandManager.SelectedValue, "BrandManagerID")
            rptParms.Add(ddlDailyReportGrouping.SelectedValue, "DailyReportGroupingID")
            rptParms.Add(chkDecimal.Checked, "blnDecimal")
            rptParms.Add(ddlRegion.SelectedValue, "frRegion")
            lblReportName.Text = rblReports.SelectedItem.Text.Trim
            Report = New BrandReport(rblReports.SelectedItem.Text.Trim, rptParms, Session("USER")("UserID"))

            ' Only these two values fill the placeholder. Any other selected value leaves it empty
            ' while export is still enabled.
            Select Case rblReports.SelectedValue
                Case "rpt.forecast"
                    Report.getForecastReport(phReport)
                Case "rpt.rsm"
                    Report.getRsmReport(phReport)
            End Select

            btnExport.Enabled = True
        Else
            btnExport.Enabled = False
        End If
        ' Returns the same phReport it filled. The callers here ignore the result and use the
        ' placeholder directly.
        Return phReport


    End Function


    Protected Sub btnRun_Click(sender As Object, e As EventArgs) Handles btnRun.Click
        RunReport()

    End Sub

    ''' <summary>
    ''' Rebuilds the report in this request, because Report does not survive the postback. It then
    ''' replaces the whole response with the report's markup.
    ''' </summary>
    Protected Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        RunReport()

        Response.Clear()
        Response.Buffer = True
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""

        ' The file name is the report's label plus a twelve-digit year-month-day-hour-minute
        ' stamp, with an .xls extension.
        Response.AddHeader("Content-Disposition", "attachment;filename=" & Report.ExportFileLabel & "_" & (Date.Now.ToString("yyyyMMddHHmm")) & ".xls")

        EnableViewState = False

        Dim tw As System.IO.StringWriter = New System.IO.StringWriter()
        Dim hw As HtmlTextWriter = New HtmlTextWriter(tw)
        ' The placeholder is moved into a new server form and rendered into a string. This lets
        ' controls that must sit inside a form render outside the normal page pass.
        Dim frm As HtmlForm = New HtmlForm()

        Me.Controls.Add(frm)
        frm.Controls.Add(phReport)
        frm.RenderControl(hw)
        Response.Write(tw.ToString())


        ' Ending the response keeps the rest of the page from being written after the spreadsheet
        ' markup.
        Response.End()

    End Sub
    ''' <summary>
    ''' Runs after PreRender, when declaratively bound lists are already filled. A missing query key
    ''' converts to 0, while DRGID defaults to -1 instead.
    ''' </summary>
    Private Sub ReportConsole_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        If Not Page.IsPostBack Then
            Dim finYear As Integer = Request.QueryString("FY")
            Dim brandID As Integer = Request.QueryString("BID")
            Dim principalID As Integer = Request.QueryString("PID")
            Dim brandManagerID As Integer = Request.QueryString("BMID")
            Dim drgID As Integer = -1
            If Not Request.QueryString("DRGID") Is Nothing Then
                drgID = Request.QueryString("DRGID")
            End If

            Dim report As String = Request.QueryString("rpt")
            If ddlFinYear.SelectedValue.IndexOf(finYear) > 0 Then ddlFinYear.SelectedValue = finYear
            If ddlBrand.SelectedValue.IndexOf(brandID) > 0 Then ddlBrand.SelectedValue = brandID
            If ddlPrincipal.SelectedValue.IndexOf(principalID) > 0 Then ddlPrincipal.SelectedValue = principalID
            If ddlBrandManager.SelectedValue.IndexOf(brandManagerID) > 0 Then ddlBrandManager.SelectedValue = brandManagerID
            If ddlDailyReportGrouping.SelectedValue.IndexOf(drgID) > -1 Then ddlDailyReportGrouping.SelectedValue = drgID
            Try
                ' D carries "True" or "False" from the link handlers. A value that cannot convert
                ' leaves the checkbox unchanged.
                chkDecimal.Checked = Request.QueryString("D")
            Catch ex As InvalidCastException
            End Try

            ' The report choice is applied only if it matches an item in the list.
            If Not rblReports.Items.FindByValue(report) Is Nothing Then rblReports.SelectedValue = report
            Try
                ' Run=1 comes from lbRun. Any exception while running is swallowed, so the page
                ' still renders with its selections.
                If Request.QueryString("Run") = "1" Then RunReport()
            Catch ex As Exception

            End Try

        End If
        ' Runs on every request, postbacks included, and expects the master page to hold a control
        ' named imgLoading.
        Dim img As Image = Page.Master.FindControl("imgLoading")
        img.CssClass = "invisible"


    End Sub
    ''' <summary>
    ''' Preselects the year from FY when the list has a matching item. An absent FY converts to 0,
    ''' so only an item valued "0" could match.
    ''' </summary>
    Private Sub ddlFinYear_DataBound(sender As Object, e As EventArgs) Handles ddlFinYear.DataBound
        Dim year As Integer = Request.QueryString("FY")
        If Not ddlFinYear.Items.FindByValue(year) Is Nothing Then ddlFinYear.SelectedValue = year
    End Sub

    ''' <summary>
    ''' BID works the same way: BID=12 selects the item valued "12" if present, and otherwise the
    ''' list's default stays.
    ''' </summary>
    Private Sub ddlBrand_DataBound(sender As Object, e As EventArgs) Handles ddlBrand.DataBound
        Dim brand As Integer = Request.QueryString("BID")
        If Not ddlBrand.Items.FindByValue(brand) Is Nothing Then ddlBrand.SelectedValue = brand
    End Sub

    Private Sub ddlPrincipal_DataBound(sender As Object, e As EventArgs) Handles ddlPrincipal.DataBound
        Dim PrincipalID As Integer = Request.QueryString("PID")
        If Not ddlPrincipal.Items.FindByValue(PrincipalID) Is Nothing Then ddlPrincipal.SelectedValue = PrincipalID
    End Sub

    Private Sub ddlBrandManager_DataBound(sender As Object, e As EventArgs) Handles ddlBrandManager.DataBound
        Dim BrandManagerID As Integer = Request.QueryString("BMID")
        If Not ddlBrandManager.Items.FindByValue(BrandManagerID) Is Nothing Then ddlBrandManager.SelectedValue = BrandManagerID
    End Sub

    ''' <summary>
    ''' Also requires DRGID to be present, because an absent key converts to 0 and could select a
    ''' real item valued "0".
    ''' </summary>
    Private Sub ddlDailyReportGrouping_DataBound(sender As Object, e As EventArgs) Handles ddlDailyReportGrouping.DataBound
        Dim reportGroup As Integer = Request.QueryString("DRGID")
        If Not ddlDailyReportGrouping.Items.FindByValue(reportGroup) Is Nothing And Not Request.QueryString("DRGID") Is Nothing Then ddlDailyReportGrouping.SelectedValue = reportGroup

    End Sub

    ''' <summary>
    ''' Puts every selection plus Run=1 into a URL and opens it in a new window through a startup
    ''' script. The URL is also stored as the link's PostBackUrl, so the link's next click posts
    ''' there.
    ''' </summary>
    Protected Sub lbRun_Click(sender As Object, e As EventArgs) Handles lbRun.Click
        lbRun.PostBackUrl = "ReportConsole.aspx?FY=" & ddlFinYear.SelectedValue & "&BID=" & ddlBrand.SelectedValue & "&PID=" & ddlPrincipal.SelectedValue & "&BMID=" & ddlBrandManager.SelectedValue & "&DRGID=" & ddlDailyReportGrouping.SelectedValue & "&D=" & chkDecimal.Checked.ToString & "&Run=1&rpt=" & rblReports.SelectedValue

        Dim script As String = "window.open('" & lbRun.PostBackUrl & "');"
        ClientScript.RegisterStartupScript(Me.GetType(), "", script, True)
    End Sub
    ''' <summary>
    ''' Same as lbRun_Click but with Run=0, so the new window shows the selections without running
    ''' the report.
    ''' </summary>
    Protected Sub lbOpen_Click(sender As Object, e As EventArgs) Handles lbOpen.Click
        lbOpen.PostBackUrl = "ReportConsole.aspx?FY=" & ddlFinYear.SelectedValue & "&BID=" & ddlBrand.SelectedValue & "&PID=" & ddlPrincipal.SelectedValue & "&BMID=" & ddlBrandManager.SelectedValue & "&DRGID=" & ddlDailyReportGrouping.SelectedValue & "&D=" & chkDecimal.Checked.ToString & "&Run=0&rpt=" & rblReports.SelectedValue

        Dim script As String = "window.open('" & lbOpen.PostBackUrl & "');"
        ClientScript.RegisterStartupScript(Me.GetType(), "", script, True)
    End Sub

End Class
