Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>Jobs whose numbers rest on Excel's worksheet functions, cell formulas and charts.</summary>
Public Class WorksheetFunctionJobTests
    <Fact>
    Public Sub OneSampleTGivesTheTextbookPValue()
        ' n = 3, mean 2, s = 1: t = 2 / (1 / Sqrt(3)) = 3.4641 on 2 df, two-sided P = 1 - Sqrt(12 / 14) = 0.0742;
        ' CI 2 -/+ 4.3027 / Sqrt(3).
        Dim ws As Excel.Worksheet = NewColumns({"Y"}, New Double() {1, 2, 3})
        MelriMex.modMain.PMA1T(ws, "A   - Y", "0", "Not equals", "0.95")
        Dim res As Excel.Worksheet = App.ActiveSheet
        Assert.Equal("T", res.Cells(4, 5).Value)
        ' Values are compared with no tolerance, so these pass only if the cells already hold
        ' results rounded to four places.
        Assert.Equal(3.4641, res.Cells(4, 6).Value)
        Assert.Equal("P Value", res.Cells(5, 5).Value)
        Assert.Equal(0.0742, res.Cells(5, 6).Value)
        ' The bounds are 2 ∓ 4.3027 / sqrt(3) = 2 ∓ 2.4841, in rows 5 and 6 of column D.
        Assert.Equal(-0.4841, res.Cells(5, 4).Value)
        Assert.Equal(4.4841, res.Cells(6, 4).Value)
    End Sub

    <Fact>
    Public Sub OneWayAnovaGivesTheTextbookPValue()
        ' Means 3, 5, 7 of three groups of 3 with s = 1: SS 24 and 6, F = 12 on (2, 6) df,
        ' P = (1 + 2 * 12 / 6) ^ -3 = 0.008.
        Dim ws As Excel.Worksheet = NewSheet({"Y", "G"}, New Object() {2, "a"}, New Object() {3, "a"}, New Object() {4, "a"},
            New Object() {4, "b"}, New Object() {5, "b"}, New Object() {6, "b"}, New Object() {6, "c"}, New Object() {7, "c"}, New Object() {8, "c"})
        MelriMex.modMain.PMA1ANOVA(ws, "A   - Y", "B   - G", "", "0.95", False, False)
        Dim res As Excel.Worksheet = App.ActiveSheet
        Assert.Equal("Factor", res.Cells(3, 1).Value)
        ' Within-group sums of squares are 2 each, 6 in all. Between is 3 × ((3 - 5)² + 0 + (7 -
        ' 5)²) = 24. Mean squares 12 and 1 give F 12 in column 5, with P in column 6.
        Assert.Equal(24.0, res.Cells(3, 3).Value)
        Assert.Equal(12.0, res.Cells(3, 5).Value)
        Assert.Equal(0.008, res.Cells(3, 6).Value)
    End Sub

    <Fact>
    Public Sub SigmaCalculatorComputesOnceTheInputsAreEntered()
        ' 5 defects in 1000 opportunities: 0.5% defects, DPMO 5000, sigma NORMSINV(0.995) + 1.5 = 4.0758.
        NewSheet({"x"})
        MenuButton("Sigma Calculator").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        ' D13's formula yields empty text until the inputs are filled, so no sigma shows before
        ' entry.
        Assert.Equal("", ws.Range("D13").Value)
        ws.Range("D6").Value = 1000
        ws.Range("D7").Value = 5
        ' 5 / 1000 = 0.005, which times a million is 5000, and NORMSINV(0.995) = 2.5758 plus 1.5
        ' gives 4.0758.
        Assert.Equal(0.005, ws.Range("D10").Value)
        Assert.Equal(5000.0, ws.Range("D12").Value)
        Assert.Equal(4.0758, Math.Round(CDbl(ws.Range("D13").Value), 4))
        ' The formula itself is checked, so the blank guard on D7 must stay.
        Assert.StartsWith("=IF(AND(ISBLANK(D7)=FALSE", CStr(ws.Range("D13").Formula))
    End Sub

    <Fact>
    Public Sub HypothesisTestTemplateGivesTheZTestPValue()
        ' Mean 50, sigma 2, n 16, test mean 49: SE 0.5, z = 2, two-sided P = 2 * (1 - NORMSDIST(2)) = 0.0455.
        NewSheet({"x"})
        MenuButton("Hypothesis Test").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        ws.Range("B2").Value = "50" : ws.Range("B3").Value = "2" : ws.Range("B4").Value = "16" : ws.Range("B5").Value = "49"
        ' SE = 2 / sqrt(16) = 0.5 and z = (50 - 49) / 0.5 = 2. P 0.0455 is under 0.05, hence
        ' Reject Ho.
        Assert.Equal(0.5, ws.Range("G4").Value)
        Assert.Equal(2.0, ws.Range("I4").Value)
        Assert.Equal(0.0455, Math.Round(CDbl(ws.Range("I5").Value), 4))
        Assert.Equal("Reject Ho", ws.Range("I6").Value)
    End Sub

    <Fact>
    Public Sub GanttChartBarsFollowTheTaskTable()
        ' A second task of 4 days, half done: its done and remaining parts are 2 and 2 days.
        NewSheet({"x"})
        MenuButton("Gantt Chart").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        ws.Range("A3").Value = 2 : ws.Range("B3").Value = "Task 2" : ws.Range("C3").Value = New Date(2026, 1, 5)
        ws.Range("D3").Value = 4 : ws.Range("F3").Value = 0.5
        ' The end date is the start plus the duration minus one day, so the fourth day counted is
        ' the last.
        Assert.Equal(New Date(2026, 1, 8), ws.Range("E3").Value)
        Assert.Equal("T", ws.Range("H3").Value)
        Dim chart As Excel.Chart = CType(ws.ChartObjects(1), Excel.ChartObject).Chart
        ' The done and remaining series are read by name. The first task's values 0 and 1 come
        ' before the new task's 2 and 2.
        Assert.Equal(New Double() {0, 2}, CType(chart.SeriesCollection("SC"), Excel.Series).ValueList())
        Assert.Equal(New Double() {1, 2}, CType(chart.SeriesCollection("SR"), Excel.Series).ValueList())
    End Sub

    <Fact>
    Public Sub HistogramChartPlotsTheCountsOfEachInterval()
        Dim ws As Excel.Worksheet = NewColumns({"Weight"}, New Double() {2, 4, 4, 4, 5, 5, 7, 9})
        MelriMex.modMain.PMAHistogram(ws, "A   - Weight", "", "")
        Dim res As Excel.Worksheet = App.ActiveSheet
        Dim chart As Excel.Chart = CType(res.ChartObjects(1), Excel.ChartObject).Chart
        Assert.Equal("Histogram - Weight", chart.ChartTitle.Text)
        Dim s As Excel.Series = CType(chart.SeriesCollection(1), Excel.Series)
        ' The x values are midpoints of width-2 intervals. [1, 3) holds 2, [3, 5) the three 4s and
        ' [5, 7) the two 5s, while the last interval holds 7 and 9, its top value included.
        Assert.Equal(New Double() {2, 4, 6, 8}, s.XValueList())
        Assert.Equal(New Double() {1, 3, 2, 2}, s.ValueList())
    End Sub
End Class
