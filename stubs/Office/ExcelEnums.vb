' Stand-in for the Xl... enumerations of Excel's object model (Microsoft.Office.Interop.Excel),
' with Excel's own numbers.
Namespace Microsoft.Office.Interop.Excel
    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum
    Public Enum XlAxisType
        xlCategory = 1
        xlSeriesAxis = 3
        xlValue = 2
    End Enum
    Public Enum XlAxisCrosses
        xlAxisCrossesAutomatic = -4105
        xlAxisCrossesCustom = -4114
        xlAxisCrossesMaximum = 2
        xlAxisCrossesMinimum = 4
    End Enum
    Public Enum XlBorderWeight
        xlHairline = 1
        xlMedium = -4138
        xlThick = 4
        xlThin = 2
    End Enum
    Public Enum XlBordersIndex
        xlDiagonalDown = 5
        xlDiagonalUp = 6
        xlEdgeBottom = 9
        xlEdgeLeft = 7
        xlEdgeRight = 10
        xlEdgeTop = 8
        xlInsideHorizontal = 12
        xlInsideVertical = 11
    End Enum
    Public Enum XlChartLocation
        xlLocationAsNewSheet = 1
        xlLocationAsObject = 2
        xlLocationAutomatic = 3
    End Enum
    Public Enum XlChartType
        xlBarClustered = 57
        xlBarStacked = 58
        xlColumnClustered = 51
        xlColumnStacked = 52
        xlLine = 4
        xlLineMarkers = 65
        xlPie = 5
        xlXYScatter = -4169
        xlXYScatterLines = 74
        xlXYScatterLinesNoMarkers = 75
        xlXYScatterSmooth = 72
        xlXYScatterSmoothNoMarkers = 73
    End Enum
    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum
    Public Enum XlDVAlertStyle
        xlValidAlertInformation = 3
        xlValidAlertStop = 1
        xlValidAlertWarning = 2
    End Enum
    Public Enum XlDVType
        ''' <summary>
        ''' Only Excel's first five validation types are defined here; xlValidateTime,
        ''' xlValidateTextLength and xlValidateCustom are not in this stub.
        ''' </summary>
        xlValidateInputOnly = 0
        xlValidateWholeNumber = 1
        xlValidateDecimal = 2
        xlValidateList = 3
        xlValidateDate = 4
    End Enum
    Public Enum XlDataLabelPosition
        xlLabelPositionAbove = 0
        xlLabelPositionBelow = 1
        xlLabelPositionCenter = -4108
        xlLabelPositionLeft = -4131
        xlLabelPositionRight = -4152
    End Enum
    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum
    Public Enum XlDisplayBlanksAs
        xlInterpolated = 3
        xlNotPlotted = 1
        xlZero = 2
    End Enum
    Public Enum XlFormatConditionOperator
        ''' <summary>
        ''' Only two of Excel's eight operators are defined here; xlNotBetween, xlEqual, xlNotEqual,
        ''' xlLess, xlGreaterEqual and xlLessEqual are not in this stub.
        ''' </summary>
        xlBetween = 1
        xlGreater = 5
    End Enum
    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignGeneral = 1
        xlHAlignLeft = -4131
        xlHAlignRight = -4152
    End Enum
    Public Enum XlHorizontalAlignment
        xlCenter = -4108
        xlGeneral = 1
        xlLeft = -4131
        xlRight = -4152
    End Enum
    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
        xlVAlignTop = -4160
    End Enum
    Public Enum XlVerticalAlignment
        xlBottom = -4107
        xlCenter = -4108
        xlTop = -4160
    End Enum
    Public Enum XlLegendPosition
        xlLegendPositionBottom = -4107
        xlLegendPositionLeft = -4131
        xlLegendPositionRight = -4152
        xlLegendPositionTop = -4160
    End Enum
    Public Enum XlLineStyle
        xlContinuous = 1
        xlDash = -4115
        xlDot = -4118
        xlLineStyleNone = -4142
    End Enum
    Public Enum XlListObjectSourceType
        xlSrcRange = 1
    End Enum
    Public Enum XlYesNoGuess
        xlGuess = 0
        xlNo = 2
        xlYes = 1
    End Enum
    Public Enum XlMarkerStyle
        xlMarkerStyleAutomatic = -4105
        xlMarkerStyleCircle = 8
        xlMarkerStyleDiamond = 2
        xlMarkerStyleNone = -4142
        xlMarkerStylePlus = 9
        xlMarkerStyleSquare = 1
        xlMarkerStyleStar = 5
        xlMarkerStyleTriangle = 3
        xlMarkerStyleX = -4168
    End Enum
    Public Enum XlPattern
        xlPatternNone = -4142
        xlPatternSolid = 1
    End Enum
    Public Enum XlRowCol
        xlColumns = 2
        xlRows = 1
    End Enum
    Public Enum XlSortOrder
        xlAscending = 1
        xlDescending = 2
    End Enum
    Public Enum XlSortOrientation
        xlSortColumns = 1
        xlSortRows = 2
    End Enum
    Public Enum XlTickLabelPosition
        xlTickLabelPositionHigh = -4127
        xlTickLabelPositionLow = -4134
        xlTickLabelPositionNextToAxis = 4
        xlTickLabelPositionNone = -4142
    End Enum
    Public Enum XlTickMark
        xlTickMarkCross = 4
        xlTickMarkInside = 2
        xlTickMarkNone = -4142
        xlTickMarkOutside = 3
    End Enum
    Public Enum XlUnderlineStyle
        xlUnderlineStyleNone = -4142
        xlUnderlineStyleSingle = 2
    End Enum
    Public Enum Constants
        xlCenter = -4108
        xlLeft = -4131
        xlRight = -4152
        xlTop = -4160
        xlBottom = -4107
    End Enum
End Namespace
