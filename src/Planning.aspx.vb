Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

''' <summary>
''' Plans a brand's forecast volumes (the grids are captioned in 9L) for a chosen fiscal year, for
''' users whose session record has blnSpecial set. Load builds a Branding object kept in session and
''' fills the sales-rhythm, stats and plan grids from past sales. It also projects the current
''' year's full total from year-to-date sales and the average share of a year usually done by this
''' point. Calculate spreads a target over regions by average contribution, then over months by the
''' sales rhythm, changing only grid text; Re-Calculate repeats just the monthly spread from edited
''' region totals. Save replaces the stored plan rows for the brand and fiscal year with the grid's
''' values, copies them into an adjustment table and queues a brand QF job. State passes between
''' these steps through the session Brand and page fields, so Load must run before Calculate or
''' Save.
''' </summary>
Public Class Planning
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared scratch fields: the sales queries overwrite ds, and dr is reused for query results
    ''' and for the new percentage row, so neither keeps a value between those calls.
    ''' </summary>
    Public dr As DataRow
    Public ds As DataSet

    ''' <summary>
    ''' Although Shared, the value lives in Session under "Planning.Brand", so each user session has
    ''' its own Branding; it is Nothing until btnLoad_Click assigns one.
    ''' </summary>
    Private Shared Property Brand As Branding
        Get
            Return TryCast(System.Web.HttpContext.Current.Session("Planning.Brand"), Branding)
        End Get
        Set(value As Branding)
            System.Web.HttpContext.Current.Session("Planning.Brand") = value
        End Set
    End Property
    ''' <summary>
    ''' Collections of DataRows keyed by fiscal year as a string, filled newest year first by
    ''' getTotalSales and getYTDSales.
    ''' </summary>
    Public arrSales As New Collection
    Public arrSalesYTD As New Collection
    ''' <summary>
    ''' The current fiscal year's YTD sales divided by percCompleted; dblQFTarget first holds the
    ''' saved plan total for the selected year, then the sum of region totals after Calculate.
    ''' </summary>
    Public dblProjected As Double
    Public dblQFCurrent As Double
    Public dblQFTarget As Double
    Public percCompleted As Double = 1.0 'Set to 1 to prevnt division with zero in first loop.

    ''' <summary>
    ''' When True, Save writes each INSERT into lblMessage and skips the reload and the job
    ''' queueing.
    ''' </summary>
    Private Shared blnDebug As Object = False

