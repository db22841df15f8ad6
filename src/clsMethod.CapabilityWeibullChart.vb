' Prepares chart and summary numbers for process capability studies. CapWChartOutput turns a
' sample and a fitted Weibull shape and scale into a histogram, the expected Weibull count per bin
' and horizontal positions for the limit and target lines, and returns every array through ByRef
' parameters. CapabilityBOutput turns defect counts and sample sizes into a defect proportion with
' a 95% confidence interval, given as proportion, percent and parts per million, plus matching Z
' values, all packed into one array. Both take limits and target as strings, where an empty string
' means absent, fill arrays from index 1, and rely on oExcel for inverse distribution functions.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports VBA = Microsoft.Vbe.Interop
Imports System.Math

Partial Public Class clsMethod
    
    Public Sub CapWChartOutput(ByVal dy() As Double, ByVal dshape As Double, ByVal dscale As Double, ByVal LSL As String, ByVal USL As String, ByVal Target As String, ByRef PlotX() As Double, ByRef PlotY() As Double, ByRef PlotWeibull() As Double, ByRef PlotLimitY() As Double, ByRef PlotLSLX() As Double, ByRef PlotUSLX() As Double, ByRef PlotTargetX() As Double)
        Dim dLSL, dTarget, dUSL As Double
        Dim dCum() As Double
        Dim nBins, nData As Double
        Dim dExt(), dFreq(), dInterval() As Double
        Dim dUpper, dLower As Double
        Dim dLimitY(), dLSLX(), dTargetX(), dUSLX(), dWeibull() As Double
        Dim dLowQ, dHighQ As Double
        Dim i, j, k, l As Integer

        If LSL <> "" Then dLSL = CDbl(Trim(LSL))
        If USL <> "" Then dUSL = CDbl(Trim(USL))
        If Target <> "" Then dTarget = CDbl(Trim(Target))

        ' Weibull quantile x = scale * (-ln(1 - p))^(1/shape), taken at p = 0.99865 for the high
        ' end and p = 0.00135 for the low end.
        dHighQ = dscale * (-1 * Log(1 - 0.99865)) ^ (1 / dshape)
        dLowQ = dscale * (-1 * Log(0.99865)) ^ (1 / dshape)

        ' The plotted range is widened so that a specification limit outside the fitted quantiles
        ' still falls inside the bins.
        If LSL <> "" Then
            dLower = dLSL
            If dLower > dLowQ Then dLower = dLowQ
        Else
            dLower = dLowQ
        End If
        If USL <> "" Then
            dUpper = dUSL
            If dUpper < dHighQ Then dUpper = dHighQ
        Else
            dUpper = dHighQ
        End If

        ' The two range ends are appended to a copy of the data, so GenInterval builds bins that
        ' cover both the data and the range.
        dExt = dy
        ReDim Preserve dExt(UBound(dy) + 2)
        dExt(UBound(dExt) - 1) = dLower
        dExt(UBound(dExt)) = dUpper
        dInterval = GenInterval(dExt)

        nBins = UBound(dInterval)
        ' Counts the data values only when dy is filled from index 1.
        nData = UBound(dy)
        ReDim dCum(nBins)
        ReDim dFreq(nBins)
        ReDim dWeibull(nBins)

        ' With a single bin all data lands in it, and the Weibull curve gets 1E+99 in place of a
        ' count.
        If UBound(dInterval) = 1 Then
            dCum(1) = nData
            dFreq(1) = nData
            dWeibull(1) = 1.0E+99
        Else
            For i = 1 To UBound(dy)
                For j = 1 To UBound(dInterval)
                    ' Each point is treated as a bin centre one uniform width apart, so dCum(j)
                    ' counts values below the upper edge of bin j.
                    If dy(i) < dInterval(j) + (dInterval(2) - dInterval(1)) / 2 Then dCum(j) = dCum(j) + 1
                Next j
            Next i

            ' Differences of the running counts give per-bin counts; for example, dCum of 2, 5, 9
            ' gives 2, 3, 4.
            dFreq(1) = dCum(1)
            For k = 2 To UBound(dCum)
                dFreq(k) = dCum(k) - dCum(k - 1)
            Next k

            ' Expected count per bin is nData times the difference of the Weibull CDF at this
            ' point and the previous one, with the previous one clamped to 0, and the first bin
            ' takes all mass below its point.
            For l = 1 To UBound(dWeibull)
                ' The Weibull has no mass below zero, so negative points get 0.
                If dInterval(l) < 0 Then
                    dWeibull(l) = 0
                ElseIf dInterval(l) = 0 And dshape < 1 Then
                    If l = 1 Then
                        dWeibull(l) = (1 - Exp(-1 * (0.000001 / dscale) ^ dshape)) * nData
                    Else
                        dWeibull(l) = (1 - Exp(-1 * (0.000001 / dscale) ^ dshape)) * nData - (1 - Exp(-1 * (Max(dInterval(l - 1), 0.0) / dscale) ^ dshape)) * nData
                    End If
                Else
                    If l = 1 Then
                        dWeibull(l) = (1 - Exp(-1 * (dInterval(l) / dscale) ^ dshape)) * nData
                    Else
                        dWeibull(l) = (1 - Exp(-1 * (dInterval(l) / dscale) ^ dshape)) * nData - (1 - Exp(-1 * (Max(dInterval(l - 1), 0.0) / dscale) ^ dshape)) * nData
                    End If
                End If
            Next l
        End If

        ReDim dLimitY(2)
        ReDim dLSLX(2)
        ReDim dUSLX(2)
        ReDim dTargetX(2)
        dLimitY(1) = 0
        dLimitY(2) = 1

        If LSL <> "" AndAlso UBound(dInterval) > 1 Then
            ' Maps a value to a 0..1 fraction of a category axis where bin i is centred at (i -
            ' 0.5)/nBins; with a first point of 10, width 2, 10 bins and LSL 14, this gives (2 +
            ' 0.5)/10 = 0.25, the centre of bin 3, while 1E+99 keeps an absent line off the chart.
            dLSLX(1) = ((dLSL - dInterval(1)) / (dInterval(2) - dInterval(1)) + 0.5) / UBound(dInterval)
        Else
            dLSLX(1) = 1.0E+99
        End If
        dLSLX(2) = dLSLX(1)

        If USL <> "" AndAlso UBound(dInterval) > 1 Then
            dUSLX(1) = ((dUSL - dInterval(1)) / (dInterval(2) - dInterval(1)) + 0.5) / UBound(dInterval)
        Else
            dUSLX(1) = 1.0E+99
        End If
        dUSLX(2) = dUSLX(1)

        If Target <> "" AndAlso UBound(dInterval) > 1 Then
            dTargetX(1) = ((dTarget - dInterval(1)) / (dInterval(2) - dInterval(1)) + 0.5) / UBound(dInterval)
        Else
            dTargetX(1) = 1.0E+99
        End If
        dTargetX(2) = dTargetX(1)

        PlotX = dInterval
        PlotY = dFreq
        PlotWeibull = dWeibull
        PlotLimitY = dLimitY
        PlotLSLX = dLSLX
        PlotUSLX = dUSLX
        PlotTargetX = dTargetX
    End Sub

    ''' <summary>
    ''' Capability for defect counts dy over sample sizes dxN; a non-empty HistP replaces the
    ''' observed proportion, and the result fills indexes 1 to 13.
    ''' </summary>
    Public Sub CapabilityBOutput(ByRef dy() As Double, ByRef dxN() As Double, ByVal Target As String, ByVal HistP As String, ByRef Capability() As Double)
        Dim dCap(13) As Double
        Target = Trim(Target)
        HistP = Trim(HistP)
        Dim dP, dPctP, dPctLower, dPctUpper, dLower, dPpmP, dPpmLower, dPpmUpper, dUpper, dHistP, dTotal, dTarget As Double

        If Target <> "" Then
            dTarget = CDbl(Target)
        End If
        If HistP <> "" Then
            dHistP = CDbl(HistP)
        End If

        dP = ComSum(dy) / ComSum(dxN)
        If HistP <> "" Then
            dP = dHistP
        End If
        dTotal = ComSum(dxN)

        Dim dDefects As Double = dP * dTotal
        Dim dZ, dZLower, dZUpper, dFLower, dFUpper, dTemp As Double
        ' Degrees of freedom for the exact binomial interval through the F distribution, at 2.5%
        ' in each tail.
        Dim dDf1Lower As Double = 2 * dDefects
        Dim dDf1Upper As Double
        Dim dDf2Lower As Double = 2 * (dTotal - dDefects + 1)
        dDf1Upper = 2 * (dDefects + 1)
        Dim dDf2Upper As Double = 2 * (dTotal - dDefects)

        ' If an FInv call fails, the preset F value stays; zero defects makes the lower degrees of
        ' freedom 0, and then the lower bound comes out as 0 whatever F holds.
        On Error Resume Next
        dFLower = 0.988
        dFUpper = 1.012
        dFLower = oExcel.WorksheetFunction.FInv(0.975, dDf1Lower, dDf2Lower)
        dFUpper = oExcel.WorksheetFunction.FInv(0.025, dDf1Upper, dDf2Upper)

        ' Converts each F value back to a proportion; when every item is defective the upper
        ' second degrees of freedom are 0, so the upper bound reduces to exactly 1.
        dLower = dDf1Lower * dFLower / (dDf2Lower + dDf1Lower * dFLower)
        dUpper = dDf1Upper * dFUpper / (dDf2Upper + dDf1Upper * dFUpper)

        dPctP = dP * 100
        dPctLower = dLower * 100
        dPctUpper = dUpper * 100
        dPpmP = dP * 1000000.0
        dPpmLower = dLower * 1000000.0
        dPpmUpper = dUpper * 1000000.0

        ' Z is positive below one half. A larger proportion gives a smaller Z, so the bounds are
        ' swapped below. NormSInv rejects a proportion of 0 or 1, and that Z stays at 1E+99, or at
        ' -1E+99 for the upper bound, so that the swap puts a missing bound at the open end.
        dZ = 1.0E+99 : dZLower = 1.0E+99 : dZUpper = -1.0E+99
        If dP < 0.5 Then
            dZ = Abs(oExcel.WorksheetFunction.NormSInv(dP))
            dZLower = Abs(oExcel.WorksheetFunction.NormSInv(dLower))
            dZUpper = -1 * oExcel.WorksheetFunction.NormSInv(dUpper)
        Else
            dZ = -1 * Abs(oExcel.WorksheetFunction.NormSInv(dP))
            dZLower = -1 * oExcel.WorksheetFunction.NormSInv(dLower)
            If dP = 0.5 Then
                dZUpper = -1 * dZLower
            Else
                dZUpper = -1 * Abs(oExcel.WorksheetFunction.NormSInv(dUpper))
            End If
        End If
        On Error GoTo 0

        If dZLower > dZUpper Then
            dTemp = dZLower
            dZLower = dZUpper
            dZUpper = dTemp
        End If

        dCap(1) = dP
        dCap(2) = dLower
        dCap(3) = dUpper
        dCap(4) = dPctP
        dCap(5) = dPctLower
        dCap(6) = dPctUpper
        dCap(7) = dPpmP
        dCap(8) = dPpmLower
        dCap(9) = dPpmUpper
        dCap(10) = dZ
        dCap(11) = dZLower
        dCap(12) = dZUpper
        ' Without a target, 1E+99 takes its place in slot 13.
        If Target <> "" Then
            dCap(13) = dTarget
        Else
            dCap(13) = 1.0E+99
        End If

        Capability = dCap
    End Sub
End Class
