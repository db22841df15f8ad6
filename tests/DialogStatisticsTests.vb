Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Statistics menu's tools, each through frmDialog as the menu opens it: the dialog is built
''' for the caption, its inputs are set by control name, Submit is pressed, and the result sheet
''' the tool wrote is read.
''' </summary>
Public Class DialogStatisticsTests

    ''' <summary>The value offset columns right of (or rows below, with down) the first cell of
    ''' the tool's newest result sheet whose text is label.</summary>
    Private Function Beside(ByVal prefix As String, ByVal label As String, Optional ByVal offset As Integer = 1, Optional ByVal down As Boolean = False) As Double
        ' Result(prefix) gives the sheet to search. Messages is checked next, before any search,
        ' so a tool that refused its input fails here with its own message instead of with a
        ' missing label.
        Dim ws As Excel.Worksheet = Result(prefix)
        Assert.Empty(Messages)
        ' The search covers rows 1 to 80 and columns 1 to 40, row by row, so the first match in
        ' reading order wins. A label that also heads a column higher up is the cell that is used,
        ' which is why some tests read downward from a header.
        For r As Integer = 1 To 80
            For c As Integer = 1 To 40
                ' The comparison is exact and case-sensitive, so the label must match the cell's
                ' text character for character.
                If CStr(ws.Cells(r, c).Value) = label Then
                    ' With down set, offset counts rows below the label instead of columns to its
                    ' right.
                    If down Then Return CDbl(ws.Cells(r + offset, c).Value)
                    Return CDbl(ws.Cells(r, c + offset).Value)
                End If
            Next
        Next
        ' A label outside the 80 by 40 block is reported as not found, the same as a label that is
        ' absent.
        Throw New Exception(label & " not on " & ws.Name)
    End Function

    ''' <summary>Weight in three groups a, b, c, a second measure Y2, counts, a second factor B
    ''' and a yes/no outcome.</summary>
    Private Sub Data()
        ' Columns A to F become Weight, Group, Y2, Cnt, B and Pass, with eight data rows under the
        ' header row. Weight is 2, 4, 4, 4, 5, 5, 7, 9 (mean 5, sum of squares 32). Y2 has mean
        ' 6.75 and sum of squares 59.5. Groups a, b and c hold 3, 3 and 2 rows.
        NewSheet({"Weight", "Group", "Y2", "Cnt", "B", "Pass"},
                 New Object() {2, "a", 3, 10, "x", "yes"}, New Object() {4, "a", 5, 20, "x", "no"}, New Object() {4, "a", 4, 30, "y", "yes"},
                 New Object() {4, "b", 6, 15, "y", "yes"}, New Object() {5, "b", 8, 25, "x", "no"}, New Object() {5, "b", 7, 12, "y", "yes"},
                 New Object() {7, "c", 9, 22, "x", "no"}, New Object() {9, "c", 12, 18, "y", "yes"})
    End Sub

    <Fact>
    Public Sub DescriptiveStatistics()
        Data()
        ' A column is picked by the same text the column list shows: letter, spaces, dash, header.
        Submit("Descriptive Statistics", "txtc1=A   - Weight")
        ' Mean 40 / 8 = 5. Std Dev is sqrt(32 / 7) = 2.1381. The Median is the average of the
        ' middle pair, (4 + 5) / 2.
        Assert.Equal(5.0, Beside("DSTAT", "Mean"))
        Assert.Equal(2.1381, Beside("DSTAT", "Std Dev"))
        Assert.Equal(4.5, Beside("DSTAT", "Median"))
    End Sub

    <Fact>
    Public Sub OneSampleZ()
        Data()
        ' With test mean 4 and sigma 2: Z = (5 - 4) / (2 / sqrt 8) = 1.4142, two-tailed P 0.1573.
        Submit("1-Sample Z", "txtc1=A   - Weight", "txtp1=4", "txtp3=2")
        Assert.Equal(1.4142, Beside("1Z", "Z"))
        Assert.Equal(0.1573, Beside("1Z", "P Value"))
    End Sub

    <Fact>
    Public Sub OneSampleTAndCallLastDialogSetting()
        Data()
        ' t = (5 - 4) / (2.1381 / sqrt 8) = 1.3229 on 7 DoF. "Greater than" makes P one-tailed,
        ' 0.1137, compared to 3 places.
        Submit("1-Sample T", "txtc1=A   - Weight", "txtp1=4", "cb1=Greater than")
        Assert.Equal(1.3229, Beside("1T", "T"))
        Assert.Equal(0.1137, Beside("1T", "P Value"), 3)
        ' A successful Submit stores the tool's caption, which VB's GetSetting reads back from the
        ' registry.
        Assert.Equal("1-Sample T", GetSetting("ALDERIO", "LAST", "TOOL", ""))
    End Sub

    <Fact>
    Public Sub TwoSampleT()
        Data()
        ' Y2 has variance 8.5, so t = -1.75 / sqrt(4.5714 / 8 + 8.5 / 8) = -1.3691 without
        ' pooling. The Welch DoF of 12.84 is shown as 12.
        Submit("2-Sample T", "txtc1=A   - Weight", "txtc2=C   - Y2")
        Assert.Equal(-1.3691, Beside("2T", "T"), 3)
        Assert.Equal(12.0, Beside("2T", "DoF"))
    End Sub

    <Fact>
    Public Sub TwoSampleTWithSubscripts()
        Data()
        App.ActiveSheet.Range("G1").Value = "Two"
        For r As Integer = 2 To 9 : App.ActiveSheet.Cells(r, 7).Value = If(r < 6, "p", "q") : Next
        ' tab1=1 switches to the subscripts page, whose boxes are txtc3 and txtc4. Column G splits
        ' Weight into its first four and last four rows, and ck1 pools the variances.
        Submit("2-Sample T", "tab1=1", "txtc3=A   - Weight", "txtc4=G   - Two", "ck1=true")
        ' 2, 4, 4, 4 against 5, 5, 7, 9, pooled sd 1.5275: t = -3 / (1.5275 * 0.7071) = -2.7775
        Assert.Equal(-2.7775, Beside("2T", "T"), 3)
        ' Pooled DoF is 4 + 4 - 2 = 6.
        Assert.Equal(6.0, Beside("2T", "DoF"))
    End Sub

    <Fact>
    Public Sub PairedT()
        Data()
        Submit("Paired T", "txtc1=A   - Weight", "txtc2=C   - Y2")
        ' The differences Weight - Y2 have mean -1.75 and sd 1.0351: t = -1.75 / (1.0351 / sqrt 8)
        ' = -4.7819.
        Assert.Equal(-4.7819, Beside("PT", "T"), 3)
    End Sub

    <Fact>
    Public Sub OneProportion()
        Data()
        ' 30 events in 50 trials give p 0.6. Against 0.5: Z = 0.1 / sqrt(0.25 / 50) = 1.4142.
        Submit("1 Proportion", "txtp1=50", "txtp2=30")
        Assert.Equal(0.6, Beside("1P", "Sample p"))
        Assert.Equal(1.4142, Beside("1P", "Z"))
    End Sub

    <Fact>
    Public Sub TwoProportions()
        Data()
        ' 30 / 50 - 24 / 60 = 0.2. The unpooled standard error sqrt(0.24 / 50 + 0.24 / 60) =
        ' 0.0938 gives Z 2.132; a pooled error would give 2.089.
        Submit("2 Proportions", "txtp1=50", "txtp2=30", "txtp3=60", "txtp4=24")
        Assert.Equal(0.2, Beside("2P", "Est for p1-p2"))
        Assert.Equal(2.132, Beside("2P", "Z"), 3)
    End Sub

    <Fact>
    Public Sub ChiSquareContingencyTable()
        NewColumns({"Men", "Women"}, New Double() {20, 30}, New Double() {30, 20})
        ' A multi-column box takes several column entries separated by commas.
        Submit("Chi-Square and Contingency Tables", "txtcm1=A   - Men, B   - Women")
        ' Expected 25 in each cell: chi-square 4 * 25 / 25 = 4.
        Assert.Equal(4.0, Beside("CHI2", "Chi-Square"))
    End Sub

    <Fact>
    Public Sub ChiSquareGoodnessOfFit()
        Data()
        ' Cnt is summed per Group (a 60, b 52, c 40 of 152) against 50.667 expected each: (87.11 +
        ' 1.78 + 113.78) / 50.667 = 4 on 2 DoF, and P = e^-2 = 0.1353.
        Submit("Chi-Square Goodness-of-Fit Test", "txtc1=B   - Group", "txtc2=D   - Cnt")
        ' Chi-Sq and P Value are headers with their values one row below, hence down.
        Assert.Equal(4.0, Beside("GOF", "Chi-Sq", 1, True))
        Assert.Equal(0.1353, Beside("GOF", "P Value", 1, True))
    End Sub

    <Fact>
    Public Sub Correlation()
        Data()
        ' The cross products of Weight and Y2 sum to 42, so r = 6 / (2.1381 * 2.9155) = 0.9625.
        Submit("Correlation", "txtcm1=A   - Weight, C   - Y2")
        Assert.Equal(0.9625, Beside("Correlation", "Weight"))
    End Sub

    <Fact>
    Public Sub Covariance()
        Data()
        Submit("Covariance", "txtcm1=A   - Weight, C   - Y2")
        ' Under the Weight header sits Var(Weight) = 32 / 7. Under Y2, in the same first row, sits
        ' Cov(Weight, Y2) = 42 / 7 = 6.
        Assert.Equal(4.5714, Beside("Covariance", "Weight", 1, True))
        Assert.Equal(6.0, Beside("Covariance", "Y2", 1, True))
    End Sub

    <Fact>
    Public Sub OneWayANOVA()
        Data()
        Submit("One-Way ANOVA", "txtc1=A   - Weight", "txtc2=B   - Group")
        ' Group means 3.3333, 4.6667 and 8 around 5 give SS 26.6667 on 2 DoF. The error SS is
        ' 5.3333 on 5 DoF. F = 13.3333 / 1.0667 = 12.5, four columns right of the label, after
        ' DoF, SS and MS.
        Assert.Equal(12.5, Beside("1ANOVA", "Factor", 4))
    End Sub

    <Fact>
    Public Sub OneWayANOVAFromSeparateColumns()
        NewColumns({"a", "b", "c"}, New Double() {2, 4, 4}, New Double() {4, 5, 5}, New Double() {7, 9})
        ' tab1=1 takes each level from its own column. These are the same values as Data's groups,
        ' so F is the same.
        Submit("One-Way ANOVA", "tab1=1", "txtcm1=A   - a, B   - b, C   - c")
        Assert.Equal(12.5, Beside("1ANOVA", "Factor", 4))
    End Sub

    <Fact>
    Public Sub OneWayANOVAOfSingleValueLevelsLeavesTheIntervalsBlank()
        NewSheet({"Y", "G"}, New Object() {1.0, "a"}, New Object() {2.0, "b"}, New Object() {4.0, "c"})
        Submit("One-Way ANOVA", "txtc1=A   - Y", "txtc2=B   - G", "ck1=false", "ck2=false")
        ' No error degrees of freedom are left, so level a has its mean and no interval.
        Assert.Equal(1.0, Beside("1ANOVA", "a", 2))
        Assert.Null(Result("1ANOVA").Cells(12, 5).Value)
    End Sub

    <Fact>
    Public Sub TwoWayANOVA()
        NewSheet({"Y", "A", "B"}, New Object() {1, "x", "p"}, New Object() {2, "x", "p"}, New Object() {3, "x", "q"}, New Object() {4, "x", "q"},
                 New Object() {5, "y", "p"}, New Object() {6, "y", "p"}, New Object() {9, "y", "q"}, New Object() {10, "y", "q"})
        Submit("Two-Way ANOVA", "txtc1=A   - Y", "txtc2=B   - A", "txtc3=C   - B")
        ' Cell means 1.5, 3.5, 5.5, 9.5: SS(A) 50, SS(B) 18, interaction 2, error 2 on 4 DoF.
        Assert.Equal(50.0, Beside("2ANOVA", "A", 2))
        Assert.Equal(18.0, Beside("2ANOVA", "B", 2))
        Assert.Equal(2.0, Beside("2ANOVA", "Interactions", 2))
        ' F = 50 / (2 / 4) = 100, at the same offset 4 as in the one-way table.
        Assert.Equal(100.0, Beside("2ANOVA", "A", 4))
    End Sub

    <Fact>
    Public Sub FullyNestedANOVA()
        Data()
        Submit("Fully Nested ANOVA", "txtc1=A   - Weight", "txtcm1=B   - Group, E   - B")
        ' Group's SS equals the one-way SS. Error 2.5 comes from B within Group: a's x pair 2, 4
        ' gives 2 and b's y pair 4, 5 gives 0.5, while single rows add nothing.
        Assert.Equal(26.6667, Beside("FNANOVA", "Group", 2))
        Assert.Equal(2.5, Beside("FNANOVA", "Error", 2))
    End Sub

    <Fact>
    Public Sub GeneralLinearModel()
        Data()
        ' cb3=Cov makes Y2 a covariate, and txtcm1 names the model terms by header rather than by
        ' column entry.
        Submit("General Linear Model", "txtc1=A   - Weight", "txtc2=B   - Group", "txtc3=C   - Y2", "cb3=Cov", "txtcm1=Group, Y2")
        ' Group's 26.6667 is the one-way between-group SS.
        Assert.Equal(26.6667, Beside("GLM", "Group", 2))
        Assert.Equal(1.098, Beside("GLM", "Error", 2))
    End Sub

    <Fact>
    Public Sub AnalysisOfMeans()
        Data()
        Submit("Analysis of Means", "txtc1=A   - Weight", "txtc2=B   - Group")
        ' The chart's table: each level's mean, and the centre line at the grand mean.
        Assert.Equal(3.3333, Beside("ANOM", "a"), 3)
        ' CDL is a header with its value one row below.
        Assert.Equal(5.0, Beside("ANOM", "CDL", 1, True))
    End Sub

    <Fact>
    Public Sub TestOfEqualVariances()
        Data()
        Submit("Test of Equal Variances", "txtc1=A   - Weight", "txtc2=B   - Group")
        ' Level a holds 2, 4 and 4, whose variance is 2.6667 / 2 = 1.3333, two columns right of
        ' its label.
        Assert.Equal(1.3333, Beside("TEV", "a", 2))
        Assert.Equal(0.4062, Beside("TEV", "Levene's Test", 2, True))
    End Sub

    <Fact>
    Public Sub RegressionSinglePredictor()
        Data()
        Submit("Regression (Single Predictor)", "txtc1=C   - Y2", "txtc2=A   - Weight")
        ' The slope is 42 / 32 = 1.3125. SS regression is 1.3125 * 42 = 55.125, and the error is
        ' 4.375 on 6 DoF, so F = 55.125 / 0.72917 = 75.6.
        Assert.Equal(1.3125, Beside("RegressionS", "Weight"))
        Assert.Equal(75.6, Beside("RegressionS", "Regression", 4))
    End Sub

    <Fact>
    Public Sub RegressionMultiplePredictors()
        Data()
        Submit("Regression (Multiple Predictors)", "txtc1=C   - Y2", "txtcm1=A   - Weight, D   - Cnt")
        Assert.Equal(0.94, Beside("Regression", "R-Sq"))
        Assert.Equal(-0.0518, Beside("Regression", "Cnt"))
        ' X2 repeats X1, so the fit leaves it out and keeps X1 and X3.
        NewColumns({"Y", "X1", "X2", "X3"}, New Double() {3.1, 4.9, 7.2, 8.8, 11.1, 13.2, 14.8, 17.1},
                   New Double() {1, 2, 3, 4, 5, 6, 7, 8}, New Double() {1, 2, 3, 4, 5, 6, 7, 8}, New Double() {2, 1, 5, 3, 4, 7, 6, 9})
        ' NewColumns makes a new active sheet, and this second Submit reads its columns.
        Submit("Regression (Multiple Predictors)", "txtc1=A   - Y", "txtcm1=B   - X1, C   - X2, D   - X3")
        Assert.Equal(0.1083, Beside("Regression", "X3"))
    End Sub

    <Fact>
    Public Sub BinaryLogisticRegression()
        Data()
        Submit("Binary Logistic Regression", "txtc1=F   - Pass", "cb1=yes", "txtc2=A   - Weight", "cb2=Cov", "txtcm1=Weight")
        ' Maximum likelihood by Newton-Raphson on the same data: -0.13253 and log L -5.22628.
        Assert.Equal(-0.1325, Beside("Binary", "Weight"))
        Assert.Equal(-5.2263, Beside("Binary", "Log-Likelihood"))
    End Sub

    <Fact>
    Public Sub BinaryLogisticRegressionKeepsOneOfTwoIdenticalPredictors()
        NewSheet({"Weight", "W2", "Pass"},
                 New Object() {2, 2, "yes"}, New Object() {4, 4, "no"}, New Object() {4, 4, "yes"},
                 New Object() {4, 4, "yes"}, New Object() {5, 5, "no"}, New Object() {5, 5, "yes"},
                 New Object() {7, 7, "no"}, New Object() {9, 9, "yes"})
        ' Each predictor needs its own Cov setting before it is listed as a term.
        Submit("Binary Logistic Regression", "txtc1=C   - Pass", "cb1=yes", "txtc2=A   - Weight", "cb2=Cov", "txtc3=B   - W2", "cb3=Cov", "txtcm1=Weight, W2")
        ' W2 repeats Weight, so only Weight is fitted, as in BinaryLogisticRegression.
        Assert.Equal(-0.1325, Beside("Binary", "Weight"))
    End Sub

    <Fact>
    Public Sub OrdinalLogisticRegression()
        Data()
        Submit("Ordinal Logistic Regression", "txtc1=B   - Group", "txtc2=A   - Weight", "cb2=Cov", "txtcm1=Weight")
        ' Only the signs are checked here: the coefficient is negative, and a log-likelihood is
        ' never positive.
        Assert.True(Beside("Ordinal", "Weight") < 0)
        Assert.True(Beside("Ordinal", "Log-Likelihood") < 0)
    End Sub

    <Fact>
    Public Sub NominalLogisticRegression()
        Data()
        Submit("Nominal Logistic Regression", "txtc1=B   - Group", "cb1=a", "txtc2=A   - Weight", "cb2=Cov", "txtcm1=Weight")
        ' cb1=a picks a as the reference level, so the first logit row, A4, reads b/a.
        Assert.Equal("b/a", CStr(Result("Nominal").Range("A4").Value))
        Assert.True(Beside("Nominal", "Log-Likelihood") < 0)
    End Sub

    <Fact>
    Public Sub OneSampleSign()
        Data()
        Submit("1-Sample Sign", "txtc1=A   - Weight", "txtp1=4")
        ' One below 4, three equal, four above: P = 2 * P(X <= 1 | 5, 0.5) = 0.375.
        Assert.Equal(0.375, Beside("1S", "P Value"))
    End Sub

    <Fact>
    Public Sub OneSampleWilcoxon()
        Data()
        Submit("1-Sample Wilcoxon", "txtc1=A   - Weight", "txtp1=4")
        ' The differences from 4 are -2, 0, 0, 0, 1, 1, 3, 5. Zeros are dropped, and the ranks of
        ' |d| are 3, 1.5, 1.5, 4, 5. Positive ranks sum to 12.
        Assert.Equal(12.0, Beside("1W", "W Statistics"))
        ' Five values at 0.99: no Walsh average can be dropped, so the interval is the full range.
        NewColumns({"x"}, New Double() {3, 5, 6, 8, 11})
        ' txtp2 sets the confidence level, which also names the CI labels as 99%.
        Submit("1-Sample Wilcoxon", "txtc1=A   - x", "txtp1=4", "txtp2=0.99")
        Assert.Equal(3.0, Beside("1W", "99%CI-Lower"))
        Assert.Equal(11.0, Beside("1W", "99%CI-Upper"))
    End Sub

    <Fact>
    Public Sub TwoSampleMannWhitney()
        Data()
        Submit("2-Sample Mann-Whitney", "txtc1=A   - Weight", "txtc2=C   - Y2")
        ' W is the sum of Weight's ranks among all 16 values: 1 + 3 * 4.5 + 2 * 8 + 11.5 + 14.5 =
        ' 56.5.
        Assert.Equal(56.5, Beside("MW", "W"))
        ' Ties 4 (x3), 5 (x3), 3, 6, 7, 8, 9 (x2 each): sum t^3 - t = 96, N = 16, so the variance is
        ' 64 / 12 * (17 - 96 / 240) = 88.533 and z = (|56.5 - 68| - 0.5) / 9.4092 = 1.1691: p 0.2424.
        Assert.Equal(0.2424, Beside("MW", "P Value (Adj)"))
    End Sub

    <Fact>
    Public Sub KruskalWallis()
        Data()
        Submit("Kruskal-Wallis", "txtc1=A   - Weight", "txtc2=B   - Group")
        ' Pooled ranks give sums a 7, b 14, c 15, so H = 12 / 72 * (49 / 3 + 196 / 3 + 225 / 2) -
        ' 27 = 5.3611 before the tie correction.
        Assert.Equal(5.3611, Beside("KW", "Not Adjusted"))
    End Sub

    <Fact>
    Public Sub MoodsMedianTest()
        Data()
        Submit("Mood's Median Test", "txtc1=A   - Weight", "txtc2=B   - Group")
        ' Counts at or below / above the median 4.5: a 3/0, b 1/2, c 0/2.
        Assert.Equal(5.3333, Beside("Moods", "Chi-Square", 1, True))
    End Sub

    <Fact>
    Public Sub Friedman()
        NewSheet({"Y", "T", "Blk"}, New Object() {1, "a", 1}, New Object() {2, "b", 1}, New Object() {3, "c", 1},
                 New Object() {2, "a", 2}, New Object() {3, "b", 2}, New Object() {1, "c", 2},
                 New Object() {1, "a", 3}, New Object() {3, "b", 3}, New Object() {2, "c", 3},
                 New Object() {1, "a", 4}, New Object() {2, "b", 4}, New Object() {3, "c", 4})
        Submit("Friedman", "txtc1=A   - Y", "txtc2=B   - T", "txtc3=C   - Blk")
        ' Rank sums 5, 10, 9: S = 12 / 48 * 206 - 48 = 3.5.
        Assert.Equal(3.5, Beside("Friedman", "S", 1, True))
    End Sub

    <Fact>
    Public Sub PowerAndSampleSize()
        Data()
        ' With size 10, difference 1 and sigma 2, the shift is 1 * sqrt 10 / 2 = 1.5811 standard
        ' errors; power is compared to 3 places.
        Submit("Power and Sample Size", "cb1=1-Sample Z", "txtp1=10", "txtp2=1", "txtp4=2")
        Assert.Equal(0.3524, Beside("PASS", "Power", 1, True), 3)
    End Sub

    <Fact>
    Public Sub PowerAndSampleSizeFindsBothDetectableProportions()
        Data()
        Submit("Power and Sample Size", "cb1=1 Proportion", "txtp1=100", "txtp3=0.8", "txtp4=0.5")
        ' n = ((z(0.025) * 0.5 + z(0.2) * sqrt(p(1 - p))) / (p - 0.5))^2 = 100 at p = 0.3616 and 0.6384.
        Assert.Equal(0.3616, Beside("PASS", "Alternative p", 1, True), 3)
        ' The second alternative lies on the other side of 0.5 and sits in D6, beside the first.
        Assert.Equal(0.6384, CDbl(Result("PASS").Range("D6").Value), 3)
        Data()
        Submit("Power and Sample Size", "cb1=2 Proportions", "txtp1=100", "txtp3=0.8", "txtp4=0.3")
        ' With p2 = 0.3, the two p1 values 0.1372 and 0.4927 fall on either side of it, the second
        ' in D7.
        Assert.Equal(0.1372, Beside("PASS", "p1", 1, True), 3)
        Assert.Equal(0.4927, CDbl(Result("PASS").Range("D7").Value), 3)
    End Sub

    <Fact>
    Public Sub PowerAndSampleSizeFillsEveryRowOfALongTable()
        Data()
        ' 20 sizes times 2 powers make 40 rows.
        Submit("Power and Sample Size", "cb1=2-Sample t", "txtp1=5,10,15,20,25,30,35,40,45,50,55,60,65,70,75,80,85,90,95,100", "txtp3=0.8,0.9", "txtp4=1")
        Dim ws As Excel.Worksheet = Result("PASS")
        Assert.Empty(Messages)
        ' Last row: 100 per group, power 0.9: about (1.972 + 1.286) * sqrt(2 / 100) = 0.46.
        Assert.Equal(100.0, CDbl(ws.Range("A47").Value))
        Assert.Equal(0.46, CDbl(ws.Range("C47").Value), 2)
    End Sub

    <Fact>
    Public Sub PowerAndSampleSizeMarksAZeroDifferenceOrASizeOfOneNotAvailable()
        Data()
        ' Difference 0 gives no sample size (N.A.). Difference 1 at power 0.8 and sigma 1 needs 17
        ' per group.
        Submit("Power and Sample Size", "cb1=2-Sample t", "txtp2=0, 1", "txtp3=0.8", "txtp4=1")
        Assert.Equal("N.A.", CStr(Result("PASS").Range("B8").Value))
        Assert.Equal(17.0, Beside("PASS", "Sample Size", 2, True))
        Data()
        ' A sample of 1 leaves no DoF for a t test, so its row is N.A. Size 10 detects 0.996.
        Submit("Power and Sample Size", "cb1=1-Sample t", "txtp1=1, 10", "txtp3=0.8", "txtp4=1")
        Assert.Equal("N.A.", CStr(Result("PASS").Range("C8").Value))
        Assert.Equal(0.996, Beside("PASS", "Difference", 2, True), 3)
        Data()
        ' txtp5 is the number of levels. The N.A. row here is row 7, one row higher than in the t
        ' tables.
        Submit("Power and Sample Size", "cb1=One-Way ANOVA", "txtp2=0, 1", "txtp3=0.8", "txtp4=1", "txtp5=3")
        Assert.Equal("N.A.", CStr(Result("PASS").Range("B7").Value))
        Assert.Equal(21.0, Beside("PASS", "Sample Size", 2, True))
        Data()
        Submit("Power and Sample Size", "cb1=1-Sample t", "txtp2=0, 1", "txtp3=0.8", "txtp4=1")
        Assert.Equal("N.A.", CStr(Result("PASS").Range("B8").Value))
    End Sub

    <Fact>
    Public Sub NormalityTest()
        Data()
        Submit("Normality Test", "txtc1=A   - Weight")
        ' Textbook A² (empirical CDF 1 after the last point), as scipy.stats.anderson: 0.4323.
        Assert.Equal(0.4323, Beside("Normality", "AD"))
        Assert.Equal(0.2233, Beside("Normality", "P Value"))
    End Sub

    <Fact>
    Public Sub GenerateRandomData()
        Dim ws As Excel.Worksheet = NewColumns({"x"}, New Double() {1})
        ' cb2 names the target column and txtp2, txtp3 the bounds. C1 gets the distribution's
        ' name, and rows 2 to 51 hold the 50 draws.
        Submit("Generate Random Data", "cb1=Integer", "txtp1=50", "cb2=C", "txtp2=3", "txtp3=6")
        Assert.Empty(Messages)
        Assert.Equal("Integer", ws.Range("C1").Value)
        For r As Integer = 2 To 51
            Assert.InRange(CDbl(ws.Cells(r, 3).Value), 3.0, 6.0)
        Next
    End Sub

    <Fact>
    Public Sub SampleDataColumn()
        Dim ws As Excel.Worksheet = NewColumns({"x"}, New Double() {1, 2, 3, 4, 5, 6})
        Submit("Sample Data Column", "txtc1=A   - x", "txtp1=4")
        ' The output header is the source column's name with the sample size in brackets.
        Assert.Equal("x(4)", ws.Range("B1").Value)
        Dim picked = Enumerable.Range(2, 4).Select(Function(r) CDbl(ws.Cells(r, 2).Value)).ToList()
        ' Four distinct values out of six shows no value was picked twice.
        Assert.Equal(4, picked.Distinct().Count())
        Assert.All(picked, Sub(v) Assert.InRange(v, 1.0, 6.0))
    End Sub

    <Fact>
    Public Sub StackAndUnstackColumns()
        NewColumns({"a", "b"}, New Double() {1, 2}, New Double() {3})
        ' The stacked result becomes the active sheet, the same sheet Result finds.
        Submit("Stack columns", "txtcm1=A   - a, B   - b")
        Dim st As Excel.Worksheet = App.ActiveSheet
        Assert.Same(Result("Stack"), st)
        ' a's 1 and 2 fill rows 2 and 3, and b's 3 lands in row 4 with subscript b beside it.
        Assert.Equal(3.0, CDbl(st.Range("A4").Value))
        Assert.Equal("b", st.Range("B4").Value)
        ' The stacked column's header is read from A1 rather than assumed, and Subscript is the
        ' name of the subscript column.
        Submit("Unstack columns", "txtc1=A   - " & CStr(st.Range("A1").Value), "txtc2=B   - Subscript")
        Dim un As Excel.Worksheet = App.ActiveSheet
        ' Each subscript gets its own column: a's values go in A, b's in B.
        Assert.Equal(2.0, CDbl(un.Range("A3").Value))
        Assert.Equal(3.0, CDbl(un.Range("B2").Value))
    End Sub

    <Fact>
    Public Sub StackColumnsTakesMoreValuesThanASheetHasColumns()
        ' 9000 values in each column stack into 18000 rows, more than the 16,384 columns a
        ' worksheet has.
        Dim a(8999) As Double, b(8999) As Double
        For i As Integer = 0 To 8999 : a(i) = i : b(i) = -i : Next
        NewColumns({"a", "b"}, a, b)
        Submit("Stack columns", "txtcm1=A   - a, B   - b")
        Assert.Empty(Messages)
        ' Row 18001 is the last of the 18000 rows under the header and holds b's last value.
        Assert.Equal(-8999.0, CDbl(Result("Stack").Range("A18001").Value))
    End Sub

    <Fact>
    Public Sub SettingSavesTheDecimalPlaces()
        Data()
        ' The decimal places are set to 2 before the tool writes its results.
        Submit("Setting", "txtp1=2")
        Submit("Descriptive Statistics", "txtc1=A   - Weight")
        ' Setting 4 again after the tool ran leaves the written 2.14 unchanged.
        Submit("Setting", "txtp1=4")
        Assert.Equal(2.14, Beside("DSTAT", "Std Dev"))
    End Sub

    <Fact>
    Public Sub RegisterRefusesAnInvalidKeyAndStaysOpen()
        ' A refused key leaves exactly one message, and the form stays shown for a new try.
        Dim f As Form = Submit("Register", "txtp1=ABCDE-12345-12345-12345-12345-12345", "txtp2=Ann", "txtp4=a@b.c")
        Assert.Equal({"Invalid license key"}, Messages)
        Assert.True(f.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub AboutShowsTheTrial()
        Dim f As Form = Open("About")
        ' lbl1 is found anywhere in the form's control tree, since Find searches children too.
        Assert.Equal("License: Trial", f.Controls.Find("lbl1", True)(0).Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub AnEmptyCompulsoryColumnIsRefusedAndTheDialogStaysOpen()
        Data()
        ' Submit with no inputs leaves the compulsory Variable box empty.
        Dim f As Form = Submit("Descriptive Statistics")
        Assert.Equal({"Select data column for 'Variable'"}, Messages)
        Assert.True(f.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub ANonNumericParameterIsRefused()
        Data()
        ' Exactly one message, naming the parameter's label.
        Dim f As Form = Submit("1-Sample T", "txtc1=A   - Weight", "txtp1=abc")
        Assert.Equal({"'Test Mean' must be Numeric"}, Messages)
        Assert.True(f.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub ATextColumnWhereNumbersAreNeededIsRefused()
        Data()
        ' A column of text is refused the same way as a non-numeric parameter.
        Dim f As Form = Submit("1-Sample T", "txtc1=B   - Group", "txtp1=4")
        Assert.Equal({"'Variable' must be Numeric"}, Messages)
        f.Close()
    End Sub

    <Fact>
    Public Sub PickedColumnsFillAMultiColumnBoxAndBackspaceDropsTheTouchedOne()
        Data()
        Dim f As Form = Open("Correlation")
        Dim lb As ListBox = CType(f.Controls.Find("lbCol", True)(0), ListBox)
        Dim box As TextBox = CType(f.Controls.Find("txtcm1", True)(0), TextBox)
        ' Entering the box makes it the target that double-clicked list items go to.
        Raise(box, "OnEnter", EventArgs.Empty)
        lb.SelectedIndex = 0 : Raise(lb, "OnDoubleClick", EventArgs.Empty)
        ' List index 0 is column A and index 2 is column C, so two entries are joined by ", ".
        lb.SelectedIndex = 2 : Raise(lb, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal("A   - Weight, C   - Y2", box.Text)
        ' Deleting one character inside the last entry and then releasing Backspace removes that
        ' whole entry, leaving only the first.
        box.Text = box.Text.Substring(0, box.Text.Length - 1)
        Raise(box, "OnKeyUp", New KeyEventArgs(Keys.Back))
        Assert.Equal("A   - Weight", box.Text)
        f.Close()
    End Sub

    ''' <summary>Raises a control's event as Windows Forms does for the user's action.</summary>
    Private Sub Raise(ByVal c As Control, ByVal method As String, ByVal e As EventArgs)
        ' The On* methods are protected members of Control, so they are invoked through reflection
        ' with NonPublic and Instance.
        GetType(Control).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    <Fact>
    Public Sub QuartilesTakeTheFractionOfTheirPosition()
        NewColumns({"x"}, New Double() {1, 2, 3, 4, 5, 6, 7, 8, 9})
        Submit("Descriptive Statistics", "txtc1=A   - x")
        ' Positions (n + 1) / 4 = 2.5 and 3(n + 1) / 4 = 7.5.
        Assert.Equal(2.5, Beside("DSTAT", "1st Quartile"))
        Assert.Equal(7.5, Beside("DSTAT", "3rd Quartile"))
    End Sub

    <Fact>
    Public Sub CovarianceOfSevenVariablesHeadsTheSecondBlockByItsOwnColumns()
        NewColumns({"V1", "V2", "V3", "V4", "V5", "V6", "V7"}, New Double() {1, 2, 3}, New Double() {2, 1, 3}, New Double() {1, 3, 2},
                   New Double() {3, 1, 1}, New Double() {2, 2, 5}, New Double() {1, 4, 2}, New Double() {4, 1, 5})
        Submit("Covariance", "txtcm1=A   - V1, B   - V2, C   - V3, D   - V4, E   - V5, F   - V6, G   - V7")
        Dim ws As Excel.Worksheet = Result("Covariance")
        ' With seven variables, the matrix breaks after V5, and the second block is headed in row
        ' 11 by V6 and V7 only.
        Assert.Equal("V6", ws.Range("B11").Value)
        Assert.Equal("V7", ws.Range("C11").Value)
        ' Var(V6) 7 / 3, Cov(V6, V7) -8 / 3, Var(V7) 13 / 3.
        Assert.Equal(2.3333, ws.Range("B17").Value)
        Assert.Equal(-2.6667, ws.Range("C17").Value)
        Assert.Equal(4.3333, ws.Range("C18").Value)
    End Sub

    <Fact>
    Public Sub TwoWayANOVAWithOneObservationPerCellLeavesTheInteractionFAndPBlank()
        NewSheet({"Y", "A", "B"}, New Object() {3, "x", "p"}, New Object() {5, "x", "q"}, New Object() {4, "x", "r"},
                 New Object() {6, "y", "p"}, New Object() {9, "y", "q"}, New Object() {10, "y", "r"})
        Submit("Two-Way ANOVA", "txtc1=A   - Y", "txtc2=B   - A", "txtc3=C   - B")
        ' No error degrees of freedom are left, so the interaction has no F and no P.
        Assert.Equal(2.3333, Beside("2ANOVA", "Interactions", 2))
        ' Columns 5 and 6 are offsets 4 and 5 from the label, where F and P stand in the other
        ' ANOVA tables.
        Assert.Null(Result("2ANOVA").Cells(5, 5).Value)
        Assert.Null(Result("2ANOVA").Cells(5, 6).Value)
        ' Nor has the mean of a level an interval: "A (x)" shows its mean 4 and no bounds.
        Assert.Equal(4.0, Beside("2ANOVA", "A (x)"))
        Assert.Null(Result("2ANOVA").Cells(15, 3).Value)
        Assert.Null(Result("2ANOVA").Cells(15, 4).Value)
    End Sub

    <Fact>
    Public Sub RegressionSinglePredictorBandsTakeTheResidualDegreesOfFreedom()
        NewColumns({"X", "Y"}, New Double() {1, 2, 3, 4, 5, 6}, New Double() {3, 5, 7.5, 8, 11, 12.5})
        ' ck2 and ck3 add the fit's confidence and prediction bands. Six points and two parameters
        ' leave 4 DoF.
        Submit("Regression (Single Predictor)", "txtc1=B   - Y", "txtc2=A   - X", "ck2=true", "ck3=true")
        ' At x = 1: fit 3.1190 -/+ t(0.975, 4) times the standard errors of the fit and of a new value.
        Dim ws As Excel.Worksheet = Result("RegressionS")
        Assert.Equal(2.063, CDbl(ws.Range("BD2").Value), 4)
        Assert.Equal(1.3179, CDbl(ws.Range("BF2").Value), 4)
    End Sub

    <Fact>
    Public Sub RegressionSinglePredictorResidualsFollowTheRowOrder()
        NewColumns({"X", "Y"}, New Double() {4, 1, 6, 2, 5, 3}, New Double() {8, 3, 12.5, 5, 11, 7.5})
        Submit("Regression (Single Predictor)", "txtc1=B   - Y", "txtc2=A   - X")
        ' Fit 1.2333 + 1.8857x: the first row (4, 8) leaves -0.7762, the second (1, 3) -0.1190.
        Dim ws As Excel.Worksheet = Result("RegressionS")
        Assert.Equal(-0.7762, CDbl(ws.Range("AB2").Value), 4)
        Assert.Equal(-0.119, CDbl(ws.Range("AB3").Value), 4)
    End Sub

    <Fact>
    Public Sub VIFKeepsTheConstantInEachAuxiliaryRegression()
        Data()
        ' ck3 adds a VIF column, five right of each predictor's label.
        Submit("Regression (Multiple Predictors)", "txtc1=C   - Y2", "txtcm1=A   - Weight, D   - Cnt", "ck3=true")
        ' r(Weight, Cnt) = 0.2095, so VIF = 1 / (1 - r^2) = 1.0459.
        Assert.Equal(1.0459, Beside("Regression", "Weight", 5))
        Assert.Equal(1.0459, Beside("Regression", "Cnt", 5))
    End Sub

    <Fact>
    Public Sub RegressionWithoutConstantTakesTheResidualDofForP()
        NewColumns({"Y", "X1", "X2"}, New Double() {3.1, 4.9, 7.2, 8.8, 11.3, 12.6, 15.2, 16.7}, New Double() {1, 2, 3, 4, 5, 6, 7, 8}, New Double() {2, 1, 4, 3, 6, 5, 8, 6})
        Submit("Regression (Multiple Predictors)", "txtc1=A   - Y", "txtcm1=B   - X1, C   - X2", "ck1=false", "ck6=false")
        ' t = 1.8917 on the ANOVA's 8 - 2 = 6 residual df: two-tailed P = 0.1074.
        Assert.Equal(0.1074, Beside("Regression", "X2", 4))
    End Sub

    <Fact>
    Public Sub OrdinalLogisticRegressionOrdersNumericLevelsAsNumbers()
        NewColumns({"Y", "X"}, New Double() {5, 5, 10, 5, 10, 15, 10, 15, 10, 15, 15, 5}, New Double() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 3})
        Submit("Ordinal Logistic Regression", "txtc1=A   - Y", "txtc2=B   - X", "cb2=Cov", "txtcm1=X")
        ' Cumulative logit fitted by maximum likelihood with levels 5 < 10 < 15 (not "10" < "15" < "5").
        Assert.Equal(-0.8786, Beside("Ordinal", "X"))
        Assert.Equal(-7.4593, Beside("Ordinal", "Log-Likelihood"))
    End Sub

    <Fact>
    Public Sub GenerateRandomDataPoissonAndHypergeometricHaveTheirMeans()
        Dim ws As Excel.Worksheet = NewColumns({"x"}, New Double() {1})
        ' Poisson with mean 4 goes to column B. The second call's Hypergeometric draws go to C
        ' without touching B.
        Submit("Generate Random Data", "cb1=Poisson", "txtp1=2000", "cb2=B", "txtp2=4")
        Submit("Generate Random Data", "cb1=Hypergeometric", "txtp1=2000", "cb2=C", "txtp2=10", "txtp3=30", "txtp4=100")
        Assert.Empty(Messages)
        ' Means 4 and 10 * 30 / 100 = 3, each within 4.5 standard errors (0.045, 0.031) of 2000 draws.
        Dim p = Enumerable.Range(2, 2000).Select(Function(r) CDbl(ws.Cells(r, 2).Value)).ToList()
        Dim h = Enumerable.Range(2, 2000).Select(Function(r) CDbl(ws.Cells(r, 3).Value)).ToList()
        Assert.InRange(p.Average(), 3.8, 4.2)
        Assert.InRange(h.Average(), 2.86, 3.14)
        ' More than five distinct values shows that column B is not constant.
        Assert.True(p.Distinct().Count() > 5)
    End Sub

    <Fact>
    Public Sub SampleDataColumnGivesEveryValueItsChance()
        Dim ws As Excel.Worksheet = NewColumns({"x"}, New Double() {1, 2, 3})
        ' txtp2 repeats the sample 300 times, each in its own column of row 2, from column 2 to
        ' 301.
        Submit("Sample Data Column", "txtc1=A   - x", "txtp1=1", "txtp2=300")
        Assert.Empty(Messages)
        ' 300 samples of one: each value about 100 times (standard deviation 8.2).
        Dim picked = Enumerable.Range(2, 300).Select(Function(c) CDbl(ws.Cells(2, c).Value)).ToList()
        For v As Double = 1 To 3
            ' The allowed range, 100 plus or minus 40, is about 4.9 standard deviations wide.
            Assert.InRange(picked.Where(Function(x) x = v).Count(), 60, 140)
        Next
    End Sub

End Class
