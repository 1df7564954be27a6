Imports System.Text.RegularExpressions
Imports Xunit
Imports TelviLor

''' <summary>Each job of the site, used as a person would, through the started site.</summary>
Public Class SiteTests

    ''' <summary>
    ''' The current fiscal year, read once from mstPeriod for today's period; tests plan relative to
    ''' it so they hold as the date moves on.
    ''' </summary>
    Private Shared ReadOnly ThisFinYear As Integer = db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & Date.Today.ToString("yyyyMM") & "'", False)("intFiscalYear")

    ''' <summary>
    ''' Counts the pattern's matches in the text, used here for the brand tables on a page.
    ''' </summary>
    Private Shared Function Count(ByVal text As String, ByVal pattern As String) As Integer
        Return Regex.Matches(text, pattern).Count
    End Function

    <Fact>
    Public Sub SignInGoesHomeOrSaysInsufficientAccess()
        Assert.EndsWith("Home.aspx", Site.SignedIn("dev").Url)
        ' The visitor account gets the access message on the page after login instead of reaching
        ' Home.
        Assert.Contains("VISITOR Insufficient Access.", Site.SignedIn("visitor").Text)
        ' A browser that never signed in asks for Index.aspx?M=1 directly and sees the
        ' expired-session text.
        Assert.Contains("Your Session has expired", New Site("dev").Get("Index.aspx?M=1"))
        Dim dev As Site = Site.SignedIn("dev")
        Assert.Contains("Planning help", dev.Get("HelpPlanning.aspx"))
        Assert.Contains("Adjustment comments", dev.Get("AdjustmentsComments.aspx"))
        ' Opening Index.aspx again without logging in leaves the session signed out, so the next
        ' page sends the browser back to Index.aspx?M=1.
        dev.Get("Index.aspx")
        dev.Get("HelpPlanning.aspx")
        Assert.EndsWith("Index.aspx?M=1", dev.Url)
    End Sub

    <Fact>
    Public Sub MasterShowsTheUsersMenuAndRights()
        Dim dev As Site = Site.SignedIn("dev")
        ' The master page's header shows the user's role and name, and a version line follows.
        Assert.Contains("Developer Logout: Dana Dev", dev.Text)
        Assert.Contains("Version 1.0.3 [Live] , 4 April 2012", dev.Text)
        Dim rsm As Site = Site.SignedIn("rsm")
        Assert.Contains("Help Logout: Ravi Reddy", rsm.Text)
        ' The guest account lacks the View right, and the page says so rather than redirecting.
        Assert.Contains("You need View rights to access this page.", Site.SignedIn("guest").Text)
        Dim unknown As New Site("visitor")
        ' A browser that skips sign-in is sent from Home back to Index.aspx?M=1.
        unknown.Get("Home.aspx")
        Assert.EndsWith("Index.aspx?M=1", unknown.Url)

        ' A postback after the session has ended is sent to sign in again, and its click does not run.
        dev.Get("MyBrands.aspx")
        ' User 3 is loaded first, so the form later replayed is bound to that user.
        dev.Post("ddlUser", "3", "btnLoad", "Load")
        Dim form As String = dev.Page
        dev.Get("Index.aspx")
        ' Putting the saved page back makes Post send its old view state and form after the
        ' session has ended.
        dev.Page = form
        dev.Post("ddlRegion", "Coastal", "btnSave", "Save")
        Assert.EndsWith("Index.aspx?M=1", dev.Url)
        ' User 3's region must not have become Coastal, which shows the Save click did not run.
        Assert.NotEqual("Coastal", db.getRow("SELECT strRegion FROM mstUser WHERE UserID = 3", False)("strRegion"))
    End Sub

    <Fact>
    Public Sub HomeShowsTheFocusBrandsReport()
        Dim dev As Site = Site.SignedIn("dev")
        Assert.Contains("Forecast Report by Focus Brands", dev.Text)
        ' Two brand tables appear, matched by an id holding gvBrand_, and one brand's name must
        ' not appear at all.
        Assert.Equal(2, Count(dev.Page, "<table[^>]*id=""[^""]*gvBrand_"))
        Assert.Contains("Cape White", dev.Text)
        Assert.DoesNotContain("Harbour Gin", dev.Text)
    End Sub

    <Fact>
    Public Sub PlanningLoadsCalculatesAndSavesAFutureYear()
        ' Two years ahead, so the year being planned is in the future.
        Dim fy As Integer = ThisFinYear + 2
        Dim dev As Site = Site.SignedIn("dev")
        dev.Get("Planning.aspx")
        ' fy, an Integer, is converted to its text for the ParamArray of String.
        dev.Post("ddlFinYear", fy, "ddlBrand", "3", "btnLoad", "Load")
        Assert.Contains("SALES RHYTHM", dev.Text)
        ' The rhythm section must show a signed growth percent with one decimal place.
        Assert.Matches("SALES RHYTHM.*\+\d+\.\d%", dev.Text)
        Assert.Contains("STATS & PROJECTIONS", dev.Text)
        ' The target is posted with a thousands separator, as a user would type it.
        dev.Post("txtQFTarget", "12,000", "btnCalculate", "Calculate")
        ' ctl03 to ctl05 are the three region rows of the planning grid; their totals must split
        ' the 12,000 target to within 1.
        Dim regions As Double = (From i In {3, 4, 5} Select CDbl(dev.Value("gvPlanning$ctl0" & i & "$txtTotal"))).Sum()
        Assert.InRange(regions, 11999.0, 12001.0)
        ' Re-Calculate sums the region totals back into the target, after 6,000 is typed into the
        ' first region.
        dev.Post("gvPlanning$ctl03$txtTotal", "6,000", "btnCalculateRe", "Re-Calculate")
        Assert.Equal(6000 + CDbl(dev.Value("gvPlanning$ctl04$txtTotal")) + CDbl(dev.Value("gvPlanning$ctl05$txtTotal")), CDbl(dev.Value("txtQFTarget")), 0)
        ' A blank region total counts as zero in the new target.
        dev.Post("gvPlanning$ctl03$txtTotal", "", "btnCalculateRe", "Re-Calculate")
        Assert.Equal(CDbl(dev.Value("gvPlanning$ctl04$txtTotal")) + CDbl(dev.Value("gvPlanning$ctl05$txtTotal")), CDbl(dev.Value("txtQFTarget")), 0)
        ' A second session loads another brand for the same year before the first saves; the save
        ' must still write brand 3 only.
        Dim other As Site = Site.SignedIn("dev")
        other.Get("Planning.aspx")
        other.Post("ddlFinYear", fy, "ddlBrand", "1", "btnLoad", "Load")
        dev.Post("btnSave", "Save")
        Assert.Contains("Brand QFs will be processed shortly.", dev.Text)
        ' fy - 1 followed by 07 up to fy followed by 06 spans the fiscal year from July to June;
        ' for example, fy 2029 covers 202807 through 202906.
        Dim plan As DataRow = db.getRow("SELECT SUM(dblQF) AS dblQF, COUNT(*) AS intRows FROM dwfQFPlan WHERE refBrandID = 3 AND strPeriod >= '" & (fy - 1) & "07' AND strPeriod <= '" & fy & "06'", False)
        ' 36 rows must be written over those twelve periods, and their sum must equal the target.
        Assert.Equal(36, plan("intRows"))
        Assert.Equal(CDbl(dev.Value("txtQFTarget")), CDbl(plan("dblQF")), 0)
        ' The save queues a job whose param names the brand, the year, no copy brand and the
        ' brand's name; its status may already be Done if the job has run.
        Assert.NotNull(db.getRow("SELECT * FROM sysCronJob WHERE param = 'BrandID=3|Finyear=" & fy & "|CopyBrandID=0|BrandName=Harbour Gin' AND Status IN ('New', 'Done')", False))
        ' Brand 1, loaded only in the other session, got no plan rows.
        Assert.Null(db.getRow("SELECT * FROM dwfQFPlan WHERE refBrandID = 1 AND strPeriod >= '" & (fy - 1) & "07'", False))

        dev.Get("Planning.aspx")
        ' A past fiscal year is refused with the message checked below.
        dev.Post("ddlFinYear", ThisFinYear - 1, "ddlBrand", "3", "btnLoad", "Load")
        Assert.Contains("Can only generate Forecast for future Fiscals!", dev.Text)

        Dim rsm As Site = Site.SignedIn("rsm")
        rsm.Get("Planning.aspx")
        ' The RSM account lacks the planning right and is sent to Home with the message in the
        ' query string.
        Assert.EndsWith("Home.aspx?Message=Insufficient rights to access this function.", rsm.Url)
    End Sub

    <Fact>
    Public Sub PlanningProjectsABrandWithOneYearOfSales()
        ' A new active brand with a July to June year is added, along with one product and one
        ' sale of 90 in the previous month.
        db.doQuery("INSERT INTO mstBrand (strBrand, refPrincipalID, refBrandManagerID, refGroupingDailyID, blnActive, strFYStart, strFYEnd) VALUES ('New Label', 2, 1, 2, 1, 'Jul', 'Jun')")
        ' The new brand is taken to be the one with the highest BrandID.
        Dim id As Integer = db.getRow("SELECT MAX(BrandID) AS id FROM mstBrand", False)("id")
        db.doQuery("INSERT INTO dwdProduct VALUES ('NL075A', 'New Label 750', " & id & ", 1, 750, 6)")
        db.doQuery("INSERT INTO dwfSales VALUES ('" & Duodecimal.Add(Date.Today, -1).ToString("yyyyMM") & "', 'C1001', 'NL075A', 90)")
        Try
            Dim dev As Site = Site.SignedIn("dev")
            dev.Get("Planning.aspx")
            dev.Post("ddlFinYear", ThisFinYear + 1, "ddlBrand", id, "btnLoad", "Load")
            ' Planned from that single sale, next year's projection must be exactly 90.
            Assert.Equal("90", dev.Value("ldblSalesProjected"))
        Finally
            ' Rows are removed children first: sales, then the product, then the brand.
            db.doQuery("DELETE FROM dwfSales WHERE refProdCode = 'NL075A'")
            db.doQuery("DELETE FROM dwdProduct WHERE strProdCode = 'NL075A'")
            db.doQuery("DELETE FROM mstBrand WHERE BrandID = " & id)
        End Try
    End Sub

    <Fact>
    Public Sub AdjustmentsLoadAndSaveAChangedCell()
        ' A region with no sales has no stats row, so the grid's rows and the stats' rows differ.
        db.doQuery("INSERT INTO dwdCustomer VALUES ('HIST04', 'History HIST04', 'Eastern', '15')")
        Dim dev As Site = Site.SignedIn("dev")
        dev.Get("Adjestments.aspx")
        Try
            ' Brand 2 for 2027 is loaded; the page must report the model unlocked and show the
            ' adjusted-forecast and YTD sections.
            dev.Post("ddlFinYear", "2027", "ddlBrand", "2", "btnLoad", "Load")
            Assert.Contains("Model Unlocked", dev.Text)
            Assert.Contains("FY 2027 - Adjusted Forecast 9L", dev.Text)
            Assert.Contains("YTD v.s. QF", dev.Text)
            ' Row ctl03's Aug cell maps to customer HIST01 in period 202608, the August of fiscal
            ' 2027.
            dev.Post("gvAdjusted$ctl03$txtAug", "250", "btnSave", "Save")
            Dim adjustment As DataRow = db.getRow("SELECT * FROM dwfQFAdjustment WHERE refBrandID = 2 AND strPeriod = '202608' AND strCustomerNo = 'HIST01'", False)
            Assert.Equal(250D, adjustment("dblQF"))
            ' A cell with no earlier value logs its old value as n/a, with more text after the
            ' dash.
            Assert.StartsWith("[new: 250, old: n/a - ", adjustment("strLog"))
            Assert.Contains("[new: 250, old: n/a", dev.Page)
            ' Setting Oct on row ctl02 and recalculating spreads 900 over rows ctl03 to ctl06, so
            ' their Oct cells sum to 900 within 1.
            dev.Post("gvAdjusted$ctl02$txtOct", "900", "btnRecalc", "Recalc")
            Assert.InRange((From i In {3, 4, 5, 6} Select CInt(dev.Value("gvAdjusted$ctl0" & i & "$txtOct"))).Sum(), 899, 901)
        Finally
            ' HIST04 is removed before the export, so later tests see the usual customers.
            db.doQuery("DELETE FROM dwdCustomer WHERE strCustomerNo = 'HIST04'")
        End Try
        dev.Post("btnExport", "Export")
        ' The export answers with an attachment named after the brand with its space removed,
        ' carrying the same report text.
        Assert.Contains("attachment;filename=Adjustments_CapeWhite_", dev.Headers("Content-Disposition"))
        Assert.Contains("FY 2027 - Adjusted Forecast 9L", dev.Page)

        Dim rsm As Site = Site.SignedIn("rsm")
        rsm.Get("Adjestments.aspx")
        ' The RSM account sees only its own brands and its own region in the drop-downs.
        Assert.Contains(">Cape White</option>", rsm.Page)
        Assert.DoesNotContain(">Harbour Gin</option>", rsm.Page)
        Assert.DoesNotContain(">Coastal</option>", rsm.Page)
        Assert.Contains(">Inland</option>", rsm.Page)
    End Sub

    <Fact>
    Public Sub CommentsShowAndSaveTheCellsNotes()
        Dim dev As Site = Site.SignedIn("dev")
        ' P, BID and c choose the period, brand and customer of the cell.
        dev.Get("Comments.aspx?P=202607&BID=1&c=HIST01")
        Assert.Contains("Promotion in July", dev.Text)
        ' The cell's last editor and edit time are shown.
        Assert.Contains("Last Edit: Dana Dev - 1 Jun 2026 12:00", dev.Text)
        ' The RSM opens a different cell in its own session just before the developer saves.
        Site.SignedIn("rsm").Get("Comments.aspx?P=202608&BID=1&c=HIST02")
        dev.Post("txtNotes", "Check the shelf's stock", "btnCommentsSave", "Save")
        ' That other cell's notes stay empty, so the save went to the cell opened in the
        ' developer's own session.
        Assert.Equal("", db.getRow("SELECT strNotes FROM dwfQFAdjustment WHERE refBrandID = 1 AND strPeriod = '202608' AND strCustomerNo = 'HIST02'", False)("strNotes"))
        Assert.Equal("Check the shelf's stock", db.getRow("SELECT strNotes FROM dwfQFAdjustment WHERE refBrandID = 1 AND strPeriod = '202607' AND strCustomerNo = 'HIST01'", False)("strNotes"))
        ' After saving, the page shows the new note, apostrophe included.
        Assert.Contains("Check the shelf's stock", dev.Text)
    End Sub

    <Fact>
    Public Sub ReportsRunBothTypesAndExport()
        Dim dev As Site = Site.SignedIn("dev")
        dev.Get("ReportConsole.aspx")
        ' The default report type gives four brand tables for 2027.
        dev.Post("ddlFinYear", "2027", "btnRun", "Run")
        Assert.Equal(4, Count(dev.Page, "<table[^>]*id=""[^""]*gvBrand_"))
        Assert.Contains("STATS & FY 2027 - Adjusted Forecast 9L", dev.Text)
        ' rpt.rsm gives three brand tables and the actuals-and-QF heading.
        dev.Post("ddlFinYear", "2027", "rblReports", "rpt.rsm", "btnRun", "Run")
        Assert.Equal(3, Count(dev.Page, "<table[^>]*id=""[^""]*gvBrand_"))
        Assert.Contains("FY 2027 - ACTUALS & QF 9L", dev.Text)
        ' Brand -1 matches nothing, and the page shows its no-brands message with its exact
        ' wording.
        dev.Post("ddlFinYear", "2027", "ddlBrand", "-1", "btnRun", "Run")
        Assert.Contains("Where are no Brands that match your filter criteria.", dev.Text)
        dev.Post("ddlFinYear", "2027", "ddlBrand", "1", "rblReports", "rpt.forecast", "btnExport", "Export")
        ' The file name carries the year, the brand, the other filters and a twelve-digit stamp.
        Assert.Matches("attachment;filename=ForecastReport_2027_1_0_0_-1_- All -_\d{12}\.xls", dev.Headers("Content-Disposition"))
        Assert.Contains("gvBrand_1", dev.Page)
        ' The export holds the grids but not the page's controls.
        Assert.DoesNotContain("btnRun", dev.Page)

        ' The query string runs the RSM report for brand 2 directly, without a postback.
        dev.Get("ReportConsole.aspx?FY=2027&BID=2&PID=0&BMID=0&DRGID=-1&D=False&Run=1&rpt=rpt.rsm")
        Assert.Equal(1, Count(dev.Page, "<table[^>]*id=""[^""]*gvBrand_2"))
    End Sub

    <Fact>
    Public Sub MyBrandsLoadsAndSavesAUsersBrandsAndRegion()
        Dim dev As Site = Site.SignedIn("dev")
        dev.Get("MyBrands.aspx")
        dev.Post("ddlUser", "2", "btnLoad", "Load")
        ' User 2's saved brands come back checked, and the user's region comes back selected.
        Assert.Matches("checked=""checked""[^>]*/><label[^>]*>Cape Red<", dev.Page)
        Assert.DoesNotMatch("checked=""checked""[^>]*/><label[^>]*>Harbour Gin<", dev.Page)
        Assert.Contains("selected=""selected"" value=""Inland""", dev.Page)
        dev.Post("ddlUser", "3", "btnLoad", "Load")
        ' cblBrands$3 is the fourth checkbox of the list and posts value 4; Post widens it to the
        ' full name.
        dev.Post("ddlRegion", "Northern", "cblBrands$3", "4", "btnSave", "Save")
        ' getRow reads the first row, which must be brand 4.
        Assert.Equal(4, db.getRow("SELECT refBrandID FROM mstUserBrand WHERE refUserID = 3", False)("refBrandID"))
        Assert.Equal("Northern", db.getRow("SELECT strRegion FROM mstUser WHERE UserID = 3", False)("strRegion"))

        Dim rsm As Site = Site.SignedIn("rsm")
        rsm.Get("MyBrands.aspx")
        ' The RSM account sees only itself in the user list, as its single selected option.
        Assert.Matches("<select name=""[^""]*ddlUser""[^>]*>\s*<option selected=""selected"" value=""2"">Ravi Reddy</option>\s*</select>", rsm.Page)
        Assert.Matches("checked=""checked""[^>]*/><label[^>]*>Cape White<", rsm.Page)
        ' With the RSM's row moved to UserID 9, its session points at no user, and the list must
        ' still not offer the developer account.
        db.doQuery("UPDATE mstUser SET UserID = 9 WHERE UserID = 2")
        Try
            rsm.Get("MyBrands.aspx")
            Assert.DoesNotContain(">Dana Dev</option>", rsm.Page)
        Finally
            ' The ID is restored even when the check fails, because other tests use user 2.
            db.doQuery("UPDATE mstUser SET UserID = 2 WHERE UserID = 9")
        End Try
    End Sub

    <Fact>
    Public Sub OpenSeasonSetAddsASeason()
        Dim dev As Site = Site.SignedIn("dev")
        dev.Get("OpenSeason.aspx")
        ' The count is taken before Set, so the check does not depend on rows other tests added.
        Dim before As Integer = db.getRow("SELECT COUNT(*) AS n FROM mstOpenSeason", False)("n")
        dev.Post("btnSet", "Set")
        Assert.Contains("New Season Added", dev.Text)
        Assert.Equal(before + 1, db.getRow("SELECT COUNT(*) AS n FROM mstOpenSeason", False)("n"))
        ' The new season runs from today to the last day of the month, found as the 1st of this
        ' month plus one month less one day; for example, any day in a 30-day month gives the
        ' 30th.
        Assert.Contains(Date.Today.ToString("d MMM yyyy") & " " & New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1).AddDays(-1).ToString("d MMM yyyy"), dev.Text)
    End Sub

    <Fact>
    Public Sub SandboxButtonsRun()
        Dim dev As Site = Site.SignedIn("dev")
        dev.Get("zSandbox.aspx")
        dev.Post("Button1", "Test Copy Brand")
        ' The copy test's output starts with two timestamps separated by <BR>.
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d<BR>\d{4}/\d\d/\d\d \d\d:\d\d:\d\d", dev.Page)
        dev.Post("btnTestXtab", "Test Crosstab")
        ' The crosstab test renders inside the master page.
        Assert.Contains("Developer Logout: Dana Dev", dev.Text)
    End Sub

    <Fact>
    Public Sub QueuedBrandQFJobsSpreadTheAdjustmentsAndCopyBrands()
        Dim dev As Site = Site.SignedIn("dev")
        dev.Get("Adjestments.aspx")
        dev.Post("ddlFinYear", "2027", "ddlBrand", "1", "btnLoad", "Load")
        ' Applying brand 1's adjustments for 2027 is expected to queue the brand 1 job checked
        ' below.
        dev.Post("btnApply", "Apply")
        ' Queues a copy job for brand 2 with brand 1 as its source; the arguments fill the
        ' BrandID, Finyear, BrandName and CopyBrandID of the param read below.
        db.doQuery(ProjectFunctions.sql_insert_BrandQF_Job(2, 2027, "Cape White", 1))
        ' Opening QFJobs.aspx runs the queued jobs before the checks read their results.
        dev.Get("QFJobs.aspx")

        ' ORDER BY CronJobID DESC makes getRow read the newest job with that param, since other
        ' tests queue the same one.
        Assert.Equal("Done", db.getRow("SELECT Status FROM sysCronJob WHERE param = 'BrandID=1|Finyear=2027|CopyBrandID=0|BrandName=Cape Red' ORDER BY CronJobID DESC", False)("Status"))
        Dim spread As DataRow = db.getRow("SELECT SUM(dblBudget9l) AS dblBudget9l FROM dwfQF INNER JOIN dwdCustomer ON dwfQF.strCustomerNo = dwdCustomer.strCustomerNo " &
                                          "WHERE strRegionDesc2 = 'Inland' AND strPeriod = '202610' AND strProdCode IN ('CR075F', 'CR150F')", False)
        Dim adjusted As DataRow = db.getRow("SELECT dblQF, blnApplied FROM dwfQFAdjustment WHERE refBrandID = 1 AND strPeriod = '202610' AND strCustomerNo = 'HIST02'", False)
        ' The Inland rows of brand 1's two SKUs for 202610 must add up to HIST02's adjustment for
        ' that month, and that adjustment must be marked applied.
        Assert.Equal(CDbl(adjusted("dblQF")), CDbl(spread("dblBudget9l")), 2)
        Assert.True(adjusted("blnApplied"))
        ' Stock for the brand's product gets a positive QF for that month.
        Assert.True(db.getRow("SELECT dblQF FROM stkProductPeriod WHERE mstPeriod = '202610' AND mstProdCode = 'CR075'", False)("dblQF") > 0)

        Dim copy As String = db.getRow("SELECT Result FROM sysCronJob WHERE param = 'BrandID=2|Finyear=2027|CopyBrandID=1|BrandName=Cape White' ORDER BY CronJobID DESC", False)("Result")
        Dim copied As Match = Regex.Match(copy, "^Copy Brand has generated (\d+) record\(s\)\.$")
        Assert.True(copied.Success, copy)
        Assert.True(CInt(copied.Groups(1).Value) > 0)
        ' The count in the job's result must equal the dwfQF rows written for the copied SKU with
        ' strLastUser Copy SKU QF.
        Assert.Equal(CInt(copied.Groups(1).Value), db.getRow("SELECT COUNT(*) AS n FROM dwfQF WHERE strProdCode = 'CW075F' AND strLastUser = 'Copy SKU QF'", False)("n"))

        ' A zero adjustment clears its rows, and a brand adjusted in a single month gets its stock in that month.
        db.doQuery("UPDATE dwfQFAdjustment SET dblQF = 0, blnApplied = 0 WHERE refBrandID = 1 AND strPeriod = '202611' AND strCustomerNo = 'HIST03'")
        ' Brand 2 gets an adjustment in 202609 only.
        db.doQuery("INSERT INTO dwfQFAdjustment (strPeriod, refBrandID, strCustomerNo, dblQF, blnApplied, strNotes, strLog, strLastUser, dtStamp) VALUES ('202609', 2, 'HIST02', 120, 0, '', '', 'Dana Dev', '202612010900')")
        db.doQuery(ProjectFunctions.sql_insert_BrandQF_Job(1, 2027, "Cape Red", 0))
        db.doQuery(ProjectFunctions.sql_insert_BrandQF_Job(2, 2027, "Cape White", 0))
        ' Runs both new jobs.
        dev.Get("QFJobs.aspx")
        ' The zeroed 202611 adjustment leaves no Northern rows for that period.
        Assert.Null(db.getRow("SELECT * FROM dwfQF INNER JOIN dwdCustomer ON dwfQF.strCustomerNo = dwdCustomer.strCustomerNo WHERE strRegionDesc2 = 'Northern' AND strPeriod = '202611' AND strProdCode IN ('CR075F', 'CR150F')", False))
        Assert.True(db.getRow("SELECT dblQF FROM stkProductPeriod WHERE mstPeriod = '202609' AND mstProdCode = 'CW075'", False)("dblQF") > 0)
        ' A month without an adjustment gets 0 stock.
        Assert.Equal(0D, db.getRow("SELECT dblQF FROM stkProductPeriod WHERE mstPeriod = '202607' AND mstProdCode = 'CW075'", False)("dblQF"))

        ' A copy onto a brand with two SKUs splits each customer's share between them.
        db.doQuery(ProjectFunctions.sql_insert_BrandQF_Job(1, 2027, "Cape Red", 2))
        ' Runs the copy of brand 2 onto brand 1.
        dev.Get("QFJobs.aspx")
        Dim copiedQF As DataRow = db.getRow("SELECT SUM(dblBudget9l) AS dblQF FROM dwfQF WHERE strPeriod = '202610' AND strProdCode IN ('CR075F', 'CR150F')", False)
        ' The two SKUs' rows for 202610 together must equal brand 1's plan for that period.
        Assert.Equal(CDbl(db.getRow("SELECT SUM(dblQF) AS dblQF FROM dwfQFPlan WHERE refBrandID = 1 AND strPeriod = '202610'", False)("dblQF")), CDbl(copiedQF("dblQF")), 0)
    End Sub
End Class
