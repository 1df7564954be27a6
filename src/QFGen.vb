''' <summary>
''' Spreads each region's QF adjustment for one brand across that region's customers and the brand's
''' SKUs, writing one row per period, SKU and customer into the table named by
''' My.Settings.dwfQFTable, then rolling the totals per SKU into stkProductPeriod. The constructor
''' fixes two windows: the financial year, which bounds the adjustments and rows written, and the
''' last completed fiscal year, whose sales give the SKU and customer shares. Generate loads the
''' adjustments into arrQFA and arrPeriod, takes SKU shares from getProducts and customer shares per
''' region, and multiplies them into each adjustment. The share queries sort a Total row first, so
''' it sits at index 1 of arrProductSales and arrCustomerSales and every loop over them starts at 2.
''' UpdateSTK repeats the roll-up and needs arrPeriod and arrProductSales from an earlier Generate,
''' while CopyBrand and CopyProductQF clone another product's rows scaled by this brand's SKU
''' shares.
''' </summary>
Public Class QFGen
    Dim FinYear As Integer
    Dim BrandID As Integer = 0
    ''' <summary>
    ''' SQL filter fragment that starts with " AND". Several methods overwrite it: on strPeriod for
    ''' the financial year, or on refPeriod for the last completed fiscal year.
    ''' </summary>
    Dim Fiscal As String
    ''' <summary>
    ''' Comma-separated list of quoted SKU codes, without Total, built by getProducts for the
    ''' IN(...) delete in Generate's catch.
    ''' </summary>
    Dim strProdCodes As String
    ''' <summary>
    ''' First day of the financial year's first and last months; the time filters compare only their
    ''' yyyyMM form.
    ''' </summary>
    Dim DateFinYearStart As Date
    Dim DateFinYearEnd As Date
    ''' <summary>
    ''' Bounds of the last completed fiscal year, whose sales give every share used here.
    ''' </summary>
    Dim DateFiscalYearStart As Date
    Dim DateFiscalYearEnd As Date
    ''' <summary>
    ''' The brand's sales total across products with blnQF other than 2; a null sum is replaced by
    ''' 1.
    ''' </summary>
    Dim dblBrandTotal As Double = 0
    Dim intFullYearPeriods As Integer = 12
    ''' <summary>
    ''' Keyed by Region, each entry is a Collection of adjustment DataRows keyed by strPeriod, so
    ''' arrQFA(region)(period) gives one adjustment row.
    ''' </summary>
    Public arrQFA As Collection
    ''' <summary>
    ''' SKU sales rows keyed by strProdCodeF; index 1 is the Total row with percContribution 1.
    ''' </summary>
    Public arrProductSales As Collection
    ''' <summary>
    ''' Customer sales rows of the region being processed, keyed by strCustomerNo; index 1 is the
    ''' Total row.
    ''' </summary>
    Public arrCustomerSales As Collection
    ''' <summary>
    ''' Region rows from Branding.LoadCustomers; Generate reads their Region and strCustomerNo
    ''' items.
    ''' </summary>
    Public arrRegion As Collection
    ''' <summary>
    ''' Distinct adjustment periods (yyyyMM), in the order they first appear in the adjustment
    ''' query.
    ''' </summary>
    Public arrPeriod As Collection
    ''' <summary>
    ''' Scratch fields that several methods overwrite, including as For Each loop variables.
    ''' </summary>
    Dim ds As DataSet
    Dim dr As DataRow

    ''' <summary>
    ''' Works out both date windows and loads the regions; nothing is written to the database until
    ''' a later method is called.
    ''' </summary>
    Public Sub New(ByVal FinYear As Integer, ByVal BrandID As Integer)
        Me.FinYear = FinYear
        Me.BrandID = BrandID
        dr = db.getRow("SELECT * FROM mstCompany WHERE CompanyID = 1", False)
        ' When the year starts in January it lies within FinYear; otherwise it begins in FinYear -
        ' 1. For example, with strFYStart "07" and strFYEnd "06", FinYear N covers July of N-1 to
        ' June of N.
        If dr.Item("strFYStart") = "01" Then
            DateFinYearStart = New Date(Me.FinYear, dr.Item("strFYStart"), 1)
            DateFinYearEnd = New Date(Me.FinYear, dr.Item("strFYEnd"), 1)
        Else
            DateFinYearStart = New Date(Me.FinYear - 1, dr.Item("strFYStart"), 1)
            DateFinYearEnd = New Date(Me.FinYear, dr.Item("strFYEnd"), 1)
        End If
        DateFiscalYearStart = SystemFunctions.getLastCompletedFiscalStart()
        DateFiscalYearEnd = SystemFunctions.getLastCompletedFiscalEnd()

        ' Compares yyyyMM strings, which sort in time order, so the range is inclusive of both end
        ' months.
        Fiscal = " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "'"
        arrRegion = Branding.LoadCustomers()
    End Sub
    ''' <summary>
    ''' Runs Generate in the mode that skips periods whose adjustment is already flagged as applied.
    ''' </summary>
    Public Sub GenerateBrand()
        Generate(BrandID, True)
    End Sub
    ''' <summary>
    ''' Builds the SKU share table from the last completed fiscal year. For example, two SKUs
    ''' selling 300 and 700 against a Total of 1000 get percContribution 0.3 and 0.7, and Total gets
    ''' 1.
    ''' </summary>
    Private Function getProducts() As Collection
        Dim strSep As String = ""
        Dim dblTotal As Double = 0

        strProdCodes = ""

        arrProductSales = New Collection

        'get Sales for this Brand. 
        Fiscal = " AND refPeriod >= '" & DateFiscalYearStart.ToString("yyyyMM") & "' AND refPeriod <= '" & DateFiscalYearEnd.ToString("yyyyMM") & "'"
        ' Counts products with blnQF other than 2, while the SKU query below counts only blnQF =
        ' 1.
        dr = db.getRow("SELECT ROUND(SUM(dbl9lTotal),4) as dblBrandTotal FROM dwdProduct INNER JOIN (dwfSales INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo) ON dwdProduct.strProdCode = dwfSales.refProdCode WHERE blnQF <> 2 AND refBrandID = " & BrandID & " " & Fiscal, False)
        If dr Is Nothing Then
            Throw New Exception("No sales for this Brand @ g2 sqlGetSales()")
        End If
        dblBrandTotal = db.nz(dr.Item("dblBrandTotal"), 1)

        ' Total sorts first because its percContribution is 1.0 and every other row's is 0.0, so
        ' Rows(0) is the Total row.
        ds = db.doQuery(sqlGetApplicableSalesBySku(Fiscal, BrandID))
        dblTotal = db.nz(ds.Tables(0).Rows(0).Item("dbl9lTotal"), 0)

        ' A null or zero Total stops generation, which also keeps the division below from dividing
        ' by zero.
        If dblTotal = 0 Then
            Throw New Exception("No sales for this Brand @ g2 sqlGetApplicableSalesBySku()")
        End If

        For Each dr In ds.Tables(0).Rows
            ' Rounded to 8 places; the Total row divides by itself and stays 1.
            dr.Item("percContribution") = Math.Round(dr.Item("dbl9lTotal") / dblTotal, 8)

            ' Collection keys must be unique, so one strProdCodeF per row is required; a second
            ' row with the same key makes Add throw.
            arrProductSales.Add(dr, dr.Item("strProdCodeF"))
            If dr.Item("strProdCodeF") <> "Total" Then
                ' Quotes in codes are doubled by SqlText before they are placed inside the
                ' literal.
                strProdCodes &= strSep & "'" & SqlText(dr.Item("strProdCodeF")) & "'"
                strSep = ","
            End If
        Next

        Return arrProductSales
    End Function
    ''' <summary>
    ''' Order matters: the adjustments and periods are loaded first, then the SKU shares, then each
    ''' region is rewritten row by row, and last the stkProductPeriod totals are refreshed. An early
    ''' Return skips that last step.
    ''' </summary>
    Private Sub Generate(ByVal BrandID As Integer, Optional ByVal blnOnlyApplyChanges As Boolean = False)
        Dim currRegion As String = ""
        Dim dtTimeStamp As Date
        Dim arrNew As Collection
        Dim strAction As String = "Generate QF"
        Dim dblQF As Double
        Dim dblRegionQF As Double = 0
        Dim percRegion As Double
        Dim intRecords As Integer = 0
        Dim NoStop As Boolean = False

        arrQFA = New Collection
        arrNew = New Collection
        arrPeriod = New Collection
        Fiscal = " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "'"
        ' Rows are ordered by region order and period. Rows of one region must be contiguous, and
        ' a region may have only one adjustment per period, or the keyed Adds below throw.
        ds = db.doQuery(sqlGetQFA(Fiscal, Me.BrandID))
        For Each dr In ds.Tables(0).Rows
            ' A change of region closes the previous region's collection and starts a new one; the
            ' last one is added after the loop.
            If currRegion <> dr.Item("Region") Then
                If arrNew.Count > 0 Then arrQFA.Add(arrNew, currRegion)
                arrNew = New Collection
            End If
            arrNew.Add(dr, dr.Item("strPeriod"))
            currRegion = dr.Item("Region")
            ' A duplicate period key throws ArgumentException, which is swallowed, so each period
            ' is stored once.
            Try
                arrPeriod.Add(dr.Item("strPeriod"), dr.Item("strPeriod"))
            Catch ex0 As ArgumentException
            Catch ex1 As Exception
            End Try
        Next
        If arrNew.Count > 0 Then arrQFA.Add(arrNew, currRegion)

        arrProductSales = getProducts()

        intRecords = 0
        ' Walks the regions from last to first; each pass rebuilds arrCustomerSales for that
        ' region.
        For I = arrRegion.Count To 1 Step -1
            arrCustomerSales = New Collection
            'region starts here 
            currRegion = arrRegion(I).Item("Region")
            'customers starts here
            Fiscal = " AND refPeriod >= '" & DateFiscalYearStart.ToString("yyyyMM") & "' AND refPeriod <= '" & DateFiscalYearEnd.ToString("yyyyMM") & "'"
            ' Customer shares use products with blnQF other than 2. The query's Total row comes
            ' first, so Rows(0) holds the region total.
            ds = db.doQuery(sqlGetSalesByCustomer(Fiscal, Me.BrandID, currRegion))
            dblRegionQF = db.nz(ds.Tables(0).Rows(0).Item("dbl9lTotal"), 0.0)

            If dblRegionQF = 0 Then
                ds.Tables(0).Rows(0).Item("dbl9lTotal") = 0
                ds.Tables(0).Rows(0).Item("percRegion") = 1
                ' The same DataRow is added twice, under "Total" and then under the region's
                ' customer number. Both entries show the edited values, and index 2 is the dummy
                ' with percRegion 1.
                arrCustomerSales.Add(ds.Tables(0).Rows(0), ds.Tables(0).Rows(0).Item("strCustomerNo"))
                ds.Tables(0).Rows(0).Item("strCustomerNo") = arrRegion(I).Item("strCustomerNo")
                ds.Tables(0).Rows(0).Item("strCustomerName") = "Dummy Region Customer"
                ds.Tables(0).Rows(0).Item("Region") = arrRegion(I).Item("Region")
                ds.Tables(0).Rows(0).Item("dbl9lTotal") = 0
                ds.Tables(0).Rows(0).Item("percRegion") = 1
                arrCustomerSales.Add(ds.Tables(0).Rows(0), ds.Tables(0).Rows(0).Item("strCustomerNo"))
            Else
                For Each dr In ds.Tables(0).Rows
                    'need to divide by region (total)

                    dr.Item("percRegion") = Math.Round(dr.Item("dbl9lTotal") / dblRegionQF, 8)

                    arrCustomerSales.Add(dr, dr.Item("strCustomerNo"))

                Next
            End If
            'qfa adjustment here
            For J = 1 To arrPeriod.Count
                Try
                    ' A region or period missing from arrQFA throws here. The outer Catch then
                    ' clears that period's rows for every SKU and customer of the region.
                    If blnOnlyApplyChanges And (arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("blnApplied") = True) Then
                        Continue For
                    End If
                    ' Starts at 2 to skip the Total SKU row.
                    For K = 2 To arrProductSales.Count

                        Dim drSKU As DataRow = arrProductSales(K)
                        dtTimeStamp = Date.Now
                        ' CInt rounds half to even, so an adjustment from -0.5 to 0.5 writes
                        ' nothing and only clears the existing rows for that period.
                        If CInt(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("dblQF")) <> 0 Then
                            For L = 2 To arrCustomerSales.Count
                                Dim drCustomer As DataRow = arrCustomerSales(L)
                                ' Each existing row is deleted before it is inserted again. A
                                ' result of -1 ends the whole Generate at once, so
                                ' stkProductPeriod is not refreshed.
                                If db.doQuery(
                                    "DELETE FROM " & My.Settings.dwfQFTable &
                                    " WHERE strPeriod = '" & SqlText(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("strPeriod")) &
                                    "' AND strProdCode = '" & SqlText(drSKU.Item("strProdCodeF")) &
                                    "' AND strCustomerNo = '" & SqlText(drCustomer.Item("strCustomerNo")) &
                                    "'; "
                                    ) = -1 Then
                                    Return
                                End If

                                ' Stored as percRegion, it is the customer share times the SKU
                                ' share. For example, 0.2 × 0.3 = 0.06, so an adjustment of 1000
                                ' writes dblBudget9l 60.
                                percRegion = (drCustomer.Item("percRegion") * drSKU.Item("percContribution"))
                                dblQF = (arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("dblQF") * percRegion)

                                ' strLastUser records the action name, and dtStamp is the
                                ' yyyyMMddHHmm time taken for this SKU.
                                db.doQuery(
                                    "INSERT INTO " & My.Settings.dwfQFTable &
                                    " (strPeriod, strProdCode, strCustomerNo, dblBudget9l, percRegion, percProduct, strLastUser, dtStamp) VALUES ('" &
                                    SqlText(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("strPeriod")) & "', '" &
                                    SqlText(drSKU.Item("strProdCodeF")) & "', '" &
                                    SqlText(drCustomer.Item("strCustomerNo")) & "', ROUND(" &
                                    dblQF & ",8), ROUND(" &
                                    percRegion & ",8), ROUND(" &
                                    drSKU.Item("percContribution") & ",8), '" &
                                    strAction & "', '" &
                                    dtTimeStamp.ToString("yyyyMMddHHmm") & "'); "
                                )
                                intRecords += 1
                                If NoStop Then Return
                            Next L
                        Else
                            For L = 2 To arrCustomerSales.Count
                                Dim drCustomer As DataRow = arrCustomerSales(L)
                                ' A zero adjustment only removes the existing rows, keyed by
                                ' arrPeriod(J) rather than the adjustment row's own period.
                                db.doQuery("DELETE FROM " & My.Settings.dwfQFTable & " WHERE strPeriod = '" & SqlText(arrPeriod(J)) & "' AND strProdCode = '" & SqlText(drSKU.Item("strProdCodeF")) & "' AND strCustomerNo = '" & SqlText(drCustomer.Item("strCustomerNo")) & "'; ")
                            Next L
                        End If
                    Next K
                    Dim blnApplied As String = "0"
                    ' Re-sums what was just written for this region and period over the brand's
                    ' products with blnQF = 1, to check it against the adjustment.
                    dr = db.getRow(
                            "SELECT dwdCustomer.strRegionDesc2 AS Region, strPeriod, Count(dwdCustomer.strCustomerNo) AS intRecords, Round(Sum(dblBudget9l),4) AS dblBudget9l, Round(Sum(percRegion),4) AS percRegion " &
                            "FROM (" & My.Settings.dwfQFTable & " INNER JOIN dwdProduct ON " & My.Settings.dwfQFTable & ".strProdCode = dwdProduct.strProdCode) " &
                            "INNER JOIN dwdCustomer ON " & My.Settings.dwfQFTable & ".strCustomerNo = dwdCustomer.strCustomerNo " &
                            "WHERE dwdProduct.blnQF = 1 And dwdProduct.refBrandID = " & Me.BrandID & " " &
                            "And dwdCustomer.strRegionDesc2='" & SqlText(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("Region")) & "' AND strPeriod='" & SqlText(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("strPeriod")) & "' " &
                            "GROUP BY dwdCustomer.strRegionDesc2, strPeriod",
                        False)
                    ' With no matching rows, dr is Nothing, the NullReferenceException is
                    ' swallowed, and the blnApplied flag is left as it was.
                    Try
                        'if they equal, then UPDATE
                        If Math.Round(dr.Item("dblBudget9L"), 0, MidpointRounding.AwayFromZero) = Math.Round(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("dblQF"), 0, MidpointRounding.AwayFromZero) Then
                            blnApplied = "1"
                        End If
                        'update ApplyQFA flags

                        db.doQuery(
                            "UPDATE dwfQFAdjustment SET blnApplied = '" & blnApplied & "', strLog = '' " &
                            "WHERE strPeriod = '" & SqlText(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("strPeriod")) & "'  " &
                            "AND refBrandID =" & Me.BrandID & " " &
                            "AND strCustomerNo = '" & SqlText(arrQFA(arrRegion(I).Item("Region"))(arrPeriod(J)).Item("strCustomerNo")) & "'"
                        )
                    Catch ex As NullReferenceException
                    End Try
                    ' Progress line written to the HTTP response for each region and period.
                    My.Response.Write("<BR>dwfQF: " & Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & ": " & currRegion & ", " & intRecords)


                Catch ex As Exception
                    ' On any failure, every SKU in strProdCodes is cleared for this period and
                    ' each customer of the region.
                    For L = 2 To arrCustomerSales.Count
                        Dim drCustomer As DataRow = arrCustomerSales(L)
                        db.doQuery("DELETE FROM " & My.Settings.dwfQFTable & " WHERE strPeriod = '" & SqlText(arrPeriod(J)) & "' AND strProdCode IN(" & strProdCodes & ") AND strCustomerNo = '" & SqlText(drCustomer.Item("strCustomerNo")) & "'; ")
                    Next L
                End Try
            Next J
        Next I

        'now only price per period
        Dim dblTotalQF As Double = 0
        ' This reads and writes the rows of arrPeriod(J). The sum covers every customer of every
        ' region.
        For J = 1 To arrPeriod.Count
            For K As Integer = 2 To arrProductSales.Count
                My.Response.Write("<BR>stkPP: " & Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & ": " & currRegion & ", " & intRecords)
                Dim drSKU As DataRow = arrProductSales(K)
                ' Sums one SKU in one period across all customers.
                dr = db.getRow(
                    "SELECT COUNT(*) as intRecords, Round(SUM(dblBudget9l),8) as dblBudget9L FROM " & My.Settings.dwfQFTable & " WHERE strPeriod = '" & SqlText(arrPeriod(J)) & "' AND strProdCode IN ('" & SqlText(drSKU.Item("strProdCodeF")) & "')",
                    False
                )
                dblTotalQF = 0
                If Not dr Is Nothing Then
                    dblTotalQF = db.nz(dr.Item("dblBudget9L"), 0.0)
                End If
                ' The size-times-pack product is evaluated before the string concatenation. For
                ' example, a total of 45 with intSize 750 and intPack 6 gives 45 × 9000 / 4500 =
                ' 90.
                db.doQuery(
                     "UPDATE stkProductPeriod SET dblQF = Round(" & dblTotalQF & "*9000/" &
                        drSKU.Item("intSize") * drSKU.Item("intPack") & ",4)" &
                     "WHERE mstPeriod = '" & SqlText(arrPeriod(J)) & "'  " &
                     "AND mstProdCode =  '" & SqlText(drSKU.Item("strProdCode5")) & "' "
                )
            Next K
        Next J

        ' Deletes every row of the table with percRegion 0, whatever its brand or period, since
        ' that is the only filter. It is run through doQueryAsync.
        db.doQueryAsync("DELETE FROM " & My.Settings.dwfQFTable & " WHERE percRegion = 0 ", True)
    End Sub
    ''' <summary>
    ''' Same roll-up as the end of Generate. arrPeriod and arrProductSales must already be filled by
    ''' Generate, or the loops fail on Nothing.
    ''' </summary>
    Public Sub UpdateSTK()
        Dim dblTotalQF As Double = 0
        For J = 1 To arrPeriod.Count
            For K As Integer = 2 To arrProductSales.Count
                Dim drSKU As DataRow = arrProductSales(K)
                dr = db.getRow(
                    "SELECT COUNT(*) as intRecords, Round(SUM(dblBudget9l),8) as dblBudget9L FROM " & My.Settings.dwfQFTable & " WHERE strPeriod = '" & SqlText(arrPeriod(J)) & "' AND strProdCode IN ('" & SqlText(drSKU.Item("strProdCodeF")) & "')",
                    False
                )
                dblTotalQF = 0
                If Not dr Is Nothing Then
                    dblTotalQF = db.nz(dr.Item("dblBudget9L"), 0.0)
                End If
                db.doQuery(
                     "UPDATE stkProductPeriod SET dblQF = Round(" & dblTotalQF & "*9000/" &
                        drSKU.Item("intSize") * drSKU.Item("intPack") & ",4)" &
                     "WHERE mstPeriod = '" & SqlText(arrPeriod(J)) & "'  " &
                     "AND mstProdCode =  '" & SqlText(drSKU.Item("strProdCode5")) & "' "
                )
            Next K
        Next J
    End Sub
    ''' <summary>
    ''' Uses the source brand's product with the largest QF total in the financial year. The outcome
    ''' is always reported by throwing a DataException, both the record count on success and the
    ''' no-QF case, so callers read it from the exception message.
    ''' </summary>
    Public Sub CopyBrand(ByVal CopyBrandID As Integer)
        'get applicable products for BrandID which have QF and blnQF =1
        Fiscal = " AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' AND strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "'"
        ' getRow keeps one row; the descending order on the summed budget makes it the top
        ' product.
        dr = db.getRow("SELECT dwdProduct.strProdCode, Count(dwdCustomer.strCustomerNo) AS CountOfstrCustomerNo, Sum(" & My.Settings.dwfQFTable & ".dblBudget9l) AS dblBudget9l, dwdProduct.blnQF " &
                        "FROM (dwdCustomer INNER JOIN " & My.Settings.dwfQFTable & " ON dwdCustomer.strCustomerNo = " & My.Settings.dwfQFTable & ".strCustomerNo) INNER JOIN dwdProduct ON " & My.Settings.dwfQFTable & ".strProdCode = dwdProduct.strProdCode " &
                        "WHERE dwdProduct.refBrandID = " & CopyBrandID & " " & Fiscal & " AND dwdProduct.blnQF = 1 " &
                        "GROUP BY dwdProduct.strProdCode, dwdProduct.blnQF " &
                        "ORDER BY Sum(" & My.Settings.dwfQFTable & ".dblBudget9l) DESC", False)

        If Not dr Is Nothing Then
            With dr
                Dim result As Object = CopyProductQF(.Item("strProdCode"))
                Throw New DataException("Copy Brand has generated " & result & " record(s).")
            End With
        Else
            Throw New DataException("Copy Brand has no QF.")
        End If
    End Sub
    ''' <summary>
    ''' For each SKU of this brand, replaces its financial-year rows with the source product's rows,
    ''' rescaled by this SKU's share. It returns the summed insert counts.
    ''' </summary>
    Public Function CopyProductQF(ByVal CopyProdCode As String) As Integer
        Dim TotalCopied As Object = 0

        ' The shares come from the last completed fiscal year, as in Generate.
        arrProductSales = getProducts()
        For I = 2 To arrProductSales.Count 'skip dummy
            Dim drSKU As DataRow = arrProductSales(I)
            ' Removes only this SKU's rows inside the financial year, so rows from other years
            ' stay.
            db.doQuery("DELETE FROM " & My.Settings.dwfQFTable & " WHERE strProdCode = '" & SqlText(drSKU.Item("strProdCodeF")) & "' AND strPeriod >= '" & DateFinYearStart.ToString("yyyyMM") & "' And strPeriod <= '" & DateFinYearEnd.ToString("yyyyMM") & "'")
            ' The source product's rows are copied to this SKU and matched to this brand's
            ' dwfQFPlan by period and by the region of the plan customer. For example, dblQF 1000,
            ' source percRegion 0.1 and percProduct 0.25 and this SKU's share 0.5 give dblBudget9l
            ' 200 and percRegion 0.4.
            Dim rows As Object = db.doQuery(
                "INSERT INTO " & My.Settings.dwfQFTable & " ( strPeriod, strCustomerNo, strProdCode, dblBudget9l, percRegion, percProduct, strLastUser, dtStamp ) " &
                "SELECT " & My.Settings.dwfQFTable & ".strPeriod, " & My.Settings.dwfQFTable & ".strCustomerNo, '" & SqlText(drSKU.Item("strProdCodeF")) & "' as strXProdCode, Round(dblQF*percRegion/percProduct*" & drSKU.Item("percContribution") & ",8) AS dblXBudget9l, Round(percRegion/percProduct,8) AS percXRegion, Round(" & drSKU.Item("percContribution") & ",8) AS percXProduct, 'Copy SKU QF' AS strLastUser, '" & Date.Now.ToString("yyyyMMddHHmm") & "' AS dtStamp " &
                "FROM (dwfQFPlan INNER JOIN ((" & My.Settings.dwfQFTable & " INNER JOIN dwdProduct ON " & My.Settings.dwfQFTable & ".strProdCode = dwdProduct.strProdCode) INNER JOIN dwdCustomer ON " & My.Settings.dwfQFTable & ".strCustomerNo = dwdCustomer.strCustomerNo) ON dwfQFPlan.strPeriod = " & My.Settings.dwfQFTable & ".strPeriod) INNER JOIN dwdCustomer AS dwdCustomer_1 ON (dwfQFPlan.strCustomerNo = dwdCustomer_1.strCustomerNo) AND (dwdCustomer.strRegionDesc2 = dwdCustomer_1.strRegionDesc2) " &
                "WHERE dwfQFPlan.refBrandID=" & BrandID & " AND dwfQFPlan.strPeriod>='" & DateFinYearStart.ToString("yyyyMM") & "' And dwfQFPlan.strPeriod<='" & DateFinYearEnd.ToString("yyyyMM") & "' AND " & My.Settings.dwfQFTable & ".strProdCode='" & SqlText(CopyProdCode) & "'"
            )
            ' A Nothing or -1 result ends the loop and turns into the failure exception below;
            ' SKUs already processed keep their new rows.
            If Not rows Is Nothing AndAlso rows <> -1 Then
                TotalCopied = TotalCopied + rows
            Else
                TotalCopied = Nothing
                Exit For
            End If
        Next
        If TotalCopied Is Nothing Then Throw New Exception("Copy Brand has Failed. ")
        Return TotalCopied
    End Function

    ''' <summary>
    ''' Builds per-customer sales for one region plus a Total row. The Total has percRegion 1.0 and
    ''' the others 0.0, so the ORDER BY puts it first.
    ''' </summary>
    Private Shared Function sqlGetSalesByCustomer(ByVal Fiscal As String, ByVal BrandID As Integer, ByVal Region As String) As String
        Return "SELECT dwdCustomer.strCustomerNo, dwdCustomer.strCustomerName, dwdCustomer.strRegionDesc2 AS Region, ROUND(Sum(dwfSales.dbl9lTotal),4) AS dbl9lTotal, 0.0 AS percRegion " &
                "FROM dwdProduct INNER JOIN (dwfSales INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo) ON dwdProduct.strProdCode = dwfSales.refProdCode " &
                "WHERE dwdCustomer.strRegionDesc2 = '" & SqlText(Region) & "' AND dwdProduct.blnQF <> 2 AND dwdProduct.refBrandID = " & BrandID & " " & Fiscal & " " &
                "GROUP BY dwdCustomer.strCustomerNo, dwdCustomer.strCustomerName, dwdCustomer.strRegionDesc2 " &
                "UNION ALL " &
                "SELECT 'Total' AS strCustomerNo, 'Total' AS strCustomerName, 'Total' AS Region, ROUND(Sum(dwfSales.dbl9lTotal),4) AS dbl9lTotal, 1.0 AS percRegion " &
                "FROM dwdProduct INNER JOIN (dwfSales INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo) ON dwdProduct.strProdCode = dwfSales.refProdCode " &
                "WHERE dwdCustomer.strRegionDesc2 = '" & SqlText(Region) & "' AND dwdProduct.blnQF <> 2 AND dwdProduct.refBrandID = " & BrandID & " " & Fiscal & " " &
                "ORDER BY percRegion DESC, strCustomerNo ASC "
    End Function
    ''' <summary>
    ''' Groups sales by the first five characters of the product code and intSize, and appends "F"
    ''' to form strProdCodeF. The Total row sorts first on percContribution 1.0.
    ''' </summary>
    Private Shared Function sqlGetApplicableSalesBySku(ByVal Fiscal As String, ByVal BrandID As Integer) As String
        Return "SELECT LEFT(refProdCode,5) as strProdCode5, Left(refProdCode,5)+'F' AS strProdCodeF, ROUND(Sum(dwfSales.dbl9lTotal),4) AS dbl9lTotal, 0.0 AS percContribution, Max(dwdProduct.intPack) AS intPack, dwdProduct.intSize AS intSize " &
                "FROM dwdProduct INNER JOIN (dwfSales INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo) ON dwdProduct.strProdCode = dwfSales.refProdCode " &
                "WHERE dwdProduct.blnQF = 1 AND dwdProduct.refBrandID = " & BrandID & " " & Fiscal & " " &
                "GROUP BY Left(refProdCode,5), dwdProduct.intSize " &
                "UNION ALL " &
                "SELECT 'Total' AS strProdCode5, 'Total' AS strProdCodeF, ROUND(Sum(dwfSales.dbl9lTotal),4) AS dbl9lTotal, 1.0 AS percContribution, AVG(intPack) AS intPack, AVG(intSize) AS intSize " &
                "FROM dwdProduct INNER JOIN (dwfSales INNER JOIN dwdCustomer ON dwfSales.refCustomerNo = dwdCustomer.strCustomerNo) ON dwdProduct.strProdCode = dwfSales.refProdCode " &
                "WHERE dwdProduct.blnQF = 1 AND dwdProduct.refBrandID = " & BrandID & " " & Fiscal & " " &
                "ORDER BY percContribution DESC, strProdCodeF ASC"
    End Function
    ''' <summary>
    ''' Fiscal must begin with " AND" and bound strPeriod, since it is spliced straight into the
    ''' WHERE clause.
    ''' </summary>
    Private Shared Function sqlGetQFA(ByVal Fiscal As String, ByVal BrandID As Integer) As String
        Return "SELECT dwdCustomer.strRegionDesc2 as Region, dwfQFAdjustment.* " &
                    "FROM dwdCustomer INNER JOIN dwfQFAdjustment ON dwdCustomer.strCustomerNo = dwfQFAdjustment.strCustomerNo " &
                    "WHERE dwfQFAdjustment.refBrandID = " & BrandID & " " & Fiscal & "ORDER BY dwdCustomer.strRegionOrder, dwfQFAdjustment.strPeriod "
    End Function
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal; for example, it's
    ''' becomes it''s. Nothing converts to an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
