Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web.UI.HtmlControls

''' <summary>
''' Page for viewing a brand's planned, adjusted and actual figures for one financial year and
''' region. The adjusted grid can be edited, saved to dwfQFAdjustment, queued for processing by
''' Apply, spread across regions by RecalcRegions, or exported. One Branding object, kept in
''' session, holds the loaded tables between postbacks.
''' </summary>
Public Class Adjestments
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Keeps the loaded Branding in the current user's session so Save, Apply, Export and
    ''' RecalcRegions can reach the tables that LoadBrand filled. TryCast yields Nothing when no
    ''' brand has been loaded yet.
    ''' </summary>
    Private Shared Property Brand As Branding
        Get
            Return TryCast(System.Web.HttpContext.Current.Session("Adjestments.Brand"), Branding)
        End Get
        Set(value As Branding)
            System.Web.HttpContext.Current.Session("Adjestments.Brand") = value
        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ' On the first request the grid is detached from any declared data source, so it stays
            ' empty until LoadBrand binds a table.
            gvAdjusted.DataSourceID = ""
        End If
    End Sub

    Protected Sub LoadBrand()
        ' SelectedValue is a string compared numerically, so a brand and a year above 0 are both
        ' required. Otherwise every action button is disabled and the brand label is cleared.
        If ddlBrand.SelectedValue > 0 And ddlFinYear.SelectedValue > 0 Then
            Dim dtStats As New DataTable

            ' Each load replaces the session brand, dropping any tables from an earlier load. The
            ' assignments below refill them in this order, and later handlers read them from here.
            Brand = New Branding(ddlFinYear.SelectedValue, ddlBrand.SelectedValue, ddlRegion.SelectedValue)
            lblBrand.Text = Brand.BrandLabel

            'PLANNED
            Brand.PlannedDT = Brand.GetPlannedAndHistoricFullYear()
            gvPlanned.DataSource = Brand.PlannedDT
            gvPlanned.DataBind()

            'STATS AND GROWTH
            dtStats = Brand.getStatsAndGrowth()
            gvStats.DataSource = dtStats
            gvStats.DataBind()
            gvStats.Visible = True


            'LOG
            Brand.LogDT = Brand.GetLogFullYear()

            'APPLIED
            Brand.AppliedDT = Brand.GetAppliedFullYear()

            'ADJUSTMENTS
            Brand.AdjustedDT = Brand.GetAdjustedFullYear()
            ' DataSourceID is cleared before DataSource is set, because a GridView rejects having
            ' both defined.
            gvAdjusted.DataSourceID = ""
            gvAdjusted.DataSource = Brand.AdjustedDT
            gvAdjusted.DataBind()
            gvAdjusted.Visible = True


            'ACTUAL
            Brand.ActualDT = Brand.GetActualFullYear()
            gvActual.DataSource = Brand.ActualDT
            gvActual.DataBind()
            gvActual.Visible = True

            ' Save and Apply start disabled and are enabled only when the checks below succeed.
            ' Any exception leaves them disabled.
            btnExport.Enabled = True

            btnSave.Enabled = False
            btnApply.Enabled = False
            Try
                ' Looks for an open-season row covering today. Dates are stored as yyyyMMdd
                ' strings, so plain string comparison orders them by date. refBrandID 0 applies to
                ' every brand, and the descending sort returns a brand-specific row ahead of the 0
                ' row.
                Dim dr As DataRow = db.getRow("SELECT refBrandID, strDateStart, strDateEnd " &
                                        "FROM mstOpenSeason " &
                                        "WHERE (refBrandID = 0 OR refBrandID = " & CInt(ddlBrand.SelectedValue) & ") " &
                                          "AND strDateStart <= '" & Date.Today.ToString("yyyyMMdd") & "' " &
                                          "AND strDateEnd >= '" & Date.Today.ToString("yyyyMMdd") & "' " &
                                        "ORDER BY refBrandID DESC", False)
                If Not dr Is Nothing Then
                    lblMessage.Text = " Model Unlocked: " & DisplayDate(dr.Item("strDateStart"), "") & " - " & DisplayDate(dr.Item("strDateEnd"), "") & "."
                    ' Saving needs both an open season and the user's blnEdit flag. A missing USER
                    ' session entry throws and is caught below.
                    btnSave.Enabled = Session("USER")!blnEdit
                Else
                    lblMessage.Text = " Model Locked."
                End If
            Catch ex As Exception
                btnSave.Enabled = False
            End Try
            Try
                ' Apply depends only on blnSpecial and ignores whether the model is locked.
                btnApply.Enabled = Session("USER")!blnSpecial
            Catch ex As Exception
                btnApply.Enabled = False
            End Try
            Try
                ' Users in the RSM group cannot redistribute totals across regions.
                If Session("USER")!strUserGroup = "RSM" Then
                    btnRecalc.Enabled = False
                Else
                    btnRecalc.Enabled = True
                End If
            Catch ex As Exception
                btnRecalc.Enabled = False
            End Try
        Else
            btnExport.Enabled = False
            btnSave.Enabled = False
            btnApply.Enabled = False
            btnRecalc.Enabled = False
            lblBrand.Text = ""
        End If

    End Sub
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a single-quoted SQL literal.
    ''' Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
    ''' <summary>
    ''' Writes edited adjustment cells to dwfQFAdjustment. Grid rows and the session AdjustedDT rows
    ''' are matched by index, so the grid must still be bound to that table in the same order. Only
    ''' cells whose rounded value changed are written.
    ''' </summary>
    Private Sub Save()
        Dim newCustNo, newPeriod As String
        Dim dt As DataTable
        Dim dblAdjust As Double
        Dim txtAdjust As TextBox
        Dim dtNow = DateTime.Now
        Dim intUpdates As Integer = 0

        dt = Brand.AdjustedDT
        ' Every column after "Region" is treated as a candidate period column.
        Dim intColRegion = dt.Columns.IndexOf("Region")

        For intRow = 0 To gvAdjusted.Rows.Count - 1
            Dim gvRow = gvAdjusted.Rows(intRow),
                dr = dt.Rows(intRow)

            ' The customer number is derived from the region cell's text. Rows for which
            ' getCustomerNo returns an empty string are not saved.
            newCustNo = Branding.getCustomerNo(gvRow.Cells(intColRegion).Text)
            If Not newCustNo = "" Then
                For intCol = intColRegion + 1 To dt.Columns.Count - 1
                    ' Columns for which getPeriod returns an empty string are skipped.
                    newPeriod = Brand.getPeriod(dt.Columns(intCol).ToString)
                    If Not newPeriod = "" Then
                        ' The cell's TextBox is expected at control index 1.
                        txtAdjust = CType(gvRow.Cells(intCol).Controls(1), TextBox)
                        Try
                            ' An empty box counts as zero, and the box is filled with "0.0".
                            If txtAdjust.Text = "" Then txtAdjust.Text = "0.0"
                            ' Thousands separators are removed first. Text that CDbl cannot parse
                            ' throws InvalidCastException, which marks the box as an error.
                            dblAdjust = CDbl(txtAdjust.Text.Replace(",", ""))
                            ' Comparison is at whole units with halves rounded away from zero. For
                            ' example, stored 120.4 and typed 120.45 both give 120, so nothing is
                            ' written. Typed 120.6 gives 121, so the cell is saved.
                            If Not Math.Round(dblAdjust, 0, MidpointRounding.AwayFromZero) = Math.Round(dr(intCol), 0, MidpointRounding.AwayFromZero) Then
                                ' An update is tried first, resetting blnApplied to 0 and
                                ' prepending a log entry so the newest entry comes first. When
                                ' doQuery's result equals 0, no row matched and the row is
                                ' inserted instead.
                                If db.doQuery("UPDATE dwfQFAdjustment SET dblQF = ROUND(" & dblAdjust & ",4), " &
                               "blnApplied = 0, " &
                               "strLog = '[new: " & dblAdjust & ", old: " & dr(intCol) & " - " & dtNow.ToString("d MMM yyyy HH:mm:ss") & " - " & SqlText(Session("User")!strUserName) & "] ' + CHAR(13) + strLog, " &
                               "strLastUser = '" & SqlText(Session("User")!strUserName) & "', " &
                               "dtStamp = '" & dtNow.ToString("yyyyMMddHHmm") & "' " &
                               "WHERE strCustomerNo = '" & SqlText(newCustNo) & "' AND refBrandID = " & Brand.BrandID & " AND strPeriod = '" & SqlText(newPeriod) & "'") = 0 Then
                                    ' A new row starts with empty notes and an "old: n/a" log
                                    ' entry.
                                    db.doQuery("INSERT INTO dwfQFAdjustment " &
                                               "(strPeriod, refBrandID, strCustomerNo, dblQF, blnApplied, strNotes, strLog, strLastUser, dtStamp) " &
                                               "VALUES ('" & SqlText(newPeriod) & "'," &
                                               Brand.BrandID & ",'" &
                                               SqlText(newCustNo) & "'," &
                                               "ROUND(" & dblAdjust & ",4), 0,'','[new: " & dblAdjust & ", old: n/a - " & dtNow.ToString("d MMM yyyy HH:mm:ss") & " - " & SqlText(Session("User")!strUserName) & "] ' + CHAR(13)" &
                                               ",'" & SqlText(Session("User")!strUserName) & "'" &
                                               ",'" & dtNow.ToString("yyyyMMddHHmm") & "')")
                                End If
                                ' Counts changed cells so the grid is rebound only when something
                                ' was written.
                                intUpdates += 1
                                ' Re-reads the stored notes and log to build the tooltip. When
                                ' notes exist, they are separated from the log by two line breaks.
                                Dim drNew = db.getRow("SELECT CASE WHEN dwfQFAdjustment.strNotes <> '' THEN dwfQFAdjustment.strNotes + CHAR(13) + CHAR(13) + dwfQFAdjustment.strLog ELSE dwfQFAdjustment.strLog END AS newToolTip " &
                                           "FROM dwfQFAdjustment " &
                                           "WHERE strCustomerNo = '" & SqlText(newCustNo) & "' AND refBrandID = " & Brand.BrandID & " AND strPeriod = '" & SqlText(newPeriod) & "'", False)
                                txtAdjust.ToolTip = drNew.Item("newToolTip")
                                ' Keeps the session table's log text in step with the tooltip just
                                ' shown.
                                Brand.setDtCellLog(gvRow.Cells(intColRegion).Text, dt.Columns(intCol).ToString, drNew.Item("newToolTip"))
                                ' Marks the box as edited.
                                txtAdjust.CssClass = "textNumeric controlTextbox controlEdit"
                            End If
                        Catch ex As InvalidCastException
                            txtAdjust.CssClass = "textNumeric controlTextbox controlError"
                            txtAdjust.Focus()
                        Catch ex As Exception
                            txtAdjust.CssClass = "textNumeric controlTextbox controlError"
                            txtAdjust.Focus()
                            ' For unexpected errors, the exception type, message and stack trace
                            ' are shown in the tooltip.
                            txtAdjust.ToolTip = ex.GetType().ToString() & vbCr & ex.Message & vbCr & ex.StackTrace
                        End Try

                    End If
                Next intCol
            End If
        Next intRow

        If intUpdates > 0 Then
            gvAdjusted.DataSourceID = ""
            ' Binds a freshly read table. Brand.AdjustedDT itself is not replaced here.
            gvAdjusted.DataSource = Brand.GetAdjustedFullYear()
            gvAdjusted.DataBind()
            gvAdjusted.Visible = True
        End If

        ' Restores the dropdowns to the saved brand and year, so the LoadBrand that follows in the
        ' click handlers reloads the same brand.
        ddlBrand.SelectedValue = Brand.BrandID
        ddlFinYear.SelectedValue = Brand.FinYear

        ShowLoading(False)
    End Sub
    ''' <summary>
    ''' Queues the brand's QF job by removing any duplicate job and inserting a new one. The buttons
    ''' are disabled during the queries. In Finally they are re-enabled according to the user's
    ''' flags, whatever the outcome.
    ''' </summary>
    Private Sub Apply()
        btnExport.Enabled = False
        btnSave.Enabled = False
        btnApply.Enabled = False

        Try
            db.doQuery(ProjectFunctions.sql_remove_duplicate_BrandQF_Job(Brand.BrandID, Brand.FinYear, Brand.BrandName, 0))
            db.doQuery(ProjectFunctions.sql_insert_BrandQF_Job(Brand.BrandID, Brand.FinYear, Brand.BrandName, 0))
            ' The message and boxGood style are set only when both queries complete without an
            ' exception.
            lblMessage.Text = "Brand QFs will be processed shortly."
            lblMessage.CssClass = "boxGood"
        Catch ex As Exception
            lblMessage.Text = ex.Message & "<BR>" & ex.StackTrace
        Finally
            btnExport.Enabled = True
            Try
                btnSave.Enabled = Session("USER")!blnEdit
            Catch ex As Exception
                btnSave.Enabled = False
            End Try
            Try
                btnApply.Enabled = Session("USER")!blnSpecial
            Catch ex As Exception
                btnApply.Enabled = False
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Sends the loaded tables to the browser as an HTML download with an Excel content type and an
    ''' .xls name. The file name uses the brand name without spaces and a timestamp.
    ''' </summary>
    Private Sub Export()
        ShowLoading(False)

        Response.Clear()
        Response.Buffer = True
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        Response.AddHeader("Content-Disposition", "attachment;filename=Adjustments_" & Brand.BrandName.Replace(" ", "") & "_" & Date.Now.ToString("yyyyMMddHHmm") & ".xls")
        ' Keeps view state out of the downloaded markup.
        Me.EnableViewState = False
        Dim dt As DataTable
        Dim oStringWriter As New System.IO.StringWriter()
        Dim oHtmlTextWriter As New HtmlTextWriter(oStringWriter)


        ' Grids must render inside a server form, so a new HtmlForm is added to the page and the
        ' controls are rendered through it.
        Dim oForm As New HtmlForm()
        Dim oPlaceHolder As New PlaceHolder
        Me.Controls.Add(oForm)
        ' A fresh grid bound to AdjustedDT exports plain values instead of the edit text boxes in
        ' gvAdjusted.
        Dim gvExport As New GridView
        dt = Brand.AdjustedDT

        gvExport.DataSource = dt
        gvExport.DataBind()
        gvExport.Caption = gvAdjusted.Caption
        ' Called directly because the fresh grid is not wired to the PreRender handler. It has no
        ' ID, so the caption copied from gvAdjusted is kept.
        GridView_PreRender(gvExport)

        ' Adding the page's own controls to the placeholder moves them out of their current
        ' parents.
        oPlaceHolder.Controls.Add(lblBrand)
        oPlaceHolder.Controls.Add(gvStats)
        oPlaceHolder.Controls.Add(gvPlanned)
        oPlaceHolder.Controls.Add(gvExport)
        oPlaceHolder.Controls.Add(gvActual)

        oForm.Controls.Add(oPlaceHolder)
        oForm.RenderControl(oHtmlTextWriter)

        Response.Write(oStringWriter.ToString())
        ' Ends the response so the normal page output is not appended to the file.
        Response.End()

    End Sub
    ''' <summary>
    ''' Sets a caption chosen by grid ID and colours the bound rows through Branding.colourDataRow.
    ''' Only the two variance grids pass blnVariance as True.
    ''' </summary>
    Private Sub GridView_PreRender(ByRef gv As GridView)
        Dim blnVariance As Boolean = False
        Try
            Select Case gv.ID
                Case "gvAdjusted"
                    gv.Caption = "FY " & Brand.FinYear & " - Adjusted Forecast 9L"
                Case "gvActual"
                    gv.Caption = "FY " & Brand.FinYear & " - Actual 9L"
                Case "gvVariance1"
                    gv.Caption = "FY " & Brand.FinYear & " - Variance: Actual vs. Planned 9L"
                    blnVariance = True
                Case "gvVariance2"
                    gv.Caption = "FY " & Brand.FinYear & " - Variance: Actual vs. Adjusted 9L"
                    blnVariance = True
            End Select

        Catch ex As NullReferenceException 'This error occur when the control render to MSExcel
        Catch ex As Exception
            ' A NullReferenceException, for example when no brand is loaded yet, is ignored by the
            ' catch above. Other errors replace the message text.
            lblMessage.Text = ex.Message & "<BR/>" & ex.StackTrace
        End Try

        ' DataSource is set only on requests that bind the grid. On other postbacks it is Nothing,
        ' and colouring is skipped.
        If Not gv.DataSource Is Nothing Then

            Try
                Dim dt As DataTable = CType(gv.DataSource, DataTable)
                ' colourDataRow's returned text is appended to, not written over, the existing
                ' message.
                lblMessage.Text += Branding.colourDataRow(gv, dt, Brand, chkDecimal.Checked, blnVariance)
            Catch ex As Exception
                lblMessage.Text = ex.Message & "<BR/>" & ex.StackTrace
            End Try

        End If

        gv.Visible = True

    End Sub
    ''' <summary>
    ''' Shows or hides the master page's loading image by switching its CSS class. Every call on
    ''' this page passes False.
    ''' </summary>
    Private Sub ShowLoading(blnShow As Boolean)

        Dim img As Image = Page.Master.FindControl("imgLoading")
        If blnShow Then
            img.CssClass = "visible"
        Else
            img.CssClass = "invisible"
        End If

    End Sub
    Protected Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
            LoadBrand()
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
            ' Reloading after saving refreshes every grid and button state from the database.
            Save()
            LoadBrand()
    End Sub
    Protected Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
            ' Saving first means the queued job sees the latest edits.
            Save()
            Apply()
            LoadBrand()
    End Sub
    Protected Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
            Export()
    End Sub
    Private Sub gv_PreRender(sender As Object, e As EventArgs) Handles gvStats.PreRender, gvPlanned.PreRender, gvAdjusted.PreRender, gvActual.PreRender, gvVariance1.PreRender, gvVariance2.PreRender
        ' One handler serves all six grids. The sender identifies which grid to caption.
        GridView_PreRender(sender)
    End Sub
    Private Sub Adjestments_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        ShowLoading(False)
    End Sub
    ''' <summary>
    ''' On the first request, makes sure a user is in session. RSM users then see only the brands
    ''' listed for them in mstUserBrand.
    ''' </summary>
    Private Sub ddlBrand_PreRender(sender As Object, e As EventArgs) Handles ddlBrand.PreRender
        Dim ds As New DataSet,
            arrUserBrands As New Collection,
            intLastBrand As Integer = ddlBrand.Items.Count - 1
        If Not Page.IsPostBack Then
            If Session("User") Is Nothing Then
                LogginUser(Request, Session)
            End If
            If Session("USER")!strUserGroup = "RSM" Then
                ds = db.doQuery("SELECT * FROM mstUserBrand WHERE refUserID = " & Session("USER")!UserID)
                For Each dr In ds.Tables(0).Rows
                    ' The Collection is keyed by the brand ID as a string, so Contains below
                    ' checks keys.
                    arrUserBrands.Add(dr("refBrandID"), CStr(dr("refBrandID")))
                Next
                ' Walks backwards so removals do not shift unvisited items. Item 0 is never
                ' removed.
                For brandItem As Integer = intLastBrand To 1 Step -1
                    If arrUserBrands.Contains(ddlBrand.Items(brandItem).Value.ToString) = False Then
                        ddlBrand.Items.RemoveAt(brandItem)
                    End If
                Next
                If arrUserBrands.Count = 0 Then
                    lblMessage.Text = "User has no brands. Click <a href='MyBrands.aspx'>here</a> to setup your region and brands."
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' On the first request, RSM users keep only the region item equal to their own region. The
    ''' loop runs down to 0, so no item is exempt.
    ''' </summary>
    Private Sub ddlRegion_PreRender(sender As Object, e As EventArgs) Handles ddlRegion.PreRender
        If Not Page.IsPostBack Then
            If Session("USER")!strUserGroup = "RSM" Then
                For regionItem As Integer = ddlRegion.Items.Count - 1 To 0 Step -1
                    If ddlRegion.Items(regionItem).Value <> Session("USER")!strRegion Then
                        ddlRegion.Items.RemoveAt(regionItem)
                    End If
                Next
            End If
        End If
        Try
            ' Warns when the user's region is empty. Errors from a missing user or field are
            ' ignored.
            If Session("USER")!strRegion = "" Then
                lblMessage.Text = "User has no region. Click <a href='MyBrands.aspx'>here</a> to setup your region and brands."
            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub btnRecalc_Click(sender As Object, e As EventArgs) Handles btnRecalc.Click
        RecalcRegions()
    End Sub
    ''' <summary>
    ''' Uses the first grid row as a total. For each period column where that total was changed, it
    ''' fills the other rows with total × the row's "%C QF LY" value from the planning stats. Only
    ''' the text boxes change; Save must still be used to store the values.
    ''' </summary>
    Private Sub RecalcRegions()
        Dim dblDVC, dblAdjust As Double
        Dim dtNow = DateTime.Now
        Dim txtAdjust, txtQuantity As TextBox
        Dim intUpdates As Integer = 0
        Dim intColLastQFLY As Integer
        ' Today's yyyyMM period supplies the fiscal year for a temporary all-regions brand used to
        ' build the planning stats.
        Dim drPeriod = db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & Date.Today.ToString("yyyyMM") & "'", False)
        Dim tempBrand As New Branding(drPeriod.Item("intFiscalYear"), Brand.BrandID, "- All -")
        Brand.PlanningStatsDT = Brand.getStatsAndProjections(tempBrand, Brand, 100)
        ' Matches the stats column by its exact header. IndexOf gives -1 when it is absent.
        intColLastQFLY = Brand.PlanningStatsDT.Columns.IndexOf("%C QF LY")

        Dim dt = Brand.AdjustedDT
        Dim intColRegion = dt.Columns.IndexOf("Region")

        For intColDvc As Integer = intColRegion + 1 To dt.Columns.Count - 1
            If Not Brand.getPeriod(dt.Columns(intColDvc).ToString) = "" Then
                Dim gvRow = gvAdjusted.Rows(0),
                    dr = dt.Rows(0)

                txtAdjust = CType(gvRow.Cells(intColDvc).Controls(1), TextBox)
                Try
                    If txtAdjust.Text = "" Then txtAdjust.Text = "0.0"
                    dblAdjust = CDbl(txtAdjust.Text.Replace(",", ""))
                    ' Rows are redistributed only when the total differs at whole units, as in
                    ' Save.
                    If Not Math.Round(dblAdjust, 0, MidpointRounding.AwayFromZero) = Math.Round(dr(intColDvc), 0, MidpointRounding.AwayFromZero) Then
                        For intRow = 1 To dt.Rows.Count - 1
                            Dim gvRowQty = gvAdjusted.Rows(intRow)
                            txtQuantity = gvRowQty.Cells(intColDvc).Controls(1)
                            ' Starts at zero so a region with no stats row ends up with 0.
                            txtQuantity.Text = "0"
                            Try
                                For intRowStats As Integer = 0 To Brand.PlanningStatsDT.Rows.Count - 1
                                    ' The region is read from the stats table at the same column
                                    ' index it has in the adjusted table.
                                    If Brand.PlanningStatsDT.Rows(intRowStats).Item(intColRegion).ToString = dt.Rows(intRow).Item(intColRegion).ToString Then
                                        If chkDecimal.Checked Then
                                            ' For example, a total of 1000 and a multiplier of
                                            ' 0.25 give 250. With chkDecimal checked, the result
                                            ' is rounded to My.Settings.intDecimals places;
                                            ' otherwise to whole units.
                                            dblDVC = Math.Round(dblAdjust * Brand.PlanningStatsDT.Rows(intRowStats).Item(intColLastQFLY), My.Settings.intDecimals, MidpointRounding.AwayFromZero)
                                        Else
                                            dblDVC = Math.Round(dblAdjust * Brand.PlanningStatsDT.Rows(intRowStats).Item(intColLastQFLY), 0, MidpointRounding.AwayFromZero)
                                        End If
                                        txtQuantity.Text = dblDVC
                                        Exit For
                                    End If
                                Next
                            Catch qty As Exception
                                ' A failure for one row marks only that box and leaves the other
                                ' rows unaffected.
                                txtQuantity.CssClass = "controlTextbox textNumeric textError"
                                txtQuantity.ToolTip = qty.Message & " " & qty.StackTrace
                            End Try
                        Next intRow
                    End If
                Catch ex As Exception

                End Try
            End If
        Next intColDvc
    End Sub
End Class
