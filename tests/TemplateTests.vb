Imports Excel = Microsoft.Office.Interop.Excel

Public Class TemplateTests

    ''' <summary>Clicks the menu button as the user would and returns the sheet the tool wrote.</summary>
    Private Function Click(ByVal caption As String) As Excel.Worksheet
        ' A fresh sheet is made active first, so each tool starts from an active sheet, and the
        ' sheet returned is whichever one the tool leaves active.
        NewSheet({"x"})
        MenuButton(caption).Execute()
        Return App.ActiveSheet
    End Function

    <Theory>
    <InlineData("Hypothesis Test", "HTest(", 10, 1, "1-Sample t-Test")>
    <InlineData("Project Charter", "Project Charter(", 10, 1, "Problem Statement")>
    <InlineData("SIPOC", "SIPOC(", 1, 3, "Process")>
    <InlineData("Fishbone (Manufacturing)", "Fishbone_M(", 33, 32, "Machine")>
    <InlineData("Fishbone (Service)", "Fishbone_S(", 5, 20, "Policies")>
    <InlineData("Data Collection Plan", "Data Collection Plan(", 3, 3, "Operational Definition")>
    <InlineData("Value Add Analysis", "Value Add(", 3, 5, "Non-Value Add (NVA) Time")>
    <InlineData("Waste Analysis", "Waste Analysis(", 3, 5, "Waiting")>
    <InlineData("5S Audit", "5S Audit(", 17, 1, "Standardise")>
    <InlineData("Prioritising Solutions", "Solutions(", 3, 7, "Score")>
    <InlineData("FMEA", "FMEA(", 3, 9, "RPN")>
    <InlineData("HFMEA", "HFMEA(", 3, 6, "Hazard Score")>
    <InlineData("Takt Time Calculator", "Takt Time(", 13, 3, "Takt Time (minutes per unit)")>
    <InlineData("Control Plan", "Control Plan(", 3, 12, "Reaction Plan")>
    <InlineData("Project Report", "Project Report(", 5, 1, "Define")>
    Public Sub TemplateWritesItsSheetWithItsHeadings(ByVal caption As String, ByVal sheetName As String, ByVal r As Integer, ByVal c As Integer, ByVal heading As String)
        ' Each data row gives the caption, the prefix of the new sheet's name, and one heading
        ' cell by row and column.
        Dim ws As Excel.Worksheet = Click(caption)
        Assert.StartsWith(sheetName, ws.Name)
        Assert.Equal(heading, ws.Cells(r, c).Value)
    End Sub

    <Fact>
    Public Sub ExampleDataWritesEverySetInItsOwnColumn()
        Dim ws As Excel.Worksheet = Click("Data (Example)")
        Assert.StartsWith("Data(", ws.Name)
        Assert.Equal({"Missing", "Marketing", "Products", "Thickness", "Organism", "Temperature", "Chamber2"},
                     {1, 9, 10, 11, 12, 13, 93}.Select(Function(c) CStr(ws.Cells(1, c).Value)).ToArray())
        ' Column 12's set ends at row 19 with 155, eighteen values under its header. The empty row
        ' 20 shows no further data is written into that column.
        Assert.Equal(155, CDbl(ws.Cells(19, 12).Value))
        Assert.Null(ws.Cells(20, 12).Value)
    End Sub

    <Fact>
    Public Sub SigmaCalculatorAdvancedUsesThePrefilledShift()
        ' 20 defects in 100 units of 10 opportunities: DPU 0.2, DPMO 20000, sigma NORMSINV(0.98) + 1.5.
        Dim ws As Excel.Worksheet = Click("Sigma Calculator")
        ' Rows 20 to 22 of column D take units, opportunities per unit and defects. With automatic
        ' calculation the formulas update on each write, so results can be read straight after.
        ws.Cells(20, 4).Value = 100
        ws.Cells(21, 4).Value = 10
        ws.Cells(22, 4).Value = 20
        Assert.Equal(0.2, CDbl(ws.Cells(28, 4).Value), 6)
        Assert.Equal(20000, CDbl(ws.Cells(29, 4).Value), 6)
        ' 1 - 20000 / 1000000 = 0.98, NORMSINV(0.98) = 2.0537, and adding the 1.5 shift gives
        ' 3.5537.
        Assert.Equal(3.5537, CDbl(ws.Cells(30, 4).Value), 4)
    End Sub

    <Fact>
    Public Sub FMEARiskPriorityNumberIsSeverityTimesOccurrenceTimesDetection()
        Dim ws As Excel.Worksheet = Click("FMEA")
        ws.Cells(4, 4).Value = 8
        ws.Cells(4, 6).Value = 3
        ws.Cells(4, 8).Value = 5
        ' 8 × 3 × 5 = 120 in column 9. Row 5, with no scores entered, reads as empty text rather
        ' than 0.
        Assert.Equal(120, CDbl(ws.Cells(4, 9).Value))
        Assert.Equal("", CStr(ws.Cells(5, 9).Value))
    End Sub

    <Fact>
    Public Sub HFMEAHazardScoreIsSeverityTimesProbability()
        Dim ws As Excel.Worksheet = Click("HFMEA")
        ws.Cells(4, 4).Value = 3
        ws.Cells(4, 5).Value = 4
        ' 3 × 4 = 12, one score per row from the two inputs beside it.
        Assert.Equal(12, CDbl(ws.Cells(4, 6).Value))
    End Sub

    <Fact>
    Public Sub TaktTimeIsNetAvailableTimeOverDemand()
        Dim ws As Excel.Worksheet = Click("Takt Time Calculator")
        ws.Cells(6, 4).Value = 480
        ws.Cells(7, 4).Value = 30
        ws.Cells(8, 4).Value = 2
        ws.Cells(9, 4).Value = 450
        ' Net available time (480 - 30) × 2 = 900 goes in row 12, and 900 divided by demand 450
        ' gives 2 in row 13. Row 14 is 60 times row 13.
        Assert.Equal(900, CDbl(ws.Cells(12, 4).Value))
        Assert.Equal(2, CDbl(ws.Cells(13, 4).Value))
        Assert.Equal(120, CDbl(ws.Cells(14, 4).Value))
    End Sub

    <Fact>
    Public Sub ValueAddAnalysisGivesEachKindsShareOfTheTotalTime()
        Dim ws As Excel.Worksheet = Click("Value Add Analysis")
        ws.Cells(4, 3).Value = 10
        ws.Cells(5, 4).Value = 5
        ws.Cells(6, 5).Value = 25
        ' The three kinds are entered in columns C, D and E on separate rows. Their total 40 goes
        ' in row 24 of column F, and rows 26 and 28 give 10 / 40 = 0.25 and 25 / 40 = 0.625.
        Assert.Equal(40, CDbl(ws.Cells(24, 6).Value))
        Assert.Equal(0.25, CDbl(ws.Cells(26, 3).Value), 6)
        Assert.Equal(0.625, CDbl(ws.Cells(28, 3).Value), 6)
    End Sub

    <Fact>
    Public Sub WasteAnalysisTotalsEachStepAndEachWaste()
        Dim ws As Excel.Worksheet = Click("Waste Analysis")
        ws.Cells(4, 3).Value = 2
        ws.Cells(4, 5).Value = 1
        ws.Cells(5, 3).Value = 3
        ' Row 4 sums across to 2 + 1 = 3 in column K, and column C sums down to 2 + 3 = 5 in row
        ' 24.
        Assert.Equal(3, CDbl(ws.Cells(4, 11).Value))
        Assert.Equal(5, CDbl(ws.Cells(24, 3).Value))
    End Sub

    <Fact>
    Public Sub FiveSAuditSumsEachSAndTheWholeScore()
        Dim ws As Excel.Worksheet = Click("5S Audit")
        For r As Integer = 5 To 8
            ' Rows 5 to 8 get 2, 3, 4 and 5, which the first S sums to 14 in column F.
            ws.Cells(r, 4).Value = r - 3
        Next
        ws.Cells(24, 4).Value = 5
        Assert.Equal(14, CDbl(ws.Cells(5, 6).Value))
        ' Adding 5 at row 24 gives a whole score of 19, and 0.19 is 19 over 100.
        Assert.Equal(19, CDbl(ws.Cells(25, 4).Value))
        Assert.Equal(0.19, CDbl(ws.Cells(26, 4).Value), 6)
    End Sub

    <Fact>
    Public Sub PrioritisingSolutionsWeighsTheCriteriaAndRanksTheScores()
        Dim ws As Excel.Worksheet = Click("Prioritising Solutions")
        ws.Cells(4, 3).Value = 2
        ws.Cells(5, 3).Value = 5 : ws.Cells(5, 4).Value = 3 : ws.Cells(5, 5).Value = 4 : ws.Cells(5, 6).Value = 2
        ws.Cells(6, 3).Value = 1 : ws.Cells(6, 4).Value = 5 : ws.Cells(6, 5).Value = 5 : ws.Cells(6, 6).Value = 5
        ' Column C carries weight 2 from row 4 and the other criteria count once: 5 × 2 + 3 + 4 +
        ' 2 = 19 and 1 × 2 + 5 + 5 + 5 = 17. The first solution therefore ranks 1.
        Assert.Equal(19, CDbl(ws.Cells(5, 7).Value))
        Assert.Equal(17, CDbl(ws.Cells(6, 7).Value))
        Assert.Equal(1, CDbl(ws.Cells(5, 8).Value))
        Assert.Equal(2, CDbl(ws.Cells(6, 8).Value))
    End Sub

    <Fact>
    Public Sub HypothesisTestChiSquareOfOneSDGivesTheTailTheAlternativeNames()
        ' s 2.5, n 20, sigma 2: (n-1)s^2/sigma^2 = 29.6875 on 19 DoF, right tail 0.0559.
        Dim ws As Excel.Worksheet = Click("Hypothesis Test")
        ws.Cells(52, 2).Value = 2.5
        ws.Cells(53, 2).Value = 20
        ws.Cells(54, 2).Value = 2
        Assert.Equal(29.6875, CDbl(ws.Cells(52, 9).Value), 4)
        ' The two-sided P doubles the smaller tail, 2 × 0.0559. Rows 52 and 53 of column G bound
        ' sigma, and 13.3329 is 3.6514 squared.
        Assert.Equal(0.1118, CDbl(ws.Cells(54, 9).Value), 4)
        Assert.Equal(1.9012, CDbl(ws.Cells(52, 7).Value), 4)
        Assert.Equal(3.6514, CDbl(ws.Cells(53, 7).Value), 4)
        Assert.Equal(13.3329, CDbl(ws.Cells(55, 7).Value), 4)
        ' Greater than keeps only the right tail, so the P value halves.
        ws.Cells(55, 2).Value = "Greater than"
        Assert.Equal(0.0559, CDbl(ws.Cells(54, 9).Value), 4)
    End Sub
End Class
