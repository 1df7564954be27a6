' Branding fixes a brand's financial-year window from the company settings and builds the
' region-by-period DataTables that reporting grids show: planned and adjusted QF figures, actual
' sales, variances, growth, planning statistics and sales rhythm. The constructor must run first,
' because every report method reads the window dates, BrandID and Region it sets, together with
' the period map and the shared customer map. Most full-year builders step a Duodecimal through
' the window one period at a time, run one SQL query per month and per quarter, and append each
' result table to one table before handing it to db.MergeDataSets with the Region column. Callers
' can store tables back through the *DT properties, which key each table on Region so the
' getDtCell and setDtCell pairs can reach single cells. colourDataRow then styles a GridView,
' using those cells, getPeriod and getCustomerNo to set up the editable text boxes.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.UI.WebControls


''' <summary>
''' State is set once by the constructor from FinYear, BrandID and Region; the report methods only
''' read it, while the cell setters and the *DT properties are the only members that change
''' per-instance data afterwards.
''' </summary>
Public Class Branding
    ''' <summary>
    ''' Financial year number as passed in. For a window that spans two calendar years it is the
    ''' year the window ends in, so 2018 means Jul 2017 to Jun 2018 with a July start. For a January
    ''' start it is the window's own year.
    ''' </summary>
    Public FinYear As Integer
    ''' <summary>
    ''' A value of 0, the default, skips the brand lookup in the constructor, so BrandName,
    ''' BrandLabel, sqlBrandFilter, arrProducts and strProdCodesF stay unset. The SQL builders still
    ''' write this value into their refBrandID filters.
    ''' </summary>
    Public BrandID As Integer
    Public BrandName As String
    Public BrandLabel As String
    Public sqlBrandFilter As String
    ''' <summary>
    ''' Either "- All -" or one strRegionDesc2 value. The full-year, YTD-versus-QF and growth
    ''' queries add a region filter only when it differs from "- All -", and single quotes in it are
    ''' doubled before it goes into SQL.
    ''' </summary>
    Public Region As String
    ''' <summary>
    ''' Start and end are both the first day of a month. End is the first of the last month, not its
    ''' last day, because every period filter compares yyyyMM strings, so only the month counts.
    ''' </summary>
    Public DateFinYearStart As Date
    Public DateFinYearEnd As Date
    Public FinYearLabel As String
    ''' <summary>
    ''' The same window shifted back one, two and three years, used for last-year figures and the
    ''' FY-2 comparison in getStats.
    ''' </summary>
    Public DateFinYearStartMin1 As Date
    Public DateFinYearEndMin1 As Date
    Public FinYearLabelMin1 As String
    Public DateFinYearStartMin2 As Date
    Public DateFinYearEndMin2 As Date
    Public FinYearLabelMin2 As String
    Public DateFinYearStartMin3 As Date
    Public DateFinYearEndMin3 As Date
    Public FinYearLabelMin3 As String
    ''' <summary>
    ''' Quoted, comma-separated list of qualified product codes, such as 'A1F','B2F', shaped for an
    ''' SQL IN list; it stays empty when the brand has none.
    ''' </summary>
    Public strProdCodesF As String
    ''' <summary>
    ''' Number of periods walked by the full-year loops and LoadPeriods, and the divisor of every
    ''' Average column: a total of 1,200 gives an Average of 100.
    ''' </summary>
    Private intFullYearPeriods As Integer = 12
    ''' <summary>
    ''' Shared across all instances: maps a region name to its HIST customer row. LoadCustomers
    ''' fills it, and getCustomerNo reads it.
    ''' </summary>
    Public Shared arrCustomers As Collection
    ''' <summary>
    ''' Maps a month abbreviation such as "Jul" to the yyyyMM period of that month in the current
    ''' window; grid column names are looked up here through getPeriod.
    ''' </summary>
    Public arrPeriods As Collection
    ''' <summary>
    ''' Qualified product rows keyed by strProdCode; it is Nothing when BrandID is 0.
    ''' </summary>
    Public arrProducts As Collection
    ''' <summary>
    ''' These tables stay Nothing until a caller assigns them through the matching property. The
    ''' property keys them on Region so the cell accessors can find rows.
    ''' </summary>
    Private dtLog As DataTable
    Private dtAdjusted As DataTable
    Private dtPlanned As DataTable
    Private dtActual As DataTable
    Private dtApplied As DataTable
    Private dtPlanningStats As DataTable
    Private dtSalesRhythm As DataTable

    ''' <summary>
    ''' Fills the window dates and labels, the brand details, and the period and customer maps. It
    ''' writes to dwdCustomer first, and this happens for each Branding created, including the two
    ''' extra instances GetPlannedAndHistoricFullYear makes.
    ''' </summary>
    Public Sub New(ByVal intFinYear As Integer, Optional ByVal intBrandID As Integer = 0, Optional ByVal frRegion As String = "- All -")

        Dim drCompany As DataRow
        Dim drBrand As DataRow
        Dim dsProdF As DataSet
        Dim drProd As DataRow
        Dim strSep As String

        FinYear = intFinYear
        BrandID = intBrandID
        Region = frRegion

        ' Copies strRegionDesc2 and strRegionOrder from each customer's branch onto dwdCustomer
        ' rows where they are missing or differ. The region grouping in the queries below then
        ' matches the branch table as it stood when the object was built.
        db.doQuery("UPDATE dwdCustomer SET strRegionDesc2 = mstBranch.strRegionDesc2, strRegionOrder = mstBranch.strRegionOrder " &
                    "FROM dwdCustomer " &
                    "INNER JOIN mstCustomer ON dwdCustomer.strCustomerNo = mstCustomer.strCustomerNo " &
                    "INNER JOIN mstBranch ON mstCustomer.refBranchID = mstBranch.BranchID " &
                    "WHERE (dwdCustomer.strRegionDesc2 IS NULL) OR (dwdCustomer.strRegionOrder IS NULL) " &
                    "OR (dwdCustomer.strRegionDesc2 <> mstBranch.strRegionDesc2) OR (dwdCustomer.strRegionOrder <> mstBranch.strRegionOrder)")

        ' Company row 1 supplies the financial-year start and end months as month strings; the
        ' start is compared with "01" below and both are turned into month numbers for the
        ' DateTime constructor.
        drCompany = db.getRow("SELECT * FROM mstCompany WHERE CompanyID = 1", False)

        'Load window and labels
        If drCompany("strFYStart") = "01" Then
            ' A January start keeps the whole window inside one calendar year, so start and end
            ' share FinYear and the label shows the year once. With end month "12" and FinYear
            ' 2018, the label reads "Jan - Dec 2018".
            DateFinYearStart = New DateTime(FinYear, drCompany("strFYStart"), 1)
            DateFinYearEnd = New DateTime(FinYear, drCompany("strFYEnd"), 1)
            FinYearLabel = DateFinYearStart.ToString("MMM") & " - " & DateFinYearEnd.ToString("MMM yyyy")
            ' The three earlier windows repeat the same pattern with FinYear minus one, two and
            ' three.
            DateFinYearStartMin1 = New DateTime(FinYear - 1, drCompany("strFYStart"), 1)
            DateFinYearEndMin1 = New DateTime(FinYear - 1, drCompany("strFYEnd"), 1)
            FinYearLabelMin1 = DateFinYearStartMin1.ToString("MMM") & " - " & DateFinYearEndMin1.ToString("MMM yyyy")
            DateFinYearStartMin2 = New DateTime(FinYear - 2, drCompany("strFYStart"), 1)
            DateFinYearEndMin2 = New DateTime(FinYear - 2, drCompany("strFYEnd"), 1)
            FinYearLabelMin2 = DateFinYearStartMin2.ToString("MMM") & " - " & DateFinYearEndMin2.ToString("MMM yyyy")
            DateFinYearStartMin3 = New DateTime(FinYear - 3, drCompany("strFYStart"), 1)
            DateFinYearEndMin3 = New DateTime(FinYear - 3, drCompany("strFYEnd"), 1)
            FinYearLabelMin3 = DateFinYearStartMin3.ToString("MMM") & " - " & DateFinYearEndMin3.ToString("MMM yyyy")
        Else
            ' Any other start month makes the window span two calendar years, with its start in
            ' FinYear - 1. Start "07", end "06" and FinYear 2018 give Jul 2017 to Jun 2018,
            ' labelled "Jul 2017 - Jun 2018".
            DateFinYearStart = New DateTime(FinYear - 1, drCompany("strFYStart"), 1)
            DateFinYearEnd = New DateTime(FinYear, drCompany("strFYEnd"), 1)
            FinYearLabel = DateFinYearStart.ToString("MMM yyyy") & " - " & DateFinYearEnd.ToString("MMM yyyy")
            ' Earlier windows keep the same span one, two and three years back; with FinYear 2018
            ' and a July start, Min1 is Jul 2016 to Jun 2017.
            DateFinYearStartMin1 = New DateTime(FinYear - 2, drCompany("strFYStart"), 1)
            DateFinYearEndMin1 = New DateTime(FinYear - 1, drCompany("strFYEnd"), 1)
            FinYearLabelMin1 = DateFinYearStartMin1.ToString("MMM yyyy") & " - " & DateFinYearEndMin1.ToString("MMM yyyy")
            DateFinYearStartMin2 = New DateTime(FinYear - 3, drCompany("strFYStart"), 1)
            DateFinYearEndMin2 = New DateTime(FinYear - 2, drCompany("strFYEnd"), 1)
            FinYearLabelMin2 = DateFinYearStartMin2.ToString("MMM yyyy") & " - " & DateFinYearEndMin2.ToString("MMM yyyy")
            DateFinYearStartMin3 = New DateTime(FinYear - 4, drCompany("strFYStart"), 1)
            DateFinYearEndMin3 = New DateTime(FinYear - 3, drCompany("strFYEnd"), 1)
            FinYearLabelMin3 = DateFinYearStartMin3.ToString("MMM yyyy") & " - " & DateFinYearEndMin3.ToString("MMM yyyy")
        End If

        ' BrandID 0 or below skips the brand, label and qualified-product setup entirely.
        If BrandID > 0 Then

            'Load brand
            drBrand = db.getRow("SELECT * FROM mstBrand LEFT JOIN mstPrincipal ON refPrincipalID = PrincipalID WHERE BrandID = " & BrandID, False)
            BrandName = drBrand("strBrand")
            ' HTML label for page headers: the brand name in bold, followed by the principal and
            ' the strFYStart and strFYEnd values of the brand query's row in brackets. Those
            ' values come from that query, not from the company row used for the window.
            BrandLabel = "<B class='textBlack'>" & drBrand("strBrand") & "</b> [" & drBrand("strPrincipal") & " " & drBrand("strFYStart") & " - " & drBrand("strFYEnd") & "]"
            sqlBrandFilter = "BrandID = " & BrandID

            'Load Qualified foods
            dsProdF = db.doQuery("SELECT * FROM dwdProduct WHERE refBrandID = " & BrandID & " AND blnQF = 1 AND strProdCode LIKE ('%F%')")
            ' Only products flagged blnQF = 1 whose code contains an F reach arrProducts and
            ' strProdCodesF.
            arrProducts = New Collection
            strProdCodesF = ""
            strSep = ""

            For Each drProd In dsProdF.Tables(0).Rows
                ' Collection keys must be unique, so a repeated strProdCode would raise
                ' ArgumentException here and end the constructor.
                arrProducts.Add(drProd, drProd("strProdCode"))
                ' strSep is empty before the first code and a comma afterwards, so two codes give
                ' 'A1F','B2F' with no trailing comma.
                strProdCodesF &= strSep & "'" & drProd("strProdCode") & "'"
                strSep = ","
            Next

        End If

        ' LoadCustomers refreshes the Shared customer map for every instance. LoadPeriods reads
        ' DateFinYearStart, so it has to run after the window is set.
        LoadCustomers()
        LoadPeriods()

    End Sub

    ''' <summary>
    ''' Region values in sales-rhythm tables are fiscal-year labels such as "FY 2018", or "FY 2018
    ''' %" after getSalesRhythm2, and the Fiscal argument of the accessors below must match them.
    ''' </summary>
    Public Property SalesRhythmDT As DataTable
        Get
            Return dtSalesRhythm
        End Get
        Set(ByVal value As DataTable)
            ' Unlike the other *DT setters, this one swallows errors. A table with no Region
            ' column, or with repeated Region values, is still stored but left without a key, and
            ' later Find calls then fall into the getters' empty-string result.
            Try
                dtSalesRhythm = value
                ' Rows.Find needs a primary key; keying on Region makes each region one
                ' addressable row.
                Dim dcPrimaryKeyColumns(0) As DataColumn
                dcPrimaryKeyColumns(0) = dtSalesRhythm.Columns(dtSalesRhythm.Columns.IndexOf("Region"))
                dtSalesRhythm.PrimaryKey = dcPrimaryKeyColumns
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Errors propagate here. With no Region column, IndexOf returns -1 and the column lookup
    ''' throws, after the field has already been replaced.
    ''' </summary>
    Public Property PlanningStatsDT As DataTable
        Get
            Return dtPlanningStats
        End Get
        Set(ByVal value As DataTable)
            dtPlanningStats = value
            Dim dcPrimaryKeyColumns(0) As DataColumn
            dcPrimaryKeyColumns(0) = dtPlanningStats.Columns(dtPlanningStats.Columns.IndexOf("Region"))
            dtPlanningStats.PrimaryKey = dcPrimaryKeyColumns
        End Set
    End Property

    ''' <summary>
    ''' A Region value appearing on more than one row makes the key assignment throw, so a stored
    ''' table must hold one row per Region.
    ''' </summary>
    Public Property LogDT As DataTable
        Get
            Return dtLog
        End Get
        Set(ByVal value As DataTable)
            dtLog = value
            Dim dcPrimaryKeyColumns(0) As DataColumn
            dcPrimaryKeyColumns(0) = dtLog.Columns(dtLog.Columns.IndexOf("Region"))
            dtLog.PrimaryKey = dcPrimaryKeyColumns
        End Set
    End Property

    ''' <summary>
    ''' Read and written by getDtCellPlanned and setDtCellPlanned, whose column argument is a column
    ''' name of this table, such as a month abbreviation.
    ''' </summary>
    Public Property PlannedDT As DataTable
        Get
            Return dtPlanned
        End Get
        Set(ByVal value As DataTable)
            dtPlanned = value
            Dim dcPrimaryKeyColumns(0) As DataColumn
            dcPrimaryKeyColumns(0) = dtPlanned.Columns(dtPlanned.Columns.IndexOf("Region"))
            dtPlanned.PrimaryKey = dcPrimaryKeyColumns
        End Set
    End Property

    ''' <summary>
    ''' The field holds the caller's own DataTable, not a copy, so setDtCellAdjusted changes the
    ''' table the caller passed in as well.
    ''' </summary>
    Public Property AdjustedDT As DataTable
        Get
            Return dtAdjusted
        End Get
        Set(ByVal value As DataTable)
            dtAdjusted = value
            Dim dcPrimaryKeyColumns(0) As DataColumn
            dcPrimaryKeyColumns(0) = dtAdjusted.Columns(dtAdjusted.Columns.IndexOf("Region"))
            dtAdjusted.PrimaryKey = dcPrimaryKeyColumns
        End Set
    End Property

    ''' <summary>
    ''' Assigning keys the table in place, so the caller's DataTable gains the Region primary key
    ''' too.
    ''' </summary>
    Public Property ActualDT As DataTable
        Get
            Return dtActual
        End Get
        Set(ByVal value As DataTable)
            dtActual = value
            Dim dcPrimaryKeyColumns(0) As DataColumn
            dcPrimaryKeyColumns(0) = dtActual.Columns(dtActual.Columns.IndexOf("Region"))
            dtActual.PrimaryKey = dcPrimaryKeyColumns
        End Set
    End Property

    ''' <summary>
    ''' Cells are expected to hold Boolean flags, which getDtCellApplied turns into TriState values.
    ''' </summary>
    Public Property AppliedDT As DataTable
        Get
            Return dtApplied
        End Get
        Set(ByVal value As DataTable)
            dtApplied = value
            Dim dcPrimaryKeyColumns(0) As DataColumn
            dcPrimaryKeyColumns(0) = dtApplied.Columns(dtApplied.Columns.IndexOf("Region"))
            dtApplied.PrimaryKey = dcPrimaryKeyColumns
        End Set
    End Property

    ''' <summary>
    ''' Finds the row whose Region equals Fiscal and returns the named column as text. A missing
    ''' row, a missing column (IndexOf gives -1) or an unset table all end in the catch and give "".
    ''' A DBNull cell also reads as "" through ToString.
    ''' </summary>
    Public Function getDtCellSalesRhythm(ByVal Fiscal As String, ByVal Period As String) As String

        Try
            getDtCellSalesRhythm = dtSalesRhythm.Rows.Find(Fiscal)(dtSalesRhythm.Columns.IndexOf(Period)).ToString
        Catch ex As Exception
            getDtCellSalesRhythm = ""
        End Try

    End Function

    ''' <summary>
    ''' The same lookup addressed by column position, for loops over columns; an index out of range
    ''' also returns "".
    ''' </summary>
    Public Function getDtCellSalesRhythm(ByVal Fiscal As String, ByVal idxColumn As Integer) As String

        Try
            getDtCellSalesRhythm = dtSalesRhythm.Rows.Find(Fiscal)(idxColumn).ToString
        Catch ex As Exception
            getDtCellSalesRhythm = ""
        End Try

    End Function

    ''' <summary>
    ''' Stores the string into the cell. If the row or column is missing, or the column type rejects
    ''' the value, nothing changes and no error reaches the caller.
    ''' </summary>
    Public Sub setDtCellSalesRhythm(ByVal Fiscal As String, ByVal Period As String, ByVal value As String)

        Try
            dtSalesRhythm.Rows.Find(Fiscal)(dtSalesRhythm.Columns.IndexOf(Period)) = value
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The Region parameter hides the field of the same name, so the lookup uses the argument. Any
    ''' failure gives "", like the other text getters.
    ''' </summary>
    Public Function getDtCellPlanningStats(ByVal Region As String, ByVal ColumnName As String) As String

        Try
            getDtCellPlanningStats = dtPlanningStats.Rows.Find(Region)(dtPlanningStats.Columns.IndexOf(ColumnName)).ToString
        Catch ex As Exception
            getDtCellPlanningStats = ""
        End Try

    End Function

    ''' <summary>
    ''' Silent no-op when the region row or the named column is absent.
    ''' </summary>
    Public Sub setDtCellPlanningStats(ByVal Region As String, ByVal ColumnName As String, ByVal value As String)

        Try
            dtPlanningStats.Rows.Find(Region)(dtPlanningStats.Columns.IndexOf(ColumnName)) = value
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Supplies the log text that colourDataRow shows as a tooltip on gvAdjusted cells; "" when the
    ''' region has no row or the month column is absent.
    ''' </summary>
    Public Function getDtCellLog(ByVal Region As String, ByVal Period As String) As String

        Try
            getDtCellLog = dtLog.Rows.Find(Region)(dtLog.Columns.IndexOf(Period)).ToString
        Catch ex As Exception
            getDtCellLog = ""
        End Try

    End Function


    ''' <summary>
    ''' A missing region or period column leaves the table unchanged without an error.
    ''' </summary>
    Public Sub setDtCellLog(ByVal Region As String, ByVal Period As String, ByVal value As String)

        Try
            dtLog.Rows.Find(Region)(dtLog.Columns.IndexOf(Period)) = value
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The cell is converted to Double on return. A DBNull cell cannot convert, so it lands in the
    ''' catch and reads as 0.0, the same as a missing row or column. A caller cannot tell an empty
    ''' cell from a stored zero.
    ''' </summary>
    Public Function getDtCellAdjusted(ByVal Region As String, ByVal Period As String) As Double

        Try
            getDtCellAdjusted = dtAdjusted.Rows.Find(Region)(dtAdjusted.Columns.IndexOf(Period))
        Catch ex As Exception
            getDtCellAdjusted = 0.0
        End Try

    End Function

    ''' <summary>
    ''' Writes into the caller's table held in dtAdjusted; failures are swallowed.
    ''' </summary>
    Public Sub setDtCellAdjusted(ByVal Region As String, ByVal Period As String, ByVal value As Double)

        Try
            dtAdjusted.Rows.Find(Region)(dtAdjusted.Columns.IndexOf(Period)) = value
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same lookup and same 0.0 fallback as getDtCellAdjusted, against the actual-sales table.
    ''' </summary>
    Public Function getDtCellActual(ByVal Region As String, ByVal Period As String) As Double

        Try
            getDtCellActual = dtActual.Rows.Find(Region)(dtActual.Columns.IndexOf(Period))
        Catch ex As Exception
            getDtCellActual = 0.0
        End Try

    End Function

    ''' <summary>
    ''' Missing row or column leaves the table untouched.
    ''' </summary>
    Public Sub setDtCellActual(ByVal Region As String, ByVal Period As String, ByVal value As Double)

        Try
            dtActual.Rows.Find(Region)(dtActual.Columns.IndexOf(Period)) = value
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A stored Boolean converts to TriState by its numeric value: True becomes -1 (TriState.True)
    ''' and False becomes 0 (TriState.False). A missing row, missing column or DBNull cell returns
    ''' TriState.UseDefault, so colourDataRow's test for TriState.False matches only cells that hold
    ''' False.
    ''' </summary>
    Public Function getDtCellApplied(ByVal Region As String, ByVal Period As String) As TriState

        Try
            getDtCellApplied = dtApplied.Rows.Find(Region)(dtApplied.Columns.IndexOf(Period))
        Catch ex As Exception
            getDtCellApplied = TriState.UseDefault
        End Try

    End Function

    ''' <summary>
    ''' The value is written as a Boolean, which the getter above reads back as TriState.True or
    ''' TriState.False.
    ''' </summary>
    Public Sub setDtCellApplied(ByVal Region As String, ByVal Period As String, ByVal value As Boolean)

        Try
            dtApplied.Rows.Find(Region)(dtApplied.Columns.IndexOf(Period)) = value
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same 0.0 fallback as the other numeric getters, against the planned table.
    ''' </summary>
    Public Function getDtCellPlanned(ByVal Region As String, ByVal Period As String) As Double

        Try
            getDtCellPlanned = dtPlanned.Rows.Find(Region)(dtPlanned.Columns.IndexOf(Period))
        Catch ex As Exception
            getDtCellPlanned = 0.0
        End Try

    End Function

    ''' <summary>
    ''' Silent no-op on a missing row or column.
    ''' </summary>
    Public Sub setDtCellPlanned(ByVal Region As String, ByVal Period As String, ByVal value As Double)

        Try
            dtPlanned.Rows.Find(Region)(dtPlanned.Columns.IndexOf(Period)) = value
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Planned QF from dwfQFPlan for the current window: a column for each month, a quarter column
    ''' after each third month, then Total and Average, with one row per region plus Global.
    ''' </summary>
    Public Function GetPlannedFullYear() As DataTable

        Return db.MergeDataSets(getFullYearFact("QF PLANNED"), "Region")

    End Function

    ''' <summary>
    ''' Stacks three blocks of rows: this year's plan prefixed "Planned: ", then actual sales for
    ''' the two previous financial years prefixed "FY &lt;year&gt;: ". With FinYear 2018, one region
    ''' shows as "Planned: North", "FY 2017: North" and "FY 2016: North", so its Region values stay
    ''' distinct across the blocks.
    ''' </summary>
    Public Function GetPlannedAndHistoricFullYear() As DataTable

        Dim dsFY1 As DataSet

        Dim brand1 As Branding
        Dim brand2 As Branding

        dsFY1 = getFullYearFact("QF PLANNED", True, True, "Planned: ")

        ' Each extra Branding runs the whole constructor, including the dwdCustomer update and the
        ' customer reload, and brings its own window shifted back a year.
        brand1 = New Branding(FinYear - 1, BrandID, Region)

        ' The month columns carry the same names in each block (Jul, Aug and so on, built from the
        ' same start month), so the appended rows fill the same columns as the planned rows.
        dsFY1.Tables(0).Merge(brand1.getFullYearFact("ACTUAL", True, True, "FY " & brand1.FinYear & ": ").Tables(0).Copy)

        brand2 = New Branding(FinYear - 2, BrandID, Region)

        dsFY1.Tables(0).Merge(brand2.getFullYearFact("ACTUAL", True, True, "FY " & brand2.FinYear & ": ").Tables(0).Copy)

        Return db.MergeDataSets(dsFY1, "Region")

    End Function

    ''' <summary>
    ''' Log and notes text per region and month, built without quarters, totals or a Global row.
    ''' </summary>
    Public Function GetLogFullYear() As DataTable

        Return db.MergeDataSets(getFullYearFactNoAggregate("LOG"), "Region").Copy

    End Function

    ''' <summary>
    ''' blnApplied flags per region and month, the values getDtCellApplied reads once the table is
    ''' stored through AppliedDT.
    ''' </summary>
    Public Function GetAppliedFullYear() As DataTable

        Return db.MergeDataSets(getFullYearFactNoAggregate("APPLIED"), "Region").Copy

    End Function

    ''' <summary>
    ''' Adjusted QF from dwfQFAdjustment for the current window, with quarters, Total and Average.
    ''' </summary>
    Public Function GetAdjustedFullYear() As DataTable

        Return db.MergeDataSets(getFullYearFact("QF ADJUSTED"), "Region").Copy

    End Function

    ''' <summary>
    ''' Actual sales by month, quarter, Total and Average. The rows of getYtdActualVsQF are appended
    ''' with their own 'YTD v.s. QF' column, for the same Region names including Global, before
    ''' db.MergeDataSets is called.
    ''' </summary>
    Public Function GetActualFullYear() As DataTable

        Dim ds2 As DataSet

        ds2 = getFullYearFact("ACTUAL")

        ds2.Tables(0).Merge(getYtdActualVsQF.Tables(0).Copy)
        Return db.MergeDataSets(ds2, "Region").Copy

    End Function

    ''' <summary>
    ''' Each month and quarter cell is 1 - plan/actual against the original plan in dwfQFPlan.
    ''' </summary>
    Public Function GetVarianceFullYear1() As DataTable

        Return db.MergeDataSets(getFullYearVariance("VARIANCE PLANNED"), "Region").Copy

    End Function

    ''' <summary>
    ''' Same measure against the adjusted figures in dwfQFAdjustment.
    ''' </summary>
    Public Function GetVarianceFullYear2() As DataTable

        Return db.MergeDataSets(getFullYearVariance("VARIANCE ADJUSTED"), "Region").Copy

    End Function

    ''' <summary>
    ''' The result depends only on the two Branding arguments and percCompleted, not on this
    ''' instance's fields. Last-year figures and the period bounds come from tempBrand, and the YTD
    ''' brand filter comes from Brand.
    ''' </summary>
    Public Function getStatsAndProjections(ByVal tempBrand As Branding, ByVal Brand As Branding, ByVal percCompleted As Double) As DataTable

        Dim dsPlanningStats As DataSet

        dsPlanningStats = getPlanningStats(tempBrand, Brand, percCompleted)
        Return dsPlanningStats.Tables(0).Copy

    End Function

    ''' <summary>
    ''' Combines the getStats columns (FY totals, growth, plan and adjustment) with the
    ''' getPerformanceYTD columns. Both produce rows for the same Region names, Global with '#' 0
    ''' among them.
    ''' </summary>
    Public Function getStatsAndPerformance() As DataTable

        Dim ds As New DataSet
        Dim dsStats As DataSet

        dsStats = getStats()
        ds = getPerformanceYTD()
        dsStats.Tables(0).Merge(ds.Tables(0))

        Return db.MergeDataSets(dsStats, "Region").Copy

    End Function

    ''' <summary>
    ''' Only the growth figures; no other statistics are added.
    ''' </summary>
    Public Function getStatsAndGrowth() As DataTable

        Dim dsStats As DataSet

        dsStats = getGrowth()

        Return db.MergeDataSets(dsStats, "Region").Copy

    End Function

    ''' <summary>
    ''' Builds one row per fiscal year from StartPeriod onward, holding the brand's sales for each
    ''' month, each quarter, the total, and the total divided by intFullYearPeriods. Region holds
    ''' labels such as "FY 2018" and '#' is always '1'. The BrandID parameter hides the field, so
    ''' the brand filter comes from the argument.
    ''' </summary>
    Public Function getSalesRhythm1(ByVal BrandID As Integer, ByVal StartPeriod As String) As DataTable

        Dim ds1, ds2 As New DataSet
        Dim arrColumnsUnique, arrColumns, arrColumnData As Collection
        Dim dcPrimaryKeyColumns(0) As DataColumn

        arrColumnsUnique = New Collection
        arrColumns = New Collection

        arrColumnData = New Collection

        ' WHERE 1=0 returns no rows, so this query only sets the template's columns and their
        ' order: Jul to Jun with each quarter after its third month, then Total and Average. The
        ' three result sets below are merged into it.
        ds2 = db.doQuery("SELECT " &
            "'1' AS '#', " &
            "'FY ' + CAST(intFiscalYear as varchar(20)) AS 'Region', " &
            "99999999.9999 AS 'Jul', " &
            "99999999.9999 AS 'Aug', " &
            "99999999.9999 AS 'Sep', " &
            "99999999.9999 AS 'Q1', " &
            "99999999.9999 AS 'Oct', " &
            "99999999.9999 AS 'Nov', " &
            "99999999.9999 AS 'Dec', " &
            "99999999.9999 AS 'Q2', " &
            "99999999.9999 AS 'Jan', " &
            "99999999.9999 AS 'Feb', " &
            "99999999.9999 AS 'Mar', " &
            "99999999.9999 AS 'Q3', " &
            "99999999.9999 AS 'Apr', " &
            "99999999.9999 AS 'May', " &
            "99999999.9999 AS 'Jun', " &
            "99999999.9999 AS 'Q4', " &
            "9999999999.9999 AS 'Total', " &
            "9999999999.9999 AS 'Average' " &
            "FROM mstPeriod WHERE 1=0 ")

        'SALES RHYTHM
        arrColumns.Add("#", "#")
        ' arrColumns names the fixed output columns and arrColumnsUnique holds the SQL expression
        ' for each under the same key; arrColumnData holds the summed measure and its column name.
        ' They go to db.doQueryXTab together with the column whose values become headings.
        arrColumnsUnique.Add("'1'", "#")
        arrColumns.Add("Region", "Region")
        arrColumnsUnique.Add("'FY ' + CAST(intFiscalYear as varchar(20))", "Region")
        arrColumnData.Add("Sum(dwfSales.dbl9lTotal)")
        arrColumnData.Add("dbl9lTotal")

        ' Monthly totals per fiscal year, with Period holding the first three letters of strMonth
        ' so they match the template's month names. StartPeriod has its quotes doubled before it
        ' enters the filter.
        ds1 = db.doQueryXTab("" &
            "SELECT '1' as '#', 'FY ' + CAST(intFiscalYear as varchar(20)) AS 'Region', left(mstPeriod.strMonth,3) AS Period, intFiscalMonth, " &
            "ROUND(Sum(dwfSales.dbl9lTotal),4) as dbl9lTotal " &
            "FROM mstPeriod INNER JOIN " &
            "(dwdCustomer INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo) ON " &
            "mstPeriod.strPeriod = dwfSales.refPeriod  WHERE (((dwdProduct.refBrandID)=" & BrandID & ") AND ((dwfSales.refPeriod)>='" & Replace(StartPeriod, "'", "''") & "')) " &
            "GROUP BY mstPeriod.intFiscalYear, mstPeriod.strMonth, intFiscalMonth " &
            "ORDER BY " &
            "Region DESC, intFiscalMonth",
            arrColumns, "Period", arrColumnData, arrColumnsUnique)

        ' MissingSchemaAction.Ignore drops any incoming column the template lacks, such as
        ' intFiscalMonth, so the template's column set is kept.
        ds2.Tables(0).Merge(ds1.Tables(0), False, MissingSchemaAction.Ignore)

        ' Quarterly totals, with headings built as "Q" plus intFiscalQuarter, such as "Q1", to
        ' match the template.
        ds1 = db.doQueryXTab("" &
            "SELECT '1' as '#', 'FY ' + CAST(intFiscalYear as varchar(20)) AS 'Region', 'Q' + CAST(intFiscalQuarter as varchar(4)) AS Quarter, " &
            "ROUND(Sum(dwfSales.dbl9lTotal),4) as dbl9lTotal " &
            "FROM mstPeriod INNER JOIN " &
            "(dwdCustomer INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo) ON " &
            "mstPeriod.strPeriod = dwfSales.refPeriod  WHERE (((dwdProduct.refBrandID)=" & BrandID & ") AND ((dwfSales.refPeriod)>='" & Replace(StartPeriod, "'", "''") & "')) " &
            "GROUP BY mstPeriod.intFiscalYear, intFiscalQuarter " &
            "ORDER BY " &
            "Region DESC, intFiscalQuarter",
            arrColumns, "Quarter", arrColumnData, arrColumnsUnique)

        ds2.Tables(0).Merge(ds1.Tables(0), False, MissingSchemaAction.Ignore)

        ' Average divides each sale by intFullYearPeriods before summing, so it is always the
        ' total over twelve, however many periods have data: a first year selling 600 over six
        ' months averages 50.
        ds1 = db.doQuery("" &
            "SELECT '1' as '#', 'FY ' + CAST(intFiscalYear as varchar(20)) AS 'Region', " &
            "ROUND(Sum(dwfSales.dbl9lTotal),4) as 'Total', " &
            "ROUND(Sum(dwfSales.dbl9lTotal/" & intFullYearPeriods & "),4) AS 'Average' " &
            "FROM mstPeriod INNER JOIN " &
            "(dwdCustomer INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo) ON " &
            "mstPeriod.strPeriod = dwfSales.refPeriod  WHERE (((dwdProduct.refBrandID)=" & BrandID & ") AND ((dwfSales.refPeriod)>='" & Replace(StartPeriod, "'", "''") & "')) " &
            "GROUP BY mstPeriod.intFiscalYear " &
            "ORDER BY " &
            "Region DESC")

        ds2.Tables(0).Merge(ds1.Tables(0), False, MissingSchemaAction.Ignore)
        ' All three merges append rows, so each fiscal year has a month row, a quarter row and a
        ' total row before db.MergeDataSets receives the Region key.
        Return db.MergeDataSets(ds2, "Region").Copy

    End Function

    ''' <summary>
    ''' Turns each fiscal-year row of a getSalesRhythm1-shaped table into shares of that row's Total
    ''' and appends an "Average %" row. It changes dtRhythm in place, removing columns and editing
    ''' rows, and then returns a copy.
    ''' </summary>
    Public Function getSalesRhythm2(ByVal dtRhythm As DataTable) As DataTable

        Dim drSource As DataRow
        Dim intIdxTotal, intIdxRegion, i As Integer
        Dim drSummary As DataRow
        Dim dblTotal As Double

        intIdxTotal = dtRhythm.Columns.IndexOf("Total")
        intIdxRegion = dtRhythm.Columns.IndexOf("Region")

        ' Average sits after Total, so removing it leaves intIdxTotal pointing at Total.
        dtRhythm.Columns.Remove("Average")

        Try
            ' Rows arrive newest year first (Region DESC), so the first row is dropped when its
            ' label contains FinYear, for example "FY 2018" for 2018. An empty table makes Rows(0)
            ' throw, and the method returns Nothing.
            If dtRhythm.Rows(0)(intIdxRegion).ToString.Contains(FinYear.ToString) Then
                dtRhythm.Rows.RemoveAt(0)
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        drSummary = dtRhythm.NewRow
        drSummary = db.CleanData(drSummary)
        ' Column 0 is '#' in the getSalesRhythm1 layout; it is blanked so the summary row carries
        ' no number.
        drSummary(0) = ""
        drSummary(intIdxRegion) = "Average %"

        ' Runs over the month and quarter columns between Region and Total. Jul 120 with a Total
        ' of 1,200 becomes 0.1. If two years' Jul shares are 0.1 and 0.12, the summary holds 0.11.
        For i = intIdxRegion + 1 To intIdxTotal - 1
            For Each drSource In dtRhythm.Rows
                dblTotal = db.nz(drSource(intIdxTotal), 0.0)
                ' The Contains("%") test stops the suffix from being added again on later column
                ' passes, so "FY 2017" becomes "FY 2017 %" once.
                If Not drSource(intIdxRegion).ToString.Contains("%") Then drSource(intIdxRegion) = drSource(intIdxRegion) & " %"

                Try
                    ' The summary adds the unrounded share, and only the stored cell is rounded to
                    ' 8 places. A cell whose division throws keeps its value and adds nothing to
                    ' the summary.
                    drSummary(i) += drSource(i) / dblTotal

                    drSource(i) = Math.Round(drSource(i) / dblTotal, 8)
                Catch ex As Exception

                End Try

            Next
            ' Rows.Count does not include the summary row, which is added only after the loop, so
            ' the mean covers the year rows alone.
            If Not dtRhythm.Rows.Count = 0 Then
                drSummary(i) = Math.Round(drSummary(i) / dtRhythm.Rows.Count, 8)
            Else
                drSummary(i) = 0
            End If
        Next

        dtRhythm.Rows.Add(drSummary)
        ' Total goes last, after it has served as the divisor for every cell.
        dtRhythm.Columns.Remove("Total")

        Return dtRhythm.Copy

    End Function

    ''' <summary>
    ''' Adds the adjusted QF month, quarter and total columns to the getStats rows for each region.
    ''' </summary>
    Public Function getReportForecast() As DataTable

        Dim dsStats As DataSet

        dsStats = getStats()

        dsStats.Tables(0).Merge(getFullYearFact("QF ADJUSTED").Tables(0).Copy)
        Return db.MergeDataSets(dsStats, "Region").Copy

    End Function

    ''' <summary>
    ''' Rebuilds each row's quarter, Total and Average cells from its monthly cells. The quarter and
    ''' total queries in getFullYearMixedFact use one fact for their whole range, while each month
    ''' cell uses the fact fitting that month.
    ''' </summary>
    Public Function getReportRSM() As DataTable

        Dim dt As DataTable
        Dim intIdxRegion, intIdxTotal, i, i2 As Integer
        Dim BalQ1 As Integer
        Dim BalAdjusted, BalPhasing As Double
        Dim winRSM As Duodecimal

        dt = db.MergeDataSets(getFullYearMixedFact, "Region")

        intIdxRegion = dt.Columns.IndexOf("Region")
        intIdxTotal = dt.Columns.IndexOf("Total")

        winRSM = New Duodecimal(DateFinYearStart)

        For Each o As Object In dt.Rows
            ' The loop expects the columns between Region and Total in blocks of four, three
            ' months and then their quarter, so i runs 1 to 16 and Ceiling(i / 4) is the block
            ' number.
            For i2 = intIdxRegion + 1 To intIdxTotal - 1
                i += 1
                ' When a new block starts, the running month sum is written into the column just
                ' before, which is the quarter that has ended. At i = 5 (the first month of block
                ' two), the sum of the first three months lands in Q1: Jul 10, Aug 20 and Sep 30
                ' give 60.
                If Not BalQ1 = Math.Ceiling(i / 4) Then
                    If BalQ1 > 0 Then
                        o(i2 - 1) = BalPhasing
                    End If
                    BalPhasing = 0
                End If
                ' i Mod 4 = 0 is the quarter column itself, kept out of both sums so its old value
                ' is not counted again.
                If i Mod 4 > 0 Then
                    BalPhasing += o(i2)
                    BalAdjusted += o(i2)
                End If
                BalQ1 = Math.Ceiling(i / 4)

                winRSM.Add(1)
            Next
            ' No fifth block follows, so Q4, the column just before Total, is written here.
            o(intIdxTotal - 1) = BalPhasing

            ' Total is the sum of the twelve monthly cells only.
            o(intIdxTotal) = BalAdjusted
            ' The column after Total is Average: 1,206 / 12 = 100.5, rounded to four places with
            ' halves away from zero.
            o(intIdxTotal + 1) = Math.Round(BalAdjusted / intFullYearPeriods, 4, MidpointRounding.AwayFromZero)

            ' Per-row accumulators reset so the next region starts from zero.
            BalAdjusted = 0
            BalPhasing = 0
            BalQ1 = 0
            i = 0

        Next

        Return dt.Copy

    End Function

    ''' <summary>
    ''' Computes per region: last year's and year-to-date sales, each region's share of the brand
    ''' total, the same for qualified (blnQF = 1) products, the average of the four shares, and two
    ''' full-year projections. A Total row follows the regions.
    ''' </summary>
    Private Function getPlanningStats(ByVal tempBrand As Branding, ByVal Brand As Branding, ByVal percCompleted As Double) As DataSet

        Dim subtotalSalesLY As Double
        Dim subtotalSalesLYF As Double

        Dim subtotalSalesYTD As Double
        Dim subtotalSalesYTDF As Double
        Dim subtotalProjection As Double

        Dim subtotalLY As String
        Dim subtotalQFLY As String

        Dim subtotalYTD As String
        Dim subtotalYTDQF As String

        Dim ds As DataSet

        ' Last-year totals split by blnQF. The blnQF = 1 group gives the qualified subtotal, and
        ' the groups together give the overall subtotal.
        ds = db.doQuery("" &
            "Select blnQF, ROUND(SUM(dbl9lTotal), 4) As dbl9lTotal " &
            "FROM dwdCustomer " &
            "INNER JOIN (dwfSales INNER JOIN dwdProduct On dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo " &
            "WHERE refBrandID = " & tempBrand.BrandID & " AND refPeriod >= '" & tempBrand.DateFinYearStartMin1.ToString("yyyyMM") & "' AND refPeriod <= '" & tempBrand.DateFinYearEndMin1.ToString("yyyyMM") & "' " &
            "GROUP BY blnQF " &
            "ORDER BY blnQF ")
        For Each o As Object In ds.Tables(0).Rows
            If o("blnQF") = 1 Then
                subtotalSalesLYF = o("dbl9lTotal")
            End If
            subtotalSalesLY += o("dbl9lTotal")
        Next
        ' A zero subtotal becomes 1 because it is written into the SQL below as a divisor. With no
        ' sales, the shares then come out as 0 instead of raising a division error.
        If subtotalSalesLY = 0 Then subtotalSalesLY = 1
        If subtotalSalesLYF = 0 Then subtotalSalesLYF = 1

        ' Year to date runs from tempBrand's window start through the period of
        ' Duodecimal.Add(Date.Today, -1), inclusive, and filters on Brand.BrandID rather than
        ' tempBrand's.
        ds = db.doQuery("" &
            "SELECT blnQF, ROUND(SUM(dbl9lTotal),4) as dbl9lTotal " &
            "FROM dwdCustomer " &
            "INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo " &
            "WHERE refBrandID = " & Brand.BrandID & " AND refPeriod >= '" & tempBrand.DateFinYearStart.ToString("yyyyMM") & "' AND refPeriod <= '" & Duodecimal.Add(Date.Today, -1).ToString("yyyyMM") & "' " &
            "GROUP BY blnQF " &
            "ORDER BY blnQF ")
        For Each o As Object In ds.Tables(0).Rows
            If o("blnQF") = 1 Then
                subtotalSalesYTDF = o("dbl9lTotal")
            End If
            subtotalSalesYTD += o("dbl9lTotal")
        Next
        If subtotalSalesYTD = 0 Then subtotalSalesYTD = 1
        If subtotalSalesYTDF = 0 Then subtotalSalesYTDF = 1


        ' percCompleted is the share of the year elapsed, as the caller supplies it. 0 turns
        ' Projection 2 into 0, and Projection 1 then divides YTD sales by 1. Otherwise YTD sales
        ' of 500 at 0.25 complete project to 2,000.
        If percCompleted = 0 Then
            percCompleted = 1
            subtotalProjection = 0
        Else
            subtotalProjection = subtotalSalesYTD / percCompleted
        End If

        'Sales LY

        ds = New DataSet
        ' A new DataSet with an empty "xTab" table receives the final result.
        ds.Tables.Add("xTab")

        ' Each of the four subqueries fills its own pair of col1..col8 and returns 0.0 in the
        ' rest, so summing by region after UNION ALL lines the pairs up in one row. col2 here is
        ' the region's share of last year's brand sales: 250 of a 1,000 total gives 0.25.
        subtotalLY = "" &
            "SELECT strRegionOrder, " &
                   "dwdCustomer.strRegionDesc2, " &
                   "Sum(dwfSales.dbl9lTotal) AS col1, " &
                   "Sum(dbl9lTotal/" & subtotalSalesLY & ") AS col2, " &
                    "0.0 AS col3, 0.0 AS col4, 0.0 AS col5, 0.0 AS col6, 0.0 AS col7, 0.0 AS col8 " &
            "FROM dwdCustomer " &
            "INNER JOIN (dwfSales " &
            "INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo " &
            "WHERE dwdProduct.refBrandID=" & tempBrand.BrandID & " AND dwfSales.refPeriod>='" & tempBrand.DateFinYearStartMin1.ToString("yyyyMM") & "' And dwfSales.refPeriod<='" & tempBrand.DateFinYearEndMin1.ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 "

        ' The qualified share uses the qualified subtotal as its denominator, so across regions
        ' these shares add up to the qualified total, not the brand total.
        subtotalQFLY = "" &
            "SELECT strRegionOrder, " &
                  "dwdCustomer.strRegionDesc2, " &
                  "0.0 AS col1, 0.0 AS col2, Sum(dwfSales.dbl9lTotal) AS col3, " &
                  "Sum(dbl9lTotal/" & subtotalSalesLYF & ") AS col4, " &
                   "0.0 AS col5, 0.0 AS col6, 0.0 AS col7, 0.0 AS col8 " &
            "FROM dwdCustomer " &
            "INNER JOIN (dwfSales " &
            "INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo " &
            "WHERE blnQF = 1 AND dwdProduct.refBrandID=" & tempBrand.BrandID & " AND dwfSales.refPeriod>='" & tempBrand.DateFinYearStartMin1.ToString("yyyyMM") & "' And dwfSales.refPeriod<='" & tempBrand.DateFinYearEndMin1.ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 "

        ' Same slot pattern for this year to date, with the YTD subtotal as the divisor and
        ' Brand.BrandID as the filter.
        subtotalYTD = "" &
            "SELECT strRegionOrder, " &
            "dwdCustomer.strRegionDesc2, " &
            "0.0 AS col1, 0.0 AS col2, 0.0 AS col3, 0.0 AS col4, Sum(dwfSales.dbl9lTotal) AS col5, Sum(dbl9lTotal/" & subtotalSalesYTD & ") AS col6, 0.0 AS col7, 0.0 AS col8 " &
            "FROM dwdCustomer " &
            "INNER JOIN (dwfSales " &
            "INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo " &
            "WHERE dwdProduct.refBrandID=" & Brand.BrandID & " AND dwfSales.refPeriod>='" & tempBrand.DateFinYearStart.ToString("yyyyMM") & "' And dwfSales.refPeriod<='" & Duodecimal.Add(Date.Today, -1).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 "

        ' Qualified year to date, divided by the qualified YTD subtotal.
        subtotalYTDQF = "" &
            "SELECT strRegionOrder, " &
            "dwdCustomer.strRegionDesc2, " &
            "0.0 AS col1, 0.0 AS col2, 0.0 AS col3, 0.0 AS col4, 0.0 AS col5, 0.0 AS col6, Sum(dwfSales.dbl9lTotal) AS col7, Sum(dbl9lTotal/" & subtotalSalesYTDF & ") AS col8 " &
            "FROM dwdCustomer " &
            "INNER JOIN (dwfSales " &
            "INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo " &
            "WHERE blnQF = 1 AND dwdProduct.refBrandID=" & Brand.BrandID & " AND dwfSales.refPeriod>='" & tempBrand.DateFinYearStart.ToString("yyyyMM") & "' And dwfSales.refPeriod<='" & Duodecimal.Add(Date.Today, -1).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 "

        ' AVG %Contribution averages the four shares, and Projection 2 spreads the brand-level
        ' projection by that average. Shares of 0.2, 0.22, 0.18 and 0.2 average 0.2, and times
        ' 2,000 give 400. Projection 1 scales the region's own YTD sales: 100 at 0.25 complete
        ' gives 400.
        Dim strSQL As String = "" &
            "SELECT strRegionOrder AS '#', " &
                    "strRegionDesc2 AS Region, " &
                    "ROUND(Sum(col1),4) AS 'Sales LY', " &
                    "ROUND(SUM(col2),6) AS '%C LY', " &
                    "ROUND(SUM(col3),4) AS 'QF Sales LY', " &
                    "ROUND(SUM(col4),6) AS '%C QF LY', " &
                    "ROUND(Sum(col5),4) AS 'Sales YTD', " &
                    "ROUND(SUM(col6),6) AS '%C YTD', " &
                    "ROUND(SUM(col7),4) AS 'QF Sales YTD', " &
                    "ROUND(SUM(col8),6) AS '%C QF YTD', " &
                    "ROUND((SUM(col2) + SUM(col4) + SUM(col6) + SUM(col8)) / 4, 6) AS 'AVG %Contribution' , " &
                    "ROUND(SUM(col5)/" & percCompleted & ",4) as 'Projection 1', " &
                    "ROUND((SUM(col2) + SUM(col4) + SUM(col6) + SUM(col8)) / 4 * " & subtotalProjection & ",4) as 'Projection 2'" &
            "FROM (" & subtotalLY & " UNION ALL " & subtotalQFLY & " UNION ALL " & subtotalYTD & " UNION ALL " & subtotalYTDQF & " ) as tblDir " &
            "GROUP BY strRegionOrder, strRegionDesc2 " &
            "UNION ALL " &
            "SELECT MAX(strRegionOrder)+1 AS '#', " &
                    "'Total' AS Region, " &
                    "ROUND(Sum(col1),4) AS 'Sales LY', " &
                    "ROUND(SUM(col2),6) AS '% LY', " &
                    "ROUND(SUM(col3),4) AS 'QF Sales LY', " &
                    "ROUND(SUM(col4),6) AS '% QF LY', " &
                    "ROUND(Sum(col5),4) AS 'Sales YTD', " &
                    "ROUND(SUM(col6),6) AS '% YTD', " &
                    "ROUND(SUM(col7),4) AS 'QF Sales YTD', " &
                    "ROUND(SUM(col8),6) AS '% QF YTD', " &
                    "ROUND((SUM(col2) + SUM(col4) + SUM(col6) + SUM(col8)) / 4, 8) AS '% Contribution' , " &
                    "ROUND(SUM(col5)/" & percCompleted & ",4) as 'Projection 1', " &
                    "ROUND((SUM(col2) + SUM(col4) + SUM(col6) + SUM(col8)) / 4 * " & subtotalProjection & ",4) as 'Projection 2'" &
            "FROM (" & subtotalLY & " UNION ALL " & subtotalQFLY & " UNION ALL " & subtotalYTD & " UNION ALL " & subtotalYTDQF & " ) as tblDir2 " &
            "ORDER BY strRegionOrder, strRegionDesc2"

        ' The second SELECT adds a Total row over all regions, with '#' set to one more than the
        ' highest strRegionOrder. In a UNION the first SELECT's column names apply, so its '%
        ' LY'-style aliases do not change the headers.
        ds.Tables(0).Merge(db.doQuery(strSQL).Tables(0).Copy)

        Return ds

    End Function

    ''' <summary>
    ''' Year-to-date sales for this year and last year over matching spans, plus the adjusted QF for
    ''' this year's span, per region and Global.
    ''' </summary>
    Private Function getPerformanceYTD() As DataSet

        Dim ds As New DataSet
        Dim subtotalLY As String
        Dim subtotalTYQF As String
        Dim subtotalTY As String
        Dim winPerformance As Duodecimal

        ds.Tables.Add()

        winPerformance = New Duodecimal(Date.Today)

        ' This year runs from DateFinYearStart through winPerformance's current period, inclusive.
        ' The second SELECT repeats the sum without grouping as the Global row, with '#' '0'.
        subtotalTY = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 as col1, " &
            "Round(SUM(dbl9lTotal),4) AS col2, " &
            "0 as col3 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND refPeriod <= '" & winPerformance.getPeriod & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, Round(SUM(dbl9lTotal),4) AS col2, 0 as col3 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND refPeriod <= '" & winPerformance.getPeriod & "' "

        ' The QF slot reads dwfQFAdjustment over the same span, keyed by customer, so it groups
        ' into the same region rows.
        subtotalTYQF = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 as col1, 0 as col2, Round(SUM(dblQF),4) as col3 " &
            "FROM dwdCustomer INNER JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & winPerformance.getPeriod & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, 0 as col2, Round(SUM(dblQF),4) as col3 " &
            "FROM dwdCustomer INNER JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & winPerformance.getPeriod & "' "

        ' Moving back twelve steps makes last year's span end at the same point a year earlier.
        ' subtotalTY and subtotalTYQF already hold the earlier period, so this step must come
        ' after them.
        winPerformance.Add(-12)

        subtotalLY = "" &
            "SELECT strRegionOrder, strRegionDesc2, " &
            "Round(SUM(dbl9lTotal),4) AS col1, " &
            "0 as col2, " &
            "0 as col3 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStartMin1.ToString("yyyyMM") & "' AND refPeriod <= '" & winPerformance.getPeriod & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, Round(SUM(dbl9lTotal),4) AS col1, 0 as col2, 0 as col3 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStartMin1.ToString("yyyyMM") & "' AND refPeriod <= '" & winPerformance.getPeriod & "' "

        ' LY vs TY is 1 - LY/TY: 800 last year against 1,000 this year gives 0.2. A zero TY gives
        ' 0.0 instead of a division. QF vs TY works the same way, with the adjusted QF in place of
        ' LY.
        Dim strSQL As String = "" &
            "SELECT strRegionOrder AS '#', " &
                    "strRegionDesc2 AS Region, " &
                    "ROUND(Sum(col1),4) AS 'YTD LY', " &
                    "ROUND(SUM(col2),4) AS 'YTD TY', " &
                    "ROUND(SUM(col3),4) AS 'YTD QF', " &
                    "CASE WHEN SUM(col2) <> 0 THEN ROUND(1-SUM(col1)/SUM(col2),4) ELSE 0.0 END as 'LY vs TY', " &
                    "CASE WHEN SUM(col2) <> 0 THEN ROUND(1-SUM(col3)/SUM(col2),4) ELSE 0.0 END as 'QF vs TY'" &
            "FROM (" & subtotalLY & " UNION ALL " & subtotalTY & " UNION ALL " & subtotalTYQF & ") as tblDir " &
            "GROUP BY strRegionOrder, strRegionDesc2 " &
            "ORDER BY strRegionOrder, strRegionDesc2"

        ds.Tables(0).Merge(db.doQuery(strSQL).Tables(0).Copy)

        Return ds

    End Function

    ''' <summary>
    ''' Produces a single column, actual sales minus adjusted QF to date, per region plus Global,
    ''' narrowed to one region when Region is set.
    ''' </summary>
    Private Function getYtdActualVsQF() As DataSet

        Dim ds As New DataSet
        Dim sqlActual As String
        Dim sqlQF As String
        Dim strSQL As String
        Dim strWhereRegion As String = ""

        ds.Tables.Add()

        ' Both sides run from the window start up to, but not including, the period of
        ' Duodecimal.Add(Date.Today, 0). getPerformanceYTD, by contrast, includes its end period.
        sqlActual = "" &
            "SELECT strRegionOrder, strRegionDesc2, Round(SUM(dbl9lTotal),4) AS col1, 0 as col2 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, Round(SUM(dbl9lTotal),4) AS col1, 0 as col2 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' "

        ' Customers with no adjustment row in the range give no row here, since the WHERE tests
        ' the joined period and brand.
        sqlQF = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 as col1, Round(SUM(dwfQFAdjustment.dblQF),4) AS col2 " &
            "FROM dwdCustomer LEFT JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, Round(SUM(dwfQFAdjustment.dblQF),4) AS col2 " &
            "FROM dwdCustomer LEFT JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' "

        ' The HAVING fragment keeps only the chosen region plus Global; with "- All -" every
        ' region stays.
        If Region <> "- All -" Then
            strWhereRegion = " AND strRegionDesc2 IN('" & Replace(Region, "'", "''") & "','Global') "
        End If

        ' 'YTD v.s. QF' is actual minus QF: 900 sold against a 1,000 forecast gives -100, which
        ' colourDataRow marks with textError.
        strSQL = "" &
            "SELECT strRegionOrder AS '#', " &
                    "strRegionDesc2 AS Region, " &
                    "SUM(col1)-SUM(col2) as 'YTD v.s. QF'" &
            "FROM (" & sqlActual & " UNION ALL " & sqlQF & ") as tblDir " &
            "GROUP BY strRegionOrder, strRegionDesc2 " &
            "HAVING 1=1 " & strWhereRegion & "" &
            "ORDER BY strRegionOrder, strRegionDesc2"

        ds.Tables(0).Merge(db.doQuery(strSQL).Tables(0).Copy)

        Return ds

    End Function

    ''' <summary>
    ''' Growth over three spans (12, 6 and 3 periods), each compared with the same span one year
    ''' earlier, per region and Global.
    ''' </summary>
    Private Function getGrowth() As DataSet

        Dim ds As New DataSet
        Dim subSQL12ly, subSQL12CY, subSQL6ly, subSQL6CY, subSQL3ly, subSQL3Cy As String
        Dim strSQL As String
        Dim strWhereRegion As String = ""

        ds.Tables.Add()

        ' col1 holds the twelve periods before today's (from Add(-12) up to, not including,
        ' Add(0)), and col2 holds the twelve before those. If today falls in period P, col1 covers
        ' P-12 to P-1 and col2 covers P-24 to P-13.
        subSQL12ly = "" &
            "SELECT strRegionOrder, strRegionDesc2, Round(SUM(dbl9lTotal),4) AS col1, 0 as col2, 0 as col3, 0 as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, Round(SUM(dbl9lTotal),4) AS col1, 0 as col2, 0 as col3, 0 as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' "

        subSQL12CY = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 AS col1, Round(SUM(dbl9lTotal),4) as col2, 0 as col3, 0 as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -24).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 AS col1, Round(SUM(dbl9lTotal),4) as col2, 0 as col3, 0 as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -24).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' "

        ' col3 is the latest six periods, and col4 is the same six a year earlier (Add(-18) up to
        ' Add(-12)).
        subSQL6ly = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 AS col1, 0 as col2, Round(SUM(dbl9lTotal),4) as col3, 0 as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -6).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 AS col1, 0 as col2, Round(SUM(dbl9lTotal),4) as col3, 0 as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -6).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' "


        subSQL6CY = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 AS col1, 0 as col2, 0 as col3, Round(SUM(dbl9lTotal),4) as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -18).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 AS col1, 0 as col2, 0 as col3, Round(SUM(dbl9lTotal),4) as col4, 0 AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -18).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' "

        ' col5 is the latest three periods, and col6 is the same three a year earlier (Add(-15) up
        ' to Add(-12)).
        subSQL3ly = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 AS col1, 0 as col2, 0 as col3, 0 as col4, Round(SUM(dbl9lTotal),4) AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -3).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 AS col1, 0 as col2, 0 as col3, 0 as col4, Round(SUM(dbl9lTotal),4) AS col5, 0 AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -3).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' "

        subSQL3Cy = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 AS col1, 0 as col2, 0 as col3, 0 as col4, 0 AS col5, Round(SUM(dbl9lTotal),4) AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -15).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, 0 as col2, 0 as col3, 0 as col4, 0 AS col5, Round(SUM(dbl9lTotal),4) AS col6 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -15).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' "


        ' Same region narrowing as getYtdActualVsQF: the chosen region and Global remain.
        If Region <> "- All -" Then
            strWhereRegion = " AND strRegionDesc2 IN('" & Replace(Region, "'", "''") & "','Global') "
        End If

        ' Each growth is the recent span over the same span a year earlier, minus 1: 1,100 against
        ' 1,000 gives 0.1. A zero earlier sum gives 0.0.
        strSQL = "" &
            "SELECT strRegionOrder AS '#', " &
                    "strRegionDesc2 AS Region, " &
                    "CASE WHEN SUM(col2) <> 0 THEN ROUND(SUM(col1)/SUM(col2) -1,4) ELSE 0.0 END as '% Gro 12', " &
                    "CASE WHEN SUM(col4) <> 0 THEN ROUND(SUM(col3)/SUM(col4) -1,4) ELSE 0.0 END as '% Gro 6', " &
                    "CASE WHEN SUM(col6) <> 0 THEN ROUND(SUM(col5)/SUM(col6) -1,4) ELSE 0.0 END as '% Gro 3'" &
            "FROM (" & subSQL12ly & " UNION ALL " & subSQL12CY & " UNION ALL " & subSQL6ly & " UNION ALL " & subSQL6CY & " UNION ALL " & subSQL3ly & " UNION ALL " & subSQL3Cy & ") as tblDir " &
            "GROUP BY strRegionOrder, strRegionDesc2 " &
            "HAVING 1=1 " & strWhereRegion & "" &
            "ORDER BY strRegionOrder, strRegionDesc2"

        ds.Tables(0).Merge(db.doQuery(strSQL).Tables(0).Copy)

        Return ds

    End Function

    ''' <summary>
    ''' Returns one row per region plus Global with the FY-2 and FY-1 totals, the last twelve
    ''' periods, and this year's plan and adjusted forecast. Headers take the end year of each
    ''' window, e.g. a Jul 2017 - Jun 2018 window is "FY 2018". % Gro is FY-1 over FY-2, minus 1:
    ''' 1,100 against 1,000 gives 0.1. The other growth columns are measured against FY-1.
    ''' </summary>
    Private Function getStats() As DataSet

        Dim ds As New DataSet
        Dim subSQLFY2, subSQLFY1, subSQL12, subSQLPlan, SubSQLAdj As String
        Dim strSQL As String

        ds.Tables.Add()

        ' FY-2 sales fill col1, with a Global row tagged '0'. The same slot pattern as the other
        ' statistics lines the five measures up per region.
        subSQLFY2 = "" &
            "SELECT strRegionOrder, strRegionDesc2, Round(SUM(dbl9lTotal),4) AS col1, 0 as col2, 0 as col3, 0 as col4, 0 AS col5 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStartMin2.ToString("yyyyMM") & "' AND refPeriod <= '" & DateFinYearEndMin2.ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, Round(SUM(dbl9lTotal),4) AS col1, 0 as col2, 0 as col3, 0 as col4, 0 AS col5 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStartMin2.ToString("yyyyMM") & "' AND refPeriod <= '" & DateFinYearEndMin2.ToString("yyyyMM") & "' "

        subSQLFY1 = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 as col1, Round(SUM(dbl9lTotal),4) AS col2, 0 as col3, 0 as col4, 0 AS col5 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStartMin1.ToString("yyyyMM") & "' AND refPeriod <= '" & DateFinYearEndMin1.ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, Round(SUM(dbl9lTotal),4) AS col2, 0 as col3, 0 as col4, 0 AS col5 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & DateFinYearStartMin1.ToString("yyyyMM") & "' AND refPeriod <= '" & DateFinYearEndMin1.ToString("yyyyMM") & "' "

        ' The last-twelve window stops before today's period, so it need not line up with any
        ' financial year.
        subSQL12 = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 as col1, 0 as col2, Round(SUM(dbl9lTotal),4) AS col3, 0 as col4, 0 AS col5 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, 0 as col2, Round(SUM(dbl9lTotal),4) AS col3, 0 as col4, 0 AS col5 " &
            "FROM (dwdProduct INNER JOIN dwfSales ON dwdProduct.strProdCode = dwfSales.refProdCode) INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND refPeriod >= '" & Duodecimal.Add(Date.Today, -12).ToString("yyyyMM") & "' AND refPeriod < '" & Duodecimal.Add(Date.Today, 0).ToString("yyyyMM") & "' "

        ' Plan for the whole current window, from dwfQFPlan.
        subSQLPlan = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 as col1, 0 as col2, 0 AS col3, Round(SUM(dblQF),4) as col4, 0 AS col5 " &
            "FROM dwdCustomer INNER JOIN dwfQFPlan ON dwdCustomer.strCustomerNo = dwfQFPlan.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, 0 as col2, 0 as col3, Round(SUM(dblQF),4) as col4, 0 AS col5 " &
            "FROM dwdCustomer INNER JOIN dwfQFPlan ON dwdCustomer.strCustomerNo = dwfQFPlan.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "' "

        ' Adjusted QF for the whole current window, from dwfQFAdjustment.
        SubSQLAdj = "" &
            "SELECT strRegionOrder, strRegionDesc2, 0 as col1, 0 as col2, 0 AS col3, 0 AS col4, Round(SUM(dblQF),4) as col5 " &
            "FROM dwdCustomer INNER JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "' " &
            "GROUP BY dwdCustomer.strRegionOrder, dwdCustomer.strRegionDesc2 UNION ALL " &
            "SELECT '0' AS strRegionOrder, 'Global' AS strRegionDesc2, 0 as col1, 0 as col2, 0 as col3, 0 AS col4, Round(SUM(dblQF),4) as col5 " &
            "FROM dwdCustomer INNER JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo " &
            "WHERE refBrandID = " & BrandID & " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "' "

        ' Headers are built from the data. The FY columns are named by the end year of their
        ' window, and the plan and adjusted columns by FinYear, e.g. 'QF Plan 2018'. colourDataRow
        ' picks these out by the 'FY 20', 'QF Plan' and 'QF Adj' fragments.
        strSQL = "" &
            "SELECT strRegionOrder AS '#', " &
                    "strRegionDesc2 AS Region, " &
                    "ROUND(Sum(col1),4) AS 'FY " & DateFinYearEndMin2.ToString("yyyy") & "', " &
                    "ROUND(SUM(col2),4) AS 'FY " & DateFinYearEndMin1.ToString("yyyy") & "', " &
                    "CASE WHEN SUM(col1) <> 0 THEN ROUND(SUM(col2)/SUM(col1) -1,4) ELSE 0.0 END as '% Gro', " &
                    "ROUND(SUM(col3),4) AS 'Last 12 Mnths', " &
                    "CASE WHEN SUM(col2) <> 0 THEN ROUND(SUM(col3)/SUM(col2) -1,4) ELSE 0.0 END as '% Gro 12', " &
                    "ROUND(SUM(col4),4) as 'QF Plan " & FinYear & "', " &
                    "CASE WHEN SUM(col2) <> 0 THEN ROUND(SUM(col4)/SUM(col2) -1,4) ELSE 0.0 END as '% Gro Plan', " &
                    "ROUND(SUM(col5),4) as 'QF Adj " & FinYear & "', " &
                    "CASE WHEN SUM(col2) <> 0 THEN ROUND(SUM(col5)/SUM(col2) -1,4) ELSE 0.0 END as '% Gro Adj'" &
            "FROM (" & subSQLFY2 & " UNION ALL " & subSQLFY1 & " UNION ALL " & subSQL12 & " UNION ALL " & subSQLPlan & " UNION ALL " & SubSQLAdj & ") as tblDir " &
            "GROUP BY strRegionOrder, strRegionDesc2 " &
            "ORDER BY strRegionOrder, strRegionDesc2"


        ds.Tables(0).Merge(db.doQuery(strSQL).Tables(0).Copy)

        Return ds

    End Function

    ''' <summary>
    ''' For each of the twelve periods, and for each quarter when blnQuarters is set, asks
    ''' getPeriodVarianceByRegion for one column and appends its rows to dsReturn's single table.
    ''' </summary>
    Private Function getFullYearVariance(ByVal Fact As String, Optional ByVal blnQuarters As Boolean = True) As DataSet

        Dim dsReturn As DataSet
        Dim strSQLFromFilterChain As String = ""
        Dim strSQLFromFilterChain2 As String = ""
        Dim strFilterCondition As String = ""
        Dim strFilterCondition2 As String = ""
        Dim strSum As String = ""
        Dim strSum2 As String = ""
        Dim strxTabFields As String = ""
        Dim strPeriodField As String = ""
        Dim strPeriodField2 As String = ""
        Dim winTrend As Duodecimal
        Dim strQuarterStart As String = ""
        Dim strQuarterEnd As String = ""

        ' winTrend starts at the window's first period and advances once per loop pass.
        winTrend = New Duodecimal(DateFinYearStart)
        dsReturn = New DataSet
        dsReturn.Tables.Add()

        Select Case Fact
            Case "VARIANCE PLANNED"
                ' strSum (actual sales) becomes the divisor and strSum2 (plan) the dividend in
                ' getPeriodVarianceByRegion.
                strSQLFromFilterChain = "FROM dwdProduct INNER JOIN (dwfSales INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo) ON dwdProduct.strProdCode = dwfSales.refProdCode"
                strSum = "Sum(dwfSales.dbl9lTotal)"
                strPeriodField = "dwfSales.refPeriod"
                strSQLFromFilterChain2 = "FROM dwdCustomer INNER JOIN dwfQFPlan ON dwdCustomer.strCustomerNo = dwfQFPlan.strCustomerNo"
                strSum2 = "Sum(dwfQFPlan.dblQF)"
                strPeriodField2 = "dwfQFPlan.strPeriod"
                strxTabFields = "Region"
            Case "VARIANCE ADJUSTED"
                ' The same actual-sales side, but compared with dwfQFAdjustment instead of the
                ' plan.
                strSQLFromFilterChain = "FROM dwdProduct INNER JOIN (dwfSales INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo) ON dwdProduct.strProdCode = dwfSales.refProdCode"
                strSum = "Sum(dwfSales.dbl9lTotal)"
                strPeriodField = "dwfSales.refPeriod"
                strSQLFromFilterChain2 = "FROM dwdCustomer INNER JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo"
                strSum2 = "Sum(dwfQFAdjustment.dblQF)"
                strPeriodField2 = "dwfQFAdjustment.strPeriod"
                strxTabFields = "Region"


        End Select

        For i = 1 To intFullYearPeriods

            ' Monthly filters match one yyyyMM period exactly, for the brand, on each side.
            strFilterCondition = " AND (" & strPeriodField & "='" & winTrend.getPeriod & "') AND (refBrandID=" & BrandID & ")"
            strFilterCondition2 = " AND (" & strPeriodField2 & "='" & winTrend.getPeriod & "') AND (refBrandID=" & BrandID & ")"

            'Monthly Actual vs Planned
            dsReturn.Tables(0).Merge(getPeriodVarianceByRegion(strSum, strSum2,
                                                               winTrend.DuoDate.ToString("MMM"),
                                                               strSQLFromFilterChain, strSQLFromFilterChain2,
                                                               strFilterCondition, strFilterCondition2,
                                                               strxTabFields))

            'Quaterly Actual vs Planned
            If i Mod 3 = 1 And blnQuarters Then
                ' Periods 1, 4, 7 and 10 open a quarter and 3, 6, 9 and 12 close it; with a July
                ' start, Q2 covers Oct to Dec.
                strQuarterStart = winTrend.getPeriod
            End If
            If i Mod 3 = 0 And blnQuarters Then
                strQuarterEnd = winTrend.getPeriod
                ' The quarter filter is a yyyyMM range inclusive at both ends. i / 3 at i = 6
                ' gives 2, so the column is 'Q2'.
                strFilterCondition = " AND " & strPeriodField & ">='" & strQuarterStart & "' AND " & strPeriodField & "<='" & strQuarterEnd & "' AND refBrandID=" & BrandID
                strFilterCondition2 = " AND " & strPeriodField2 & ">='" & strQuarterStart & "' AND " & strPeriodField2 & "<='" & strQuarterEnd & "' AND refBrandID=" & BrandID
                dsReturn.Tables(0).Merge(getPeriodVarianceByRegion(strSum, strSum2,
                                                                   "Q" & i / 3,
                                                                   strSQLFromFilterChain, strSQLFromFilterChain2,
                                                                   strFilterCondition, strFilterCondition2,
                                                                   strxTabFields))
            End If

            ' Advance happens after both the month and the quarter query, so the quarter end above
            ' is this pass's period.
            winTrend.Add(1)
        Next

        Return dsReturn

    End Function

    ''' <summary>
    ''' Handles text and flag facts (LOG, APPLIED) that cannot be summed, so there are no quarter,
    ''' total or Global rows. strTrailingTabField is passed as the GROUPBY argument so the raw
    ''' strLog, strNotes or blnApplied values can appear in the select. A region with more than one
    ''' distinct value in a period therefore gets more than one row for it.
    ''' </summary>
    Private Function getFullYearFactNoAggregate(ByVal Fact As String) As DataSet

        Dim dsReturn As DataSet
        Dim strSQLFromFilterChain As String = ""
        Dim strFilterCondition As String = ""
        Dim strxTabFields As String = ""
        Dim strPeriodField As String = ""
        Dim winTrend As Duodecimal
        Dim strTrailingTabField As String = ""
        Dim strField1 As String = ""

        ' Starting from the window's first period, each pass yields one month column named by its
        ' abbreviation.
        winTrend = New Duodecimal(DateFinYearStart)
        dsReturn = New DataSet
        dsReturn.Tables.Add()

        Select Case Fact
            Case "LOG"
                strSQLFromFilterChain = "FROM dwdCustomer LEFT JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo"
                ' Non-empty notes come first, then two carriage returns, then the log text;
                ' otherwise the log alone.
                strField1 = "CASE WHEN dwfQFAdjustment.strNotes <> '' THEN dwfQFAdjustment.strNotes + CHAR(13) + CHAR(13) + dwfQFAdjustment.strLog ELSE dwfQFAdjustment.strLog END"
                strPeriodField = "dwfQFAdjustment.strPeriod"
                strxTabFields = "Region"
                strTrailingTabField = ", strLog, strNotes "
            Case "APPLIED"
                strSQLFromFilterChain = "FROM dwdCustomer LEFT JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo"
                ' The raw flag is selected, so the column holds blnApplied values rather than a
                ' sum.
                strField1 = "dwfQFAdjustment.blnApplied"
                strPeriodField = "dwfQFAdjustment.strPeriod"
                strxTabFields = "Region"
                strTrailingTabField = ", blnApplied "
        End Select

        For i = 1 To intFullYearPeriods
            ' Unlike getFullYearFact, there is no IS NULL branch, so a region with no adjustment
            ' row in a period has no row in that period's table.
            strFilterCondition = " AND (" & strPeriodField & "='" & winTrend.getPeriod & "') AND (refBrandID=" & BrandID & ")"
            'Monthly values
            dsReturn.Tables(0).Merge(getPeriodFactByRegion(strField1 & " AS '" & winTrend.DuoDate.ToString("MMM") & "'", strSQLFromFilterChain, strFilterCondition, strxTabFields, False, strTrailingTabField))

            winTrend.Add(1)
        Next

        Return dsReturn

    End Function


    ''' <summary>
    ''' Builds the full-year grid for one fact. It has a column per period named by its month
    ''' abbreviation, a Q column after each third period when blnQuarters is set, and Total and
    ''' Average when blnTotals is set; regionHeader prefixes every Region value.
    ''' </summary>
    Private Function getFullYearFact(ByVal Fact As String, Optional ByVal blnQuarters As Boolean = True, Optional ByVal blnTotals As Boolean = True, Optional ByVal regionHeader As String = "") As DataSet

        Dim dsReturn As DataSet
        Dim strSQLFromFilterChain As String = ""
        Dim strFilterCondition As String = ""
        Dim strRegionWHERE As String = ""
        Dim strxTabFields As String = ""
        Dim strPeriodField As String = ""
        Dim winTrend As Duodecimal
        Dim strQF As String = ""
        Dim strQuarterStart As String = ""
        Dim strQuarterEnd As String = ""
        Dim strPeriodStart As String = ""
        Dim strPeriodEnd As String = ""
        Dim blnRepeatRegionHeader As Boolean = True

        winTrend = New Duodecimal(DateFinYearStart)
        ' strPeriodStart is taken before the loop advances winTrend, and strPeriodEnd is updated
        ' on each pass, so after the loop they bound the whole window for the totals.
        strPeriodStart = winTrend.getPeriod()
        dsReturn = New DataSet
        dsReturn.Tables.Add()

        Select Case Fact
            Case "QF PLANNED"
                strSQLFromFilterChain = "FROM dwdCustomer LEFT JOIN dwfQFPlan ON dwdCustomer.strCustomerNo = dwfQFPlan.strCustomerNo"
                strQF = "Sum(dwfQFPlan.dblQF)"
                strPeriodField = "dwfQFPlan.strPeriod"
                strxTabFields = "Region"
            Case "QF ADJUSTED"
                strSQLFromFilterChain = "FROM dwdCustomer LEFT JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo"
                strQF = "Sum(dwfQFAdjustment.dblQF)"
                strPeriodField = "dwfQFAdjustment.strPeriod"
                strxTabFields = "Region"
            Case "ACTUAL"
                strSQLFromFilterChain = "FROM (dwdCustomer LEFT JOIN dwfSales ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo) INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode"
                ' Actual figures are dwfSales.dbl9lTotal, reaching dwdProduct for the brand test.
                strQF = "Sum(dwfSales.dbl9lTotal)"
                strPeriodField = "dwfSales.refPeriod"
                strxTabFields = "Region"
        End Select

        ' This filter goes only to the region rows; the Global row built by getPeriodFactByRegion
        ' leaves it out.
        If Region <> "- All -" Then strRegionWHERE = " AND dwdCustomer.strRegionDesc2 = '" & Replace(Region, "'", "''") & "' "

        For i = 1 To intFullYearPeriods

            ' The IS NULL branches let through customers with no joined fact row at all, where
            ' both period and brand are null, so their region still gets a row in the month table.
            strFilterCondition = " AND (" & strPeriodField & "='" & winTrend.getPeriod & "' OR " & strPeriodField & " IS NULL) AND (refBrandID=" & BrandID & " OR refBrandID IS NULL) "

            'Monthly Actual vs Planned
            dsReturn.Tables(0).Merge(getPeriodFactByRegion("ROUND(" & strQF & ",4) AS '" & winTrend.DuoDate.ToString("MMM") & "'", strSQLFromFilterChain, strFilterCondition, strxTabFields, True, "", strRegionWHERE, regionHeader))

            'Quaterly Actual vs Planned
            If i Mod 3 = 1 And blnQuarters Then
                strQuarterStart = winTrend.getPeriod
            End If
            If i Mod 3 = 0 And blnQuarters Then
                strQuarterEnd = winTrend.getPeriod
                ' Quarter and total filters have no IS NULL branch, so a region with no rows in
                ' the range is absent from those tables.
                strFilterCondition = " AND " & strPeriodField & ">='" & strQuarterStart & "' AND " & strPeriodField & "<='" & strQuarterEnd & "' AND refBrandID=" & BrandID
                dsReturn.Tables(0).Merge(getPeriodFactByRegion("ROUND(" & strQF & ",4) AS 'Q" & i / 3 & "'", strSQLFromFilterChain, strFilterCondition, strxTabFields, blnRepeatRegionHeader, "", strRegionWHERE, regionHeader))
            End If

            ' Records this pass's period before the advance, so the last pass leaves the window's
            ' final period.
            strPeriodEnd = winTrend.getPeriod
            winTrend.Add(1)
        Next

        'Totals and average
        If blnTotals Then
            strFilterCondition = " AND " & strPeriodField & ">='" & strPeriodStart & "' AND " & strPeriodField & "<='" & strPeriodEnd & "' AND refBrandID=" & BrandID
            ' Average is the total divided by intFullYearPeriods inside the SQL: 2,400 over 12
            ' gives 200.
            dsReturn.Tables(0).Merge(getPeriodFactByRegion("ROUND(" & strQF & ",4) AS 'Total', ROUND(" & strQF & "/" & intFullYearPeriods & ",4) AS 'Average'", strSQLFromFilterChain, strFilterCondition, strxTabFields, True, "", strRegionWHERE, regionHeader))
        End If

        Return dsReturn

    End Function

    ''' <summary>
    ''' Same grid as getFullYearFact, but each month column uses actual sales when its period is not
    ''' after today's month, and adjusted QF otherwise.
    ''' </summary>
    Private Function getFullYearMixedFact(Optional ByVal blnQuarters As Boolean = True, Optional ByVal blnTotals As Boolean = True, Optional ByVal regionHeader As String = "") As DataSet

        Dim dsReturn As DataSet
        Dim strSQLFromFilterChain As String = ""
        Dim strFilterCondition As String = ""
        Dim strRegionWHERE As String = ""
        Dim strxTabFields As String = ""
        Dim strPeriodField As String = ""
        Dim winTrend As Duodecimal
        Dim strQF As String = ""
        Dim strQuarterStart As String = ""
        Dim strQuarterEnd As String = ""
        Dim strPeriodStart As String = ""
        Dim strPeriodEnd As String = ""
        Dim blnRepeatRegionHeader As Boolean = True
        Dim strFact As String

        winTrend = New Duodecimal(DateFinYearStart)
        strPeriodStart = winTrend.getPeriod()
        dsReturn = New DataSet
        dsReturn.Tables.Add()

        If Region <> "- All -" Then strRegionWHERE = " AND dwdCustomer.strRegionDesc2 = '" & Replace(Region, "'", "''") & "' "

        For i = 1 To intFullYearPeriods

            ' The yyyyMM strings have fixed width, so string order is date order; today's own
            ' month counts as actual.
            If winTrend.DuoDate.ToString("yyyyMM") <= Date.Today.ToString("yyyyMM") Then
                strFact = "ACTUAL"
            Else
                strFact = "QF ADJUSTED"
            End If

            Select Case strFact
                Case "QF ADJUSTED"
                    strSQLFromFilterChain = "FROM dwdCustomer LEFT JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo"
                    strQF = "Sum(dwfQFAdjustment.dblQF)"
                    strPeriodField = "dwfQFAdjustment.strPeriod"
                    strxTabFields = "Region"
                Case "ACTUAL"
                    strSQLFromFilterChain = "FROM (dwdCustomer LEFT JOIN dwfSales ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo) INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode"
                    strQF = "Sum(dwfSales.dbl9lTotal)"
                    strPeriodField = "dwfSales.refPeriod"
                    strxTabFields = "Region"
            End Select

            ' The fact fragments are chosen on each pass, so this filter and the month query use
            ' the source picked for this period.
            strFilterCondition = " AND (" & strPeriodField & "='" & winTrend.getPeriod & "' OR " & strPeriodField & " IS NULL) AND (refBrandID=" & BrandID & " OR refBrandID IS NULL) "

            'Monthly Actual vs Planned
            dsReturn.Tables(0).Merge(getPeriodFactByRegion("ROUND(" & strQF & ",4) AS '" & winTrend.DuoDate.ToString("MMM") & "'", strSQLFromFilterChain, strFilterCondition, strxTabFields, True, "", strRegionWHERE, regionHeader))

            'Quaterly Actual vs Planned
            If i Mod 3 = 1 And blnQuarters Then
                strQuarterStart = winTrend.getPeriod
            End If
            If i Mod 3 = 0 And blnQuarters Then
                strQuarterEnd = winTrend.getPeriod
                ' Quarter queries use the strPeriodField and strQF of the period just processed. A
                ' quarter whose last month is still ahead is therefore summed from the adjustment
                ' table for all three months; getReportRSM rebuilds those cells from the months.
                strFilterCondition = " AND " & strPeriodField & ">='" & strQuarterStart & "' AND " & strPeriodField & "<='" & strQuarterEnd & "' AND refBrandID=" & BrandID
                dsReturn.Tables(0).Merge(getPeriodFactByRegion("ROUND(" & strQF & ",4) AS 'Q" & i / 3 & "'", strSQLFromFilterChain, strFilterCondition, strxTabFields, blnRepeatRegionHeader, "", strRegionWHERE, regionHeader))
            End If

            strPeriodEnd = winTrend.getPeriod
            winTrend.Add(1)
        Next

        'Totals and average
        If blnTotals Then
            ' After the loop the fragments belong to the last period, so when that period is still
            ' ahead, Total and Average come entirely from adjusted QF.
            strFilterCondition = " AND " & strPeriodField & ">='" & strPeriodStart & "' AND " & strPeriodField & "<='" & strPeriodEnd & "' AND refBrandID=" & BrandID
            dsReturn.Tables(0).Merge(getPeriodFactByRegion("ROUND(" & strQF & ",4) AS 'Total', ROUND(" & strQF & "/" & intFullYearPeriods & ",4) AS 'Average'", strSQLFromFilterChain, strFilterCondition, strxTabFields, True, "", strRegionWHERE, regionHeader))
        End If

        Return dsReturn

    End Function


    ''' <summary>
    ''' Runs one grouped query for a column set. '#' is the highest strRegionOrder within the
    ''' region, Region is regionHeader plus the region name, and the Fact expression follows. With
    ''' blnUnion, a second SELECT over the same FROM and WHERE, ungrouped, adds a row '0' named
    ''' regionHeader plus "Global".
    ''' </summary>
    Private Function getPeriodFactByRegion(ByVal Fact As String, ByVal FROM As String, Optional ByVal WHERE As String = "", Optional ByVal ORDERBY As String = "",
                                           Optional ByVal blnUnion As Boolean = True, Optional ByVal GROUPBY As String = "", Optional ByVal regionWHERE As String = "",
                                           Optional ByVal regionHeader As String = "") As DataTable

        Dim strSQLUnion As String = ""

        ' ORDERBY gets its leading comma here, but GROUPBY is appended as given. Callers must pass
        ' GROUPBY with its own leading comma, as getFullYearFactNoAggregate does with ", strLog,
        ' strNotes ".
        If ORDERBY <> "" Then ORDERBY = ", " & ORDERBY
        If blnUnion Then
            ' The Global row leaves out regionWHERE, so it totals all regions even when Region
            ' narrows the region rows; with regionHeader "Planned: " it reads "Planned: Global".
            strSQLUnion = "UNION ALL SELECT '0' AS '#', '" & regionHeader & "Global' as 'Region', " & Fact & " " & FROM & " WHERE 1=1 " & WHERE
        End If

        ' The full-year builders pass "Region" in the ORDERBY slot, so rows sort by '#' and then
        ' Region.
        Return db.doQuery("" &
                          "SELECT MAX(strRegionOrder) AS '#', '" & regionHeader & "' + dwdCustomer.strRegionDesc2 AS Region, " & Fact & " " & FROM & " WHERE 1=1 " & WHERE & regionWHERE & " GROUP BY dwdCustomer.strRegionDesc2 " & GROUPBY & "" &
                          strSQLUnion &
                          " ORDER BY '#' ASC" & ORDERBY).Tables(0).Copy

    End Function

    ''' <summary>
    ''' Produces one column, named ColumnHeading, holding 1 - dividend/divisor per region and
    ''' Global; subFact with FROM and WHERE supplies the divisor, and subFact2 with FROM2 and WHERE2
    ''' the dividend. In the variance reports that is actual over plan: 200 sold against a plan of
    ''' 150 gives 1 - 150/200 = 0.25.
    ''' </summary>
    Private Function getPeriodVarianceByRegion(ByVal subFact As String, ByVal subFact2 As String, ByVal ColumnHeading As String, ByVal FROM As String,
                                               ByVal FROM2 As String, ByVal WHERE As String, ByVal WHERE2 As String,
                                               Optional ByVal ORDERBY As String = "", Optional ByVal blnUnion As Boolean = True) As DataTable

        Dim strSQLUnion As String = ""
        Dim strSQLUnion2 As String = ""

        If ORDERBY <> "" Then ORDERBY = ", " & ORDERBY
        If blnUnion Then
            ' The Global parts are ungrouped sums over the same sources, tagged '0' and 'Global',
            ' so the outer GROUP BY combines the two of them into one Global row.
            strSQLUnion = "UNION ALL SELECT '0' AS strRegionOrder, 'Global' as strRegionDesc2, " & subFact & " AS dblDivisor, 0 AS dblDividend " & FROM & " WHERE 1=1 " & WHERE
            strSQLUnion2 = "UNION ALL SELECT '0' AS strRegionOrder, 'Global' as strRegionDesc2, 0 AS dblDivisor, " & subFact2 & " AS dblDividend " & FROM2 & " WHERE 1=1 " & WHERE2
        End If

        ' The CASE yields 0.0 when the divisor sum is 0, so a region with a plan but no sales
        ' shows 0 instead of a division. No region filter applies here.
        Return db.doQuery("" &
                          "SELECT strRegionOrder AS '#', " &
                          "strRegionDesc2 AS Region, " &
                          "CASE WHEN SUM(dblDivisor) <> 0 THEN Round(1-Sum(dblDividend)/Sum(dblDivisor),4) ELSE '0.0' END AS '" & ColumnHeading & "' " &
                          "FROM (" &
                          "SELECT strRegionOrder, strRegionDesc2, " & subFact & " AS dblDivisor, 0 AS dblDividend " & FROM & " WHERE 1=1 " & WHERE & " GROUP BY strRegionOrder, strRegionDesc2 " &
                          strSQLUnion &
                          " UNION ALL " &
                          " SELECT strRegionOrder, strRegionDesc2, 0 AS dblDivisor, " & subFact2 & " AS dblDividend " & FROM2 & " WHERE 1=1 " & WHERE2 & " GROUP BY strRegionOrder, strRegionDesc2 " & strSQLUnion2 & " ) as tblDir" &
                          " GROUP BY strRegionOrder, strRegionDesc2" &
                          " ORDER BY strRegionOrder" & ORDERBY).Tables(0).Copy

    End Function

    ''' <summary>
    ''' Fills arrPeriods with each window period under its month abbreviation, e.g. "Jul" to
    ''' "201707" for a window starting Jul 2017.
    ''' </summary>
    Private Sub LoadPeriods()

        Dim wnPeriod As Duodecimal
        Dim i As Integer

        arrPeriods = New Collection
        wnPeriod = New Duodecimal(DateFinYearStart)

        For i = 1 To intFullYearPeriods
            ' If Add throws for a repeated key, that period is skipped, and because
            ' wnPeriod.Add(1) sits after it inside the Try, the window does not advance on that
            ' pass.
            Try
                arrPeriods.Add(wnPeriod.getPeriod, wnPeriod.DuoDate.ToString("MMM"))
                wnPeriod.Add(1)
            Catch ex As ArgumentException

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Maps a grid column name to its yyyyMM period. A name that is not a month abbreviation of the
    ''' window, such as "Q1" or "Region", makes the Collection lookup throw ArgumentException and
    ''' returns "".
    ''' </summary>
    Public Function getPeriod(ByVal key As String) As String

        Try
            getPeriod = arrPeriods(key)
        Catch ex As ArgumentException
            getPeriod = ""
        End Try

    End Function

    ''' <summary>
    ''' Styles a bound GridView from the DataTable it shows, taking column i of dt to be cell i of
    ''' the grid. Header cells get widths and colour classes by column name. Data cells get number
    ''' or percent formatting and, on gvPlanning and gvAdjusted, text boxes. Returns "" on success,
    ''' or the message and stack trace of the first error the outer catch meets, after which styling
    ''' stops.
    ''' </summary>
    Public Shared Function colourDataRow(ByRef gv As System.Web.UI.WebControls.GridView, ByVal dt As DataTable, ByVal Brand As Branding,
                                         Optional ByVal blnDecimal As Boolean = False, Optional ByVal blnPerc As Boolean = False) As String

        Dim i, i2, i3 As Integer

        For i = 0 To dt.Columns.Count - 1
            ' Cells with no width yet get My.Settings.intColumnWidthDefault before any
            ' column-specific width below.
            If gv.HeaderRow.Cells(i).Width.IsEmpty Then gv.HeaderRow.Cells(i).Width = My.Settings.intColumnWidthDefault
            Select Case dt.Columns(i).ColumnName

                Case "#"
                    gv.HeaderRow.Cells(i).Width = "10"

                Case "Region"
                    gv.HeaderRow.Cells(i).Width = My.Settings.intColumnWidthRegion

                ' The column named after today's month abbreviation is highlighted, so the yellow
                ' column moves with the date.
                Case Date.Today.ToString("MMM")
                    gv.HeaderRow.Cells(i).CssClass += " columnYellow"

                Case "Total"
                    gv.HeaderRow.Cells(i).CssClass += " columnYellow"
                    gv.HeaderRow.Cells(i).Width = My.Settings.intColumnWidthDefault + 10

                Case "YTD LY", "YTD TY"
                    gv.HeaderRow.Cells(i).CssClass += " columnYellow"

            End Select

            ' A two-character name containing Q picks out quarter columns such as 'Q1'.
            If dt.Columns(i).ColumnName.Contains("Q") And dt.Columns(i).ColumnName.Length = 2 Then gv.HeaderRow.Cells(i).CssClass += " columnOrange"
            ' 'FY 20' matches year headers such as 'FY 2018' from getStats.
            If dt.Columns(i).ColumnName.Contains("FY 20") Then gv.HeaderRow.Cells(i).CssClass += " columnYellow"
            If dt.Columns(i).ColumnName.Contains("Last 12") Then gv.HeaderRow.Cells(i).CssClass += " columnYellow"
            If dt.Columns(i).ColumnName.Contains("QF Plan") Then gv.HeaderRow.Cells(i).CssClass += " columnOrange"
            If dt.Columns(i).ColumnName.Contains("QF Adj") Then gv.HeaderRow.Cells(i).CssClass += " columnOrange"
            If dt.Columns(i).ColumnName.Contains("YTD LY") Then gv.HeaderRow.Cells(i).CssClass += " columnYellow"
            If dt.Columns(i).ColumnName.Contains("YTD TY") Then gv.HeaderRow.Cells(i).CssClass += " columnYellow"
            If dt.Columns(i).ColumnName.Contains("YTD QF") Then gv.HeaderRow.Cells(i).CssClass += " columnOrange"
            If dt.Columns(i).ColumnName.Contains("%C ") Then gv.HeaderRow.Cells(i).CssClass += " columnNotYellow"
            If dt.Columns(i).ColumnName = "AVG %Contribution" Then gv.HeaderRow.Cells(i).CssClass += " columnNotOrange"
            If dt.Columns(i).ColumnName = "Sales YTD" Then gv.HeaderRow.Cells(i).CssClass += " columnYellow"
            If dt.Columns(i).ColumnName = "Projection 1" Then gv.HeaderRow.Cells(i).CssClass += " columnYellow"
            If dt.Columns(i).ColumnName = "Projection 2" Then gv.HeaderRow.Cells(i).CssClass += " columnNotYellow"

        Next

        ' Columns are the outer loop and grid rows the inner one, so each cell is visited once per
        ' column.
        For i = 0 To dt.Columns.Count - 1
            i2 = 0
            For Each dg As GridViewRow In gv.Rows
                Try
                    If dt.Columns(i).ColumnName.Contains("#") Then dg.Cells(i).CssClass += " textNumeric"
                    If dt.Columns(i).ColumnName = "Region" Then
                        dg.Cells(i).CssClass += " textNowrap"
                    End If

                    If dt.Columns(i).ColumnName = Date.Today.ToString("MMM") Then dg.Cells(i).CssClass += " columnYellow"

                    If dt.Columns(i).ColumnName = "Total" Then dg.Cells(i).CssClass += " columnYellow"

                    If dt.Columns(i).ColumnName.Contains("Q") And dt.Columns(i).ColumnName.Length = 2 Then dg.Cells(i).CssClass += " columnOrange"
                    If dt.Columns(i).ColumnName.Contains("FY 20") Then dg.Cells(i).CssClass += " columnYellow"
                    If dt.Columns(i).ColumnName.Contains("Last 12") Then dg.Cells(i).CssClass += " columnYellow"
                    If dt.Columns(i).ColumnName.Contains("QF Plan") Then dg.Cells(i).CssClass += " columnOrange"
                    If dt.Columns(i).ColumnName.Contains("QF Adj") Then dg.Cells(i).CssClass += " columnOrange"
                    If dt.Columns(i).ColumnName.Contains("%C ") Then dg.Cells(i).CssClass += " columnNotYellow"
                    If dt.Columns(i).ColumnName = "AVG %Contribution" Then dg.Cells(i).CssClass += " columnNotOrange"
                    If dt.Columns(i).ColumnName = "Sales YTD" Then dg.Cells(i).CssClass += " columnYellow"
                    If dt.Columns(i).ColumnName = "Projection 1" Then dg.Cells(i).CssClass += " columnYellow"
                    If dt.Columns(i).ColumnName = "Projection 2" Then dg.Cells(i).CssClass += " columnNotYellow"

                    If dt.Columns(i).ColumnName.Contains("YTD LY") Then dg.Cells(i).CssClass += " columnYellow"
                    If dt.Columns(i).ColumnName.Contains("YTD TY") Then dg.Cells(i).CssClass += " columnYellow"
                    If dt.Columns(i).ColumnName.Contains("YTD QF") Then
                        dg.Cells(i).CssClass += " columnOrange"
                    End If

                    ' In gvPlanning the second-to-last column holds a TextBox as the cell's second
                    ' control. It is made editable and gets the jsQFBlur and jsQFFocus handlers.
                    If gv.ID = "gvPlanning" Then
                        If i = dt.Columns.Count - 2 Then
                            Try
                                With CType(dg.Cells(i).Controls(1), TextBox)
                                    .CssClass += " textNumeric controlEdit"
                                    .ReadOnly = False
                                    .Attributes.Add("onBlur", "jsQFBlur(this)")
                                    .Attributes.Add("onFocus", "jsQFFocus(this)")
                                    dg.Cells(i).CssClass = " textNumeric"
                                    ' Rows whose Region is exactly "Global" or "%" get the total
                                    ' style and a read-only box.
                                    If dg.Cells(dt.Columns.IndexOf("Region")).Text = "Global" Or dg.Cells(dt.Columns.IndexOf("Region")).Text = "%" Then
                                        dg.CssClass += " rowTotal"
                                        .CssClass = "rowTotal controlTextboxBig controlLabel"
                                        .ReadOnly = True
                                    End If
                                End With
                            Catch ex As ArgumentException

                            Catch ex As Exception

                            End Try
                        Else
                            Try
                                ' CDbl on the cell text decides whether the cell is numeric. Text
                                ' that does not convert throws InvalidCastException and is left as
                                ' it is. The Abs test passes for any ordinary number, and '#'
                                ' columns are never reformatted.
                                If Math.Abs(CDbl(dg.Cells(i).Text)) >= 0 And Not dt.Columns(i).ColumnName.Contains("#") Then
                                    dg.Cells(i).CssClass += " textNumeric"
                                    ' Names containing '%C', AVG %Contribution among them, use the
                                    ' Visual Basic FormatPercent with one decimal more than
                                    ' My.Settings.intDecimals. Other percent-like names go through
                                    ' ProjectFunctions.FormatPercent with two decimals on this
                                    ' grid.
                                    If dt.Columns(i).ColumnName.Contains("%C") Then
                                        dg.Cells(i).Text = FormatPercent(dg.Cells(i).Text, My.Settings.intDecimals + 1)
                                    ElseIf dt.Columns(i).ColumnName.Contains("% ") Or blnPerc Or (dt.Columns(i).ColumnName.Contains("vs") And dt.Columns(i).ColumnName <> "AVG %Contribution") Then
                                        dg.Cells(i).Text = ProjectFunctions.FormatPercent(dg.Cells(i).Text, 2)
                                    Else
                                        dg.Cells(i).Text = ProjectFunctions.FormatNumber(dg.Cells(i).Text, 4)
                                    End If
                                End If
                            Catch ex As InvalidCastException

                            End Try
                        End If

                    Else
                        Try
                            ' On other grids, blnDecimal chooses between My.Settings.intDecimals
                            ' (one more for percents) and whole numbers.
                            If Math.Abs(CDbl(dg.Cells(i).Text)) >= 0 And Not dt.Columns(i).ColumnName.Contains("#") Then
                                dg.Cells(i).CssClass += " textNumeric"
                                If dt.Columns(i).ColumnName.Contains("%C") Then
                                    dg.Cells(i).Text = FormatPercent(dg.Cells(i).Text, My.Settings.intDecimals + 1)
                                ElseIf dt.Columns(i).ColumnName.Contains("% ") Or blnPerc Or (dt.Columns(i).ColumnName.Contains("vs") And dt.Columns(i).ColumnName <> "AVG %Contribution") Then
                                    If blnDecimal Then
                                        dg.Cells(i).Text = ProjectFunctions.FormatPercent(dg.Cells(i).Text, My.Settings.intDecimals + 1)
                                    Else
                                        dg.Cells(i).Text = ProjectFunctions.FormatPercent(dg.Cells(i).Text, 0)
                                    End If
                                Else
                                    If blnDecimal Then
                                        dg.Cells(i).Text = ProjectFunctions.FormatNumber(dg.Cells(i).Text, My.Settings.intDecimals)
                                    Else
                                        dg.Cells(i).Text = ProjectFunctions.FormatNumber(dg.Cells(i).Text, 0)
                                    End If
                                End If

                            End If
                            ' The formatted text is compared with 0 after conversion: a negative
                            ' difference gets textError and anything else textBlack. Text that
                            ' cannot convert is left unmarked by the catch.
                            If dt.Columns(i).ColumnName.Contains("YTD v.s. QF") Then
                                If dg.Cells(i).Text < 0 Then
                                    dg.Cells(i).CssClass += " textError"
                                Else
                                    dg.Cells(i).CssClass += " textBlack"
                                End If
                            End If
                        Catch ex As InvalidCastException

                        End Try

                    End If

                    ' Each cell whose second control is a TextBox is formatted and wired up. Cells
                    ' without one, such as '#' and Region, throw on the index or cast, and the
                    ' catches skip them.
                    If gv.ID = "gvAdjusted" Then
                        Try
                            With CType(dg.Cells(i).Controls(1), TextBox)
                                .CssClass += " textNumeric"
                                If dt.Columns(i).ColumnName.Contains("% ") Or blnPerc Or dt.Columns(i).ColumnName.Contains("vs") Then
                                    If blnDecimal Then
                                        .Text = ProjectFunctions.FormatPercent(.Text, My.Settings.intDecimals + 1)
                                    Else
                                        .Text = ProjectFunctions.FormatPercent(.Text, 0)
                                    End If
                                Else
                                    If blnDecimal Then
                                        .Text = ProjectFunctions.FormatNumber(.Text, My.Settings.intDecimals)
                                    Else
                                        .Text = ProjectFunctions.FormatNumber(.Text, 0)
                                    End If
                                End If
                                ' A double-click passes jsViewComments the column's yyyyMM period,
                                ' the brand and the HIST customer for the row's region. A
                                ' non-month column gives an empty period, and an unknown region an
                                ' empty customer number.
                                .Attributes.Add("ondblclick", "jsViewComments(this,'" & Brand.getPeriod(dt.Columns(i).ColumnName) & "'," & Brand.BrandID & ",'" & getCustomerNo(dg.Cells(dt.Columns.IndexOf("Region")).Text) & "')")
                                ' The tooltip shows the stored log for this region and month, or
                                ' nothing when LogDT has no matching cell.
                                .ToolTip = Brand.getDtCellLog(dg.Cells(dt.Columns.IndexOf("Region")).Text, dt.Columns(i).ColumnName)
                                ' A cell whose applied flag is stored False and that has a log or
                                ' a non-zero value is marked controlUnApplied, yet stays editable
                                ' with the same handlers.
                                If Brand.getDtCellApplied(dg.Cells(dt.Columns.IndexOf("Region")).Text, dt.Columns(i).ColumnName) = TriState.False And (.ToolTip <> "" Or .Text <> 0) Then
                                    .CssClass += " controlUnApplied"
                                    .ReadOnly = False
                                    .Attributes.Add("onBlur", "jsQFBlur(this)")
                                    .Attributes.Add("onFocus", "jsQFFocus(this)")
                                ElseIf Brand.getPeriod(dt.Columns(i).ColumnName) < Date.Today.ToString("yyyyMM") And False Then
                                    .CssClass += " controlLocked"
                                    .ReadOnly = True
                                Else
                                    ' controlEdit boxes are editable and get the jsQFBlur and
                                    ' jsQFFocus handlers.
                                    .CssClass += " controlEdit"
                                    .ReadOnly = False
                                    .Attributes.Add("onBlur", "jsQFBlur(this)")
                                    .Attributes.Add("onFocus", "jsQFFocus(this)")
                                End If
                                ' An exact "Global" Region marks both the row and the box with
                                ' rowTotal.
                                If dg.Cells(dt.Columns.IndexOf("Region")).Text = "Global" Then
                                    dg.CssClass += " rowTotal"
                                    .CssClass += " rowTotal"
                                End If
                            End With
                        Catch ex As ArgumentException

                        Catch ex As Exception

                        End Try

                    End If

                    ' Any row whose Region contains "Global", prefixed ones such as "Planned:
                    ' Global" included, gets rowTotal.
                    If dg.Cells(dt.Columns.IndexOf("Region")).Text.Contains("Global") Then dg.CssClass += " rowTotal"

                    ' Rows whose Region contains "%", such as the sales rhythm rows "FY 2017 %"
                    ' and "Average %", show each cell right of the current column as a one-decimal
                    ' percent, so 0.1 displays as 10.0%.
                    If dg.Cells(dt.Columns.IndexOf("Region")).Text.Contains("%") Then
                        For i3 = i + 1 To dg.Cells.Count - 1
                            With dg.Cells(i3)
                                Try
                                    .Text = FormatPercent(.Text, 1)
                                    .CssClass = "textNumeric "
                                Catch ex As Exception

                                End Try
                            End With
                        Next
                    End If

                Catch ex As Exception
                    ' The first failure ends the whole method, so the cells not yet visited keep
                    ' their unstyled state.
                    colourDataRow = ex.Message & "<BR/>" & ex.StackTrace
                    Exit Function
                End Try
                i2 += 1
            Next

        Next

        ' An empty string tells the caller that every cell was processed.
        colourDataRow = ""

    End Function

    ''' <summary>
    ''' Loads only customers whose number starts with HIST, keyed by region name, so each region
    ''' maps to a single customer. That customer is the first in strRegionOrder, strCustomerNo
    ''' order; later customers of the same region are dropped by the catch. The collection is
    ''' Shared, so each call replaces it, once filled, for every Branding instance.
    ''' </summary>
    Public Shared Function LoadCustomers() As Collection

        Dim ds As DataSet

        ' strRegionOrder is in the GROUP BY only so it may appear in the ORDER BY, which SQL
        ' Server requires for grouped queries.
        ds = db.doQuery("SELECT strCustomerNo, strRegionDesc2 as Region FROM dwdCustomer GROUP BY strCustomerNo, strRegionDesc2, strRegionOrder HAVING strCustomerNo LIKE ('HIST%') ORDER BY strRegionOrder, strCustomerNo ASC")

        Dim arrLoaded As New Collection

        For Each dr As Object In ds.Tables(0).Rows
            Try
                ' The Collection key is the region name text, matching the text the grid shows in
                ' its Region cell.
                arrLoaded.Add(dr, dr("Region"))
            Catch ex As ArgumentException

            End Try
        Next

        ' The shared collection is replaced only after the new one is fully built.
        arrCustomers = arrLoaded
        Return arrLoaded

    End Function

    ''' <summary>
    ''' Returns the HIST customer number for a region name, or "" for an unknown one. arrCustomers
    ''' must already exist; each Branding constructor sets it, and an empty map triggers one reload.
    ''' </summary>
    Public Shared Function getCustomerNo(ByVal key As String) As String

        If arrCustomers.Count = 0 Then LoadCustomers()

        Try
            ' The stored item is the DataRow, so the number is read from its strCustomerNo field.
            getCustomerNo = arrCustomers(key)("strCustomerNo")
        Catch ex As ArgumentException
            getCustomerNo = ""
        End Try

    End Function

End Class
