''' <summary>
''' Builds per-brand report grids in a placeholder from filter values passed in a Collection. The
''' constructor copies each filter into a field and fixes the export label. getRsmReport and
''' getForecastReport then turn those fields into a WHERE clause on mstBrand and build a Branding
''' for every matching row. For each row they add a heading label, a bound and coloured GridView and
''' a spacer label. The shared Brand field holds only the brand being rendered in the current pass.
''' </summary>
Public Class BrandReport
    ''' <summary>
    ''' Each loop pass overwrites it before use.
    ''' </summary>
    Private Brand As Branding
    Private frFinYear As Integer
    ''' <summary>
    ''' A value of 0, which is also what a missing key leaves, adds no filter for brand, principal
    ''' or manager; the grouping filter is skipped only for -1 and below.
    ''' </summary>
    Private frBrandID, frPrincipalID, frBrandManagerID, frDailyReportGroupingID As Integer
    Private frRegion As String
    Private blnDecimals As Boolean
    Private UserID As Integer
    Private ReportName As String
    Private ReportLabel As String

    ''' <summary>
    ''' Each lookup has its own Try, so a key missing from arg leaves just that field at its default
    ''' (0, False or Nothing) and the other fields still load.
    ''' </summary>
    Public Sub New(ByVal ReportName As String, ByVal arg As Collection, ByVal UserID As Integer)
        Me.ReportName = ReportName
        Me.UserID = UserID
        Try
            frFinYear = arg("FinYear")
        Catch ex As Exception

        End Try
        Try
            frBrandID = arg("BrandID")
        Catch ex As Exception

        End Try
        Try
            frPrincipalID = arg("PrincipalID")
        Catch ex As Exception

        End Try
        Try
            frBrandManagerID = arg("BrandManagerID")
        Catch ex As Exception

        End Try
        Try
            frDailyReportGroupingID = arg("DailyReportGroupingID")
        Catch ex As Exception

        End Try
        Try
            blnDecimals = arg("blnDecimal")
        Catch ex As Exception

        End Try
        Try
            frRegion = arg("frRegion")
        Catch ex As Exception

        End Try
        'Export Label - make dynamic
        ExportFileLabel = "_" & frFinYear & "_" & frBrandID & "_" & frPrincipalID & "_" & frBrandManagerID & "_" & frDailyReportGroupingID & "_" & frRegion
    End Sub

    ''' <summary>
    ''' The getter joins ReportName with spaces removed to the stored suffix; e.g. ReportName "RSM
    ''' Report", FinYear 13, BrandID 5, region "NSW" and the other IDs 0 give
    ''' "RSMReport_13_5_0_0_0_NSW".
    ''' </summary>
    Public Property ExportFileLabel() As String
        Get
            Return ReportName.Replace(" ", "") & ReportLabel
        End Get
        Set(ByVal value As String)
            ReportLabel = value
        End Set
    End Property

    Public Function getRsmReport(ByRef phReport As Web.UI.WebControls.PlaceHolder)

        Dim ds As DataSet
        Dim dt As DataTable
        Dim strQry As String = ""
        If frBrandID > 0 Then strQry &= " AND BrandID = " & frBrandID
        ' A BrandID of -1 limits the report to brands linked to UserID in mstUserBrand.
        If frBrandID = -1 Then strQry &= " AND BrandID IN (SELECT refBrandID FROM mstUserBrand WHERE refUserID = " & UserID & ")"
        If frPrincipalID > 0 Then strQry &= " AND refPrincipalID = " & frPrincipalID
        If frBrandManagerID > 0 Then strQry &= " AND refBrandManagerID = " & frBrandManagerID
        ' A grouping of 0, the default when the key is absent, still filters to refGroupingDailyID
        ' = 0.
        If frDailyReportGroupingID > -1 Then strQry &= " AND refGroupingDailyID = " & frDailyReportGroupingID

        ' Only active brands are listed, sorted by name, so the grids appear in name order.
        ds = db.doQuery("SELECT * FROM mstBrand WHERE blnActive = 1 " & strQry & " ORDER BY strBrand")
        For Each row In ds.Tables(0).Rows
            ' Each brand's figures come from Branding for the region chosen in the filter.
            Brand = New Branding(frFinYear, row("BrandID"), frRegion)

            Dim lbl As New Web.UI.WebControls.Label
            ' Suffixing IDs with BrandID keeps them unique when several brands share the
            ' placeholder.
            lbl.ID = "lblBrand_" & row("BrandID")
            lbl.CssClass = "labelBrand"
            lbl.Text = Brand.BrandLabel

            Dim lblBlank As New Web.UI.WebControls.Label
            lblBlank.ID = "lblBlank_" & row("BrandID")
            lblBlank.CssClass = "labelBrand"
            lblBlank.Text = "<BR/>"

            Dim gv As New Web.UI.WebControls.GridView
            gv.ID = "gvBrand_" & row("BrandID")
            gv.CssClass = "gridviewDefault"
            gv.CellPadding = 2

            gv.Caption = "FY " & Brand.FinYear & " - ACTUALS & QF 9L"
            gv.DataKeyNames = New String() {"Region"}

            dt = Brand.getReportRSM()

            gv.DataSource = dt
            gv.DataBind()
            gv.Visible = True

            'Colour Data Rows
            Branding.colourDataRow(gv, dt, Brand, blnDecimals, False)

            ' Each brand adds its heading, grid and spacer in that order.
            phReport.Controls.Add(lbl)
            phReport.Controls.Add(gv)
            phReport.Controls.Add(lblBlank)
        Next

        ' The message appears only if no brand matched and the placeholder held no controls when
        ' it was passed in.
        If phReport.Controls.Count = 0 Then
            Dim lbl As New Web.UI.WebControls.Label
            lbl.ID = "lblBlank"
            lbl.CssClass = "labelBrand boxError"
            lbl.Text = "Where are no Brands that match your filter criteria."
            phReport.Controls.Add(lbl)
        End If

        ' The same placeholder that was passed in is returned, now holding the added controls.
        Return phReport
    End Function

    Public Function getForecastReport(ByRef phReport As Web.UI.WebControls.PlaceHolder)

        Dim ds As DataSet
        Dim dt As DataTable
        Dim strQry As String = ""
        If frBrandID > 0 Then strQry &= " AND BrandID = " & frBrandID
        If frBrandID = -1 Then strQry &= " AND BrandID IN (SELECT refBrandID FROM mstUserBrand WHERE refUserID = " & UserID & ")"
        If frPrincipalID > 0 Then strQry &= " AND refPrincipalID = " & frPrincipalID
        If frBrandManagerID > 0 Then strQry &= " AND refBrandManagerID = " & frBrandManagerID
        If frDailyReportGroupingID > -1 Then strQry &= " AND refGroupingDailyID = " & frDailyReportGroupingID

        ' Unlike the RSM report, inactive brands are included.
        ds = db.doQuery("SELECT * FROM mstBrand WHERE 1=1 " & strQry & " ORDER BY strBrand")
        For Each row In ds.Tables(0).Rows
            ' Region is fixed to "- All -" here, so frRegion changes only the export label for
            ' this report.
            Brand = New Branding(frFinYear, row("BrandID"), "- All -")

            Dim lbl As New Web.UI.WebControls.Label
            lbl.ID = "lblBrand_" & row("BrandID")
            lbl.CssClass = "labelBrand"
            lbl.Text = Brand.BrandLabel

            Dim lblBlank As New Web.UI.WebControls.Label
            lblBlank.ID = "lblBlank_" & row("BrandID")
            lblBlank.CssClass = "labelBrand"
            lblBlank.Text = "<BR/>"


            Dim gv As New Web.UI.WebControls.GridView
            gv.ID = "gvBrand_" & row("BrandID")
            gv.CssClass = "gridviewDefault"
            gv.CellPadding = 2


            gv.Caption = "STATS & FY " & Brand.FinYear & " - Adjusted Forecast 9L"
            gv.DataKeyNames = New String() {"Region"}

            ' getReportForecast supplies the data, and the rest of the grid set-up matches
            ' getRsmReport.
            dt = Brand.getReportForecast()

            gv.DataSource = dt
            gv.DataBind()
            gv.Visible = True

            'Colour Data Rows
            Branding.colourDataRow(gv, dt, Brand, blnDecimals, False)


            phReport.Controls.Add(lbl)
            phReport.Controls.Add(gv)
            phReport.Controls.Add(lblBlank)

        Next

        If phReport.Controls.Count = 0 Then
            Dim lbl As New Web.UI.WebControls.Label
            lbl.ID = "lblBlank"
            lbl.CssClass = "labelBrand boxError"
            lbl.Text = "Where are no Brands that match your filter criteria."
            phReport.Controls.Add(lbl)
        End If

        Return phReport
    End Function

End Class