#Region "Page Load, Get Sales Rhythm and Get Total Sales"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The rights check runs only on the first request; postbacks rely on it having passed
        ' then.
        If Not Page.IsPostBack Then

            Dim blnAllowed As Boolean = False

            Try

                txtQFTarget.Attributes.Add("onBlur", "jsQFTargetBlur(this);")
                txtQFTarget.Attributes.Add("onFocus", "jsQFFocus(this);")

                If Session("USER") Is Nothing Then
                    LogginUser(Request, Session)
                End If
                ' A session user that is still missing, or a blnSpecial value that can't be read,
                ' throws into the Catch, so access is refused.
                blnAllowed = CBool(Session("USER")("blnSpecial"))
            Catch ex As Exception
                blnAllowed = False
            End Try

            If Not blnAllowed Then
                Response.Redirect("Home.aspx?Message=Insufficient rights to access this function.")
            End If

        End If

    End Sub 'Page Load

    'Based on DateFinYearStartMin3 and  DateFinYearEndMin1 of the Selected Brand. 
    Private Function getTotalSales(tempBrand As Branding) As Collection
        ' Sums sales per fiscal year from the start of the fiscal year three back, with no upper
        ' bound, so the current partial year is included; each row is keyed by its fiscal year.
        getTotalSales = New Collection

        ds = DirectCast(db.doQuery("SELECT mstPeriod.intFiscalYear, ROUND(Sum(dwfSales.dbl9lTotal),4) AS dbl9lTotal " & _
                                    "FROM (mstPeriod INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON mstPeriod.strPeriod = dwfSales.refPeriod) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " & _
                                    "WHERE dwdProduct.refBrandID=" & tempBrand.BrandID & " AND dwfSales.refPeriod >='" & tempBrand.DateFinYearStartMin3.ToString("yyyyMM") & "' " & _
                                    "GROUP BY mstPeriod.intFiscalYear " & _
                                    "ORDER BY mstPeriod.intFiscalYear DESC"), DataSet)

        ' A Nothing result leaves the Collection empty; later key lookups then fail and callers
        ' show "n/a" or 0.
        If ds IsNot Nothing Then
            For Each dr In ds.Tables(0).Rows
                getTotalSales.Add(dr, CStr(dr("intFiscalYear")))
            Next
        End If

    End Function 'getTotalSales

    ''' <summary>
    ''' Returns a YTD total for the current and three prior fiscal years: each is summed from that
    ''' year's start to dtPeriodYTD shifted by -12, -24 or -36 through Duodecimal.Add, so each
    ''' earlier year is cut at a matching point.
    ''' </summary>
    Private Function getYTDSales(tempBrand As Branding) As Collection
        Dim strSQLYTD As String

        getYTDSales = New Collection
        Dim dtPeriodYTD As Date = Duodecimal.Add(Today, -1)

        'GET SALES.

        strSQLYTD = "SELECT mstPeriod.intFiscalYear, ROUND(Sum(dwfSales.dbl9lTotal),4) AS dbl9lTotal " & _
                    "FROM (mstPeriod INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON mstPeriod.strPeriod = dwfSales.refPeriod) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " & _
                    "WHERE refBrandID = " & tempBrand.BrandID & " AND ((refPeriod >= '" & tempBrand.DateFinYearStart.ToString("yyyyMM") & "' AND refPeriod <= '" & dtPeriodYTD.ToString("yyyyMM") & "') " & _
                    "OR (refPeriod >= '" & tempBrand.DateFinYearStartMin1.ToString("yyyyMM") & "' AND refPeriod <= '" & Duodecimal.Add(dtPeriodYTD, -12).ToString("yyyyMM") & "') " & _
                    "OR (refPeriod >= '" & tempBrand.DateFinYearStartMin2.ToString("yyyyMM") & "' AND refPeriod <= '" & Duodecimal.Add(dtPeriodYTD, -24).ToString("yyyyMM") & "') " & _
                    "OR (refPeriod >= '" & tempBrand.DateFinYearStartMin3.ToString("yyyyMM") & "' AND refPeriod <= '" & Duodecimal.Add(dtPeriodYTD, -36).ToString("yyyyMM") & "') " & _
                    ") " & _
                    "GROUP BY mstPeriod.intFiscalYear " & _
                    "ORDER BY mstPeriod.intFiscalYear DESC"

        ds = DirectCast(db.doQuery(strSQLYTD), DataSet)

        If ds IsNot Nothing Then
            For Each dr In ds.Tables(0).Rows
                getYTDSales.Add(dr, CStr(dr("intFiscalYear")))
            Next
        End If

    End Function 'getYTDSales

    Private Sub LoadSalesRhythm(BrandID As Integer)

        arrSales = New Collection 'Init so it does not Add and upset Collection
        arrSalesYTD = New Collection 'Init so it does not Add and upset Collection

        ' The current fiscal year comes from the mstPeriod row for this calendar month; every
        ' fiscal-year lookup below depends on drPeriod.
        Dim drPeriod As DataRow = db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & Now.Date.ToString("yyyyMM") & "'", False)
        Dim tempBrand As Branding = New Branding(drPeriod("intFiscalYear"), BrandID, "- All -")

        gvSalesR1.Caption = "SALES RHYTHM FY " & tempBrand.DateFinYearEndMin1.ToString("yyyy")
        gvSalesR2.Caption = "SALES RHYTHM FY " & tempBrand.DateFinYearEndMin2.ToString("yyyy")

        ' gvSalesR1 and getSalesRhythm2 each get their own Copy, so changes to one table don't
        ' show in the other.
        Dim tempDT As DataTable = tempBrand.getSalesRhythm1(BrandID, tempBrand.DateFinYearStartMin3.ToString("yyyyMM"))

        gvSalesR1.DataSource = tempDT.Copy
        ' SalesRhythmDT stays on the session Brand; setPlanning_FullYear reads its "Average %" row
        ' to spread totals over months.
        Brand.SalesRhythmDT = tempBrand.getSalesRhythm2(tempDT.Copy)
        gvSalesR2.DataSource = Brand.SalesRhythmDT
        gvSalesR1.DataBind()
        gvSalesR1.Visible = True
        gvSalesR2.DataBind()
        gvSalesR2.Visible = True

        arrSales = getTotalSales(tempBrand)
        arrSalesYTD = getYTDSales(tempBrand)

        percCompleted = 0

        ' arrSales is newest first and Collections are 1-based, so starting at 2 skips the
        ' current, unfinished year. Each earlier year adds YTD over full year, e.g. 450/900 = 0.5;
        ' a year missing from arrSalesYTD throws on the key and adds nothing.
        For i As Integer = 2 To arrSales.Count
            Try
                percCompleted += arrSalesYTD(CStr(arrSales(i)("intFiscalYear")))("dbl9lTotal") / arrSales(i)("dbl9lTotal")
            Catch ex As Exception
            End Try
        Next

        ' Any nonzero count is True, so with exactly one YTD year the sum stands; otherwise it is
        ' averaged over the YTD years less one, e.g. (0.5 + 0.6 + 0.7) / 3 = 0.6.
        If arrSalesYTD.Count - 1 Then
            percCompleted /= (arrSalesYTD.Count - 1)
        End If

        'Set captions if Selected variable Brand Copy.
        If BrandID <> Brand.BrandID Then
            gvSalesR1.Caption = "ACTUAL for " & tempBrand.BrandName
            gvSalesR2.Caption = "SALES RHYTHM for " & tempBrand.BrandName
            gvStats.Caption = "STATS & PROJECTIONS: " & tempBrand.BrandName & " (YL " & tempBrand.DateFinYearEndMin1.ToString("yyyy") & ") & " & Brand.BrandName & " (YTD " & tempBrand.DateFinYearEnd.ToString("yyyy") & ")"
        Else
            gvSalesR1.Caption = "ACTUAL"
            gvSalesR2.Caption = "SALES RHYTHM"
            gvStats.Caption = "STATS & PROJECTIONS (LY " & tempBrand.DateFinYearEndMin1.ToString("yyyy") & " to YTD " & tempBrand.DateFinYearEnd.ToString("yyyy") & ")"
        End If

        'populate Sales Rhythm AND between Two Years.
        Brand.PlanningStatsDT = Brand.getStatsAndProjections(tempBrand, Brand, percCompleted)
        gvStats.DataSource = Brand.PlanningStatsDT
        gvStats.DataBind()
        gvStats.Visible = True

        ' With a copy brand, tempBrand and both collections are rebuilt for the session Brand, so
        ' the projection and growth figures below describe the selected brand while percCompleted
        ' keeps the copy brand's value.
        If BrandID <> Brand.BrandID Then
            tempBrand = New Branding(drPeriod("intFiscalYear"), Brand.BrandID, "- All -")
            arrSales = getTotalSales(tempBrand)
            arrSalesYTD = getYTDSales(tempBrand)
        End If


        'LOAD Projected value.

        ' With no earlier year to measure, the divisor is 1, as in getPlanningStats.
        Try
            ' e.g. YTD 600 with percCompleted 0.6 projects 1000; a missing current-year YTD row
            ' throws and leaves 0.
            dblProjected = Math.Round(arrSalesYTD(CStr(drPeriod("intFiscalYear")))("dbl9lTotal") / If(percCompleted = 0, 1, percCompleted), 4)
        Catch ex As Exception
            dblProjected = 0
        End Try


        ' tempBrand is built from drPeriod, so this sums saved plan values for the current fiscal
        ' year; the next query uses Brand, i.e. the year picked in ddlFinYear.
        dr = db.getRow("SELECT ROUND(SUM(dblQF),4) AS dblQF " & _
                  "FROM dwfQFPlan " & _
                  "WHERE refBrandID = " & Brand.BrandID & " " & _
                  "AND strPeriod >= '" & tempBrand.DateFinYearStart.ToString("yyyyMM") & "' " & _
                  "AND strPeriod <= '" & tempBrand.DateFinYearEnd.ToString("yyyyMM") & "'", False)

        If dr IsNot Nothing Then dblQFCurrent = db.nz(dr("dblQF"), 0.0)

        dr = db.getRow("SELECT ROUND(SUM(dblQF),4) AS dblQF " & _
                  "FROM dwfQFPlan " & _
                  "WHERE refBrandID = " & Brand.BrandID & " " & _
                  "AND strPeriod >= '" & Brand.DateFinYearStart.ToString("yyyyMM") & "' " & _
                  "AND strPeriod <= '" & Brand.DateFinYearEnd.ToString("yyyyMM") & "'", False)

        If dr IsNot Nothing Then dblQFTarget = db.nz(dr("dblQF"), 0.0)

        ' With F the current fiscal year, the four labels cover F-3 to F-2 through F to F+1; the
        ' growth figures below follow the same pairs.
        lblBGLY.Text = drPeriod("intFiscalYear") - 3 & " to " & drPeriod("intFiscalYear") - 2

        lblBGTY.Text = drPeriod("intFiscalYear") - 2 & " to " & drPeriod("intFiscalYear") - 1

        lblBGProjected.Text = drPeriod("intFiscalYear") - 1 & " to " & drPeriod("intFiscalYear")

        lblBGForecast.Text = drPeriod("intFiscalYear") & " to " & drPeriod("intFiscalYear") + 1

        'Set 'Final Projection' values.
        Try
            ' Vol of LY-1(FY 14) / Vol LY-2 (FY13) - 1
            percBGLY.Text = FormatPercent((Math.Round(arrSales(CStr(drPeriod("intFiscalYear") - 2))("dbl9lTotal") / _
                                     arrSales(CStr(drPeriod("intFiscalYear") - 3))("dbl9lTotal") - 1, 4)), 2)
        Catch
            ' A year missing from arrSales throws on its key and shows n/a.
            percBGLY.Text = "n/a"
        End Try

        Try
            ' Last full year over the year before, less 1, rounded to four places and shown with
            ' two decimals, e.g. 1210/1100 - 1 = 10.00%.
            percBGTY.Text = FormatPercent(Math.Round(arrSales(CStr(drPeriod("intFiscalYear") - 1))("dbl9lTotal") / _
                                        arrSales(CStr(drPeriod("intFiscalYear") - 2))("dbl9lTotal") - 1, 4), 2)

        Catch
            percBGTY.Text = "n/a"
        End Try

        Try
            ' e.g. 1000 projected over 1210 last year gives -0.1736, shown as -17.36%.
            percBGProjected.Text = FormatPercent(Math.Round(dblProjected / _
                                        arrSales(CStr(drPeriod("intFiscalYear") - 1))("dbl9lTotal") - 1, 4), 2)
        Catch
            percBGProjected.Text = "n/a"
        End Try

        Try

            ' Saved target against the projection, e.g. 1100/1000 - 1 = 10.00%;
            ' setPlanning_FullYear recomputes this from the grid.
            percBGForecast.Text = FormatPercent(Math.Round(dblQFTarget / _
                                                           dblProjected - 1, 4), 2)
        Catch
            percBGForecast.Text = "n/a"
        End Try

        ' Calculate reads this box back as the target to distribute over regions.
        txtQFTarget.Text = FormatNumber(dblQFTarget, 0)

        Try
            ldblSalesLY.Text = FormatNumber(arrSales(CStr(drPeriod("intFiscalYear") - 1))("dbl9lTotal"), 0)
        Catch
            ldblSalesLY.Text = "n/a"
        End Try

        'ldblSalesTY.Text shows Sales for YTD FY ... totalled from different YEARS.
        Try
            ldblSalesTY.Text = FormatNumber(arrSalesYTD(CStr(drPeriod("intFiscalYear")))("dbl9lTotal"), 0)
        Catch
            ldblSalesTY.Text = "n/a"
        End Try
        ldblSalesProjected.Text = FormatNumber(dblProjected, 0)

        lpercCompleted.Text = Strings.FormatPercent(percCompleted)

        ldblQFCurrent.Text = FormatNumber(dblQFCurrent, 0)

    End Sub

#End Region

    ''' <summary>
    ''' Fills the "% of Total" row from the first row of PlannedDT: each column from index 2 through
    ''' Total becomes that row's value over its Total, e.g. 50 of 1000 gives 0.05, and the Total
    ''' column gives 1.
    ''' </summary>
    Private Function UpdatePlanningPercRow(dr As DataRow) As DataRow
        Dim intTotalColIndex As Integer = Brand.PlannedDT.Columns.IndexOf("Total")
        Dim intTotalRowIndex As Integer = 0

        dr("#") = "" : dr("Region") = "% of Total"

        For i As Integer = 2 To intTotalColIndex
            Try
                dr(i) = Math.Round(Brand.PlannedDT.Rows(intTotalRowIndex)(i) / _
                           Brand.PlannedDT.Rows(intTotalRowIndex)(intTotalColIndex), 4)
            Catch ex As DivideByZeroException
                'No plan yet: the % row stays blank.
            End Try
        Next i

        UpdatePlanningPercRow = dr

    End Function

    ''' <summary>
    ''' Rebuilds the page state from the dropdowns; btnSave_Click also calls it after saving. Save
    ''' is enabled only at the end, for a fiscal year after the current one.
    ''' </summary>
    Protected Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click

        Dim dtTemp As DataTable

        'disable btnSave by default.
        btnSave.Enabled = False

        'Reset Message. 
        lblMessage.Text = ""
        ' boxError is the default style; only a successful job queue in btnSave_Click sets
        ' boxGood.
        lblMessage.CssClass = "boxError"

        ' The SelectedValue strings are converted to numbers; 0 means nothing was chosen, and
        ' nothing loads, though the fiscal-year check below still runs.
        If ddlBrand.SelectedValue > 0 And ddlFinYear.SelectedValue > 0 Then

            dtTemp = New DataTable 'Init 

            '------------------------------------------------------------------------------------------------------------------------------------------------

            If ddlBrand.SelectedValue = ddlBrandCopy.SelectedValue Then
                ' Copying from the brand itself counts as no copy brand, so the first entry is
                ' selected instead.
                ddlBrandCopy.ClearSelection()
                ddlBrandCopy.SelectedIndex = 0
            End If


            '------------------------------------------------------------------------------------------------------------------------------------------------
            Brand = New Branding(ddlFinYear.SelectedValue, ddlBrand.SelectedValue, "- All -")
            ' Brand is now the new Branding in session; tables from an earlier load are gone.
            lblBrand.Text = Brand.BrandLabel

            'update if ddlBrand changed.
            valBrandCopy2.InitialValue = Brand.BrandID

            'This is pushing SalesRhythm table Columns ++DateFinYearStartMin3 to DateFinYearEndMin1 to Brand.

            If ddlBrandCopy.SelectedValue > 0 Then 'A Specific Brand other then Selected.
                ' Either way this sets SalesRhythmDT and PlanningStatsDT on Brand, which the
                ' Calculate buttons read.
                LoadSalesRhythm(ddlBrandCopy.SelectedValue)
            Else
                LoadSalesRhythm(Brand.BrandID)
            End If


            Brand.PlannedDT = Brand.GetPlannedFullYear

            'Add Percentage Row.
            dr = Brand.PlannedDT.NewRow
            ' The percentage row is appended last; setPlanning_FullYear finds it by matching the
            ' last grid row's Region text.
            dr = UpdatePlanningPercRow(dr)

            Brand.PlannedDT.Rows.Add(dr)

            'update gvPlanning
            gvPlanning.DataSourceID = ""
            ' DataSourceID is cleared first because a GridView cannot have both DataSourceID and
            ' DataSource set.
            gvPlanning.DataSource = Brand.PlannedDT
            gvPlanning.DataBind()
            gvPlanning.Visible = True

        End If

        Dim drPeriod As DataRow = db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & Now.Date.ToString("yyyyMM") & "'", False)

        ' Only future years can be saved: with current year F, choosing F+1 enables Save for a
        ' blnSpecial user, and any other year shows the message.
        If CInt(ddlFinYear.SelectedValue) > CInt(drPeriod("intFiscalYear")) Then
            Try
                ' A missing session user throws into the empty Catch and leaves Save disabled.
                btnSave.Enabled = Session("USER")("blnSpecial")
                If lblMessage.Text = "Can only generate Forecast for future Fiscals!" Then
                    lblMessage.Text = ""
                End If
            Catch ex As Exception
            End Try
        Else
            lblMessage.Text = "Can only generate Forecast for future Fiscals!"
        End If

    End Sub

