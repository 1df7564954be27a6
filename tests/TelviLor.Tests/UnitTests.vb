Imports Xunit
Imports TelviLor

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests three pieces of shared code: month arithmetic on a Duodecimal window that must roll over
''' between December and January in both directions, SystemFunctions.DisplayDate choosing a layout
''' from the input's length, and the SQL text built for BrandQF cron jobs.
''' </summary>
Public Class UnitTests

    <Fact>
    Public Sub DuodecimalCrossesTheYearEndBothWays()
        Dim win As New Duodecimal(New Date(2026, 11, 20))
        ' November 2026 plus three months gives February 2027; the instance Add changes the window
        ' itself.
        win.Add(3)
        Assert.Equal("202702", win.getPeriod())
        ' Going back fourteen months from February 2027 lands on December 2025.
        win.Add(-14)
        Assert.Equal("202512", win.getPeriod())
        Assert.Equal("202512", Duodecimal.Add(New Date(2026, 1, 15), -1).ToString("yyyyMM"))
        Assert.Equal("202701", Duodecimal.Add(New Date(2026, 12, 1), 1).ToString("yyyyMM"))
    End Sub

    <Fact>
    Public Sub DisplayDateReadsEachLayoutByLength()
        ' Fixing the culture keeps month abbreviations such as "Mar" stable.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Assert.Equal("Mar 2024", SystemFunctions.DisplayDate("202403"))
        Assert.Equal("5 Mar 2024", SystemFunctions.DisplayDate("20240305"))
        Assert.Equal("5 Mar 2024 14:07", SystemFunctions.DisplayDate("202403051407"))
        Assert.Equal("5 Mar 2024 14:07", SystemFunctions.DisplayDate("20240305140759"))
        Assert.Equal("2024", SystemFunctions.DisplayDate("20240305", "yyyy"))
        ' An 18-digit string is read as ticks, and the expected text includes seconds.
        Assert.Equal(New Date(2024, 3, 5, 14, 7, 59).ToString("d MMM yyyy HH:mm:ss"), SystemFunctions.DisplayDate(New Date(2024, 3, 5, 14, 7, 59).Ticks.ToString("000000000000000000")))
        Assert.Equal("n/a", SystemFunctions.DisplayDate("2024ab"))
        Assert.Equal("err", SystemFunctions.DisplayDate("202413"))
        Assert.Null(SystemFunctions.DisplayDate("2024"))
    End Sub

    <Fact>
    Public Sub BrandQFJobSqlCarriesItsParameters()
        Dim insert As String = ProjectFunctions.sql_insert_BrandQF_Job(7, 2028, "O'Hara", 3)
        ' The apostrophe must come out doubled inside the SQL literal.
        Assert.Contains("'BrandQF', 'BrandID=7|Finyear=2028|CopyBrandID=3|BrandName=O''Hara', 'New'", insert)
        Dim remove As String = ProjectFunctions.sql_remove_duplicate_BrandQF_Job(7, 2028, "O'Hara")
        Assert.StartsWith("UPDATE sysCronJob SET Status = 'Removed'", remove)
        ' The removal filter always expects CopyBrandID=0, since no copy ID is passed.
        Assert.Contains("param like 'BrandID=7|Finyear=2028|CopyBrandID=0|BrandName=O''Hara' AND Status = 'New'", remove)
    End Sub
End Class
