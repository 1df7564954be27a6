Imports Xunit
Imports TelviLor

''' <summary>db's rules, the T-SQL forms the code sends, and Branding's tables, against the SQL Server stand-in.</summary>
Public Class DbTests

    ''' <summary>
    ''' One test covers the shapes of db's results: a SELECT gives a DataSet, a statement gives its
    ''' count of affected rows, and a failure gives Nothing for a query and -1 for a statement.
    ''' </summary>
    <Fact>
    Public Sub QueriesGiveDataSetsStatementsTheirCountAndFailuresTheirFailureValue()
        ' Joins the guest's row to its forecast group; blnView must come back typed as Boolean,
        ' not as a number.
        Dim ds As DataSet = db.doQuery("SELECT strUserName, blnView FROM mstUserGroupForecast INNER JOIN mstUser ON mstUserGroupForecast.UserGroupID = mstUser.refUserGroupForecastID WHERE strDomainLogin = 'GUEST'")
        Assert.Equal("Gail Guest", ds.Tables(0).Rows(0)("strUserName"))
        Assert.IsType(Of Boolean)(ds.Tables(0).Rows(0)("blnView"))
        ' Updating a column to itself changes no data but still counts the matched rows, so 3 is
        ' the number of customers in the Coastal region.
        Assert.Equal(3, db.doQuery("UPDATE dwdCustomer SET strCustomerName = strCustomerName WHERE strRegionDesc2 = 'Coastal'"))
        ' No user has ID -5, so a statement that matches nothing gives 0, which differs from the
        ' -1 of a failed one.
        Assert.Equal(0, db.doQuery("DELETE FROM mstUserBrand WHERE refUserID = -5"))
        Assert.Null(db.doQuery("SELECT * FROM mstNoSuchTable"))
        Assert.Equal(-1, db.doQuery("UPDATE mstNoSuchTable SET x = 1"))
        ' getRow gives Nothing when the query finds no row, and the first row otherwise.
        Assert.Null(db.getRow("SELECT * FROM mstUser WHERE UserID = -5", False))
        Assert.Equal("DEV", db.getRow("SELECT * FROM mstUser WHERE UserID = 1", False)("strDomainLogin"))
    End Sub

    <Fact>
    Public Sub TSqlFormsRunAsSqlServerReadsThem()
        ' Each + here follows TSql.Rewrite: 'FY ' + CAST(...) becomes || because a quoted string
        ' is text; left(strMonth,3) is first renamed SUBSTR(strMonth, 1,3), so by the time + is
        ' checked its operand is a SUBSTR call and counts as text; intFiscalMonth + 1 has no text
        ' on either side and keeps +, so intNext stays the number 2.
        Dim dr As DataRow = db.getRow("SELECT 'FY ' + CAST(intFiscalYear as varchar(20)) AS 'Region', left(strMonth,3) + CHAR(33) AS Period, " &
                                      "Left(strPeriod,4)+'F' AS strProdCodeF, intFiscalMonth + 1 AS intNext FROM mstPeriod WHERE strPeriod = '202607'", False)
        ' Period 202607 belongs to fiscal year 2027; the XTab test below relies on the same
        ' mapping.
        Assert.Equal("FY 2027", dr("Region"))
        Assert.Equal("Jul!", dr("Period"))
        Assert.Equal("2026F", dr("strProdCodeF"))
        Assert.Equal(2, dr("intNext"))
        ' ORDER BY '#' must sort by the '#' column: TSql.Rewrite turns a quoted token after ORDER
        ' BY into a quoted identifier, so DESC on the text column puts the Global row's '0' last.
        Dim ds As DataSet = db.doQuery("SELECT MAX(strRegionOrder) AS '#', strRegionDesc2 AS Region FROM dwdCustomer GROUP BY strRegionDesc2 " &
                                       "UNION ALL SELECT '0' AS '#', 'Global' as 'Region' ORDER BY '#' DESC")
        ' Rows(3) is Global, so three region rows come before it.
        Assert.Equal("Northern", ds.Tables(0).Rows(0)("Region"))
        Assert.Equal("Global", ds.Tables(0).Rows(3)("Region"))
        ' WHERE 1=0 returns no rows, so there is no value to type the columns by; the text literal
        ' must still give a String column and the fractional literal a Decimal one.
        Dim empty As DataSet = db.doQuery("SELECT '1' AS '#', 99999999.9999 AS 'Jul' FROM mstPeriod WHERE 1=0")
        Assert.Equal(GetType(String), empty.Tables(0).Columns("#").DataType)
        Assert.Equal(GetType(Decimal), empty.Tables(0).Columns("Jul").DataType)
    End Sub

    ''' <summary>
    ''' Building a Branding is expected to refill a customer's region through UPDATE ... FROM;
    ''' TSql.Rewrite turns UPDATE t SET ... FROM t INNER JOIN u ON c WHERE w into UPDATE t SET ...
    ''' FROM u WHERE (c) AND (w).
    ''' </summary>
    <Fact>
    Public Sub BrandingCopiesRegionsOntoCustomersWithUpdateFrom()
        ' The region is cleared first, so the later check passes only if the constructor writes it
        ' back.
        db.doQuery("UPDATE dwdCustomer SET strRegionDesc2 = NULL WHERE strCustomerNo = 'C2002'")
        Dim brand As New Branding(2027, 1)
        Assert.Equal("Inland", db.getRow("SELECT strRegionDesc2 FROM dwdCustomer WHERE strCustomerNo = 'C2002'", False)("strRegionDesc2"))
    End Sub

    <Fact>
    Public Sub XTabPivotsAndMergeCollapsesWithEmptyCells()
        ' The row key is intFiscalYear; data pairs the aggregate expression with the column it
        ' fills.
        Dim rows As New Collection, data As New Collection
        rows.Add("intFiscalYear", "intFiscalYear")
        data.Add("Sum(dwfSales.dbl9lTotal)")
        data.Add("dbl9lTotal")
        ' Period supplies the pivot columns: one row for each fiscal year, 2026 and 2027, and one
        ' column for each month.
        Dim ds As DataSet = db.doQueryXTab("SELECT intFiscalYear, left(strMonth,3) AS Period, ROUND(Sum(dbl9lTotal),4) AS dbl9lTotal FROM mstPeriod INNER JOIN dwfSales ON strPeriod = refPeriod " &
                                           "WHERE refProdCode = 'CR075A' AND refCustomerNo = 'C1001' AND intFiscalYear IN (2026, 2027) GROUP BY intFiscalYear, strMonth, intFiscalMonth ORDER BY intFiscalYear, intFiscalMonth",
                                           rows, "Period", data, New Collection)
        Dim dt As DataTable = ds.Tables(0)
        Assert.Equal(2, dt.Rows.Count)
        ' The 13 columns are the intFiscalYear key plus twelve months.
        Assert.Equal(13, dt.Columns.Count)
        Assert.Equal(GetType(Decimal), dt.Columns("Jul").DataType)
        ' The 202507 sale belongs to fiscal year 2026, the first row, so its July cell must equal
        ' that single sale.
        Dim sale As DataRow = db.getRow("SELECT dbl9lTotal FROM dwfSales WHERE refPeriod = '202507' AND refProdCode = 'CR075A' AND refCustomerNo = 'C1001'", False)
        Assert.Equal(sale("dbl9lTotal"), dt.Rows(0)("Jul"))
        ' A month with no sales leaves its pivoted cell DBNull rather than 0.
        Assert.True(IsDBNull(dt.Rows(1)("Jun")))

        ' The two East rows each fill a different column; merging on Region keeps one row per key
        ' and takes each column's non-empty value.
        Dim merge As New DataSet
        merge.Tables.Add()
        merge.Tables(0).Columns.Add("Region", GetType(String))
        merge.Tables(0).Columns.Add("Jul", GetType(Decimal))
        merge.Tables(0).Columns.Add("Log", GetType(String))
        merge.Tables(0).Rows.Add("East", 5D, DBNull.Value)
        merge.Tables(0).Rows.Add("West", DBNull.Value, DBNull.Value)
        merge.Tables(0).Rows.Add("East", DBNull.Value, "noted")
        Dim merged As DataTable = db.MergeDataSets(merge, "Region")
        Assert.Equal(2, merged.Rows.Count)
        Assert.Equal(5D, merged.Rows(0)("Jul"))
        Assert.Equal("noted", merged.Rows(0)("Log"))
        ' A cell that is empty in every row of its key comes out as 0 in a Decimal column and as
        ' the empty string in a String column.
        Assert.Equal(0D, merged.Rows(1)("Jul"))
        Assert.Equal("", merged.Rows(1)("Log"))
    End Sub

    <Fact>
    Public Sub StatsAndPerformanceMeasureTheLastTwelveMonthsAgainstLastYear()
        ' A sale of 1000 goes into the current period; the twelve-month window ends before this
        ' period, so that sale counts only in year to date.
        Dim thisPeriod As String = Date.Today.ToString("yyyyMM")
        db.doQuery("INSERT INTO dwfSales VALUES ('" & thisPeriod & "', 'C1001', 'CR075A', 1000)")
        Try
            ' The fiscal year comes from today's period, so the report covers the inserted sale.
            Dim brand As New Branding(db.getRow("SELECT * FROM mstPeriod WHERE strPeriod = '" & thisPeriod & "'", False)("intFiscalYear"), 1)
            Dim glob As DataRow = brand.getStatsAndPerformance().Select("Region = 'Global'")(0)
            ' last12 sums brand 1's sales from the period given by Duodecimal.Add(Date.Today, -12)
            ' up to, but not including, this period.
            Dim last12 As Double = db.getRow("SELECT SUM(dbl9lTotal) AS dbl9lTotal FROM dwfSales INNER JOIN dwdProduct ON refProdCode = strProdCode WHERE refBrandID = 1 " &
                                             "AND refPeriod >= '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' AND refPeriod < '" & thisPeriod & "'", False)("dbl9lTotal")
            Assert.Equal(last12, CDbl(glob("Last 12 Mnths")), 2)
            ' Growth is last12 over the previous fiscal year's column, less 1, rounded to four
            ' places; for example, 1,100 against 1,000 gives 0.1.
            Assert.Equal(Math.Round(last12 / glob("FY " & brand.DateFinYearEndMin1.ToString("yyyy")) - 1, 4), CDbl(glob("% Gro 12")), 4)
            Assert.True(glob("YTD TY") > 1000)
        Finally
            ' Only the inserted row is deleted, matched by period, product and the amount 1000,
            ' because the other tests read the same tables.
            db.doQuery("DELETE FROM dwfSales WHERE refPeriod = '" & thisPeriod & "' AND refProdCode = 'CR075A' AND dbl9lTotal = 1000")
        End Try
    End Sub

    <Fact>
    Public Sub BrandingBuildsItsRegionTables()
        Dim brand As New Branding(2027, 1)
        Dim adjusted As DataTable = brand.GetAdjustedFullYear()
        ' Global comes first, then the regions in alphabetical order.
        Assert.Equal({"Global", "Coastal", "Inland", "Northern"}, adjusted.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Region"))).ToArray())
        ' Every three months are followed by their quarter, and the row ends with Total and
        ' Average.
        Assert.Equal({"#", "Region", "Jul", "Aug", "Sep", "Q1", "Oct", "Nov", "Dec", "Q2", "Jan", "Feb", "Mar", "Q3", "Apr", "May", "Jun", "Q4", "Total", "Average"},
                     adjusted.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        ' Q1 is the sum of its three months, checked on the first region row.
        Assert.Equal(adjusted.Rows(1)("Jul") + adjusted.Rows(1)("Aug") + adjusted.Rows(1)("Sep"), adjusted.Rows(1)("Q1"))

        ' getSalesRhythm1 gives one row for each fiscal year, newest first, going four years back.
        Dim rhythm As DataTable = brand.getSalesRhythm1(1, brand.DateFinYearStartMin3.ToString("yyyyMM"))
        Assert.Equal({"FY 2027", "FY 2026", "FY 2025", "FY 2024"}, rhythm.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Region"))).ToArray())
        ' Passing a copy leaves rhythm as it was, whatever getSalesRhythm2 does with its table.
        Dim shares As DataTable = brand.getSalesRhythm2(rhythm.Copy)
        Assert.Equal("Average %", shares.Rows(shares.Rows.Count - 1)("Region"))
        Assert.Equal(4, shares.Rows.Count)
        ' The last row holds each quarter's share of the year, so its four quarters sum to 1
        ' within rounding.
        Assert.InRange(CDbl(shares.Rows(3)("Q1") + shares.Rows(3)("Q2") + shares.Rows(3)("Q3") + shares.Rows(3)("Q4")), 0.999, 1.001)

        Assert.Equal({"#", "Region", "% Gro 12", "% Gro 6", "% Gro 3"}, brand.getStatsAndGrowth().Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Dim rsm As DataTable = brand.getReportRSM()
        Assert.Equal("Average", rsm.Columns(rsm.Columns.Count - 1).ColumnName)
        ' Average is Total over 12 months, compared to three places; for example, 1,200 gives 100.
        Assert.Equal(Math.Round(CDbl(rsm.Rows(0)("Total")) / 12, 4), CDbl(rsm.Rows(0)("Average")), 3)
    End Sub
End Class