#Region "BUTTONS - Calculate, Re-Calculate and Save"

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        planningAnchor.Focus()
    End Sub


#End Region

    Private Sub ShowLoading(blnShow As Boolean)
        Dim imgLoading As Image
        imgLoading = DirectCast(Page.Master.FindControl("imgLoading"), Image)
        If blnShow Then
            imgLoading.CssClass = "visible"
        Else
            imgLoading.CssClass = "invisible"
        End If
    End Sub


    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        ' Hides the master page's loading image once rendering prep is done.
        ShowLoading(False)
    End Sub


    ''' <summary>
    ''' Replaces the whole plan for the session Brand's fiscal year from the grid's cell text, not
    ''' from PlannedDT, whose column names and positions serve only to locate cells and periods.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim rowIndex As Integer = 0
        Dim strCustomerNo As String
        Dim strPeriod As String
        Dim strLastUser As String
        Dim colRegion, colTotal As Integer
        Dim cellValue As Double
        Dim dtSystem As Date = Date.Now

        ' These table column indexes are used as grid cell indexes, so grid columns must line up
        ' with PlannedDT's.
        colRegion = Brand.PlannedDT.Columns.IndexOf("Region")
        colTotal = Brand.PlannedDT.Columns.IndexOf("Total")
        If Session("User") Is Nothing Then
            LogginUser(Request, Session)
        End If
        ' Quotes are doubled because values are concatenated into SQL text.
        strLastUser = Replace(CStr(Session("User")("strUserName")), "'", "''")

        ' All three deletes use Brand's DateFinYearStart to DateFinYearEnd periods, the same range
        ' as the inserts and the adjustment copy.
        db.doQuery("DELETE FROM dwfQFPlan WHERE refBrandID = " & Brand.BrandID & " AND strPeriod >= '" & Brand.DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & Brand.DateFinYearEnd.ToString("yyyyMM") & "' ")
        db.doQuery("DELETE FROM dwfQFAdjustment WHERE refBrandID = " & Brand.BrandID & " AND strPeriod >= '" & Brand.DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & Brand.DateFinYearEnd.ToString("yyyyMM") & "' ")
        db.doQueryAsync("DELETE FROM " & My.Settings.dwfQFTable & " WHERE strProdCode IN (" & Brand.strProdCodesF & ") AND strPeriod >= '" & Brand.DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & Brand.DateFinYearEnd.ToString("yyyyMM") & "'", True)

        If blnDebug Then lblMessage.Text = ""
        For Each dr As GridViewRow In gvPlanning.Rows

            If blnDebug Then lblMessage.Text += "<BR/><BR/>" & dr.Cells(colRegion).Text
            ' Region text maps to a customer number; rows mapping to an empty string get no
            ' inserts.
            strCustomerNo = Replace(Branding.getCustomerNo(dr.Cells(colRegion).Text), "'", "''")
            lblMessage.Text += ": '" & strCustomerNo
            If strCustomerNo <> "" Then

                For i As Integer = colRegion + 1 To colTotal - 1

                    ' Month columns lie strictly between Region and Total; an empty period from
                    ' getPeriod skips that column.
                    strPeriod = Brand.getPeriod(Brand.PlannedDT.Columns(i).ColumnName)

                    If strPeriod <> "" Then


                        Try
                            ' FormatNumber's commas are removed before the implicit Double
                            ' conversion; non-numeric text raises InvalidCastException and saves
                            ' 0.
                            cellValue = dr.Cells(i).Text.Replace(",", "")
                        Catch inx As InvalidCastException
                            cellValue = 0.0
                        End Try

                        ' set 'QF Processed' Field to 0, make MonthlyJob nightly rerun process QF.
                        'This can be added to customer table, to batch process to UPC.

                        cellValue = Math.Round(cellValue, 4, MidpointRounding.AwayFromZero)
                        If blnDebug Then lblMessage.Text += "':: INSERT INTO dwfQFPlan (strPeriod, refBrandID, strCustomerNo, dblQF, strLastUser, dtStamp) VALUES ('" & strPeriod & "', " & Brand.BrandID & ", '" & strCustomerNo & "', " & cellValue & ", '" & strLastUser & "', '" & dtSystem.ToString("yyyyMMddHHmm") & "')"
                        db.doQuery("INSERT INTO dwfQFPlan (strPeriod, refBrandID, strCustomerNo, dblQF, strLastUser, dtStamp) VALUES ('" & strPeriod & "', " & Brand.BrandID & ", '" & strCustomerNo & "', " & cellValue & ", '" & strLastUser & "', '" & dtSystem.ToString("yyyyMMddHHmm") & "')")

                    End If 'is strPeriod does not exist in sales file.

                Next

            End If

            rowIndex += 1

        Next

        ' Runs after the loop so dwfQFAdjustment receives the rows just written, with blnApplied 0
        ' and a log naming the save time and user.
        db.doQuery("INSERT INTO dwfQFAdjustment (strPeriod, refBrandID, strCustomerNo, dblQF, strLastUser, dtStamp, blnApplied, strLog) " & _
                   "SELECT strPeriod, refBrandID, strCustomerNo, dblQF, strLastUser, dtStamp, 0, 'New Record from PLANNING - " & dtSystem.ToString("d MMM yyyy HH:mm") & " - " & strLastUser & "' " & _
                   "FROM dwfQFPlan WHERE refBrandID = " & Brand.BrandID & " AND strPeriod >= '" & Brand.DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & Brand.DateFinYearEnd.ToString("yyyyMM") & "'")

        If Not blnDebug Then
            ' Reload comes first because btnLoad_Click resets lblMessage; the job result below is
            ' written after it and stays visible.
            btnLoad_Click(sender, e)

            Try
                ' The duplicate-removal statement runs before the insert, both for the same brand,
                ' fiscal year and copy-brand selection.
                db.doQuery(sql_remove_duplicate_BrandQF_Job(Brand.BrandID, Brand.FinYear, Brand.BrandName, ddlBrandCopy.SelectedValue))
                db.doQuery(sql_insert_BrandQF_Job(Brand.BrandID, Brand.FinYear, Brand.BrandName, ddlBrandCopy.SelectedValue))
                lblMessage.Text = "Brand QFs will be processed shortly."
                lblMessage.CssClass = "boxGood"

            Catch ex As Exception
                lblMessage.Text = ex.Message & ex.StackTrace
                lblMessage.CssClass = "boxError"
            End Try
        End If
    End Sub 'btnSave_Click


    ''' <summary>
    ''' Each region row's Total TextBox gets target × that region's AVG %Contribution, e.g. 100000 ×
    ''' 0.25 shows 25,000.00; rows without a TextBox at Controls(1) or without stats are skipped by
    ''' the empty Catch.
    ''' </summary>
    Private Sub setPlanning_RegionTotal()
        Dim intTotalColIndex As Integer
        Dim strRegion As String = ""

        'Wordking with columns!
        Dim intRegionColIndex As Integer = Brand.PlannedDT.Columns.IndexOf("Region")
        intTotalColIndex = Brand.PlannedDT.Columns.IndexOf("Total")
        Dim cellValue As Double
        ' A non-numeric target throws here, outside the loop's Catch.
        Dim QFTarget As Double = txtQFTarget.Text.Replace(",", "")

        For Each gvRow As GridViewRow In gvPlanning.Rows
            Dim txtQF As TextBox

            Try
                txtQF = DirectCast(gvRow.Cells(intTotalColIndex).Controls(1), TextBox)
                strRegion = gvRow.Cells(intRegionColIndex).Text
                cellValue = Math.Round(QFTarget * CDbl(Brand.getDtCellPlanningStats(strRegion, "AVG %Contribution")), 4, MidpointRounding.AwayFromZero)

                txtQF.Text = FormatNumber(cellValue, 2)

            Catch ex As Exception
                'pfffff no biggie, just increments!
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Takes the region Total boxes as the plan, sums them into the target and the Global total,
    ''' then fills month cells from the sales rhythm and the percentage row from the Global row.
    ''' Only grid text changes; Save reads it from there.
    ''' </summary>
    Private Sub setPlanning_FullYear()
        Dim intTotalColIndex, intGlobalRowIndex As Integer


        'Wordking with columns!
        Dim intRegionColIndex As Integer = Brand.PlannedDT.Columns.IndexOf("Region")
        intTotalColIndex = Brand.PlannedDT.Columns.IndexOf("Total")
        Dim cellValue1, cellValue2 As Double
        dblQFTarget = 0

        'Get GLOABAL COLUMN 8 ROW OF TOTALS VALUE.
        'Calculate sum of REGIONAL Totals.
        Dim intGlobalCheck As Integer = gvPlanning.Rows.Count - 2
        For rowIndex As Integer = 0 To intGlobalCheck
            Dim grdRow As GridViewRow, txtQFTotal As TextBox
            grdRow = gvPlanning.Rows(rowIndex)
            txtQFTotal = DirectCast(grdRow.Cells(intTotalColIndex).Controls(1), TextBox)

            If grdRow.Cells(intRegionColIndex).Text = "Global" Then
                intGlobalRowIndex = rowIndex
            Else
                ' Val returns 0 for empty text, so blank boxes add nothing.
                dblQFTarget += Val(txtQFTotal.Text.Replace(",", ""))

            End If

        Next

        'Gridview total 12 columns. 
        '---------------------------------------------------------------------------------
        txtQFTarget.Text = FormatNumber(dblQFTarget, 0)
        ' Setting a TableCell's Text clears its child controls, so the Global Total is later read
        ' back as cell text.
        gvPlanning.Rows(intGlobalRowIndex).Cells(intTotalColIndex).Text = FormatNumber(dblQFTarget, 2)
        ' e.g. a target of 1100 over a projection of 1,000 shows 10%, with no decimals.
        percBGForecast.Text = FormatPercent(Math.Round(dblQFTarget / ldblSalesProjected.Text.Replace(",", "") - 1, 4), 0)

        'GO THROUGH RHYTHM CALC AND PERCENTAGE ROW TO UPDATE PlannedDT COLUMNS.
        'dblQFTarget is the fy Total which the rhythm will follow.
        For rowIndex As Integer = 0 To gvPlanning.Rows.Count - 1
            Dim grdRow As GridViewRow = gvPlanning.Rows(rowIndex)

            ' The percentage row comes last, so the Global row's month cells are already filled
            ' when it runs.
            If grdRow.Cells(intRegionColIndex).Text = gvPlanning.Rows(gvPlanning.Rows.Count - 1).Cells(intRegionColIndex).Text Then
                'Percentage Row Only.
                grdRow.Cells(intTotalColIndex + 1).Text = "" 'Reset Pay Period To Blank - Safety Switch.
                'Starting from the second column, after Region, then do Total-Column loop.              
                For colIndex As Integer = intRegionColIndex + 1 To intTotalColIndex

                    Try

                        ' Each Global cell over the target, e.g. 96 of 1200 shows 8.0%.
                        cellValue2 = gvPlanning.Rows(intGlobalRowIndex).Cells(colIndex).Text

                        cellValue2 = Math.Round(cellValue2 / dblQFTarget, 4, MidpointRounding.AwayFromZero)

                        grdRow.Cells(colIndex).Text = Strings.FormatPercent(cellValue2, 1)

                    Catch ex As Exception
                    End Try
                Next

            Else
                'This Row is EITHER DATA OR DATA - Find TOTAL cell in each DATA Row.

                Try

                    Try
                        ' The Global row's Total cell no longer holds controls, so Controls(1)
                        ' throws ArgumentOutOfRangeException, an ArgumentException, and the cell
                        ' text is used.
                        cellValue1 = Val(DirectCast(grdRow.Cells(intTotalColIndex).Controls(1), TextBox).Text.Replace(",", ""))
                    Catch ex_arg As ArgumentException
                        'TEXTBOX CONTROLS ERRORS OUT in 2023 Year.
                        cellValue1 = grdRow.Cells(intTotalColIndex).Text.Replace(",", "")
                    Catch ex As Exception
                    End Try

                    'Total-Monthly details calculated. Set month fields. 
                    grdRow.Cells(intTotalColIndex + 1).Text = Math.Round(cellValue1 / 12, 2, MidpointRounding.AwayFromZero)

                    'Star from first month, after Region, then do Total-Column loop.
                    For colIndex As Integer = intRegionColIndex + 1 To intTotalColIndex - 1

                        Try
                            ' Month = row total × the "Average %" at this column index, e.g. 1200
                            ' × 0.08 = 96; the column after Total already shows 1200/12 = 100.
                            cellValue2 = Math.Round(cellValue1 * CDbl(Brand.getDtCellSalesRhythm("Average %", colIndex)), 4, MidpointRounding.AwayFromZero)

                            grdRow.Cells(colIndex).Text = cellValue2

                        Catch ex As Exception
                        End Try
                    Next

                Catch ex As Exception
                End Try
            End If

        Next

        planningAnchor.Focus()

    End Sub


    ''' <summary>
    ''' Region totals come first because setPlanning_FullYear sums those boxes back into the target.
    ''' </summary>
    Protected Sub btnCalculate_Click(sender As Object, e As EventArgs) Handles btnCalculate.Click

        'populate percentage column, for each region, in PlannedDT( Column 14 )
        '---------------------------------------------------------------------------------
        setPlanning_RegionTotal()

        'GO THROUGH RHYTHM CALC AND PERCENTAGE ROW TO UPDATE PlannedDT COLUMNS.
        '---------------------------------------------------------------------------------
        setPlanning_FullYear()

    End Sub

    ''' <summary>
    ''' Keeps the region totals as edited and recomputes the target box from them.
    ''' </summary>
    Protected Sub btnCalculateRe_Click(sender As Object, e As EventArgs) Handles btnCalculateRe.Click

        'GO THROUGH RHYTHM CALC AND PERCENTAGE ROW TO UPDATE PlannedDT COLUMNS.
        setPlanning_FullYear()

    End Sub


#Region "gvSales PreRender for Visuals"

    ''' <summary>
    ''' For gvPlanning, a missing session Brand ends the caption step through the
    ''' NullReferenceException catch; styling text returned by Branding.colourDataRow is appended to
    ''' lblMessage.
    ''' </summary>
    Private Sub GridView_PreRender(ByRef gv As GridView)
        Dim blnNoTotal As Boolean = False

        Try
            Select Case gv.ID
                Case "gvPlanning"
                    gv.Caption = "FY " & Brand.FinYear & " - Planned Forecast 9L"

                Case "gvSalesR2"

                Case Else

            End Select

        Catch ex As NullReferenceException
            'DataTable NULL OR doesn't exist.
        Catch ex As Exception
            lblMessage.Text = ex.Message & "<BR/>" & ex.StackTrace
        End Try

        'Format DataRows and apply coliouring to SECTIONS.
        If gv.DataSource IsNot Nothing Then
            Try
                Dim dt As DataTable = DirectCast(gv.DataSource, DataTable)
                lblMessage.Text &= Branding.colourDataRow(gv, dt, Brand, False, blnNoTotal)
            Catch ex As Exception
                lblMessage.Text = ex.Message & "<BR/>" & ex.StackTrace
            End Try
        End If
        gv.Visible = True

    End Sub 'GridView_PreRender

    Private Sub gv_PreRender(sender As Object, e As EventArgs) Handles gvSalesR1.PreRender, gvSalesR2.PreRender, gvStats.PreRender, gvPlanning.PreRender
        ' sender arrives as Object and is converted to GridView implicitly.
        GridView_PreRender(sender)
    End Sub

#End Region

End Class
