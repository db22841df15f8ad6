' Reads a data column from a worksheet, runs a capability analysis through cls1 and lays the
' results and chart data out on a new sheet. PMACapabilityW handles measured values under a
' Weibull fit, and PMACapabilityB handles defective counts against sample sizes under a binomial
' model. Both subs take the same path: they read the values and the variable name, get a
' fixed-index output array from cls1, and write labels and then values, skipping any entry equal
' to 1.0E+99. Next they write the chart series into far-right columns, and then draw charts that
' find those columns by letter. A runtime error anywhere jumps to the handler, which shows one
' generic message and leaves the sheet as far as it got.
Imports Microsoft.Office.Interop

Partial Module modMain

    ''' <summary>
    ''' LSL, USL, Target and Tolerance arrive as text and go to cls1 unparsed. DisplayC chooses the
    ''' labels of rows 3 to 5 in the capability block, and DisplayP chooses between PPM and percent
    ''' labels.
    ''' </summary>
    Sub PMACapabilityW(ByVal aWS As Excel.Worksheet, ByVal txtVariable As String, ByVal LSL As String, ByVal USL As String, ByVal HistShape As String, ByVal Target As String, ByVal Tolerance As String, ByVal DisplayC As String, ByVal DisplayP As String)
        Dim iDecimal As Integer
        Dim adValues() As Double
        Dim strVariableName As String
        Dim CapabilityOutput() As Double
        Dim WS2 As Excel.Worksheet
        Dim dDataValues() As Double, dYLSL() As Double, dYUSL() As Double, X1LSL() As Double, X2LSL() As Double, X1USL() As Double, X2USL() As Double
        Dim k As Integer, i As Integer
        On Error GoTo ErrorHandler

        ' The decimal count read here rounds only some outputs below. With 2, a value of 1.2345 is
        ' written as 1.23. The rest are written at full precision.
        iDecimal = GetDecimal()
        ' Only the first three characters of txtVariable are used as the column key. A shorter
        ' string makes Substring throw, and that ends in the error handler.
        adValues = ReadDouble(aWS, txtVariable.Substring(0, 3))
        strVariableName = ReadName(aWS, txtVariable.Substring(0, 3), 1)

        ' CapabilityOutput comes back filled by position, and everything below depends on that
        ' order. Index 1 is USL, 2 Target, 3 LSL, 4 Mean, 5 N, 6 Shape and 7 Scale. Index 8 and 9
        ' are the first two capability figures, and the cm and cl entries are the rows below them.
        ' The cg, 13 and 14 entries are observed performance, and 15 to 17 are expected
        ' performance.
        cls1.CapabilityWeibullOutput(adValues, USL, LSL, Target, Tolerance, HistShape, DisplayC, DisplayP, CapabilityOutput)

        If WS2 Is Nothing Then WS2 = AddSheet("CapabilityW", 13.57, 13.57, 13.57, 13.57, 13.57, 13.57, 8.43, 8.43, 8.43, 8.43, 8.43, 8.43)
        DV(WS2, 1, 1, "Capability Analysis (Weibull): " & strVariableName, 2, False, 8, False)
        DV(WS2, 2, 1, "Process Stats", 2, False, 8, False)
        DV(WS2, 2, 4, "Overall Capability", 2, False, 8, False)
        DV(WS2, 10, 1, "Observed Perf", 2, False, 8, False)
        DV(WS2, 10, 4, "Expected Perf", 2, False, 8, False)
        DV(WS2, 3, 1, "USL", 1, False, 8, False)
        DV(WS2, 4, 1, "Target", 1, False, 8, False)
        DV(WS2, 5, 1, "LSL", 1, False, 8, False)
        DV(WS2, 6, 1, "Mean", 1, False, 8, False)
        DV(WS2, 7, 1, "Sample N", 1, False, 8, False)
        DV(WS2, 8, 1, "Shape", 1, False, 8, False)
        DV(WS2, 9, 1, "Scale", 1, False, 8, False)
        ' Any other DisplayC value leaves rows 3 to 5 of column D unlabelled, though their values
        ' are still written.
        If DisplayC = "Pp" Then
            DV(WS2, 3, 4, "Pp", 1, False, 8, False)
            DV(WS2, 4, 4, "PPU", 1, False, 8, False)
            DV(WS2, 5, 4, "PPL", 1, False, 8, False)
        ElseIf DisplayC = "Z & Sigma" Then
            DV(WS2, 3, 4, "Z", 1, False, 8, False)
            DV(WS2, 4, 4, "Z-USL", 1, False, 8, False)
            DV(WS2, 5, 4, "Z-LSL", 1, False, 8, False)
        End If
        DV(WS2, 6, 4, "Ppk", 1, False, 8, False)

        If DisplayP = "Parts per million" Then
            DV(WS2, 11, 1, "PPM<LSL", 1, False, 8, False)
            DV(WS2, 12, 1, "PPM>USL", 1, False, 8, False)
            DV(WS2, 13, 1, "PPM Total", 1, False, 8, False)
            DV(WS2, 11, 4, "PPM<LSL", 1, False, 8, False)
            DV(WS2, 12, 4, "PPM>USL", 1, False, 8, False)
            DV(WS2, 13, 4, "PPM Total", 1, False, 8, False)
        Else
            DV(WS2, 11, 1, "%<LSL", 1, False, 8, False)
            DV(WS2, 12, 1, "%>USL", 1, False, 8, False)
            DV(WS2, 13, 1, "% Total", 1, False, 8, False)
            DV(WS2, 11, 4, "%<LSL", 1, False, 8, False)
            DV(WS2, 12, 4, "%>USL", 1, False, 8, False)
            DV(WS2, 13, 4, "% Total", 1, False, 8, False)
        End If
        ' An entry equal to 1.0E+99 leaves its cell blank instead of printing the number. USL,
        ' Target, LSL, N and the observed performance figures are written unrounded.
        If CapabilityOutput(1) <> 1.0E+99 Then DV(WS2, 3, 2, CStr(CapabilityOutput(1)), 3, False, 8, False)
        If CapabilityOutput(2) <> 1.0E+99 Then DV(WS2, 4, 2, CStr(CapabilityOutput(2)), 3, False, 8, False)
        If CapabilityOutput(3) <> 1.0E+99 Then DV(WS2, 5, 2, CStr(CapabilityOutput(3)), 3, False, 8, False)
        If CapabilityOutput(4) <> 1.0E+99 Then DV(WS2, 6, 2, CStr(Math.Round(CapabilityOutput(4), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(5) <> 1.0E+99 Then DV(WS2, 7, 2, CStr(CapabilityOutput(5)), 3, False, 8, False)
        If CapabilityOutput(6) <> 1.0E+99 Then DV(WS2, 8, 2, CStr(Math.Round(CapabilityOutput(6), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(7) <> 1.0E+99 Then DV(WS2, 9, 2, CStr(Math.Round(CapabilityOutput(7), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(8) <> 1.0E+99 Then DV(WS2, 3, 5, CStr(Math.Round(CapabilityOutput(8), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(9) <> 1.0E+99 Then DV(WS2, 4, 5, CStr(Math.Round(CapabilityOutput(9), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(cm) <> 1.0E+99 Then DV(WS2, 5, 5, CStr(Math.Round(CapabilityOutput(cm), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(cl) <> 1.0E+99 Then DV(WS2, 6, 5, CStr(Math.Round(CapabilityOutput(cl), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(cg) <> 1.0E+99 Then DV(WS2, 11, 2, CStr(CapabilityOutput(cg)), 3, False, 8, False)
        If CapabilityOutput(13) <> 1.0E+99 Then DV(WS2, 12, 2, CStr(CapabilityOutput(13)), 3, False, 8, False)
        If CapabilityOutput(14) <> 1.0E+99 Then DV(WS2, 13, 2, CStr(CapabilityOutput(14)), 3, False, 8, False)
        If CapabilityOutput(15) <> 1.0E+99 Then DV(WS2, 11, 5, CStr(Math.Round(CapabilityOutput(15), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(16) <> 1.0E+99 Then DV(WS2, 12, 5, CStr(Math.Round(CapabilityOutput(16), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(17) <> 1.0E+99 Then DV(WS2, 13, 5, CStr(Math.Round(CapabilityOutput(17), iDecimal)), 3, False, 8, False)

        FormatBorder(WS2, 1, 1, 6, 1, 44, False, False)
        FormatBorder(WS2, 2, 1, 3, 8, 2, False, False)
        FormatBorder(WS2, 2, 4, 3, 8, 2, False, False)
        FormatBorder(WS2, 10, 1, 3, 5, 2, False, False)
        FormatBorder(WS2, 10, 4, 3, 5, 2, False, False)

        ' The fitted shape and scale (entries 6 and 7) must come from the analysis above, so this
        ' call cannot move before it. The nine ByRef arrays are filled here and written to columns
        ' AA to AG.
        cls1.CapWChartOutput(adValues, CapabilityOutput(6), CapabilityOutput(7), LSL, USL, Target, X1LSL, X2LSL, dYLSL, dDataValues, dYUSL, X1USL, X2USL)
        DV(WS2, 1, 27, "Class", 0, False, 8, False)
        DV(WS2, 1, 28, "Frequency", 0, False, 8, False)
        DV(WS2, 1, 29, "Weibull", 0, False, 8, False)
        DV(WS2, 1, 30, "Y", 0, False, 8, False)
        DV(WS2, 1, 31, "LSL=" & LSL, 0, False, 8, False)
        DV(WS2, 1, 32, "USL=" & USL, 0, False, 8, False)
        DV(WS2, 1, 33, "Target=" & Target, 0, False, 8, False)
        ' X1LSL sets the row count for the first three series, and dDataValues sets it for the
        ' last four. The two may differ in length. Loops start at 1, so element 0 of every array
        ' is never written.
        For i = 1 To UBound(X1LSL)
            DV(WS2, i + 1, 27, CStr(X1LSL(i)), 0, False, 8, False)
            DV(WS2, i + 1, 28, CStr(X2LSL(i)), 0, False, 8, False)
            If dYLSL(i) <> 1.0E+99 Then DV(WS2, i + 1, 29, CStr(dYLSL(i)), 0, False, 8, False)
        Next
        For k = 1 To UBound(dDataValues)
            DV(WS2, k + 1, 30, CStr(dDataValues(k)), 0, False, 8, False)
            If dYUSL(k) <> 1.0E+99 Then DV(WS2, k + 1, 31, CStr(dYUSL(k)), 0, False, 8, False)
            If X1USL(k) <> 1.0E+99 Then DV(WS2, k + 1, 32, CStr(X1USL(k)), 0, False, 8, False)
            If X2USL(k) <> 1.0E+99 Then DV(WS2, k + 1, 33, CStr(X2USL(k)), 0, False, 8, False)
        Next

        ' The chart reads its series by column letter, so moving any of the writes above to a
        ' different column would require changing these letters too.
        PlotCapability("AA", "AB", "AH", "AC", "AD", "AE", "AF", "AG", False, "Capability Analysis (Weibull) - " & strVariableName, 0, 14, 1, WS2)
        Exit Sub
ErrorHandler:
123:
        MsgBox("Cannot proceed with data provided")
    End Sub

    ''' <summary>
    ''' Each count in the variable column is compared with a sample size. That size comes either
    ''' from a second column or, when txtSubgroup is empty, from the single Subgroup_Size value.
    ''' </summary>
    Sub PMACapabilityB(ByVal aWS As Excel.Worksheet, ByVal txtVariable As String, ByVal txtSubgroup As String, ByVal Subgroup_Size As String, ByVal HistP As String, ByVal Target As String)
        Dim iDecimal As Integer
        Dim adValues() As Double
        Dim adSubgroup() As Double
        Dim strVariableName As String
        Dim strSubgroupName As String
        Dim k As Integer, i As Integer
        Dim CapabilityOutput() As Double
        Dim WS2 As Excel.Worksheet
        Dim adAve() As Double, adLSL() As Double, adUSL() As Double, adTotal() As Double
        Dim dDataValues() As Double, adLSLY() As Double
        Dim adRateX1() As Double, adRateX2() As Double, adRateYLSL() As Double, adRateYUSL() As Double
        Dim BXAdj() As Double, BYExp() As Double, BYObs() As Double, BYLabel() As String
        Dim j As Integer
        Dim m As Integer
        On Error GoTo ErrorHandler

        iDecimal = GetDecimal()
        adValues = ReadDouble(aWS, txtVariable.Substring(0, 3))
        strVariableName = ReadName(aWS, txtVariable.Substring(0, 3), 1)

        If txtSubgroup <> "" Then
            adSubgroup = ReadDouble(aWS, txtSubgroup.Substring(0, 3))
            strSubgroupName = ReadName(aWS, txtSubgroup.Substring(0, 3), 1)
        Else
            ' ReDim gives the size array the same upper bound as the data. Every used element gets
            ' the constant, for example 50 when Subgroup_Size is "50". Text that is not numeric
            ' makes CDbl throw and goes to the handler.
            ReDim adSubgroup(UBound(adValues))
            For j = 1 To UBound(adSubgroup)
                adSubgroup(j) = CDbl(Subgroup_Size)
            Next
        End If

        ' A count above its sample size, such as 12 defectives out of 10, is rejected before any
        ' output is made. The jump then shows the handler's message after this one.
        For i = 1 To UBound(adValues)
            If adValues(i) > adSubgroup(i) Then
                MsgBox("Variable must be <= sample size")
                GoTo ErrorHandler
            End If
        Next

        ' Entries 1 to 3 fill the Average P row, 4 to 6 % Defective and 7 to 9 PPM Defective, each
        ' as value, lower and upper bound. Entry 13 is the target, and the cm, cl and cg entries
        ' fill the Process Z row.
        cls1.CapabilityBOutput(adValues, adSubgroup, Target, HistP, CapabilityOutput)

        If WS2 Is Nothing Then WS2 = AddSheet("CapabilityB", 13.57, 13.57, 13.57, 13.57, 13.57, 13.57, 8.43, 8.43, 8.43, 8.43, 8.43, 8.43)
        DV(WS2, 1, 1, "Capability Analysis (Binomial): " & strVariableName, 2, False, 8, False)
        DV(WS2, 3, 1, "Average P", 1, False, 8, False)
        DV(WS2, 4, 1, "% Defective", 1, False, 8, False)
        DV(WS2, 5, 1, "PPM Defective", 1, False, 8, False)
        DV(WS2, 6, 1, "Process Z", 1, False, 8, False)

        DV(WS2, 2, 2, "Value", 1, False, 8, False)
        DV(WS2, 2, 3, "95% CI - Lower", 1, False, 8, False)
        DV(WS2, 2, 4, "95% CI - Upper", 1, False, 8, False)
        DV(WS2, 2, 5, "Target", 1, False, 8, False)

        ' Outputs 1 to 9 are written without the sentinel check. The Z outputs 10 to 12 and
        ' output 13 (Target) may be missing.
        DV(WS2, 3, 2, CStr(Math.Round(CapabilityOutput(1), iDecimal)), 3, False, 8, False)
        DV(WS2, 3, 3, CStr(Math.Round(CapabilityOutput(2), iDecimal)), 3, False, 8, False)
        DV(WS2, 3, 4, CStr(Math.Round(CapabilityOutput(3), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(13) <> 1.0E+99 Then DV(WS2, 3, 5, CStr(Math.Round(CapabilityOutput(13), iDecimal)), 3, False, 8, False)

        DV(WS2, 4, 2, CStr(Math.Round(CapabilityOutput(4), iDecimal)), 3, False, 8, False)
        DV(WS2, 4, 3, CStr(Math.Round(CapabilityOutput(5), iDecimal)), 3, False, 8, False)
        DV(WS2, 4, 4, CStr(Math.Round(CapabilityOutput(6), iDecimal)), 3, False, 8, False)

        DV(WS2, 5, 2, CStr(Math.Round(CapabilityOutput(7), iDecimal)), 3, False, 8, False)
        DV(WS2, 5, 3, CStr(Math.Round(CapabilityOutput(8), iDecimal)), 3, False, 8, False)
        DV(WS2, 5, 4, CStr(Math.Round(CapabilityOutput(9), iDecimal)), 3, False, 8, False)

        If CapabilityOutput(cm) <> 1.0E+99 Then DV(WS2, 6, 2, CStr(Math.Round(CapabilityOutput(cm), iDecimal)), 3, False, 8, False)
        ' This check uses the absolute value, so an entry of either +1.0E+99 or -1.0E+99 leaves
        ' the cell blank.
        If Math.Abs(CapabilityOutput(cl)) <> 1.0E+99 Then DV(WS2, 6, 3, CStr(Math.Round(CapabilityOutput(cl), iDecimal)), 3, False, 8, False)
        If CapabilityOutput(cg) <> 1.0E+99 Then DV(WS2, 6, 4, CStr(Math.Round(CapabilityOutput(cg), iDecimal)), 3, False, 8, False)

        FormatBorder(WS2, 1, 1, 6, 1, 44, False, False)
        FormatBorder(WS2, 2, 1, 6, 6, 2, False, False)

        cls1.CapabilityBPlotOutput(adValues, adSubgroup, Target, HistP, dDataValues, adLSLY, adAve, adLSL, adUSL, adTotal, _
                                      adRateX1, adRateX2, adRateYLSL, adRateYUSL, BXAdj, BYObs, BYExp, BYLabel)

        ' Elements 1 to UBound of the x values are sorted, and adLSLY is reordered with them so
        ' each pair stays aligned; element 0 is left in place. For example, x values 3,1,2 with y
        ' values a,b,c become 1,2,3 with b,c,a. The other plot arrays keep the order
        ' CapabilityBPlotOutput gave them.
        Array.Sort(dDataValues, adLSLY, 1, UBound(dDataValues))

        ' Headers go in columns BA to BN, which is 53 to 66. The plotting calls below find their
        ' data by these letters.
        DV(WS2, 1, 53, "PDefX", 0, False, 8, False)
        DV(WS2, 1, 54, "PDefY", 0, False, 8, False)
        DV(WS2, 1, 55, "PDefAve", 0, False, 8, False)
        DV(WS2, 1, 56, "PDefLSL", 0, False, 8, False)
        DV(WS2, 1, 57, "PDefUSL", 0, False, 8, False)
        DV(WS2, 1, 58, "PDef", 0, False, 8, False)
        DV(WS2, 1, 59, "RateX1", 0, False, 8, False)
        DV(WS2, 1, 60, "RateX2", 0, False, 8, False)
        DV(WS2, 1, 61, "RateYLSL", 0, False, 8, False)
        DV(WS2, 1, 62, "RateYUSL", 0, False, 8, False)
        DV(WS2, 1, 63, "BPlotX", 0, False, 8, False)
        DV(WS2, 1, 64, "BPlotObs", 0, False, 8, False)
        DV(WS2, 1, 65, "BPlotExp", 0, False, 8, False)
        DV(WS2, 1, 66, "BPlotLabel", 0, False, 8, False)

        For k = 1 To UBound(dDataValues)
            DV(WS2, k + 1, 53, CStr(dDataValues(k)), 0, False, 8, False)
            DV(WS2, k + 1, 54, CStr(adLSLY(k)), 0, False, 8, False)
            DV(WS2, k + 1, 55, CStr(adAve(k)), 0, False, 8, False)
            DV(WS2, k + 1, 56, CStr(adLSL(k)), 0, False, 8, False)
            DV(WS2, k + 1, 57, CStr(adUSL(k)), 0, False, 8, False)
            DV(WS2, k + 1, 58, CStr(adTotal(k)), 0, False, 8, False)
            If adRateX1(k) <> 1.0E+99 Then DV(WS2, k + 1, 59, CStr(adRateX1(k)), 0, False, 8, False)
            If adRateX2(k) <> 1.0E+99 Then DV(WS2, k + 1, 60, CStr(adRateX2(k)), 0, False, 8, False)
            If adRateYLSL(k) <> 1.0E+99 Then DV(WS2, k + 1, 61, CStr(adRateYLSL(k)), 0, False, 8, False)
            If adRateYUSL(k) <> 1.0E+99 Then DV(WS2, k + 1, 62, CStr(adRateYUSL(k)), 0, False, 8, False)
        Next
        ' BXAdj drives this loop and BYLabel drives the next, so the binomial-plot columns can run
        ' to a different length than the sorted series.
        For i = 1 To UBound(BXAdj)
            If BXAdj(i) <> 1.0E+99 Then DV(WS2, i + 1, 63, CStr(BXAdj(i)), 0, False, 8, False)
            If BYObs(i) <> 1.0E+99 Then DV(WS2, i + 1, 64, CStr(BYObs(i)), 0, False, 8, False)
            If BYExp(i) <> 1.0E+99 Then DV(WS2, i + 1, 65, CStr(BYExp(i)), 0, False, 8, False)
        Next
        For m = 1 To UBound(BYLabel)
            DV(WS2, m + 1, 66, BYLabel(m), 0, False, 8, False)
        Next

        ' The existing control-chart routine draws the P chart onto the same sheet, using the
        ' original variable, subgroup column and size.
        PMACC(aWS, txtVariable, txtSubgroup, "", "P", Subgroup_Size, "3", HistP, "", "", "", "", "", "", "", "", "", "", "", "", "", _
                 False, False, False, False, False, False, False, False, 27, 7, 7, "P Chart", WS2)

        PlotCapability_CumD("BA", "BB", "BC", "BD", "BE", "Sample", "%Defective", "Cumulative % Defective", 0, 7, 9, WS2)
        ' Cell BL2 holds the first observed value of the binomial plot. It is blank when BYObs(1)
        ' was 1.0E+99 or when no rows were written, and then the rate-of-defectives chart is drawn
        ' instead of the binomial plot.
        If CStr(WS2.Cells(2, 64).value) = "" Then
            PlotCapability_Rate("BC", "BF", "BG", "BH", "BI", "BJ", "Sample Size", "%Defective", "Rate of Defectives", 0, 7, 8, WS2)
        Else
            PlotCapability_RateConstant("BL", "BM", "Observed Defectives", "Expected Defectives", "Binomial Plot", 0, 7, 8, WS2)
        End If
        ' The histogram reads column BF, where the PDef series was written, and takes its title
        ' from the text passed here.
        PMAHistogram(WS2, "BF  - PDef", "", "", False, 79, 7, 10, "Distribution of %Defective", WS2)
        Exit Sub
ErrorHandler:
123:
        MsgBox("Cannot proceed with data provided")
    End Sub
End Module
