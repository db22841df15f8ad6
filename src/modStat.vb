''' <summary>
''' Descriptive statistics and confidence intervals for Double arrays whose data sit in indexes 1
''' through UBound, with index 0 left unused, so every count, loop and sort here starts at 1. Simple
''' summaries (count, sum, mean, extremes, range, mode) feed the dispersion and percentile
''' functions, which copy and sort the data before picking ranked positions. The interval functions
''' combine ComMean, ComStdDev, ComVariance and ComCount with Excel worksheet functions reached
''' through the module's shared application reference. The median intervals search binomial coverage
''' over order statistics, and the last functions compute tie terms for ranks and sums over the
''' first column of two-dimensional arrays.
''' </summary>
Module modStat
    ''' <summary>
    ''' The Excel application hosting the add-in; every WorksheetFunction call in this module goes
    ''' through it.
    ''' </summary>
    Dim oExcel = Globals.ThisAddIn.Application
    ''' <summary>
    ''' Counts how often each distinct value from GetUniqueX occurs by making a full pass over the
    ''' data for each one, then keeps the value with the highest count. Example: for 3, 1, 3, 1 both
    ''' counts are 2, and the result is whichever of 1 and 3 GetUniqueX lists first.
    ''' </summary>
    Public Function ComMode(ByVal dataarray() As Double) As Double
        Dim NumRep() As Double
        Dim UniqueDataArray() As Double
        Dim MaxRep As Double
        UniqueDataArray = modSupport.GetUniqueX(dataarray)
        ReDim NumRep(UBound(UniqueDataArray, 1))

        Dim ii As Integer
        Dim ij As Integer
        Dim ic As Integer

        For ii = 1 To UBound(UniqueDataArray, 1)
            For ij = 1 To UBound(dataarray, 1)
                If UniqueDataArray(ii) = dataarray(ij) Then
                    NumRep(ii) = NumRep(ii) + 1
                End If
            Next ij
        Next ii

        ' The first entry seeds the maximum, and the strict < keeps the earliest value among equal
        ' counts.
        For ic = 1 To UBound(NumRep, 1)
            If ic = 1 Then
                MaxRep = NumRep(ic)
                ComMode = UniqueDataArray(ic)
            ElseIf MaxRep < NumRep(ic) Then
                MaxRep = NumRep(ic)
                ComMode = UniqueDataArray(ic)
            End If
        Next ic

    End Function

    ''' <summary>
    ''' The element count is UBound because index 0 holds no data, so an array dimensioned (5)
    ''' counts 5.
    ''' </summary>
    Public Function ComCount(ByVal dataarray() As Double) As Double
        ComCount = UBound(dataarray)
    End Function

    Public Function ComSum(ByVal dataarray() As Double) As Double
        For ii = 1 To UBound(dataarray, 1)
            ComSum = ComSum + dataarray(ii)
        Next ii
    End Function

    ''' <summary>
    ''' The sum and the divisor n come from the same loop, so they always cover the same elements 1
    ''' through UBound.
    ''' </summary>
    Public Function ComMean(ByVal dataarray() As Double) As Double
        Dim n As Double
        For ii = 1 To UBound(dataarray, 1)
            ComMean = ComMean + dataarray(ii)
            n = n + 1
        Next ii
        ComMean = ComMean / n
    End Function

    ''' <summary>
    ''' Element 1 seeds the minimum, and each later smaller value replaces it; ComMax below mirrors
    ''' this.
    ''' </summary>
    Public Function ComMin(ByVal dataarray() As Double) As Double
        For ii = 1 To UBound(dataarray, 1)
            If ii = 1 Then
                ComMin = dataarray(ii)
            ElseIf ComMin > dataarray(ii) Then
                ComMin = dataarray(ii)
            End If
        Next ii
    End Function

    ''' <summary>
    ''' Scans a two-dimensional array row by row from (1, 1), which seeds the minimum, so row 0 and
    ''' column 0 are never read; ComMaxs mirrors this for the maximum.
    ''' </summary>
    Public Function ComMins(ByVal dataarray(,) As Double) As Double
        Dim io As Integer
        For iv = 1 To UBound(dataarray, 1)
            For io = 1 To UBound(dataarray, 2)
                If iv = 1 And io = 1 Then
                    ComMins = dataarray(iv, io)
                ElseIf ComMins > dataarray(iv, io) Then
                    ComMins = dataarray(iv, io)
                End If
            Next
        Next
    End Function

    Public Function ComMax(ByVal dataarray() As Double) As Double
        For ii = 1 To UBound(dataarray, 1)
            If ii = 1 Then
                ComMax = dataarray(ii)
            ElseIf ComMax < dataarray(ii) Then
                ComMax = dataarray(ii)
            End If
        Next ii
    End Function

    Public Function ComMaxs(ByVal dataarray(,) As Double) As Double
        Dim io As Integer
        For iv = 1 To UBound(dataarray, 1)
            For io = 1 To UBound(dataarray, 2)
                If iv = 1 And io = 1 Then
                    ComMaxs = dataarray(iv, io)
                ElseIf ComMaxs < dataarray(iv, io) Then
                    ComMaxs = dataarray(iv, io)
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Tracks the minimum and maximum in one pass, for example 4, 9, 2 gives 9 - 2 = 7.
    ''' </summary>
    Public Function ComRange(ByVal dataarray() As Double) As Double
        Dim min As Double
        Dim max As Double
        For ii = 1 To UBound(dataarray, 1)
            If ii = 1 Then
                min = dataarray(ii)
                max = dataarray(ii)
            Else
                If min > dataarray(ii) Then
                    min = dataarray(ii)
                End If
                If max < dataarray(ii) Then
                    max = dataarray(ii)
                End If
            End If
        Next ii
        ComRange = max - min
    End Function

    ''' <summary>
    ''' Sample variance, with squared deviations from ComMean divided by count minus one: 2, 4, 6
    ''' gives (4 + 0 + 4) / 2 = 4. A single element returns 0 instead of dividing by zero, and a
    ''' runtime error jumps to the handler, which also returns 0.
    ''' </summary>
    Public Function ComVariance(ByVal dataarray() As Double) As Double

        On Error GoTo 123

        Dim dArray_mean As Double
        Dim dSum As Double
        dSum = 0
        dArray_mean = ComMean(dataarray)

        For ia = 1 To UBound(dataarray, 1)
            dSum = dSum + (dataarray(ia) - dArray_mean) ^ 2
        Next ia

        If ComCount(dataarray) = 1 Then
            ComVariance = 0
        Else
            ComVariance = dSum / (ComCount(dataarray) - 1)
        End If

        Exit Function
123:
        ComVariance = 0
    End Function

    ''' <summary>
    ''' The square root of ComVariance; a runtime error here also yields 0.
    ''' </summary>
    Public Function ComStdDev(ByVal dataarray() As Double) As Double

        On Error GoTo 123

        ComStdDev = ComVariance(dataarray) ^ 0.5
        Exit Function
