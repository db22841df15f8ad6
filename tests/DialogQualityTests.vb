Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Control Charts and Quality Tools menus' tools, each through frmDialog as the menu opens
''' it: inputs set by control name, Submit pressed, and the limits or indices the tool wrote read
''' back and compared with textbook values worked out by hand.
''' </summary>
Public Class DialogQualityTests

    ' Five subgroups of four: grand mean 10.0125, R-bar 1.944, S-bar 0.86767, MR-bar 0.95737.
    Private Shared ReadOnly W As Double() = {11.29, 11.45, 10.07, 9.24, 8.91, 10.03, 8.98, 8.56, 10.2, 10.13, 10.55, 9.09, 10.01, 9.94, 8.49, 10.54, 10.32, 12.39, 10.2, 9.86}
    Private Const Var As String = "txtc1=A   - Weight"

    ''' <summary>The value offset columns right of the first cell of ws whose text is label.</summary>
    Private Function ValueBeside(ByVal ws As Excel.Worksheet, ByVal label As String, Optional ByVal offset As Integer = 1) As Double
        For r As Integer = 1 To 60
            For c As Integer = 1 To 12
                If Trim(CStr(ws.Cells(r, c).Value)) = label Then Return CDbl(ws.Cells(r, c + offset).Value)
            Next
        Next
        Throw New Xunit.Sdk.XunitException("no " & label & " on " & ws.Name)
    End Function

    ''' <summary>Centre, lower and upper limit of a control chart whose data begin in column col
    ''' (27 the first chart, 53 the second, 79 the third), on the first subgroup's row.</summary>
    Private Function Limits(ByVal ws As Excel.Worksheet, ByVal col As Integer, Optional ByVal row As Integer = 2) As Double()
        Return {CDbl(ws.Cells(row, col + 2).Value), CDbl(ws.Cells(row, col + 3).Value), CDbl(ws.Cells(row, col + 4).Value)}
    End Function

    Private Sub Near(ByVal expected As Double, ByVal actual As Double, Optional ByVal tol As Double = 0.005)
        Assert.InRange(actual, expected - tol, expected + tol)
    End Sub

    Private Sub NearAll(ByVal expected As Double(), ByVal actual As Double(), Optional ByVal tol As Double = 0.005)
        For i As Integer = 0 To expected.Length - 1
            Near(expected(i), actual(i), tol)
        Next
    End Sub

    <Fact>
    Public Sub XbarR()
        NewColumns({"Weight"}, W)
        Submit("Xbar-R", Var, "txtp1=4")
        ' X-double-bar +- A2 R-bar with A2 = 0.729; R chart D3 = 0, D4 = 2.282.
        NearAll({10.0125, 10.0125 - 0.729 * 1.944, 10.0125 + 0.729 * 1.944}, Limits(Result("Xbar-R"), 27))
        NearAll({1.944, 0, 2.282 * 1.944}, Limits(Result("Xbar-R"), 53))
    End Sub

    <Fact>
    Public Sub XbarS()
        NewColumns({"Weight"}, W)
        Submit("Xbar-S", Var, "txtp1=4")
        ' A3 = 1.628, B3 = 0, B4 = 2.266 for subgroups of four.
        NearAll({10.0125, 10.0125 - 1.628 * 0.86767, 10.0125 + 1.628 * 0.86767}, Limits(Result("Xbar-S"), 27))
        NearAll({0.86767, 0, 2.266 * 0.86767}, Limits(Result("Xbar-S"), 53))
    End Sub

    <Fact>
    Public Sub Xbar()
        NewColumns({"Weight"}, W)
        Submit("Xbar", Var, "txtp1=4", "cb1=Rbar")
        NearAll({10.0125, 10.0125 - 0.729 * 1.944, 10.0125 + 0.729 * 1.944}, Limits(Result("Xbar"), 27))
    End Sub

    <Fact>
    Public Sub RChart()
        NewColumns({"Weight"}, W)
        Submit("R", Var, "txtp1=4")
        NearAll({1.944, 0, 2.282 * 1.944}, Limits(Result("R"), 27))
    End Sub

    <Fact>
    Public Sub SChart()
        NewColumns({"Weight"}, W)
        Submit("S", Var, "txtp1=4")
        NearAll({0.86767, 0, 2.266 * 0.86767}, Limits(Result("S"), 27))
    End Sub

    <Fact>
    Public Sub IMRRS()
        NewColumns({"Weight"}, W)
        Submit("I-MR-R/S", Var, "txtp1=4")
        ' Means chart: sigma from the moving range of the five means (MR-bar 0.865 / 1.128);
        ' within chart: S-bar with B4.
        NearAll({10.0125, 10.0125 - 3 * 0.865 / 1.128, 10.0125 + 3 * 0.865 / 1.128}, Limits(Result("I-MR-RS"), 27))
        NearAll({0.865, 0, 3.267 * 0.865}, Limits(Result("I-MR-RS"), 53, 3))
        NearAll({0.86767, 0, 2.266 * 0.86767}, Limits(Result("I-MR-RS"), 79))
    End Sub

    <Fact>
    Public Sub IMR()
        NewColumns({"Weight"}, W)
        Submit("I-MR", Var)
        ' X-bar +- 2.66 MR-bar; MR chart D4 = 3.267 for ranges of two.
        NearAll({10.0125, 10.0125 - 2.66 * 0.95737, 10.0125 + 2.66 * 0.95737}, Limits(Result("I-MR"), 27))
        Assert.Equal(3.267 * 0.95737, CDbl(Result("I-MR").Cells(3, 57).Value), 2)
    End Sub

    <Fact>
    Public Sub IMRCountsNoSameSideRunOnTheCentreLine()
        NewColumns({"Weight"}, New Double() {10, 10, 10, 10, 10, 10, 10, 10, 10, 9, 11})
        Submit("I-MR", Var, "ck1=false", "ck2=true")
        ' Point 9 ends nine points on the centre line, which are on no side; point 10 ends eight
        ' of them and one below.
        Dim ws As Excel.Worksheet = Result("I-MR")
        Dim t2 As String = ""
        For r As Integer = 1 To 10
            For c As Integer = 1 To 20
                If (CStr(ws.Cells(r, c).Value) & "").StartsWith("Test 2") Then t2 = CStr(ws.Cells(r, c).Value)
            Next
        Next
        Assert.Equal("Test 2 failed at: 10", t2)
    End Sub

    <Fact>
    Public Sub Individuals()
        NewColumns({"Weight"}, W)
        Submit("Individuals", Var)
        NearAll({10.0125, 10.0125 - 2.66 * 0.95737, 10.0125 + 2.66 * 0.95737}, Limits(Result("Individuals"), 27))
    End Sub

    <Fact>
    Public Sub MovingRange()
        NewColumns({"Weight"}, W)
        Submit("Moving Range", Var)
        Assert.Equal(3.267 * 0.95737, CDbl(Result("Moving Range").Cells(3, 31).Value), 2)
    End Sub

    <Fact>
    Public Sub ZoneChart()
        ' Mean 10, sigma 1: 11.5 (zone 2, score 2), 12.5 (zone 3, 4 more), 9.5 (other side:
        ' starts again at 0), 13.5 (beyond 3 sigma, 8).
        NewColumns({"Weight"}, New Double() {11.5, 12.5, 9.5, 13.5})
        Submit("Zone", Var, "txtp2=10", "txtp3=1", "ck1=false")
        Dim ws As Excel.Worksheet = Result("Zone")
        Assert.Equal({2.0, 6.0, 0.0, 8.0}, {CDbl(ws.Cells(2, 30).Value), CDbl(ws.Cells(3, 30).Value), CDbl(ws.Cells(4, 30).Value), CDbl(ws.Cells(5, 30).Value)})
    End Sub

    <Fact>
    Public Sub ZMR()
        ' Two parts with their own mean and spread: the standardised values sit around 0 with
        ' limits +-3 whatever the parts' scales.
        NewSheet({"Value", "Part"}, {5.0, "a"}, {6.0, "a"}, {4.0, "a"}, {50.0, "b"}, {60.0, "b"}, {40.0, "b"})
        Submit("Z-MR", "txtc1=A   - Value", "txtc2=B   - Part", "cb1=By parts")
        Dim ws As Excel.Worksheet = Result("Z-MR")
        NearAll({0, -3, 3}, Limits(ws, 27))
        Near(CDbl(ws.Cells(2, 28).Value), CDbl(ws.Cells(5, 28).Value), 0.000001)
    End Sub

    <Fact>
    Public Sub ZMRRelativeToSizeTakesMovingRangesOfTheChartedZ()
        ' The Z chart and the MR chart are computed from the same column read once; each
        ' moving range is the distance between two charted Z values, not of their logs again.
        NewSheet({"Value", "Part"}, {10.2, "A"}, {9.8, "A"}, {10.4, "A"}, {10.1, "A"}, {9.7, "A"}, {25.3, "B"}, {24.1, "B"}, {26.0, "B"}, {24.8, "B"}, {25.5, "B"}, {10.0, "A"}, {10.3, "A"}, {9.9, "A"}, {10.6, "A"}, {50.2, "C"}, {49.1, "C"}, {51.3, "C"}, {50.6, "C"}, {49.8, "C"}, {58.0, "C"})
        Submit("Z-MR", "txtc1=A   - Value", "txtc2=B   - Part", "cb1=Relative to size")
        Dim ws As Excel.Worksheet = Result("Z-MR")
        NearAll({0.2176, -0.7363, 0.6806, 0.9539, 1.4169}, {CDbl(ws.Cells(2, 28).Value), CDbl(ws.Cells(3, 28).Value), CDbl(ws.Cells(4, 28).Value), CDbl(ws.Cells(3, 54).Value), CDbl(ws.Cells(4, 54).Value)}, 0.0001)
    End Sub

    <Fact>
    Public Sub PChart()
        NewColumns({"Defectives", "Size"}, New Double() {3, 5, 2, 4, 6, 1, 3, 4, 2, 5}, Enumerable.Repeat(50.0, 10).ToArray())
        Submit("P", "txtc1=A   - Defectives", "txtc2=B   - Size")
        ' p-bar +- 3 sqrt(p-bar (1 - p-bar) / n), the lower limit cut at 0.
        NearAll({0.07, 0, 0.07 + 3 * Math.Sqrt(0.07 * 0.93 / 50)}, Limits(Result("P"), 27), 0.0001)
    End Sub

    <Fact>
    Public Sub NPChart()
        NewColumns({"Defectives"}, New Double() {3, 5, 2, 4, 6, 1, 3, 4, 2, 5})
        Submit("NP", "txtc1=A   - Defectives", "txtp1=50")
        NearAll({3.5, 0, 3.5 + 3 * Math.Sqrt(3.5 * 0.93)}, Limits(Result("NP"), 27), 0.0001)
    End Sub

    <Fact>
    Public Sub CChart()
        NewColumns({"Defects"}, New Double() {3, 5, 2, 4, 6, 1, 3, 4, 2, 5})
        Submit("C", "txtc1=A   - Defects")
        NearAll({3.5, 0, 3.5 + 3 * Math.Sqrt(3.5)}, Limits(Result("C"), 27), 0.0001)
    End Sub

    <Fact>
    Public Sub UChart()
        NewColumns({"Defects"}, New Double() {3, 5, 2, 4, 6, 1, 3, 4, 2, 5})
        Submit("U", "txtc1=A   - Defects", "txtp1=50")
        NearAll({0.07, 0, 0.07 + 3 * Math.Sqrt(0.07 / 50)}, Limits(Result("U"), 27), 0.0001)
    End Sub

    <Fact>
    Public Sub MovingAverage()
        NewColumns({"Weight"}, W)
        Submit("Moving Average", Var, "txtp1=4", "txtp4=2")
        ' The moving average of the subgroup means 10.5125 and 9.12.
        Dim ws As Excel.Worksheet = Result("Moving Average")
        Assert.Equal({10.5125, (10.5125 + 9.12) / 2}, {CDbl(ws.Cells(2, 28).Value), CDbl(ws.Cells(3, 28).Value)})
    End Sub

    <Fact>
    Public Sub EWMA()
        NewColumns({"Weight"}, W)
        Submit("EWMA", Var, "txtp1=4", "txtp4=0.2")
        ' z1 = 0.2 x1 + 0.8 X-double-bar, z2 = 0.2 x2 + 0.8 z1.
        Dim ws As Excel.Worksheet = Result("EWMA")
        Near(0.2 * 10.5125 + 0.8 * 10.0125, CDbl(ws.Cells(2, 28).Value), 0.000001)
        Near(0.2 * 9.12 + 0.8 * (0.2 * 10.5125 + 0.8 * 10.0125), CDbl(ws.Cells(3, 28).Value), 0.000001)
    End Sub

    <Fact>
    Public Sub EWMAOfUnequalSubgroupsWeighsEachSubgroupBySize()
        Dim ys As New List(Of Double), gs As New List(Of Double)
        Dim sizes As Integer() = {2, 4, 2, 4, 2, 4}
        For s As Integer = 0 To sizes.Length - 1
            For k As Integer = 1 To sizes(s)
                ys.Add(10 + 0.1 * ((s + k) Mod 3)) : gs.Add(s + 1)
            Next
        Next
        NewColumns({"Weight", "Group"}, ys.ToArray(), gs.ToArray())
        Submit("EWMA", Var, "txtc2=B   - Group", "txtp2=10", "txtp3=1", "txtp4=0.2")
        ' Half-widths 0.2 sqrt(1 / 2) at point 1 and 0.2 sqrt(1 / 4 + 0.64 / 2) at point 2.
        Dim ws As Excel.Worksheet = Result("EWMA")
        Dim h1 As Double = CDbl(ws.Cells(2, 31).Value) - CDbl(ws.Cells(2, 29).Value)
        Dim h2 As Double = CDbl(ws.Cells(3, 31).Value) - CDbl(ws.Cells(3, 29).Value)
        Assert.Equal(Math.Sqrt(0.57 / 0.5), h2 / h1, 4)
    End Sub

    <Fact>
    Public Sub BoxCoxTransformation()
        NewColumns({"Weight"}, New Double() {4, 9, 16, 25, 36})
        Submit("Box-Cox Transformation", Var, "txtp2=0.5")
        Dim ws As Excel.Worksheet = Result("BoxCox")
        Assert.Equal({2.0, 3.0, 6.0}, {CDbl(ws.Cells(2, 7).Value), CDbl(ws.Cells(3, 7).Value), CDbl(ws.Cells(6, 7).Value)})
    End Sub

    <Fact>
    Public Sub DefineTestsChangesWhichPointsAChartFlags()
        ' Five points above the centre line, then five below: test 2 flags the fifth of each run
        ' only when its K is 5 (the usual K is 9).
        Dim saved As String = GetSetting("ALDERIO", "DEFINE", "TESTS")
        Try
            Dim data As Excel.Worksheet = NewColumns({"Weight"}, New Double() {11, 11, 11, 11, 11, 9, 9, 9, 9, 9})
            Submit("Define Tests", "txtp2=9")
            Submit("I-MR", Var, "ck1=false", "ck2=true")
            Assert.Null(Result("I-MR").Cells(1, 7).Value)
            Submit("Define Tests", "txtp2=5")
            Assert.Equal("3>5>6>14>2>4>15>8", GetSetting("ALDERIO", "DEFINE", "TESTS"))
            data.Activate()
            Submit("I-MR", Var, "ck1=false", "ck2=true")
            Assert.Equal("Test 2 failed at: 5, 10", CStr(Result("I-MR").Cells(1, 7).Value))
        Finally
            SaveSetting("ALDERIO", "DEFINE", "TESTS", If(saved = "", "3>9>6>14>2>4>15>8", saved))
        End Try
    End Sub

    <Fact>
    Public Sub CapabilityNormal()
        NewColumns({"Weight"}, W)
        Submit("Capability Analysis (Normal)", Var, "txtp1=4", "txtp2=7", "txtp3=13", "cb1=Rbar")
        ' Within sigma R-bar / d2 = 1.944 / 2.059: Cp = 6 / (6 sigma), Cpk = (13 - 10.0125) / (3 sigma).
        Dim ws As Excel.Worksheet = Result("CapabilityN")
        Near(6 / (6 * 1.944 / 2.059), ValueBeside(ws, "Cp"), 0.002)
        Near((13 - 10.0125) / (3 * 1.944 / 2.059), ValueBeside(ws, "Cpk"), 0.002)
    End Sub

    <Fact>
    Public Sub CapabilityNormalOfEqualValuesOnALimitDrawsOneBin()
        NewColumns({"Weight"}, New Double() {10, 10, 10, 10, 10, 10, 10, 10})
        Submit("Capability Analysis (Normal)", Var, "txtp2=10")
        Assert.Empty(Messages)
        Assert.NotNull(Result("CapabilityN"))
    End Sub

    <Fact>
    Public Sub CapabilityWithNoSpecificationLimitIsRefusedAndTheDialogStaysOpen()
        NewColumns({"Weight"}, W)
        Dim f As Form = Submit("Capability Analysis (Normal)", Var, "txtp1=4")
        Assert.Equal({"Enter data for 'Lower Spec' or 'Upper Spec'"}, Messages)
        Assert.True(f.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub CapabilityBetweenWithin()
        NewColumns({"Weight"}, W)
        Submit("Capability Analysis (Between/Within)", Var, "txtp1=4", "txtp2=7", "txtp3=13", "cb1=Sbar")
        ' Within: S-bar / c4 = 0.86767 / 0.9213; between: (MR-bar of the means / d2)^2 less
        ' within^2 / 4; total: the root of the sum of both squares.
        Dim ws As Excel.Worksheet = Result("CapabilityBW")
        Dim within As Double = 0.86767 / 0.9213
        Dim between As Double = Math.Sqrt(Math.Max(0, (0.865 / 1.128) ^ 2 - within ^ 2 / 4))
        Near(within, ValueBeside(ws, "Std Dev (Within)"), 0.002)
        Near(between, ValueBeside(ws, "Std Dev (Between)"), 0.002)
        Near(6 / (6 * Math.Sqrt(within ^ 2 + between ^ 2)), ValueBeside(ws, "Cp"), 0.002)
        ' A historical within SD of 0.5 keeps the between part, taken with that within SD.
        NewColumns({"Weight"}, W)
        Submit("Capability Analysis (Between/Within)", Var, "txtp1=4", "txtp2=7", "txtp3=13", "cb1=Sbar", "txtp5=0.5")
        Near(Math.Sqrt((0.865 / 1.128) ^ 2 - 0.5 ^ 2 / 4), ValueBeside(Result("CapabilityBW"), "Std Dev (Between)"), 0.003)
    End Sub

    <Fact>
    Public Sub CapabilityWeibull()
        NewColumns({"Weight"}, W)
        Submit("Capability Analysis (Weibull)", Var, "txtp2=7", "txtp3=13")
        ' Maximum likelihood shape 10.2775, scale 10.4596; Pp = 6 / (x(0.99865) - x(0.00135)),
        ' Ppk = (median - 7) / (median - x(0.00135)) with the Weibull percentiles.
        Dim ws As Excel.Worksheet = Result("CapabilityW")
        Assert.Equal(10.2775, ValueBeside(ws, "Shape"), 3)
        Assert.Equal(0.8487, ValueBeside(ws, "Pp"), 3)
        Assert.Equal(0.6734, ValueBeside(ws, "Ppk"), 3)
    End Sub

    <Fact>
    Public Sub CapabilityBinomial()
        NewColumns({"Defectives", "Size"}, New Double() {3, 5, 2, 4, 6, 1, 3, 4, 2, 5}, Enumerable.Repeat(50.0, 10).ToArray())
        Submit("Capability Analysis (Binomial)", "txtc1=A   - Defectives", "txtc2=B   - Size")
        ' 35 of 500 defective; process Z is the normal quantile of 1 - 0.07.
        Dim ws As Excel.Worksheet = Result("CapabilityB")
        Assert.Equal(0.07, ValueBeside(ws, "Average P"), 4)
        Assert.Equal(1.4758, ValueBeside(ws, "Process Z"), 4)
        ' No defectives: Z and its upper bound have no finite value and stay blank.
        NewColumns({"Defectives", "Size"}, New Double() {0, 0, 0, 0}, New Double() {50, 50, 50, 50})
        Submit("Capability Analysis (Binomial)", "txtc1=A   - Defectives", "txtc2=B   - Size")
        ws = Result("CapabilityB")
        Assert.Equal(0.0183, ValueBeside(ws, "Average P", 3), 4)
        Assert.Equal(2.0907, ValueBeside(ws, "Process Z", 2), 4)
        Assert.Null(ws.Cells(6, 2).Value)
    End Sub

    <Fact>
    Public Sub CapabilityBinomialZIntervalKeepsTheSignOfEachBound()
        NewColumns({"Defectives", "Size"}, New Double() {1, 2, 1, 2}, New Double() {5, 5, 5, 5})
        Submit("Capability Analysis (Binomial)", "txtc1=A   - Defectives", "txtc2=B   - Size")
        ' 6 of 20 defective: the upper bound of P lies above one half, so Z's lower end is negative.
        Dim ws As Excel.Worksheet = Result("CapabilityB")
        Assert.Equal(-0.1077, ValueBeside(ws, "Process Z", 2), 3)
        Assert.Equal(1.18, ValueBeside(ws, "Process Z", 3), 2)
    End Sub

    <Fact>
    Public Sub CapabilityPoisson()
        NewColumns({"Defects"}, New Double() {3, 5, 2, 4, 6, 1, 3, 4, 2, 5})
        Submit("Capability Analysis (Poisson)", "txtc1=A   - Defects", "txtp1=50")
        Assert.Equal(0.07, CDbl(Result("CapabilityP").Cells(3, 1).Value), 4)
    End Sub

    ''' <summary>Five parts (reference 2, 4, 6, 8, 10), three operators, two trials: operator B
    ''' reads 0.1 high and C 0.1 low; every reading is 2 % high.</summary>
    Private Sub GageSheet()
        Dim rows As New System.Collections.Generic.List(Of Object())
        Dim offs As Double() = {0, 0.1, -0.1}
        For p As Integer = 1 To 5
            For o As Integer = 0 To 2
                For t As Integer = 1 To 2
                    rows.Add(New Object() {p, "ABC".Substring(o, 1), Math.Round(2 * p * 1.02 + offs(o) + If(t = 1, 0.01, -0.01), 4), t, 2 * p})
                Next
            Next
        Next
        NewSheet({"Part", "Operator", "Measurement", "Trial", "Reference"}, rows.ToArray())
    End Sub

    <Fact>
    Public Sub GageRunChart()
        GageSheet()
        Submit("Gage Run Chart", "txtc1=A   - Part", "txtc2=B   - Operator", "txtc3=C   - Measurement")
        Dim ws As Excel.Worksheet = Result("GageRun")
        Assert.Equal("Gage Run Chart - Measurement", CStr(ws.ChartObjects(1).Chart.ChartTitle.Text))
    End Sub

    <Fact>
    Public Sub GageRunChartSortsPartsNamedByNumbersAndLetters()
        GageSheet()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        Dim names As Object() = {1, "b", 2, "a", 3}
        For r As Integer = 2 To 31
            ws.Cells(r, 1).Value = names(CInt(ws.Cells(r, 1).Value) - 1)
        Next
        Submit("Gage Run Chart", "txtc1=A   - Part", "txtc2=B   - Operator", "txtc3=C   - Measurement")
        Assert.Empty(Messages)
        Assert.Equal(1, Result("GageRun").ChartObjects().Count)
    End Sub

    <Fact>
    Public Sub GageLinearityAndBias()
        GageSheet()
        Submit("Gage Linearity and Bias Study", "txtc1=A   - Part", "txtc2=E   - Reference", "txtc3=C   - Measurement", "txtp1=10")
        ' The bias is 2 % of the reference: slope 0.02, linearity 0.02 x 10, average bias 0.12.
        Dim ws As Excel.Worksheet = Result("GageLB")
        Assert.Equal(0.02, ValueBeside(ws, "Slope"), 4)
        Assert.Equal(0.2, ValueBeside(ws, "Linearity"), 4)
        Assert.Equal(0.12, ValueBeside(ws, "Average"), 4)
    End Sub

    <Fact>
    Public Sub GageLinearityWithNoProcessVariationTakesTheStudyVariation()
        GageSheet()
        Submit("Gage Linearity and Bias Study", "txtc1=A   - Part", "txtc2=E   - Reference", "txtc3=C   - Measurement")
        ' One-way ANOVA over the parts: part variance (62.424 - 0.00812) / 6 plus repeatability
        ' 0.00812 gives a total SD of 3.2266, study variation 6 x SD = 19.3594.
        Assert.Equal(0.02 * 19.3594, ValueBeside(Result("GageLB"), "Linearity"), 3)
    End Sub

    <Fact>
    Public Sub GageRandR()
        GageSheet()
        Submit("Gage R and R", "txtc1=A   - Part", "txtc2=B   - Operator", "txtc3=C   - Measurement")
        ' Operators add a constant, so the interaction is nil; every cell's two readings differ by
        ' 0.02, so the repeatability mean square is 0.0002 and the operators' is 10 x 0.02 / 2.
        Dim ws As Excel.Worksheet = Result("GageRR")
        Assert.Equal(0.0002, ValueBeside(ws, "Repeatability", 3), 4)
        Assert.Equal(0.1, ValueBeside(ws, "Operator", 3), 4)
    End Sub

    <Fact>
    Public Sub GageRandRWithOneOperatorClampsANegativePartVariance()
        NewSheet({"Part", "Operator", "Measurement"}, {1, "A", 1.0}, {1, "A", 1.2}, {2, "A", 1.1}, {2, "A", 1.1}, {3, "A", 1.2}, {3, "A", 1.0})
        Submit("Gage R and R", "txtc1=A   - Part", "txtc2=B   - Operator", "txtc3=C   - Measurement")
        Assert.Equal(0.0, ValueBeside(Result("GageRR"), "Part-to-Part"), 6)
    End Sub

    <Fact>
    Public Sub AttributeGageStudy()
        ' Eight reference values, 20 trials each: never accepted at the smallest, always at the
        ' largest, six proportions between.
        NewColumns({"Part", "Reference", "Accepted"}, New Double() {1, 2, 3, 4, 5, 6, 7, 8}, _
                   New Double() {-0.05, -0.045, -0.04, -0.035, -0.03, -0.025, -0.02, -0.015}, New Double() {0, 1, 3, 6, 10, 14, 17, 20})
        Submit("Attribute Gage Study", "txtc1=A   - Part", "txtc2=B   - Reference", "txtc3=C   - Accepted", "txtp1=20", "txtp2=-0.02")
        ' AIAG: z of (a + 0.5) / 20 below a half, (a - 0.5) / 20 above, fitted on the reference:
        ' z = 3.2193 + 104.5927 x; bias = -0.02 + 3.2193 / 104.5927, repeatability 5.152 / b / 1.08.
        Dim ws As Excel.Worksheet = Result("GageAtt")
        Assert.Equal(0.0108, ValueBeside(ws, "Bias"), 4)
        Assert.Equal(0.0456, ValueBeside(ws, "Repeatability"), 4)
        ' Against an upper limit acceptance falls with the reference; T keeps the sign of the
        ' repeatability, which is positive.
        NewColumns({"Part", "Reference", "Accepted"}, New Double() {1, 2, 3, 4, 5, 6, 7, 8}, _
                   New Double() {-0.05, -0.045, -0.04, -0.035, -0.03, -0.025, -0.02, -0.015}, New Double() {20, 17, 14, 10, 6, 3, 1, 0})
        Submit("Attribute Gage Study", "txtc1=A   - Part", "txtc2=B   - Reference", "txtc3=C   - Accepted", "txtp1=20", "cb1=Upper limit", "txtp2=-0.03", "cb2=AIAG method")
        Assert.Equal(2.8965, ValueBeside(Result("GageAtt"), "T"), 4)
    End Sub

    <Fact>
    Public Sub AttributeAgreementAnalysis()
        ' Two appraisers rate five samples twice; A agrees with herself on 4 of 5, B on all 5.
        NewSheet({"Rating", "Sample", "Appraiser"}, _
                 {"G", 1, "A"}, {"G", 2, "A"}, {"B", 3, "A"}, {"B", 4, "A"}, {"G", 5, "A"}, _
                 {"G", 1, "A"}, {"G", 2, "A"}, {"B", 3, "A"}, {"B", 4, "A"}, {"B", 5, "A"}, _
                 {"G", 1, "B"}, {"G", 2, "B"}, {"B", 3, "B"}, {"B", 4, "B"}, {"G", 5, "B"}, _
                 {"G", 1, "B"}, {"G", 2, "B"}, {"B", 3, "B"}, {"B", 4, "B"}, {"G", 5, "B"})
        Submit("Attribute Agreement Analysis", "txtc1=A   - Rating", "txtc2=B   - Sample", "txtc3=C   - Appraiser")
        Dim ws As Excel.Worksheet = Result("AAA")
        Assert.Equal(0.8, ValueBeside(ws, "A", 3))
        Assert.Equal(1.0, ValueBeside(ws, "B", 3))
    End Sub

    <Fact>
    Public Sub AttributeAgreementAnalysisKeepsAppraisersWhoseNamesEndAlike()
        ' Appraiser "BA" ends in "A"; A still agrees with herself on 4 of 5 and BA on all 5.
        NewSheet({"Rating", "Sample", "Appraiser"}, _
                 {"G", 1, "A"}, {"G", 2, "A"}, {"B", 3, "A"}, {"B", 4, "A"}, {"G", 5, "A"}, _
                 {"G", 1, "A"}, {"G", 2, "A"}, {"B", 3, "A"}, {"B", 4, "A"}, {"B", 5, "A"}, _
                 {"G", 1, "BA"}, {"G", 2, "BA"}, {"B", 3, "BA"}, {"B", 4, "BA"}, {"G", 5, "BA"}, _
                 {"G", 1, "BA"}, {"G", 2, "BA"}, {"B", 3, "BA"}, {"B", 4, "BA"}, {"G", 5, "BA"})
        Submit("Attribute Agreement Analysis", "txtc1=A   - Rating", "txtc2=B   - Sample", "txtc3=C   - Appraiser")
        Dim ws As Excel.Worksheet = Result("AAA")
        Assert.Equal(0.8, ValueBeside(ws, "A", 3))
        Assert.Equal(1.0, ValueBeside(ws, "BA", 3))
    End Sub

    <Fact>
    Public Sub CapabilityShowsZAndPercentages()
        ' Pooled sigma 0.89302 / c4 0.98348: Z-USL (11 - 10.0125) / 0.90802 = 1.0875, Z-LSL 1.1151,
        ' Z-Bench the normal quantile of the total 27.081 %; 13.840 % expected above the USL.
        NewColumns({"Weight"}, W)
        Submit("Capability Analysis (Normal)", Var, "txtp1=4", "txtp2=9", "txtp3=11", "cb3=Z & Sigma", "cb4=Percentage")
        Dim ws As Excel.Worksheet = Result("CapabilityN")
        NearAll({0.6104, 1.0875, 1.1151}, {ValueBeside(ws, "Z"), ValueBeside(ws, "Z-USL"), ValueBeside(ws, "Z-LSL")}, 0.0002)
        Near(13.8401, ValueBeside(ws, "%>USL", 3), 0.0002)
    End Sub

    <Fact>
    Public Sub CapabilityRateChartsPlotEachSampleAtItsSize()
        ' Sizes differ: 14 defectives in 205 units, 6.8293 % on average; each DPU sits at its size.
        Dim data As Excel.Worksheet = NewColumns({"Defects", "Size"}, New Double() {3, 5, 2, 4}, New Double() {50, 60, 40, 55})
        Submit("Capability Analysis (Binomial)", "txtc1=A   - Defects", "txtc2=B   - Size")
        Dim rate As Excel.Chart = CType(Result("CapabilityB").ChartObjects(3), Excel.ChartObject).Chart
        NearAll({6.8293, 6.8293, 6.8293, 6.8293}, CType(rate.SeriesCollection(2), Excel.Series).ValueList(), 0.0001)
        data.Activate()
        Submit("Capability Analysis (Poisson)", "txtc1=A   - Defects", "txtc2=B   - Size")
        rate = CType(Result("CapabilityP").ChartObjects(3), Excel.ChartObject).Chart
        Assert.Equal({50.0, 60, 40, 55}, CType(rate.SeriesCollection(1), Excel.Series).XValueList())
        NearAll({0.06, 0.083333, 0.05, 0.072727}, CType(rate.SeriesCollection(1), Excel.Series).ValueList(), 0.000001)
    End Sub

    <Fact>
    Public Sub GageStudiesOnUnbalancedDataSaySoAndAddNoSheet()
        GageSheet()
        CType(App.ActiveSheet, Excel.Worksheet).Range("A31:E31").Delete()
        Dim n As Integer = App.ActiveWorkbook.Sheets.Count
        Submit("Gage Run Chart", "txtc1=A   - Part", "txtc2=B   - Operator", "txtc3=C   - Measurement")
        Assert.Equal({"Design unbalanced"}, Messages)
        Submit("Gage R and R", "txtc1=A   - Part", "txtc2=B   - Operator", "txtc3=C   - Measurement")
        Assert.Equal({"Design must be balanced and with replicates"}, Messages)
        Assert.Equal(n, App.ActiveWorkbook.Sheets.Count)
    End Sub

    <Fact>
    Public Sub GageLinearityPlotsEachAverageBiasAtItsReference()
        ' Rows in falling reference order: average bias 0.025 at 2, 0.05 at 4 and 0.15 at 6.
        NewColumns({"Part", "Reference", "Measurement"}, New Double() {3, 3, 2, 2, 1, 1}, New Double() {6, 6, 4, 4, 2, 2}, New Double() {6.2, 6.1, 4.1, 4, 2.05, 2})
        Submit("Gage Linearity and Bias Study", "txtc1=A   - Part", "txtc2=B   - Reference", "txtc3=C   - Measurement", "txtp1=10")
        Dim ave As Excel.Series = CType(Result("GageLB").ChartObjects(1), Excel.ChartObject).Chart.SeriesCollection(2)
        Assert.Equal({2.0, 2, 4, 4, 6, 6}, ave.XValueList())
        NearAll({0.025, 0.025, 0.05, 0.05, 0.15, 0.15}, ave.ValueList(), 0.000001)
    End Sub

End Class
