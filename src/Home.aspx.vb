Imports System.Web.UI.WebControls

Public Class Home
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Assigned only on the first request, and only when a user is known.
    ''' </summary>
    Private Report As BrandReport
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Dim strReportName As String = "Forecast Report by Focus Brands"
            Dim dataGuide As DataRow
            Dim params As Collection = New Collection

            ' Looks up the period row for the current month, whose key is six digits: four for the
            ' year, then two for the month.
            dataGuide = db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & Date.Today.ToString("yyyyMM") & "'", False)

            ' With no period row for the current month, the page shows neither a report nor a
            ' report name.
            If Not dataGuide Is Nothing Then
                params.Add(dataGuide("intFiscalYear"), "FinYear")
                params.Add(0, "BrandID")
                params.Add(0, "PrincipalID")
                params.Add(False, "blnDecimal")
                params.Add(0, "BrandManagerID")
                params.Add(DailyReportGroupingEnum.Principal, "DailyReportGroupingID")

                lblReportName.Text = strReportName

                ' An existing session user or a successful login both let the report build. The
                ' check uses "User" and the next line uses "USER", but ASP.NET session keys ignore
                ' case, so both refer to one entry.
                If Session("User") IsNot Nothing OrElse SystemFunctions.LogginUser(Request, Session) Then
                    Report = New BrandReport(strReportName, params, Session("USER")("UserID"))
                    Report.getForecastReport(phReport)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides the master page's loading image once page work is done.
    ''' </summary>
    Private Sub Page_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Dim imgLoading As Image = Page.Master.FindControl("imgLoading")
        imgLoading.CssClass = "invisible"
    End Sub
End Class