123:
        ComStdDev = 0
    End Function


    Public Function ComMedian(ByVal dataarray() As Double) As Double
        Dim newData() As Double

        ' The copy is sorted so the caller's array keeps its order, and Array.Sort from index 1
        ' with length UBound covers exactly elements 1 through UBound.
        newData = dataarray.Clone
        Array.Sort(newData, 1, UBound(newData, 1))

        ' One or two elements are answered from the unsorted input, and for two the average does
        ' not depend on their order.
        If ComCount(dataarray) = 1 Then
            ComMedian = dataarray(1)
            Exit Function
        ElseIf ComCount(dataarray) = 2 Then
            ComMedian = 0.5 * (dataarray(1) + dataarray(2))
            Exit Function
        End If

        ' The count is even when half of it is already whole: 4 elements average sorted positions
        ' 2 and 3, while 5 elements take Int(2.5) + 1 = position 3.
        If Math.Round(ComCount(dataarray) * 0.5, 0) = (ComCount(dataarray)) * 0.5 Then
            ComMedian = (newData(ComCount(dataarray) * 0.5 + 1) + newData(ComCount(dataarray) * 0.5)) / 2
        Else
            ComMedian = newData(Int(ComCount(dataarray) * 0.5) + 1)
        End If

    End Function

    ''' <summary>
    ''' First quartile at position (n + 1) / 4 of the sorted copy, interpolated when that position
    ''' is fractional. Five elements give 1.5, so the result is the first value plus half the gap to
    ''' the second, while seven elements land exactly on position 2. Two elements return the smaller
    ''' one.
    ''' </summary>
    Public Function ComP25(ByVal dataarray() As Double) As Double
        Dim getData() As Double
        getData = dataarray.Clone
        Array.Sort(getData, 1, UBound(getData, 1))

        If ComCount(dataarray) = 1 Then
            ComP25 = dataarray(1)
            Exit Function
        ElseIf ComCount(dataarray) = 2 Then
            If dataarray(1) > dataarray(2) Then
                ComP25 = dataarray(2)
                Exit Function
            Else
                ComP25 = dataarray(1)
                Exit Function
            End If
        End If

        Dim n As Double
        Dim i As Double
        Dim q As Double
        n = (ComCount(dataarray) + 1) / 4
        i = Int(n)
        q = Int(n) + 1

        ' A whole position is read directly; otherwise i and q are the ranks on either side, and n
        ' - i is the share of the gap to add.
        If n - Int(n) = 0 Then
            ComP25 = getData(n)
        Else
            ComP25 = getData(i) + (n - i) * (getData(q) - getData(i))
        End If

    End Function

    ''' <summary>
    ''' Third quartile, mirroring ComP25 at position 3(n + 1) / 4; two elements return the larger
    ''' one.
    ''' </summary>
    Public Function ComP75(ByVal dataarray() As Double) As Double
        Dim getData() As Double
        getData = dataarray.Clone
        Array.Sort(getData, 1, UBound(getData, 1))

        If ComCount(dataarray) = 1 Then
            ComP75 = dataarray(1)
            Exit Function
        ElseIf ComCount(dataarray) = 2 Then
            If dataarray(1) > dataarray(2) Then
                ComP75 = dataarray(1)
                Exit Function
            Else
                ComP75 = dataarray(2)
                Exit Function
            End If
        End If

        Dim n As Double
        Dim i As Double
        Dim q As Double
        ' Position 3(n+1)/4. For n = 7 it is 6. For n = 9 it is 7.5, which blends positions 7 and
        ' 8 with the position's own fraction 0.5.
        n = 3 * (ComCount(dataarray) + 1) / 4
        i = Int(n)
        q = Int(n) + 1

        If n - Int(n) = 0 Then
            ComP75 = getData(n)
        Else
            ComP75 = getData(i) + (n - i) * (getData(q) - getData(i))
        End If

    End Function

    ''' <summary>
    ''' Mean minus t times the standard error s / sqrt(n), with n - 1 degrees of freedom. Excel's
    ''' TInv is two-tailed, so alpha = 1 - ci / 100 (0.05 for ci 95) already gives the 97.5th
    ''' percentile of t.
    ''' </summary>
    Public Function ComMeanCIL(ByVal dataarray() As Double, ByVal ci As Double) As Double
        'calculate the mean ci lower
        Dim alpha As Double
        Dim mean As Object
        Dim t As Object
        Dim cil As Double
        alpha = 1 - (ci / 100)
        mean = ComMean(dataarray)
        t = oExcel.WorksheetFunction.TInv(alpha, ComCount(dataarray) - 1)
        cil = mean - t * (ComStdDev(dataarray) / (ComCount(dataarray)) ^ (1 / 2))
        ComMeanCIL = cil
    End Function

    ''' <summary>
    ''' The same t and standard error as ComMeanCIL, added to the mean.
    ''' </summary>
    Public Function ComMeanCIU(ByVal dataarray() As Double, ByVal ci As Double) As Object
        'calculate the mean ci upper
        Dim alpha As Double
        Dim mean As Object
        Dim t As Object
        Dim ciu As Double
        alpha = 1 - (ci / 100)
        mean = ComMean(dataarray)
        t = oExcel.WorksheetFunction.TInv(alpha, ComCount(dataarray) - 1)
        ciu = mean + t * (ComStdDev(dataarray) / (ComCount(dataarray)) ^ (1 / 2))
        ComMeanCIU = ciu
    End Function

    ''' <summary>
    ''' Lower bound for the standard deviation, sqrt((n - 1)s² / chi²). ChiInv takes a right-tail
    ''' probability, so alpha = (1 - ci / 100) / 2, which is 0.025 for ci 95, gives the larger
    ''' chi-square value and a bound below s. Errors from the Excel calls are suppressed until On
    ''' Error GoTo 0.
    ''' </summary>
    Public Function ComSigmaCIL(ByVal dataarray() As Double, ByVal ci As Double) As Double
        'calculate the sigma confidence interval lower

        On Error Resume Next
        Dim alpha As Double
        Dim nfreedom As Double
        Dim ChiSquareLCL As Double
        Dim cil As Double
        Dim k As Object
        Dim tmp As Double
        alpha = (1 - (ci / 100)) / 2
        nfreedom = ComCount(dataarray) - 1
        tmp = 2 * (nfreedom)

        k = nfreedom + (oExcel.WorksheetFunction.NormSInv(1 - alpha) * (tmp) ^ (1 / 2))
        ChiSquareLCL = oExcel.WorksheetFunction.ChiInv(alpha, nfreedom)
        On Error GoTo 0

        cil = ((nfreedom * ComVariance(dataarray)) / ChiSquareLCL) ^ (1 / 2)
        ComSigmaCIL = cil

    End Function

    ''' <summary>
    ''' For ci 95, alpha is 0.975, so ChiInv returns the small left-side quantile and the bound
    ''' rises above s.
    ''' </summary>
    Public Function ComSigmaCIU(ByVal dataarray() As Double, ByVal ci As Double) As Double
        'calculate the sigma confidence interval upper

        On Error Resume Next
        Dim alpha As Double
        Dim nfreedom As Double
        Dim ChiSquareLCL As Double
        Dim ciu As Double
        Dim k As Object
        Dim tmp As Double
        alpha = 1 - ((1 - (ci / 100)) / 2)
        nfreedom = ComCount(dataarray) - 1
        tmp = 2 * (nfreedom)

        k = nfreedom + (oExcel.WorksheetFunction.NormSInv(1 - alpha) * (tmp) ^ (1 / 2))
        ChiSquareLCL = oExcel.WorksheetFunction.ChiInv(alpha, nfreedom)
        On Error GoTo 0

        ciu = ((nfreedom * ComVariance(dataarray)) / ChiSquareLCL) ^ (1 / 2)

        ComSigmaCIU = ciu
    End Function

    ''' <summary>
    ''' b is the Binomial(n, 0.5) probability that sorted positions i and n - i + 1 enclose the
    ''' median, and cComp is the same probability for rank i + 1. The loop walks i down from the
    ''' middle to the first rank where b reaches q and cComp does not, then interpolates between the
    ''' two ranks. The results leave through the ByRef CIL and CIU.
    ''' </summary>
    Public Sub ComMedianCI(ByVal dy() As Double, ByVal ci As Double, ByRef CIL As Double, ByRef CIU As Double)
        'estimate the median confidence interval
        'Updated using Beta Binomial approach
        '[Cxx-4332 Confidence Interval for the Percentiles]

        Dim g As Double
        Dim b As Double, cComp As Double
        Dim ratioU As Double, ratioL As Double, k As Double, n As Double, q As Double
        q = ci / 100

        Dim arrNew() As Double
        arrNew = dy.Clone
        Array.Sort(arrNew, 1, UBound(arrNew, 1))

        n = ComCount(dy)
        'lhs
        Dim i As Double
        Dim iFound As Double
        ' The starting rank is n / 2 for even n and (n + 1) / 2 for odd n.
        If Math.Round(n / 2, 0) = n / 2 Then
            g = n / 2
        Else
            g = (n + 1) / 2
        End If

        i = g

        Do While (i >= 1)
            b = oExcel.WorksheetFunction.BinomDist(n - i, n, 0.5, True) - oExcel.WorksheetFunction.BinomDist(i - 1, n, 0.5, True)
            cComp = oExcel.WorksheetFunction.BinomDist(n - (i + 1), n, 0.5, True) - oExcel.WorksheetFunction.BinomDist(i + 1 - 1, n, 0.5, True)

            ' When rank 1 still covers less than q, the whole data range is the interval.
            If (i = 1) And (b < q) Then
                'all the data is greater than this number
                CIL = arrNew(1)
                CIU = arrNew(n)
                Exit Sub
            ElseIf (b >= q) And (cComp <= q) Then
                iFound = i
                Exit Do
            End If
            i -= 1
        Loop

        'exact k using linear interpolation
        k = (b - q) / (b - cComp)

        'when n is odd, the exact k
        ratioU = (n - iFound) * k / (iFound + (n - (2 * iFound)) * k)
        ' Example with n = 10 and ci 95: at i = 2, b = 1 - 22/1024 ≈ 0.9785 and cComp ≈ 0.8906, so
        ' k ≈ 0.324 and the ratio ≈ 0.657. One ratio serves both ends, so CIL ≈ 0.657·x(3) +
        ' 0.343·x(2).
        ratioL = ratioU

        'inverse ratio
        CIL = (ratioL * arrNew(iFound + 1)) + ((1 - ratioL) * arrNew(iFound))
        ' The upper end mirrors the lower one from the top; in that example CIU ≈ 0.657·x(8) +
        ' 0.343·x(9).
        CIU = (ratioU * arrNew(n - iFound)) + ((1 - ratioU) * arrNew(n - iFound + 1))

    End Sub
    ''' <summary>
    ''' Gives only the lower end. The search starts at Int(n / 2) and uses strict comparisons, and
    ''' otherwise follows the same coverage and interpolation as ComMedianCI.
    ''' </summary>
    Public Function ComMedianCIL(ByVal dy() As Double, ByVal ci As Double) As Double

        'estimate the median confidence interval
        'Updated using Beta Binomial approach
        '[Cxx-4332 Confidence Interval for the Percentiles]

        Dim g As Double
        Dim i As Integer
        Dim b As Double, cComp As Double
        Dim cil As Double, k As Double, n As Double, q As Double, cil2 As Double
        q = ci / 100

        Dim arrNew() As Double
        arrNew = dy.Clone
        Array.Sort(arrNew, 1, UBound(arrNew, 1))

        n = ComCount(dy)
        'lhs
        g = Int(n / 2)

        Do While (g >= 1)
            b = oExcel.WorksheetFunction.BinomDist(n - g, n, 0.5, True) - oExcel.WorksheetFunction.BinomDist(g - 1, n, 0.5, True)
            cComp = oExcel.WorksheetFunction.BinomDist(n - (g + 1), n, 0.5, True) - oExcel.WorksheetFunction.BinomDist(g + 1 - 1, n, 0.5, True)

            If (b > q) And (cComp < q) Then
                i = g
                Exit Do
            End If
            g -= 1
        Loop

        'exact k using linear interpolation
        k = (b - q) / (b - cComp)

        'when n is odd, the exact k
        cil = (n - i) * k / (i + (n - (2 * i)) * k)


        'inverse ratio
        cil2 = (cil * arrNew(i + 1)) + ((1 - cil) * arrNew(i))
        ComMedianCIL = cil2

    End Function
    ''' <summary>
    ''' Gives only the upper end. Coverage for every rank is computed first, then the scan rises
    ''' from rank 1 to the first rank whose coverage exceeds q while the next rank's falls below it.
    ''' </summary>
    Public Function ComMedianCIU(ByVal dy() As Double, ByVal ci As Double) As Double
        'estimate the median confidence interval
        'Updated using Beta Binomial approach
        '[Cxx-4332 Confidence Interval for the Percentiles]

        Dim i As Double
        Dim cil As Double, k As Double, n As Double, q As Double, ciu As Double
        q = ci / 100

        Dim arrNew() As Double
        arrNew = dy.Clone
        Array.Sort(arrNew, 1, UBound(arrNew, 1))

        n = ComCount(dy)
        'lhs

        Dim arrBinom(n) As Double
        Dim k2 As Integer

        ' arrBinom(k2) is P(k2 ≤ X ≤ n - k2) for X ~ Binomial(n, 0.5), the chance that sorted
        ' positions k2 and n - k2 + 1 enclose the median.
        For k2 = 1 To UBound(arrBinom, 1)
            arrBinom(k2) = oExcel.WorksheetFunction.BinomDist(n - k2, n, 0.5, True) - oExcel.WorksheetFunction.BinomDist(k2 - 1, n, 0.5, True)
        Next

        Dim j As Integer

        For j = 1 To UBound(arrBinom, 1) - 1
            If (arrBinom(j) > q) And (arrBinom(j + 1) < q) Then
                i = j
                Exit For
            End If
        Next
        ' No rank reaches the level, so the interval runs to the largest value, as in ComMedianCI.
        If i = 0 Then
            ComMedianCIU = arrNew(n)
            Exit Function
        End If

        'exact k using linear interpolation
        k = (arrBinom(i) - q) / (arrBinom(i) - arrBinom(i + 1))
        'when n is odd, the exact k
        cil = (n - i) * k / (i + (n - 2 * i) * k)

        ' Interpolates between positions n - i + 1 and n - i, with weight cil on the inner one.
        ciu = (cil * arrNew(n - i)) + ((1 - cil) * arrNew(n - i + 1))

        ComMedianCIU = ciu

    End Function

    ''' <summary>
    ''' Tie term Σ(t³ - t) over groups of equal values. Sorting puts equal values next to each
    ''' other, and the Continue skips repeats so each group is counted once from its first member.
    ''' Example: 1, 2.5, 2.5, 4, 5, 5, 5 gives (8 - 2) + (27 - 3) = 30, and groups of one add
    ''' nothing.
    ''' </summary>
    Public Function Gett3_tofRanks(ByVal ranks2() As Double) As Double
        Dim newArray() As Double
        Dim gettt As Double
        Dim icount As Double
        newArray = CType(ranks2.Clone, Double())
        Array.Sort(newArray, 1, UBound(newArray, 1))
        gettt = 0

        For iaa = 1 To UBound(newArray, 1)
            If iaa > 1 Then
                If newArray(iaa) = newArray(iaa - 1) Then
                    Continue For
                End If
            End If

            icount = 0

            ' Counts the run of equal values starting at iaa and stops at the first different one,
            ' which sorting guarantees ends the group.
            For iab = iaa To UBound(newArray, 1)
                If newArray(iaa) = newArray(iab) Then
                    icount += 1
                Else
                    Exit For
                End If
            Next

            If icount > 1 Then
                gettt += (icount ^ 3) - icount
            End If
        Next

        Gett3_tofRanks = gettt
    End Function


    ''' <summary>
    ''' Uses the same grouping but adds t(t - 1) / 2, the number of tied pairs, so the example above
    ''' gives 1 + 3 = 4.
    ''' </summary>
    Public Function Gettt_1ofRanks(ByVal ranks2() As Double) As Double
        Dim newArray() As Double
        Dim gettt As Double
        Dim icount As Double
        newArray = CType(ranks2.Clone, Double())
        Array.Sort(newArray, 1, UBound(newArray, 1))
        gettt = 0

        For iaa = 1 To UBound(newArray, 1)
            If iaa > 1 Then
                If newArray(iaa) = newArray(iaa - 1) Then
                    Continue For
                End If
            End If

            icount = 0

            For iab = iaa To UBound(newArray, 1)
                If newArray(iaa) = newArray(iab) Then
                    icount += 1
                Else
                    Exit For
                End If
            Next

            If icount > 1 Then
                gettt = gettt + (icount * (icount - 1)) / 2
            End If
        Next

        Gettt_1ofRanks = gettt

    End Function
    ''' <summary>
    ''' Sums only column 1, over rows 1 through UBound.
    ''' </summary>
    Public Function ComSum2(ByVal dataarray(,) As Double) As Double
        For ii = 1 To UBound(dataarray, 1)
            ComSum2 = ComSum2 + dataarray(ii, 1)
        Next ii
    End Function

    ''' <summary>
    ''' Sum of squared deviations of column 1 from its mean, which is the ComSum2 total divided by
    ''' the row count. For a column of 2, 4, 6 the mean is 4 and the result is 4 + 0 + 4 = 8.
    ''' </summary>
    Public Function ComSumSQ2(ByVal dataarray(,) As Double) As Double
        Dim dMean As Double
        Dim dCount As Double
        dMean = ComSum2(dataarray)
        dCount = UBound(dataarray, 1)

        For ii = 1 To UBound(dataarray, 1)
            ComSumSQ2 = ComSumSQ2 + (dataarray(ii, 1) - dMean / dCount) ^ 2
        Next ii

    End Function


End Module
