Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Jobs that rest on the project's numerical routines (non-central t and F, the L-BFGS fit with
''' its Fisher information, the DOE builders, the zone chart's series numbers), each run through
''' its PMA routine on data made here.
''' </summary>
Public Class NumericsJobTests
    ''' <summary>
    ''' Reads a cell as a Double for the assertions below. An empty cell converts to 0 and a text
    ''' cell throws, so a missing result shows as a wrong number or a cast failure, not a pass.
    ''' </summary>
    Private Shared Function Num(ByVal ws As Excel.Worksheet, ByVal r As Integer, ByVal c As Integer) As Double
        Return CDbl(ws.Cells(r, c).Value)
    End Function

    <Fact>
    Public Sub PowerAndSampleSizeTwoSampleTGivesTextbookPower()
        ' The one-value sheet only gives the routine an active worksheet to start from, and every
        ' input goes in as a string. Each result is read from App.ActiveSheet, whatever sheet is
        ' active after that call.
        Dim ws As Excel.Worksheet = NewColumns({"Y"}, New Double() {1})
        ' 10 per group, difference 1, sigma 1, alpha 0.05 two-sided: power 0.562; power 0.8 needs 17.
        MelriMex.modMain.PMAPASS(ws, "2-Sample t", "10", "1", "", "1", "", "0.05", "Not equals")
        ' The third argument rounds both sides to three decimals. With 18 degrees of freedom the
        ' non-centrality is 1 / sqrt(2 / 10) = 2.236, which gives the 0.562 expected in column 3.
        Assert.Equal(0.562, Num(App.ActiveSheet, 8, 3), 3)
        ' Leaving the sample size empty and giving power 0.8 asks for the smallest n. At 16 per
        ' group the non-centrality 2.828 falls short of 0.8, while 17 gives 1 / sqrt(2 / 17) =
        ' 2.915 on 32 degrees of freedom. So column 2 holds 17 and column 4 holds the power
        ' actually reached, which is above the target because n is whole.
        MelriMex.modMain.PMAPASS(ws, "2-Sample t", "", "1", "0.8", "1", "", "0.05", "Not equals")
        Assert.Equal(17.0, Num(App.ActiveSheet, 8, 2))
        Assert.Equal(0.807, Num(App.ActiveSheet, 8, 4), 3)
    End Sub

    <Fact>
    Public Sub PowerAndSampleSizeOneWayAnovaUsesNonCentralF()
        Dim ws As Excel.Worksheet = NewColumns({"Y"}, New Double() {1})
        ' 3 levels, 10 each, maximum difference 1, sigma 1: F(2, 27), non-centrality 5, power 0.458.
        MelriMex.modMain.PMAPASS(ws, "One-Way ANOVA", "10", "1", "", "1", "3", "0.05", "")
        ' Non-centrality 5 is n times the squared maximum difference over twice sigma squared, 10
        ' × 1 / 2. This is the spread where the other mean sits at the centre. The result sits one
        ' row higher here than for the 2-sample t.
        Assert.Equal(0.458, Num(App.ActiveSheet, 7, 3), 3)
    End Sub

    <Fact>
    Public Sub PowerAndSampleSizeTargetAtOrBelowAlphaIsNotSearched()
        Dim ws As Excel.Worksheet = NewColumns({"Y"}, New Double() {1})
        ' A two-sided t test's power never falls below alpha when the difference is nonzero. So a
        ' target of 0.04 under alpha 0.05 cannot be met by any sample size, and the size cell is
        ' expected to read N.A.
        MelriMex.modMain.PMAPASS(ws, "2-Sample t", "", "1", "0.04", "1", "", "0.05", "Not equals")
        Assert.Equal("N.A.", CStr(App.ActiveSheet.Cells(8, 2).Value))
    End Sub

    <Fact>
    Public Sub BinaryLogisticRegressionConvergesToKnownCoefficients()
        ' 3 of 10 events at X = 0 and 7 of 10 at X = 1: constant ln(3/7), slope ln(7/3) - ln(3/7).
        Dim rows As New List(Of Object())
        For i As Integer = 1 To 20
            ' Rows 1 to 10 have X = 0 and answer Yes for the first three; rows 11 to 20 have X = 1
            ' and answer Yes up to row 17, seven of them. With one binary predictor the model is
            ' saturated, so the fit must reproduce each group's observed log-odds.
            rows.Add(New Object() {If(If(i <= 10, i <= 3, i <= 17), "Yes", "No"), If(i <= 10, 0, 1)})
        Next
        Dim ws As Excel.Worksheet = NewSheet({"Resp", "X"}, rows.ToArray())
        ' Columns are passed as a letter, padding and the header, as in A   - Resp. The expected
        ' signs hold only if Yes is the modelled event, with the logit link.
        MelriMex.modMain.PMALogisticR(ws, "A   - Resp", "B   - X", "", "", "", "", "", "", "", "", "", "Cov", "", "", "", "", "", "", "", "", "", "X", "Binary Logistic Regression", "Yes", "Logit", False)
        Dim res As Excel.Worksheet = App.ActiveSheet
        ' Row 6 holds the constant, logit(0.3) ≈ -0.847, and row 7 the slope, about 1.695. Three
        ' decimals leave room for the iterative fit stopping just short of the exact optimum.
        Assert.Equal(Math.Log(3 / 7.0), Num(res, 6, 2), 3)
        Assert.Equal(Math.Log(7 / 3.0) - Math.Log(3 / 7.0), Num(res, 7, 2), 3)
    End Sub

    Private Shared Function Factors() As String(,)
        ' Bounds are zero-based, so the array is 5 by 6. Row 0 and columns 0 and 1 stay Nothing,
        ' and each of rows 1 to 4 describes one factor.
        Dim ft(4, 5) As String
        For i As Integer = 1 To 4
            ' Each factor is numeric, named F1 to F4, with -1 and 1 in columns 4 and 5. Those
            ' values make the written design cells ±1, so products of columns can be compared with
            ' a generated column.
            ft(i, 2) = "Numeric" : ft(i, 3) = "F" & i : ft(i, 4) = "-1" : ft(i, 5) = "1"
        Next
        Return ft
    End Function

    <Fact>
    Public Sub CreateFactorialDesignWritesFullAndHalfFraction()
        Dim ws As Excel.Worksheet = NewColumns({"Y"}, New Double() {1})
        MelriMex.modMain.PMA2DOEGenerate(ws, "0", "3", "1", "1", "0", "1", False, "", False, Factors())
        Dim d As Excel.Worksheet = App.ActiveSheet
        Dim runs As New HashSet(Of String)
        For r As Integer = 2 To 9
            ' Joining a run's three factor cells into one string lets the set drop repeats. A
            ' count of 8 over rows 2 to 9 therefore means all eight combinations of the 2^3 design
            ' appear once, and the empty row 10 means nothing is written past them.
            runs.Add(d.Cells(r, 5).Value & "," & d.Cells(r, 6).Value & "," & d.Cells(r, 7).Value)
        Next
        Assert.Equal(8, runs.Count)
        Assert.Null(d.Cells(10, 5).Value)
        ' 2^(4-1), resolution IV: 8 runs with D = ABC.
        MelriMex.modMain.PMA2DOEGenerate(ws, "0", "4", "0", "1", "0", "1", False, "", False, Factors())
        d = App.ActiveSheet
        For r As Integer = 2 To 9
            ' With ±1 levels, D = ABC holds on a run exactly when column 8 equals the product of
            ' columns 5 to 7. This checks the generator on all eight runs.
            Assert.Equal(Num(d, r, 5) * Num(d, r, 6) * Num(d, r, 7), Num(d, r, 8))
        Next
        Assert.Null(d.Cells(10, 5).Value)
    End Sub

    <Fact>
    Public Sub CreateFactorialDesignRejectsDesignNotListed()
        Dim ws As Excel.Worksheet = NewColumns({"Y"}, New Double() {1})
        ' Messages is filled by the host's timer as it closes each message box. Clearing it first
        ' keeps an earlier test's text from satisfying the check.
        Messages.Clear()
        ' The same four factors with the fourth argument changed from 0 to 5 are expected to be
        ' refused with a message rather than written.
        MelriMex.modMain.PMA2DOEGenerate(ws, "0", "4", "5", "1", "0", "1", False, "", False, Factors())
        Assert.Contains("Cannot proceed with data provided", Messages)
    End Sub

    <Fact>
    Public Sub AnalyzeFactorialDesignDropsAliasedTermsOfHalfFraction()
        Dim ws As Excel.Worksheet = NewColumns({"Y"}, New Double() {1})
        MelriMex.modMain.PMA2DOEGenerate(ws, "0", "4", "0", "1", "0", "1", False, "", False, Factors())
        Dim d As Excel.Worksheet = App.ActiveSheet
        d.Cells(1, 9).Value = "Y"
        For r As Integer = 2 To 9
            ' Y is 20 + 3A - D + 0.5AB with no noise. Eight runs and eight parameters (constant
            ' plus seven terms) make the fit exact, which is why coefficients are checked to six
            ' decimals.
            d.Cells(r, 9).Value = 20 + 3 * Num(d, r, 5) - Num(d, r, 8) + 0.5 * Num(d, r, 5) * Num(d, r, 6)
        Next
        ' The term list starts with an empty entry, so the terms proper take indexes 1 to 10.
        MelriMex.modMain.PMADOEAnalyse(d, "I   - Y", New String() {"", "A", "B", "C", "D", "AB", "AC", "AD", "BC", "BD", "CD"}, False, False, False, False, "0.05")
        Dim res As Excel.Worksheet = App.ActiveSheet
        ' With D = ABC, BC, BD and CD repeat AD, AC and AB, so 7 terms follow the constant.
        Dim terms As New List(Of String)
        For r As Integer = 5 To 11
            terms.Add(CStr(res.Cells(r, 1).Value))
        Next
        Assert.Equal({"A: F1", "B: F2", "C: F3", "D: F4", "AB", "AC", "AD"}, terms.ToArray())
        ' Rows 5, 8 and 9 are A, D and AB in the list above. Their third-column values 3, -1 and
        ' 0.5 are the coefficients used to build Y, which ±1 coding returns unchanged.
        Assert.Equal(3.0, Num(res, 5, 3), 6)
        Assert.Equal(-1.0, Num(res, 8, 3), 6)
        Assert.Equal(0.5, Num(res, 9, 3), 6)
    End Sub

    <Fact>
    Public Sub ParametricDistributionAnalysisGivesMaximumLikelihoodAndStandardErrors()
        ' Normal ML: mean 10.625, sigma sqrt(18.375 / 8) = 1.5155; SEs sigma / sqrt(8) and sigma / 4.
        Dim ws As Excel.Worksheet = NewColumns({"T"}, New Double() {9, 10, 11, 12, 13, 8, 10.5, 11.5})
        ' Normal ML divides the sum of squares by n, not n - 1, which is why sigma is 1.5155
        ' rather than the sample standard deviation 1.6202.
        MelriMex.modMain.PMARS(ws, "Parametric Distribution Analysis (R)", "A  ", "", "", "", "", "Normal", "Maximum likelihood", "Median rank", 0.95, True)
        Dim res As Excel.Worksheet = App.ActiveSheet
        ' The Mean row is checked by its label so a shifted layout fails here first. In column 3,
        ' sigma's standard error 0.3789 is 1.5155 / sqrt(2 × 8).
        Assert.Equal("Mean", CStr(res.Cells(13, 1).Value))
        Assert.Equal(10.625, Num(res, 13, 2), 3)
        Assert.Equal(0.5358, Num(res, 13, 3), 3)
        Assert.Equal(1.5155, Num(res, 14, 2), 3)
        Assert.Equal(0.3789, Num(res, 14, 3), 3)
    End Sub

    <Fact>
    Public Sub ParametricDistributionAnalysisArbitraryCensoringFitsIntervals()
        ' 22 units failed in 10-hour intervals (3, 5, 8, 4, 2); the normal ML fit of the interval
        ' likelihood is mean 23.637 (SE 2.429), sigma 11.022 (SE 1.776).
        Dim ws As Excel.Worksheet = NewColumns({"S", "E", "N"}, New Double() {0, 10, 20, 30, 40}, New Double() {10, 20, 30, 40, 50}, New Double() {3, 5, 8, 4, 2})
        MelriMex.modMain.PMARS(ws, "Parametric Distribution Analysis (A)", "A  ", "B  ", "C  ", "", "", "Normal", "Maximum likelihood", "Turnbull", 0.95, True)
        Dim res As Excel.Worksheet = App.ActiveSheet
        ' Row 10 reports the censoring kind and the unit count 3 + 5 + 8 + 4 + 2 = 22 from count
        ' column C. Estimates and standard errors are compared to two decimals only.
        Assert.Equal("Interval censored", CStr(res.Cells(10, 5).Value))
        Assert.Equal(22.0, Num(res, 10, 6))
        Assert.Equal(23.637, Num(res, 15, 2), 2)
        Assert.Equal(2.429, Num(res, 15, 3), 2)
        Assert.Equal(11.022, Num(res, 16, 2), 2)
        Assert.Equal(1.776, Num(res, 16, 3), 2)
        ' Least squares merges each of the two far-apart pairs of overlapping intervals on its own.
        ws = NewColumns({"S", "E", "N"}, New Double() {2, 4, 20, 24, 10, 30}, New Double() {6, 8, 26, 28, 12, 34}, New Double() {3, 5, 4, 2, 6, 3})
        ' Here (2, 6) overlaps (4, 8) and (20, 26) overlaps (24, 28), while (10, 12) and (30, 34)
        ' stand alone. The counts total 3 + 5 + 4 + 2 + 6 + 3 = 23 in the same cell.
        MelriMex.modMain.PMARS(ws, "Parametric Distribution Analysis (A)", "A  ", "B  ", "C  ", "", "", "Weibull", "Least squares", "Turnbull", 0.95, True)
        res = App.ActiveSheet
        Assert.Equal(23.0, Num(res, 10, 6))
        Assert.Equal(1.065, Num(res, 6, 4), 3)
    End Sub

    <Fact>
    Public Sub ParametricDistributionAnalysisArbitraryCensoringFitsAnExponential()
        ' Eleven failures inside short intervals well below 1: the ML mean life is 0.2906.
        Dim ws As Excel.Worksheet = NewColumns({"S", "E"},
            New Double() {0.064, 0.107, 0.324, 0.082, 0.05, 0.423, 0.051, 0.255, 0.616, 0.392, 0.118},
            New Double() {0.208, 0.307, 0.534, 0.171, 0.099, 0.624, 0.075, 0.45, 0.943, 0.467, 0.211})
        ' No count column is given, so each of the eleven rows is one failure. With this layout
        ' the Mean row sits at 15, two rows lower than for exact data.
        MelriMex.modMain.PMARS(ws, "Parametric Distribution Analysis (A)", "A  ", "B  ", "", "", "", "Exponential", "Maximum likelihood", "Turnbull", 0.95, True)
        Dim res As Excel.Worksheet = App.ActiveSheet
        Assert.Equal("Mean", CStr(res.Cells(15, 1).Value))
        Assert.Equal(0.2906, Num(res, 15, 2), 3)
    End Sub

    <Fact>
    Public Sub ZoneChartLabelsTheCentreLineAndZoneSeries()
        Dim ws As Excel.Worksheet = NewColumns({"Z"}, New Double() {10.5, 11.5, 12.5, 9.5, 8.5, 7.5, 10.2, 13.5})
        MelriMex.modMain.PMAZone(ws, "A  ", "", "", "1", "10", "1", "Average moving range", "", "2", 1, 2, 4, 8, True)
        Dim res As Excel.Worksheet = App.ActiveSheet
        Assert.Equal(9.0, Num(res, 9, 30))
        ' Series are looked up by position, 10 to 12, so adding or reordering series in the chart
        ' moves these checks. The label text read back is what the chart shows on each point.
        Dim ch As Excel.Chart = res.ChartObjects(1).Chart
        Assert.True(ch.SeriesCollection(10).Points(2).HasDataLabel)
        Assert.Equal("1", CStr(ch.SeriesCollection(11).Points(1).DataLabel.Text))
        Assert.Equal("2", CStr(ch.SeriesCollection(12).Points(2).DataLabel.Text))
    End Sub
End Class
