''' <summary>
''' Test page with two independent click handlers. One times a fixed QFGen brand copy between two
''' written timestamps. The other sets up column collections and runs a fixed crosstab sales query
''' through db.doQueryXTab.
''' </summary>
Public Class zSandbox
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' The stamps before and after the copy show how long it took. Errors are discarded, so the
        ' second stamp is always written.
        Response.Write(Date.Now.ToString("yyyy/MM/dd HH:mm:ss"))
        Try
            ' The arguments are fixed, so every click repeats the same copy.
            Dim g As New QFGen(2012, 64)
            g.CopyBrand(47)

        Catch ex As Exception

        End Try
        Response.Write("<BR>")
        Response.Write(Date.Now.ToString("yyyy/MM/dd HH:mm:ss"))

    End Sub

    Protected Sub btnTestXtab_Click(sender As Object, e As EventArgs) Handles btnTestXtab.Click
        Dim arrColumns As New Collection
        Dim arrColumnsUnique As New Collection
        Dim arrColumnData As New Collection

        ' Each column name is also its key, and Collection.Add throws on a repeated key.
        arrColumns.Add("intFiscalYear", "intFiscalYear")
        arrColumns.Add("Period", "Period")

        ' Keyed by Period, this must stay the same expression the SQL aliases as Period.
        arrColumnsUnique.Add("left(mstPeriod.strMonth,3)", "Period")

        ' The aggregate and its alias are added without keys, so they are reached by position. The
        ' alias matches the SQL's dbl9lTotal.
        arrColumnData.Add("Sum(dwfSales.dbl9lTotal)")
        arrColumnData.Add("dbl9lTotal")

        ' The UNION ALL half repeats the same filter but groups only by month and sets
        ' intFiscalYear to 0, giving totals across all years. Sorted by year descending, those
        ' rows come after every real year (for example 2009, 2008, then 0), with months ascending
        ' within each year.
        db.doQueryXTab("SELECT mstPeriod.intFiscalYear, left(mstPeriod.strMonth,3) AS Period, intFiscalMonth, Sum(dwfSales.dbl9lTotal) as dbl9lTotal FROM mstPeriod INNER JOIN (dwdCustomer INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo) ON mstPeriod.strPeriod = dwfSales.refPeriod  WHERE (((dwdProduct.refBrandID)=6) AND ((dwfSales.refPeriod)>='200707')) GROUP BY mstPeriod.intFiscalYear, mstPeriod.strMonth, intFiscalMonth UNION ALL SELECT 0000 AS intFiscalYear, left(mstPeriod.strMonth,3) AS Period,  intFiscalMonth, Sum(dwfSales.dbl9lTotal) as dbl9lTotal FROM mstPeriod INNER JOIN (dwdCustomer INNER JOIN (dwfSales INNER JOIN dwdProduct ON dwfSales.refProdCode = dwdProduct.strProdCode) ON dwdCustomer.strCustomerNo = dwfSales.refCustomerNo) ON mstPeriod.strPeriod = dwfSales.refPeriod WHERE (((dwdProduct.refBrandID)=6) AND ((dwfSales.refPeriod)>='200707')) GROUP BY mstPeriod.strMonth, intFiscalMonth ORDER BY intFiscalYear DESC, intFiscalMonth", arrColumns, "Period", arrColumnData, arrColumnsUnique)

    End Sub
End Class
