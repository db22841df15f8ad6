' NonParaA fits one probability mass per row of start, end and count arrays, where 1E+99 marks an
' open end. It turns the masses into survival estimates with Greenwood-style confidence bounds,
' standard errors from the inverted Fisher matrix, category counts and step-plot arrays for
' survival and failure. HandleOverlap separately collapses strictly overlapping finite intervals
' into one row per group. All arrays are used from index 1, leaving index 0 unused.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class clsMethod

    ''' <summary>
    ''' Outputs are rebuilt with ReDim, so earlier contents are discarded. At least two rows are
    ''' needed, because ProbS(1) reads ProbL(1), which exists only when L is 2 or more.
    ''' </summary>
    Public Sub NonParaA(ByRef SA() As Double, ByRef EA() As Double, ByRef FA() As Double, ByVal CLevel As Double, ByRef ProbSEFS(,) As Double, ByRef ProbESSLU(,) As Double, ByRef NPA() As Double, ByRef hold() As Double, ByRef TurnSurvX() As Double, ByRef TurnSurvY() As Double, ByRef TurnSurvL() As Double, ByRef TurnSurvU() As Double, ByRef TurnFailX() As Double, ByRef TurnFailY() As Double, ByRef TurnFailL() As Double, ByRef TurnFailU() As Double)

        Dim PreFix() As Double, ProbS() As Double, ProbE() As Double, ProbF() As Double, ProbL() As Double, ProbU() As Double, iCount As Long
        Dim ProbSensitivity(,) As Double, ConfLevel As Double, ZAlpha As Double, Lower() As Double, Upper() As Double
        Dim StartV() As Double, w(,) As Double, Aux(,) As Double
        Dim sum As Double, L As Long, i As Integer, j As Integer, k As Integer, Sum1 As Double, Sum2 As Double
        Dim Hazard() As Double, SHazard() As Double, I1 As Long, I2 As Long, I3 As Long
        Dim RSurv As Double, P1 As Double, P2 As Double, Km As Long, Kmi As Long

        ' This runs before L is taken from FA, so everything below works on the arrays as
        ' QuickSort3 leaves them, and it receives all three together.
        QuickSort3(EA, SA, FA, 0, 0, True)

        L = UBound(FA)
        ReDim StartV(L)
        ReDim ProbSensitivity(L, L)
        ' The search starts from equal masses, for example 0.25 each when L is 4.
        For i = 1 To UBound(StartV)
            StartV(i) = 1 / L
        Next
        ' StartV goes in as the starting point and is then passed to Fisher and read below as the
        ' fitted masses.
        LBFGSMinimize(L, L, StartV, Sqrt(5.0E-16), 1.5E-15, Sqrt(5.0E-16), 100, I1, I2, SA, EA, FA, "ArbTurnbull", hold, Aux)
        Fisher(StartV, ProbSensitivity, SA, EA, FA, "ArbTurnbull", hold, Aux)

        ReDim ProbS(UBound(StartV))
        ReDim ProbF(UBound(StartV))
        ReDim ProbL(UBound(StartV) - 1)
        ReDim ProbU(UBound(StartV) - 1)
        ReDim Lower(UBound(StartV) - 1)
        ReDim Upper(UBound(StartV) - 1)

        ReDim NPA(4)

        ' ProbL(i) is the mass beyond row i. With masses 0.2, 0.3 and 0.5, ProbL is 0.8 then 0.5.
        For i = 1 To UBound(ProbL)
            For j = i + 1 To UBound(StartV)
                ProbL(i) = ProbL(i) + StartV(j)
            Next
        Next
        ' Differencing ProbL gives the masses back: 0.2, 0.3 and 0.5 in the example. The first
        ' entry equals StartV(1) only if the masses sum to 1.
        For i = 1 To UBound(ProbS)
            If i = 1 Then
                ProbS(i) = 1 - ProbL(i)
            ElseIf i = UBound(ProbS) Then
                ProbS(i) = ProbL(i - 1)
            Else
                ProbS(i) = ProbL(i - 1) - ProbL(i)
            End If
        Next
        ReDim PreFix(UBound(ProbS))
        ReDim ProbE(UBound(ProbS))
        Sum1 = 0
        For i = 1 To UBound(FA)
            Sum1 = Sum1 + FA(i)
        Next i
        Sum2 = 0
        For i = 1 To UBound(ProbS)
            Sum2 = Sum2 + ProbS(i)
        Next i
        ' The masses are rescaled to the total count. With a total FA of 10, they become 2, 3 and
        ' 5.
        For i = 1 To UBound(PreFix)
            PreFix(i) = ProbS(i) / Sum2 * Sum1
        Next i
        ' ProbE(i) sums PreFix from i onward and so acts as a number at risk: 10, 8 and 5 in the
        ' example.
        For i = 1 To UBound(ProbE)
            For k = i To UBound(PreFix)
                ProbE(i) = ProbE(i) + PreFix(k)
            Next
        Next
        sum = 0
        ' The Greenwood-style sum adds d/(n(n-d)) for each step. Step 1 gives 2/(10*8) = 0.025, so
        ' ProbU(1) = sqrt(0.025)*0.8 ≈ 0.126. Step 2 raises the sum to 0.1, giving ProbU(2) =
        ' sqrt(0.1)*0.5 ≈ 0.158.
        For i = 1 To UBound(ProbU)
            sum = sum + PreFix(i) / ProbE(i) / (ProbE(i) - PreFix(i))
            ProbU(i) = sum ^ 0.5 * ProbL(i)
        Next

        ' The interval is two-sided, so a CLevel of 0.95 asks NormSInv for 0.975, which is about
        ' 1.96.
        ConfLevel = CLevel
        'Get Z score
        ZAlpha = oExcel.WorksheetFunction.NormSInv((1 + ConfLevel) / 2)

        'Calculate CI
        For i = 1 To UBound(Lower)
            Lower(i) = ProbL(i) - ZAlpha * ProbU(i)
            Upper(i) = ProbL(i) + ZAlpha * ProbU(i)
            ' Bounds are clipped to the probability range [0, 1].
            If Lower(i) < 0 Then Lower(i) = 0
            If Upper(i) > 1 Then Upper(i) = 1
        Next

        ' Each row's standard error is the square root of a diagonal entry of the inverted Fisher
        ' matrix.
        w = Inv(ProbSensitivity)

        For i = 1 To UBound(w)
            ProbF(i) = w(i, i) ^ 0.5
        Next i

        ' The tests run in order, so a row whose end is 1E+99 counts in NPA(1) whatever its start
        ' is. A row that matches none of the tests is not counted.
        For i = 1 To UBound(SA)
            If EA(i) = 1E+99 Then
                NPA(1) = NPA(1) + FA(i)
            ElseIf SA(i) <> 1E+99 And SA(i) <> EA(i) Then
                NPA(2) = NPA(2) + FA(i)
            ElseIf SA(i) = 1E+99 Then
                NPA(3) = NPA(3) + FA(i)
            ElseIf SA(i) = EA(i) Then
                NPA(4) = NPA(4) + FA(i)
            End If
        Next i

        ' This takes its row count from SA but reads ProbS and ProbF, which have UBound(FA)
        ' entries, so the arrays must be the same length.
        ReDim ProbSEFS(UBound(SA), 4)

        For i = 1 To UBound(ProbSEFS)
            ProbSEFS(i, 1) = SA(i)
            ProbSEFS(i, 2) = EA(i)
            ProbSEFS(i, 3) = ProbS(i)
            ProbSEFS(i, 4) = ProbF(i)
        Next

        ' There are L-1 rows, one per ProbL value. Each holds the end, the survival, its standard
        ' error and the clipped bounds.
        ReDim ProbESSLU(UBound(EA) - 1, 5)

        For i = 1 To UBound(ProbESSLU)
            ProbESSLU(i, 1) = EA(i)
            ProbESSLU(i, 2) = ProbL(i)
            ProbESSLU(i, 3) = ProbU(i)
            ProbESSLU(i, 4) = Lower(i)
            ProbESSLU(i, 5) = Upper(i)
        Next



        ' With two ProbESSLU rows at e1 and e2, X becomes 0, e1, e1, e2, e2 and Y becomes 1, 1,
        ' S1, S1, S2, which draws a step that drops at each end value.
        ReDim TurnSurvX(UBound(ProbESSLU, 1) * 2 + 1), TurnSurvY(UBound(ProbESSLU, 1) * 2 + 1), TurnSurvL(UBound(ProbESSLU, 1) * 2 + 1), TurnSurvU(UBound(ProbESSLU, 1) * 2 + 1)
        ReDim TurnFailX(UBound(ProbESSLU, 1) * 2 + 1), TurnFailY(UBound(ProbESSLU, 1) * 2 + 1), TurnFailL(UBound(ProbESSLU, 1) * 2 + 1), TurnFailU(UBound(ProbESSLU, 1) * 2 + 1)
        P1 = 0
        P2 = 0
        For j = 1 To UBound(ProbESSLU, 1)
            If j = 1 Then
                P1 = P1 + 1
                TurnSurvX(P1) = 0
            End If
            P1 = P1 + 1
            TurnSurvX(P1) = ProbESSLU(j, 1)
            P1 = P1 + 1
            TurnSurvX(P1) = ProbESSLU(j, 1)
            If j = UBound(ProbESSLU, 1) Then
                P2 = P2 + 1
                TurnSurvY(P2) = ProbESSLU(j, 2)
                TurnSurvL(P2) = ProbESSLU(j, 4)
                TurnSurvU(P2) = ProbESSLU(j, 5)
            Else
                If j = 1 Then
                    P2 = P2 + 1
                    TurnSurvY(P2) = 1
                    TurnSurvL(P2) = 1
                    TurnSurvU(P2) = 1
                    P2 = P2 + 1
                    TurnSurvY(P2) = 1
                    TurnSurvL(P2) = 1
                    TurnSurvU(P2) = 1
                End If
                P2 = P2 + 1
                TurnSurvY(P2) = ProbESSLU(j, 2)
                TurnSurvL(P2) = ProbESSLU(j, 4)
                TurnSurvU(P2) = ProbESSLU(j, 5)
                P2 = P2 + 1
                TurnSurvY(P2) = ProbESSLU(j, 2)
                TurnSurvL(P2) = ProbESSLU(j, 4)
                TurnSurvU(P2) = ProbESSLU(j, 5)
            End If
        Next
        ' TurnFailL is 1 minus the lower survival bound, so it holds the larger failure value and
        ' TurnFailU holds the smaller.
        For i = 1 To UBound(TurnSurvX)
            TurnFailX(i) = TurnSurvX(i)
            TurnFailY(i) = 1 - TurnSurvY(i)
            TurnFailL(i) = 1 - TurnSurvL(i)
            TurnFailU(i) = 1 - TurnSurvU(i)
        Next i

    End Sub

    ''' <summary>
    ''' Rows whose ends both differ from 1E+99 and that strictly overlap another such row are
    ''' removed. Each flagged row joins the group of the lowest row it overlaps (or its own), and one
    ''' row per group is appended, spanning the group's largest start to its smallest end and
    ''' holding its summed counts. Example: [2,6] and [4,8] become [4,6], and [20,26] and [24,28]
    ''' beside them become [24,26]. Rows that only share an endpoint are kept.
    ''' </summary>
    Public Sub HandleOverlap(ByRef SA() As Double, ByRef EA() As Double, ByRef FA() As Double)

        Dim EX0() As Double, NPM() As Double, NPEM() As Double
        Dim NPMax() As Double, SAx() As Double, EAx() As Double, FAx() As Double
        Dim OverLap() As Boolean, ExcSum() As Double, Grp() As Integer
        Dim inr As Integer, jnr As Integer, i As Integer, P0() As Double, Q0() As Double, MFlag() As Boolean
        Dim N1 As Double, N2 As Double

        ReDim OverLap(UBound(SA)), Grp(UBound(SA)), P0(UBound(SA)), Q0(UBound(SA)), MFlag(UBound(SA)), ExcSum(UBound(SA))

        For inr = 1 To UBound(SA)
            For jnr = 1 To UBound(SA)
                If SA(inr) <> 1E+99 And EA(inr) <> 1E+99 And SA(jnr) <> 1E+99 And EA(jnr) <> 1E+99 Then
                    If inr <> jnr Then
                        ' And binds tighter than Or, so a row counts if its start or its end lies
                        ' strictly inside the other row. A row fully containing another is caught
                        ' on the pass where the inner row is inr. Identical rows are not flagged.
                        If SA(inr) > SA(jnr) And SA(inr) < EA(jnr) Or EA(inr) > SA(jnr) And EA(inr) < EA(jnr) Then
                            OverLap(inr) = True
                            OverLap(jnr) = True
                            ' Grouping is not transitive. With [1,5], [4,9] and [8,12], rows 1 and
                            ' 2 form group 1, while row 3 alone forms group 2 and stays [8,12].
                            If Grp(inr) = 0 Or jnr < Grp(inr) Then Grp(inr) = Math.Min(inr, jnr)
                            If Grp(jnr) = 0 Or inr < Grp(jnr) Then Grp(jnr) = Math.Min(inr, jnr)
                        End If
                    End If
                End If
            Next jnr
        Next inr
        ' P0 keeps the group's largest start and Q0 its smallest end. MFlag marks the first member
        ' seen, so its values seed both.
        For i = 1 To UBound(OverLap)
            If OverLap(i) = True Then
                If MFlag(Grp(i)) = False Then
                    P0(Grp(i)) = SA(i)
                    Q0(Grp(i)) = EA(i)
                    MFlag(Grp(i)) = True
                Else
                    If P0(Grp(i)) < SA(i) Then
                        P0(Grp(i)) = SA(i)
                    End If
                    If Q0(Grp(i)) > EA(i) Then
                        Q0(Grp(i)) = EA(i)
                    End If
                End If
            End If
        Next i
        N2 = 0
        For i = 1 To UBound(OverLap)
            If OverLap(i) = False Then
                N2 = N2 + 1
                ReDim Preserve SAx(N2), EAx(N2), FAx(N2)
                SAx(N2) = SA(i)
                EAx(N2) = EA(i)
                FAx(N2) = FA(i)
            Else
                ExcSum(Grp(i)) = ExcSum(Grp(i)) + FA(i)
            End If
        Next i
        ' Merged rows are appended after all unflagged rows, in order of group index.
        For i = 1 To UBound(OverLap)
            If MFlag(i) = True Then
                N2 = N2 + 1
                ReDim Preserve SAx(N2), EAx(N2), FAx(N2)
                SAx(N2) = P0(i)
                EAx(N2) = Q0(i)
                FAx(N2) = ExcSum(i)
            End If
        Next i
        ' If no row was collected, SAx is still Nothing and the caller receives that.
        SA = SAx
        EA = EAx
        FA = FAx

    End Sub


End Class
