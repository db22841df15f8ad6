' Builds an embedded XY scatter variability chart on a worksheet from cell ranges given as address
' strings. PlotMV2 reads up to seven optional fixed ranges (four factor plots, axis, label and
' grid) and creates seven fixed series in that order, whether or not each range was given. It then
' adds one series per label group, each taken from a block of consecutive rows in two columns.
' After the chart is moved onto the sheet, all formatting goes through oExcel.ActiveChart by
' series position, so positions 1 to 7 and 8 onward must keep this order for the axis-group,
' format and legend steps.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Module modMain
    ' Colour index of the third factor's series: the four factor series take 1, 3, lColour and 5
    ' of Excel's palette, so the third is 4 (green).
    Private Const lColour As Integer = 4

    Public Sub PlotMV2(ByVal cPlot1X As String, ByVal cPlot1Y As String, ByVal cPlot2X As String, ByVal cPlot2Y As String, ByVal cPlot3X As String, ByVal cPlot3Y As String, ByVal cPlot4X As String, ByVal cPlot4Y As String, ByVal cAxisX As String, ByVal cAxisY As String, ByVal cLabelX As String, ByVal cLabelY As String, ByVal cGridX As String, ByVal cGridY As String, ByVal cPlotX As String, ByVal cPlotY As String, ByVal Label() As String, ByVal Size() As Double, ByVal PlotL1() As String, ByVal AxisL() As String, ByVal LabelL() As String, ByVal numFactor As Double, ByVal Title As String, Optional ByVal CNum As Double = 0, Optional ByVal RNum As Double = 0, Optional ByVal gCode As Integer = 1, Optional nWS As Excel.Worksheet = Nothing)
        Dim rPlot1X As Excel.Range, rPlot1Y As Excel.Range, rPlot1Title As Excel.Range, rPlot2X As Excel.Range
        Dim rPlot2Y As Excel.Range, rPlot2Title As Excel.Range, rPlot3X As Excel.Range, rPlot3Y As Excel.Range
        Dim rPlot3Title As Excel.Range, rPlot4X As Excel.Range, rPlot4Y As Excel.Range, rPlot4Title As Excel.Range
        Dim rAxisX As Excel.Range, rAxisY As Excel.Range, rAxisTitle As Excel.Range, rGridX As Excel.Range
        Dim rGridY As Excel.Range, rGridTitle As Excel.Range, rLabelX As Excel.Range, rLabelY As Excel.Range
        Dim rLabelTitle As Excel.Range
        Dim maxScale As Double, minScale As Double
        Dim chartObj As Excel.Chart, chartSeries As Excel.Series
        Dim chartSeries1 As Excel.Series, chartSeries2 As Excel.Series, chartSeries3 As Excel.Series
        Dim chartSeries4 As Excel.Series, chartSeries5 As Excel.Series, chartSeries6 As Excel.Series, chartSeries7 As Excel.Series
        Dim chartCollection As Excel.SeriesCollection, lstrXRange As Excel.Range, lstrYRange As Excel.Range
        Dim tRow As Double, tCol As Double

        Dim tlist As Integer
        Dim tlist4 As Integer, tlist5 As Integer

        Dim foreColour As Integer, lDoPlot2 As Boolean, lDoPlot3 As Boolean
        Dim lDoPlot4 As Boolean, lDoAxis As Boolean, lDoLabel As Boolean, lDoGrid As Boolean
        Dim avePointColour As Excel.XlMarkerStyle, plusVal As Double, cc As Double

        ' All ranges are read from nWS, and the chart is placed on it at the end; without a sheet
        ' argument the active sheet is used for both.
        If nWS Is Nothing Then nWS = CType(oExcel.ActiveSheet, Excel.Worksheet)
        rPlot1X = ReadRange(nWS, cPlot1X)
        rPlot1Y = ReadRange(nWS, cPlot1Y)
        ' The series title is read from the same address string as the Y values, through
        ' ReadRangeSingle, and later becomes the series name.
        rPlot1Title = ReadRangeSingle(nWS, cPlot1Y)
        ' A plot is used only when both its X and Y addresses are non-empty; otherwise its ranges
        ' stay Nothing, and its series is later created but left empty and unformatted.
        lDoPlot2 = cPlot2X <> "" And cPlot2Y <> ""
        If lDoPlot2 = True Then
            rPlot2X = ReadRange(nWS, cPlot2X)
            rPlot2Y = ReadRange(nWS, cPlot2Y)
            rPlot2Title = ReadRangeSingle(nWS, cPlot2Y)
        End If
        lDoPlot3 = cPlot3X <> "" And cPlot3Y <> ""
        If lDoPlot3 = True Then
            rPlot3X = ReadRange(nWS, cPlot3X)
            rPlot3Y = ReadRange(nWS, cPlot3Y)
            rPlot3Title = ReadRangeSingle(nWS, cPlot3Y)
        End If
        lDoPlot4 = cPlot4X <> "" And cPlot4Y <> ""
        If lDoPlot4 = True Then
            rPlot4X = ReadRange(nWS, cPlot4X)
            rPlot4Y = ReadRange(nWS, cPlot4Y)
            rPlot4Title = ReadRangeSingle(nWS, cPlot4Y)
        End If
        lDoAxis = cAxisX <> "" And cAxisY <> ""
        If lDoAxis = True Then
            rAxisX = ReadRange(nWS, cAxisX)
            rAxisY = ReadRange(nWS, cAxisY)
            rAxisTitle = ReadRangeSingle(nWS, cAxisY)
        End If
        lDoLabel = cLabelX <> "" And cLabelY <> ""
        If lDoLabel = True Then
            rLabelX = ReadRange(nWS, cLabelX)
            rLabelY = ReadRange(nWS, cLabelY)
            rLabelTitle = ReadRangeSingle(nWS, cLabelY)
        End If
        lDoGrid = cGridX <> "" And cGridY <> ""
        If lDoGrid = True Then
            rGridX = ReadRange(nWS, cGridX)
            rGridY = ReadRange(nWS, cGridY)
            rGridTitle = ReadRangeSingle(nWS, cGridY)
        End If

        ' The primary value-axis scale comes only from the first plot's Y values and is computed
        ' here, before any chart exists.
        maxScale = oExcel.WorksheetFunction.Max(rPlot1Y)
        minScale = oExcel.WorksheetFunction.Min(rPlot1Y)
        chartObj = oExcel.Charts.Add
        With chartObj
            .ApplyCustomType(Excel.XlChartType.xlXYScatter)
            ' Charts.Add can pre-fill series from the current selection, so all of them are
            ' removed, always at index 1 because the rest shift down, before the fixed series are
            ' built.
            Do While .SeriesCollection.Count <> 0
                .SeriesCollection(1).Delete()
            Loop
            chartCollection = chartObj.SeriesCollection
            'First plot on left handside - northing versus depth
            chartSeries1 = chartCollection.NewSeries
            If rPlot1Y IsNot Nothing Then
                chartSeries1.XValues = rPlot1X
                chartSeries1.Values = rPlot1Y
                chartSeries1.Name = rPlot1Title.Value
            End If
            'Second plot on left handside - easting versus depth
            chartSeries2 = chartCollection.NewSeries
            If rPlot2Y IsNot Nothing Then
                chartSeries2.XValues = rPlot2X
                chartSeries2.Values = rPlot2Y
                chartSeries2.Name = rPlot2Title.Value
            End If
            'Third plot on left handside - mz bottom easting versus depth
            chartSeries3 = chartCollection.NewSeries
            If rPlot3Y IsNot Nothing Then
                chartSeries3.XValues = rPlot3X
                chartSeries3.Values = rPlot3Y
                chartSeries3.Name = rPlot3Title.Value
            End If
            'Fourth plot on left handside - mz top easting versus depth
            chartSeries4 = chartCollection.NewSeries
            If rPlot4Y IsNot Nothing Then
                chartSeries4.XValues = rPlot4X
                chartSeries4.Values = rPlot4Y
                chartSeries4.Name = rPlot4Title.Value
            End If
            'Fifth plot on left handside - axis for easting versus depth
            chartSeries5 = chartCollection.NewSeries
            If rAxisY IsNot Nothing Then
                chartSeries5.XValues = rAxisX
                chartSeries5.Values = rAxisY
                chartSeries5.Name = rAxisTitle.Value
            End If
            'Sixth plot on left handside - label for easting versus depth
            chartSeries6 = chartCollection.NewSeries
            If rLabelY IsNot Nothing Then
                chartSeries6.XValues = rLabelX
                chartSeries6.Values = rLabelY
                chartSeries6.Name = rLabelTitle.Value
            End If
            'Seventh plot on left handside - grid for northing or easting versus depth
            chartSeries7 = chartCollection.NewSeries
            If rGridY IsNot Nothing Then
                chartSeries7.XValues = rGridX
                chartSeries7.Values = rGridY
                chartSeries7.Name = rGridTitle.Value
            End If
            'Points on specific diagram on right handside ie. average northing or easting
            For tlist = 1 To UBound(Label) Step 1
                chartSeries = chartCollection.NewSeries
                ' Size holds running end counts of data rows below a header row. For example,
                ' Size(1) = 5 and Size(2) = 12 give rows 2 to 6 for the first group and rows 7 to
                ' 13 for the second. Despite its name, tCol is the last row of the block.
                If tlist = 1 Then
                    tRow = 2
                    tCol = Size(tlist) + 1
                Else
                    tRow = Size(tlist - 1) + 2
                    tCol = Size(tlist) + 1
                End If
                ' cPlotX and cPlotY name the columns used in Cells, so every group shares the same
                ' two columns and differs only in its rows.
                lstrXRange = nWS.Range(nWS.Cells(tRow, cPlotX), nWS.Cells(tCol, cPlotX))
                lstrYRange = nWS.Range(nWS.Cells(tRow, cPlotY), nWS.Cells(tCol, cPlotY))
                chartSeries.XValues = lstrXRange
                chartSeries.Values = lstrYRange
                chartSeries.Name = Label(tlist)
            Next tlist
            ' Everything after this point works through oExcel.ActiveChart rather than chartObj,
            ' so it relies on the relocated chart being the active one.
            .Location(Excel.XlChartLocation.xlLocationAsObject, nWS.Name)
        End With
        'With left and right hand side plots choose the axis and scales
        'First four plots are on the left handside to the primary axis
        'Fifth to seventh plots are on the secondary axis
        With oExcel.ActiveChart
            ' Secondary axes exist in Excel only while some series uses the secondary group, so
            ' these assignments come before the secondary-axis formatting below.
            .SeriesCollection(1).AxisGroup = Excel.XlAxisGroup.xlPrimary
            .SeriesCollection(2).AxisGroup = Excel.XlAxisGroup.xlPrimary
            .SeriesCollection(3).AxisGroup = Excel.XlAxisGroup.xlPrimary
            .SeriesCollection(4).AxisGroup = Excel.XlAxisGroup.xlPrimary
            .SeriesCollection(5).AxisGroup = Excel.XlAxisGroup.xlSecondary
            .SeriesCollection(6).AxisGroup = Excel.XlAxisGroup.xlSecondary
            .SeriesCollection(7).AxisGroup = Excel.XlAxisGroup.xlSecondary
            'defining primary axis of plots on the right handside ie. average easting and northing values
            For tlist = 1 To UBound(Label)
                .SeriesCollection(7 + tlist).AxisGroup = Excel.XlAxisGroup.xlPrimary
            Next tlist
        End With
        FormatHasAxis(True, True, True, True)

        FormatChart(gCode, CNum, RNum, Title, " ", "", "", "", 1)
        ' The primary and secondary category axes get identical arguments.
        FormatAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary, 0, numFactor, 1.0E+99, 1.0E+99, 1.0E+99)
        FormatAxis(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary, 0, numFactor, 1.0E+99, 1.0E+99, 1.0E+99)
        ' The primary value axis is stretched with the factor count. With minScale 10 and maxScale
        ' 20, the top passed is 20 for two factors, 10 + 10 * 1.2 = 22 for three, and 24 for four.
        ' The secondary value arguments grow from 1 to 1.1 to 1.2 at the same steps. Any other
        ' numFactor, such as 2.5 or 5, skips value-axis formatting.
        If numFactor <= 2 Then
            FormatAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary, 1.0E+99, 1.0E+99, 1.0E+99, minScale, maxScale)
            FormatAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary, 0, 1, 1.0E+99, 1.0E+99, 1.0E+99)
        ElseIf numFactor = 3 Then
            FormatAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary, 1.0E+99, 1.0E+99, 1.0E+99, minScale, minScale + (maxScale - minScale) * 1.2)
            FormatAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary, 0, 1.1, 1.0E+99, 1.0E+99, 1.0E+99)
        ElseIf numFactor = 4 Then
            FormatAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary, 1.0E+99, 1.0E+99, 1.0E+99, minScale, minScale + (maxScale - minScale) * 1.4)
            FormatAxis(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary, 0, 1.2, 1.0E+99, 1.0E+99, 1.0E+99)
        End If

        ' Formatting is applied only to fixed series that received data, matching the Nothing
        ' checks used when they were filled.
        If Not (rPlot1Y Is Nothing) Then FormatSeries(1, Excel.XlChartType.xlXYScatterLinesNoMarkers, Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, 1, False, Excel.XlMarkerStyle.xlMarkerStyleNone, 3, 1, 1, 15, 16)
        If Not (rPlot2Y Is Nothing) Then FormatSeries(2, Excel.XlChartType.xlXYScatterLines, Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, 3, False, Excel.XlMarkerStyle.xlMarkerStyleCircle, 5, 3, 3, 15, 16)
        If Not (rPlot3Y Is Nothing) Then FormatSeries(3, Excel.XlChartType.xlXYScatterLines, Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, lColour, False, Excel.XlMarkerStyle.xlMarkerStyleDiamond, 5, lColour, lColour, 15, 16)
        If Not (rPlot4Y Is Nothing) Then FormatSeries(4, Excel.XlChartType.xlXYScatterLines, Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, 5, False, Excel.XlMarkerStyle.xlMarkerStyleSquare, 5, 5, 5, 15, 16)
        If Not (rAxisY Is Nothing) Then
            FormatSeries(5, Excel.XlChartType.xlXYScatter, Excel.XlLineStyle.xlLineStyleNone, Excel.XlBorderWeight.xlThin, 1, False, Excel.XlMarkerStyle.xlMarkerStylePlus, 3, 0, 1, 15, 16)
            ' Each point of the axis series gets its own label from AxisL, indexed from 1 up to
            ' the axis range's row count, so AxisL must have at least that many entries past index
            ' 0.
            For tlist4 = 1 To rAxisX.Rows.Count Step 1 'CHART NAME LABELS
                With oExcel.ActiveChart.SeriesCollection(5)
                    .Points(tlist4).ApplyDataLabels()
                    .Points(tlist4).DataLabel.Text = AxisL(tlist4)
                    .Points(tlist4).DataLabel.Position = Excel.XlDataLabelPosition.xlLabelPositionBelow
                End With
            Next tlist4
        End If
        If Not (rLabelY Is Nothing) Then
            FormatSeries(6, Excel.XlChartType.xlXYScatter, Excel.XlLineStyle.xlLineStyleNone, Excel.XlBorderWeight.xlThin, 1, True, Excel.XlMarkerStyle.xlMarkerStyleNone, 3, 1, 1, 15, 16)
            ' LabelL is indexed the same way for series 6, with the text placed above each point
            ' rather than below.
            For tlist5 = 1 To rLabelX.Rows.Count Step 1
                With oExcel.ActiveChart.SeriesCollection(6)
                    .Points(tlist5).ApplyDataLabels()
                    .Points(tlist5).DataLabel.Text = LabelL(tlist5)
                    .Points(tlist5).DataLabel.Position = Excel.XlDataLabelPosition.xlLabelPositionAbove
                End With
            Next tlist5
        End If
        If Not (rGridY Is Nothing) Then FormatSeries(7, Excel.XlChartType.xlXYScatter, Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, 1, False, Excel.XlMarkerStyle.xlMarkerStyleNone, 3, 1, 1, 15, 16)      'grid line plotted in
        ' Marker shapes cycle through seven styles, square to star, resetting plusVal to 0 after
        ' the star. cc rises each time the cycle restarts at 1, so series 1 to 7 use colour group
        ' 1 and series 8 to 14 use group 2.
        For tlist = 1 To UBound(Label)
            plusVal = plusVal + 1
            If plusVal = 1 Then
                avePointColour = Excel.XlMarkerStyle.xlMarkerStyleSquare
            ElseIf plusVal = 2 Then
                avePointColour = Excel.XlMarkerStyle.xlMarkerStyleX
            ElseIf plusVal = 3 Then
                avePointColour = Excel.XlMarkerStyle.xlMarkerStyleTriangle
            ElseIf plusVal = 4 Then
                avePointColour = Excel.XlMarkerStyle.xlMarkerStyleCircle
            ElseIf plusVal = 5 Then
                avePointColour = Excel.XlMarkerStyle.xlMarkerStyleDiamond
            ElseIf plusVal = 6 Then
                avePointColour = Excel.XlMarkerStyle.xlMarkerStylePlus
            ElseIf plusVal = 7 Then
                avePointColour = Excel.XlMarkerStyle.xlMarkerStyleStar
                plusVal = 0
            End If
            ' Because plusVal is set to 0 after the seventh style, this check fires only on the
            ' first series of each cycle.
            If plusVal = 1 Then cc = cc + 1
            foreColour = GetForeColour(CInt(cc))
            FormatSeries(7 + tlist, Excel.XlChartType.xlXYScatter, Excel.XlLineStyle.xlLineStyleNone, Excel.XlBorderWeight.xlThin, 1, False, avePointColour, 5, 0, foreColour, 15, 16)
        Next tlist

        With oExcel.ActiveChart
            ' Tick marks and tick labels are hidden on both category axes and on the secondary
            ' value axis, and that axis's line is hidden too, so only the primary value axis shows
            ' a scale.
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).MajorTickMark = Excel.XlTickMark.xlTickMarkNone
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).TickLabelPosition = Excel.XlTickLabelPosition.xlTickLabelPositionNone
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary).MajorTickMark = Excel.XlTickMark.xlTickMarkNone
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlSecondary).TickLabelPosition = Excel.XlTickLabelPosition.xlTickLabelPositionNone
            .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary).MajorTickMark = Excel.XlTickMark.xlTickMarkNone
            .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary).TickLabelPosition = Excel.XlTickLabelPosition.xlTickLabelPositionNone
            .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary).Format.Line.Visible = False
        End With
        'This would add legend: change to right hand side plot
        FormatGridLegend(True, Excel.XlLegendPosition.xlLegendPositionRight, False, False, False, False, False, False, False, False)
        ' Each Delete shifts later entries down. Four deletions at index 1 remove the first four
        ' entries, then three at UBound(Label) + 1 remove the three that follow the first
        ' UBound(Label) remaining ones. A legend that started with UBound(Label) + 7 entries is
        ' left with UBound(Label).
        With oExcel.ActiveChart.Legend
            .LegendEntries(1).Delete()
            .LegendEntries(1).Delete()
            .LegendEntries(1).Delete()
            .LegendEntries(1).Delete()
            .LegendEntries(UBound(Label) + 1).Delete()
            .LegendEntries(UBound(Label) + 1).Delete()
            .LegendEntries(UBound(Label) + 1).Delete()
        End With
    End Sub
End Module
