' Computes descriptive statistics and one-sample Z-test and T-test results for an array of
' doubles, combining the class's Com-prefixed helpers with Excel worksheet functions reached
' through the host application. Each public method fills a local array from index 1 upward, leaves
' index 0 at zero, and hands the array back through its ByRef output parameter. The constructor
' must run before any method, because every worksheet call goes through the object it stores.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports VB = Microsoft.VisualBasic

Partial Public Class clsMethod

    ''' <summary>
    ''' Holds the host Excel Application as a plain Object, so the WorksheetFunction calls below are
    ''' late-bound and resolved only at run time.
    ''' </summary>
    Private oExcel As Object
    Public Sub New()
        oExcel = Globals.ThisAddIn.Application
    End Sub

    'Descriptive Statistics Output
    Public Sub DesStatOutput(ByRef dy() As Double, ByRef DSO() As Double)

        ' When a helper raises an error, its assignment is skipped and that slot keeps the 10^99
        ' fill from the loop below, so 10^99 marks a statistic that could not be computed.
        On Error Resume Next

        Dim tmpDy(17) As Double
        Dim i As Integer
        For i = 1 To 17
            tmpDy(i) = 10 ^ 99
        Next

        ' Slots 1 to 17 are mean, standard deviation, variance, count, sum, min, 25th percentile,
        ' median, 75th percentile, max, range, the mean interval bounds, the sigma interval bounds
        ' and the median interval bounds.
        tmpDy(1) = ComMean(dy)
        tmpDy(2) = ComStdDev(dy)
        tmpDy(3) = tmpDy(2) ^ 2
        tmpDy(4) = ComCount(dy)
        tmpDy(5) = ComSum(dy)
        tmpDy(6) = ComMin(dy)
        tmpDy(7) = ComP25(dy)
        tmpDy(8) = ComMedian(dy)
        tmpDy(9) = ComP75(dy)
        tmpDy(10) = ComMax(dy)
        tmpDy(11) = tmpDy(10) - tmpDy(6)
        ' Here the confidence level is passed as the percentage 95, whereas the test methods below
        ' take CLevel as a fraction such as 0.95.
        tmpDy(12) = ComMeanCIL(dy, 95)
        tmpDy(13) = ComMeanCIU(dy, 95)
        tmpDy(14) = ComSigmaCIL(dy, 95)
        tmpDy(15) = ComSigmaCIU(dy, 95)
        Call ComMedianCI(dy, 95, tmpDy(16), tmpDy(17))

        DSO = tmpDy

    End Sub
    'One Sample Z-Test Output
    Public Sub OneZOutput(ByRef dy() As Double, ByVal Sigma As Double, ByVal TestMean As Double, _
    ByVal CLevel As Double, ByVal TestType As String, ByRef OneZValue() As Double)

        Dim SqrtN As Double, Sign As Double, AlphaOVR2 As Double
        Dim Alpha As Double, CurrentMean As Double
        Dim DeltaX As Double, CurrentStdDev As Double
        Dim CurrentCount As Double, LECoP1 As Double
        Dim tmpDy(11) As Double

        'ZScore converted from ZVALUE = (CurrentMean - TestMean) / (Sigma / SqrtN)
        'ProbOfZ converted from PROBOFZ = Application.WorksheetFunction.NormSDist(Abs(ZVALUE))
        'PvalueTT converted from Pvalue = 1 - ProbOfZ
        'Alpha converted from Alpha = (1 - CLevel)

        CurrentMean = ComMean(dy)
        CurrentStdDev = ComStdDev(dy)
        CurrentCount = ComCount(dy)

        Dim PvalueTT As Double, ProbOfZ As Double
        Dim XgT As Double, XlT As Double
        Dim ZScore As Double, DeltaXTT As Double
        'Updated this calculation to be consistent with TM
        SqrtN = (Sigma / Math.Pow(CurrentCount, 0.5))

        ' SqrtN holds the standard error sigma/sqrt(n), not a square root alone; sigma 2 and n 16
        ' give 0.5, and mean 10.5 against test mean 10 gives Z = 1.
        ZScore = (CurrentMean - TestMean) / SqrtN

        ' NormSDist of |Z| is the cumulative area below |Z|, so PvalueTT is the upper-tail area; Z
        ' = 1 gives about 0.8413 and 0.1587.
        ProbOfZ = oExcel.WorksheetFunction.NormSDist(Math.Abs(ZScore))
        PvalueTT = 1 - ProbOfZ


        Alpha = (1 - CLevel)

        AlphaOVR2 = Alpha / 2

        ' One-sided critical value; CLevel 0.95 gives alpha 0.05 and about 1.645, while the
        ' two-sided value on the next statement is about 1.96.
        LECoP1 = Math.Abs(oExcel.WorksheetFunction.NormSInv(Alpha))

        Sign = Math.Abs(oExcel.WorksheetFunction.NormSInv(AlphaOVR2))

        DeltaX = LECoP1 * SqrtN

        DeltaXTT = Sign * SqrtN

        Dim MoSsT As Double

        ' TestType must match one of the three strings exactly; any other value leaves MoSsT, XlT
        ' and XgT at zero.
        If TestType = "Less than" Then

            If ZScore < 0 Then
                ' Min picks the smaller tail when Z lies on the tested side, and Max picks the
                ' larger one when it does not.
                MoSsT = oExcel.WorksheetFunction.Min(ProbOfZ, PvalueTT)
            Else
                MoSsT = oExcel.WorksheetFunction.Max(ProbOfZ, PvalueTT)
            End If
            If CLevel >= 0.5 Then
                XgT = CurrentMean + DeltaX
            Else
                XgT = CurrentMean - DeltaX
            End If

        ElseIf TestType = "Greater than" Then

            If ZScore > 0 Then
                MoSsT = oExcel.WorksheetFunction.Min(ProbOfZ, PvalueTT)
            Else
                MoSsT = oExcel.WorksheetFunction.Max(ProbOfZ, PvalueTT)
            End If
            If CLevel >= 0.5 Then
                XlT = CurrentMean - DeltaX
            Else
                XlT = CurrentMean + DeltaX
            End If

        ElseIf TestType = "Not equals" Then

            ' Two-sided p-value doubles the smaller tail, so Z = 1 gives about 0.3174.
            MoSsT = 2 * oExcel.WorksheetFunction.Min(ProbOfZ, PvalueTT)

            XlT = CurrentMean - DeltaXTT
            XgT = CurrentMean + DeltaXTT

        End If

        'Here we start to add the information to the tmp array to be returned to the calling routine

        tmpDy(1) = Sigma
        tmpDy(2) = TestMean
        tmpDy(3) = CLevel
        tmpDy(4) = CurrentCount
        tmpDy(5) = CurrentMean
        tmpDy(6) = CurrentStdDev
        tmpDy(7) = SqrtN
        tmpDy(8) = XlT
        tmpDy(9) = XgT
        tmpDy(10) = ZScore
        tmpDy(11) = MoSsT

        OneZValue = tmpDy

    End Sub
    'One Sample T-Test Output
    Public Sub OneTOutput(ByRef dy() As Double, ByVal TestMean As Double, _
    ByVal CLevel As Double, ByVal TestType As String, ByRef OneTValue() As Double)

        Dim SqrtN As Double, DoFree As Double
        Dim Alpha As Double, CurrentMean As Double
        Dim CurrentStdDev As Double
        Dim TToCoeLER As Double
        Dim TToCoeGER As Double
        Dim CurrentCount As Double, AlphaOVR2 As Double
        Dim tmpDy(10) As Double

        'T-Score converted from ZVALUE = (CurrentMean - TestMean) / (CurrentStdDev / SqrtN)    
        '                       From Function Pro_Z(x as Double) as Double
        'Probability converted from LProZScore = Application.WorksheetFunction.TDist(Abs(ZVALUE), DoFree, 1)
        'Hypothesis Testing CI P value converted from Pvalue = 1 - LProZScore

        CurrentMean = ComMean(dy)
        CurrentStdDev = ComStdDev(dy)
        CurrentCount = ComCount(dy)



        'Updated this calculation to be consistent with TM
        SqrtN = CurrentStdDev / Math.Pow(CurrentCount, 0.5)
        ' With n of 1, DoFree is 0, and the TDist and TInv calls below then raise errors that
        ' reach the caller, because this method has no error trap.
        DoFree = CurrentCount - 1

        Dim TTScore As Double, LProZScore As Double, Pvalue As Double
        'Fix for KSC33021
        TTScore = (CurrentMean - TestMean) / (CurrentStdDev / Math.Pow(CurrentCount, 0.5))

        ' TDist with tails 1 already returns the upper-tail area, so here LProZScore is the tail
        ' and Pvalue its complement, the reverse of the Z method; Min and Max still select the
        ' right side.
        LProZScore = oExcel.WorksheetFunction.TDist(Math.Abs(TTScore), DoFree, 1)



        Pvalue = 1 - LProZScore

        Alpha = (1 - CLevel)

        AlphaOVR2 = Alpha / 2

        ' This runs after AlphaOVR2 is set, so only the one-sided coefficient sees it; CLevel 0.3
        ' gives alpha 0.7, which becomes 0.3 and keeps Alpha * 2 within TInv's range.
        If (Alpha * 2) > 1 Then
            Alpha = 1 - Alpha
        End If

        ' TInv is two-tailed, so AlphaOVR2 * 2 gives the two-sided critical value; alpha 0.05 with
        ' 15 degrees of freedom gives about 2.131.
        TToCoeGER = oExcel.WorksheetFunction.TInv(AlphaOVR2 * 2, DoFree)

        ' Doubling alpha turns TInv into a one-sided critical value; 0.10 with 15 degrees of
        ' freedom gives about 1.753.
        TToCoeLER = oExcel.WorksheetFunction.TInv(Alpha * 2, DoFree)

        Dim MoSST As Double, TToCoeLT As Double, TToCoeGT As Double


        If TestType = "Less than" Then

            If TTScore < 0 Then
                MoSST = oExcel.WorksheetFunction.Min(LProZScore, Pvalue)
            Else
                MoSST = oExcel.WorksheetFunction.Max(LProZScore, Pvalue)
            End If
            If CLevel >= 0.5 Then
                TToCoeGT = CurrentMean + TToCoeLER * CurrentStdDev / Math.Pow(CurrentCount, 0.5)
            Else
                TToCoeGT = CurrentMean - TToCoeLER * CurrentStdDev / Math.Pow(CurrentCount, 0.5)
            End If

        ElseIf TestType = "Greater than" Then

            If TTScore > 0 Then
                MoSST = oExcel.WorksheetFunction.Min(LProZScore, Pvalue)
            Else
                MoSST = oExcel.WorksheetFunction.Max(LProZScore, Pvalue)
            End If
            If CLevel >= 0.5 Then
                TToCoeLT = CurrentMean - TToCoeLER * CurrentStdDev / Math.Pow(CurrentCount, 0.5)
            Else
                TToCoeLT = CurrentMean + TToCoeLER * CurrentStdDev / Math.Pow(CurrentCount, 0.5)
            End If

        ElseIf TestType = "Not equals" Then

            MoSST = 2 * oExcel.WorksheetFunction.Min(LProZScore, Pvalue)
            'fix bug # KSC33042

            TToCoeLT = CurrentMean - TToCoeGER * CurrentStdDev / Math.Pow(CurrentCount, 0.5)
            TToCoeGT = CurrentMean + TToCoeGER * CurrentStdDev / Math.Pow(CurrentCount, 0.5)

        End If


        tmpDy(1) = TestMean
        tmpDy(2) = CLevel
        tmpDy(3) = CurrentCount
        tmpDy(4) = CurrentMean
        tmpDy(5) = CurrentStdDev
        tmpDy(6) = SqrtN
        tmpDy(7) = TToCoeLT
        tmpDy(8) = TToCoeGT
        tmpDy(9) = TTScore
        tmpDy(10) = MoSST

        OneTValue = tmpDy

    End Sub


End Class
