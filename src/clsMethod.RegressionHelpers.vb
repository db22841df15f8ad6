' Regression diagnostics and design-matrix helpers that work on 1-based Double arrays, leaving
' index 0 unused and reading UBound as the count of rows or columns. When FitIntercept is set,
' column 1 of M_X is treated as the intercept column. GetVIF and RegSOutput fit models through
' RegOutput, while GetPRESS, GetPredictNew and RegressionCheck build least-squares products from
' Transpose, Multiply and Inv. The value 10^99 serves as a not-available marker passed between
' routines; for example, GetPRESS can return it and GetPreRsq passes it on. GetNonLinear builds
' polynomial design matrices that start with a constant column.
Option Strict Off
Option Explicit On

Partial Public Class clsMethod
    ''' <summary>
    ''' Computes one variance inflation factor per tested column. Each column is regressed on all
    ''' the other columns through RegOutput, and the twelfth entry of dXhPXh is turned into 1/(1 -
    ''' value); an entry of 0.75 gives 4.
    ''' </summary>
    Public Sub GetVIF(ByVal M_X As Double(,), ByVal FitIntercept As Boolean, ByRef VIF As Double())
        ' Any error jumps to Lerror, so VIF receives dResidual in whatever state it has reached,
        ' with 10^99 in entries not yet computed.
        On Error GoTo Lerror
        Dim dResidual() As Double
        ReDim dResidual(UBound(M_X, 2))
        Dim iIndexC As Integer
        Dim iColumn As Integer
        Dim iIndexR As Integer
        ' Prefilling with the 10^99 marker means an error before the first fit still returns one
        ' flagged entry per column index.
        For iIndexC = 1 To UBound(dResidual)
            dResidual(iIndexC) = 10 ^ 99
        Next
        ' A single regressor has nothing to be regressed on, so its factor is 1; with the
        ' intercept that means two columns, without it one.
        If (FitIntercept And UBound(M_X, 2) = 2) Or _
        (Not FitIntercept And UBound(M_X, 2) = 1) Then
            ReDim Preserve dResidual(1)
            dResidual(1) = 1
            VIF = dResidual : Exit Sub
        End If
        '
        Dim FirstCol As Integer
        FirstCol = 1
        ' Starting at column 2 when FitIntercept is set keeps the intercept column out of the
        ' columns tested.
        If FitIntercept Then FirstCol = 2
        '
        Dim iFixedIndex As Integer
        iFixedIndex = 0
        For iColumn = FirstCol To UBound(M_X, 2)
            Dim iNewIndex As Integer
            iNewIndex = 0
            Dim dTemp_X As Double(,)
            ' Column iColumn becomes the response of this auxiliary regression; with an intercept
            ' and columns 2 to 4, column 3 is regressed on columns 1, 2 and 4.
            ReDim dTemp_X(UBound(M_X, 1), 1)
            For iIndexR = 1 To UBound(M_X, 1)
                dTemp_X(iIndexR, 1) = M_X(iIndexR, iColumn)
            Next
            '
            Dim dRX As Double(,)
            ' The intercept column stays among the regressors, as RegOutput with FitIntercept
            ' expects it in column 1.
            For iIndexC = 1 To UBound(M_X, 2)
                If iIndexC <> iColumn Then
                    iNewIndex = iNewIndex + 1
                    ' ReDim Preserve may only change the last dimension, so dRX grows one column
                    ' at a time, in original order and without the tested column.
                    ReDim Preserve dRX(UBound(M_X, 1), iNewIndex)
                    For iIndexR = 1 To UBound(M_X, 1)
                        dRX(iIndexR, iNewIndex) = M_X(iIndexR, iIndexC)
                    Next
                End If
            Next
            '
            Dim B_coef As Double()
            Dim dNewResidual() As Double
            Dim dNewFV() As Double
            Dim dNewZZ() As Double
            Dim SEB_coef() As Double
            Dim Xh_SEFV() As Double
            Dim dXhPXh() As Double
            Call RegOutput(dTemp_X, dRX, B_coef, SEB_coef, Xh_SEFV, dNewZZ, dNewFV, dNewResidual, dXhPXh, FitIntercept, False)
            ' iFixedIndex counts tested columns, so with FitIntercept the result has one entry
            ' fewer than M_X has columns. ReDim Preserve also trims away the prefilled markers.
            iFixedIndex = iFixedIndex + 1
            ReDim Preserve dResidual(iFixedIndex)
            ' A 10^99 marker from RegOutput is passed on. An entry of exactly 1 would divide by
            ' zero, so it is reported as 1.
            If dXhPXh(12) = 10 ^ 99 Then
                dResidual(iFixedIndex) = 10 ^ 99
            ElseIf dXhPXh(12) <> 1 Then
                dResidual(iFixedIndex) = 1 / (1 - dXhPXh(12))
            Else
                dResidual(iFixedIndex) = 1
            End If
        Next
        '
Lerror:
        VIF = dResidual
    End Sub

    ''' <summary>
    ''' Returns the Durbin-Watson statistic: the sum of squared differences between consecutive
    ''' residuals divided by the sum of squared residuals, over indexes 1 to UBound. Residuals 1,
    ''' -1, 1 give 8 / 3, about 2.67.
    ''' </summary>
    Public Function GetDurbinWatson(ByVal Residual As Double()) As Double
        Dim dTemp As Double
        Dim dT As Double
        Dim iIndex As Integer
        For iIndex = 1 To UBound(Residual)
            dTemp = dTemp + Residual(iIndex) ^ 2
            If iIndex > 1 Then
                dT = dT + (Residual(iIndex) - Residual(iIndex - 1)) ^ 2
            End If
        Next
        '
        If dTemp > 0.0000000000001 Then
            GetDurbinWatson = dT / dTemp
        Else
            GetDurbinWatson = 10 ^ 99
        End If
    End Function
    ''' <summary>
    ''' Returns the PRESS sum, where each residual is divided by 1 minus its leverage, then squared
    ''' and summed. The leverages are the diagonal of M_X times the inverse of M_X'M_X times M_X
    ''' transposed. A residual of 2 at leverage 0.5 adds (2 / 0.5)^2 = 16. Residual must follow the
    ''' row order of M_X.
    ''' </summary>
    Public Function GetPRESS(ByVal Residual As Double(), ByVal M_X As Double(,), ByVal FitIntercept As Boolean) As Double
        Dim dTemp As Double
        Dim M_XT As Double(,)
        M_XT = Transpose(M_X)
        Dim XTX As Double(,)
        XTX = Multiply(M_XT, M_X)
        Dim XTXINV As Double(,)
        XTXINV = Inv(XTX)
        Dim dTemp_M As Double(,)
        Dim dHat As Double(,)
        dTemp_M = Multiply(M_X, XTXINV)
        dHat = Multiply(dTemp_M, M_XT)
        Dim iIndex As Integer
        For iIndex = 1 To UBound(Residual)
            ' Rows whose leverage lies within 1e-8 of 1 are left out instead of being divided by
            ' almost zero.
            If 1 - dHat(iIndex, iIndex) > 0.00000001 Then
                dTemp = dTemp + (Residual(iIndex) / (1 - dHat(iIndex, iIndex))) ^ 2
            End If
        Next
        ' A zero sum, from all-zero residuals or every row skipped, becomes the 10^99 marker that
        ' GetPreRsq checks for.
        If dTemp = 0 Then dTemp = 10 ^ 99
        GetPRESS = dTemp
    End Function
    ''' <summary>
    ''' Returns predicted R-squared, 1 - PRESS / SST, clamped to 0 through 1; PRESS 30 and SST 120
    ''' give 0.75. An SST below 1e-8 or a PRESS marker yields the 10^99 marker.
    ''' </summary>
    Public Function GetPreRsq(ByVal PRESS As Double, ByVal SST As Double) As Double
        If (SST < 0.00000001) Or (PRESS = 10 ^ 99) Then
            GetPreRsq = 10 ^ 99
        Else
            GetPreRsq = 1 - PRESS / SST
            If GetPreRsq < 0 Then
                GetPreRsq = 0
            ElseIf GetPreRsq > 1 Then
                GetPreRsq = 1
            End If
        End If
    End Function
    ''' <summary>
    ''' Predicts responses for the rows of M_X_new and fills standard errors, confidence limits for
    ''' the mean and prediction limits for single values, each 1-based and sized to the rows of
    ''' M_X_new. The spread comes from dMSE and each new row's leverage against M_X. The width comes
    ''' from a t value with dDoFT - dDoFR degrees of freedom.
    ''' </summary>
    Public Sub GetPredictNew(ByVal M_X As Double(,), ByVal M_X_new As Double(,), ByRef coef As Double(), ByVal dDoFR As Double, ByVal dDoFT As Double, ByVal dMSE As Double, ByVal FitIntercept As Boolean, ByVal CLevel As Double, ByRef NewFit As Double(), ByRef NewSEFit As Double(), ByRef NewLCL As Double(), ByRef NewUCL As Double(), ByRef NewLPL As Double(), ByRef NewUPL As Double())
        Dim dNewFit() As Double
        ReDim dNewFit(UBound(M_X_new, 1))
        Dim iIndexR As Integer
        For iIndexR = 1 To UBound(dNewFit)
            Dim iIndexC As Integer
            For iIndexC = 1 To UBound(coef)
                ' With FitIntercept, coef(1) is added as is and column 1 of M_X_new is not read
                ' here. Every other coefficient pairs with the column of the same index, so
                ' M_X_new needs at least as many columns as coef has entries.
                If FitIntercept And iIndexC = 1 Then
                    dNewFit(iIndexR) = dNewFit(iIndexR) + coef(iIndexC)
                Else
                    dNewFit(iIndexR) = dNewFit(iIndexR) + coef(iIndexC) * M_X_new(iIndexR, iIndexC)
                End If
            Next
        Next
        '
        Dim dCorrT As Double
        ' TInv takes a two-tailed probability, so a CLevel of 0.95 passes 0.05 and yields the
        ' critical value for a two-sided interval.
        dCorrT = oExcel.WorksheetFunction.TInv(1 - CLevel, dDoFT - dDoFR)
        '
        Dim M_XT As Double(,)
        M_XT = Transpose(M_X)
        '
        Dim XTX As Double(,)
        XTX = Multiply(M_XT, M_X)
        Dim XTXINV As Double(,)
        XTXINV = Inv(XTX)
        Dim dTemp_M As Double(,)
        dTemp_M = Multiply(M_X_new, XTXINV)
        Dim M_XnewT As Double(,)
        M_XnewT = Transpose(M_X_new)
        Dim dHatnew As Double(,)
        ' Only the diagonal of this product is used; each diagonal entry is a new row's leverage
        ' against M_X. Every column of M_X_new enters it, column 1 included, so M_X_new must share
        ' the column layout of M_X.
        dHatnew = Multiply(dTemp_M, M_XnewT)
        Dim dFit_SE() As Double
        ReDim dFit_SE(UBound(dHatnew, 1))
        For iIndexR = 1 To UBound(dFit_SE)
            ' If dMSE is the 10^99 marker, the error is 0 and both limits collapse onto the fitted
            ' value. For dMSE 4 and leverage 0.25 the error is 1.
            If dMSE <> 10 ^ 99 Then
                dFit_SE(iIndexR) = (dMSE * dHatnew(iIndexR, iIndexR)) ^ 0.5
            Else
                dFit_SE(iIndexR) = 0
            End If
        Next
        Dim dFitLCL() As Double
        ReDim dFitLCL(UBound(dFit_SE))
        For iIndexR = 1 To UBound(dFitLCL)
            dFitLCL(iIndexR) = dNewFit(iIndexR) - dCorrT * dFit_SE(iIndexR)
        Next
        Dim dFitUCL() As Double
        ReDim dFitUCL(UBound(dFit_SE))
        For iIndexR = 1 To UBound(dFitUCL)
            dFitUCL(iIndexR) = dNewFit(iIndexR) + dCorrT * dFit_SE(iIndexR)
        Next
        '
        Dim dFita_SE() As Double
        ReDim dFita_SE(UBound(dHatnew, 1))
        For iIndexR = 1 To UBound(dFita_SE)
            ' The prediction error adds one whole dMSE for the new observation itself; dMSE 4 and
            ' leverage 0.25 give the square root of 5, about 2.24.
            If dMSE <> 10 ^ 99 Then
                dFita_SE(iIndexR) = (dMSE * (1 + dHatnew(iIndexR, iIndexR))) ^ 0.5
            Else
                dFita_SE(iIndexR) = 0
            End If
        Next
        Dim dFitaLCL() As Double
        ReDim dFitaLCL(UBound(dFita_SE))
        For iIndexR = 1 To UBound(dFitaLCL)
            dFitaLCL(iIndexR) = dNewFit(iIndexR) - dCorrT * dFita_SE(iIndexR)
        Next
        Dim dFitaUCL() As Double
        ReDim dFitaUCL(UBound(dFita_SE))
        For iIndexR = 1 To UBound(dFitaUCL)
            dFitaUCL(iIndexR) = dNewFit(iIndexR) + dCorrT * dFita_SE(iIndexR)
        Next
        '
        NewFit = dNewFit
        NewSEFit = dFit_SE
        NewLCL = dFitLCL
        NewUCL = dFitUCL
        NewLPL = dFitaLCL
        NewUPL = dFitaUCL
    End Sub
    ''' <summary>
    ''' Drops columns that add nothing to a fit and returns the reduced M_X and matching M_Xname in
    ''' the original column order. Three passes mark columns in IsIdentity: constant columns, a
    ''' later column that alone reproduces an earlier one, and a column reproduced by all other
    ''' unmarked columns. With FitIntercept, column 1 is never marked.
    ''' </summary>
    Public Sub RegressionCheck(ByRef M_X As Double(,), ByRef M_Xname As String(), ByVal FitIntercept As Boolean)
        'To check if Coloums have identity values and remove repeat coloum
        Dim iIndexC As Integer
        Dim iIndexT As Integer
        Dim IsIdentity() As Boolean
        ReDim IsIdentity(UBound(M_X, 2))
        Dim FirstCol As Integer
        If FitIntercept Then
            FirstCol = 2
        Else
            FirstCol = 1
        End If
        ' A column whose every row equals row 1 is marked only with FitIntercept. Without it,
        ' constant columns stay.
        If FitIntercept Then
            For iIndexC = FirstCol To UBound(M_X, 2)
                IsIdentity(iIndexC) = True
                For iIndexT = 2 To UBound(M_X, 1)
                    If M_X(iIndexT, iIndexC) <> M_X(1, iIndexC) Then
                        IsIdentity(iIndexC) = False
                        Exit For
                    End If
                Next
            Next
        End If
        Dim iIndex As Integer
        Dim dTemp_M As Double(,)
        Dim dMat_X As Double(,)
        Dim dMat_Xh As Double(,)
        '
        For iIndex = 1 To UBound(M_X, 2) - 1
            If Not IsIdentity(iIndex) Then
                ReDim Preserve dMat_Xh(UBound(M_X, 1), 1)
                For iIndexT = 1 To UBound(M_X, 1)
                    dMat_Xh(iIndexT, 1) = M_X(iIndexT, iIndex)
                Next
                For iIndexC = iIndex + 1 To UBound(M_X, 2)
                    If Not IsIdentity(iIndexC) Then
                        ReDim Preserve dMat_X(UBound(M_X, 1), 1)
                        For iIndexT = 1 To UBound(M_X, 1)
                            dMat_X(iIndexT, 1) = M_X(iIndexT, iIndexC)
                        Next
                        Dim dTemp_X As Double(,)
                        Dim dTemp_Xh As Double(,)
                        Dim dStemp_X As Double(,)
                        'check 1
                        dTemp_X = Transpose(dMat_X)
                        dTemp_M = Multiply(dTemp_X, dMat_X)
                        dStemp_X = Inv(dTemp_M)
                        dTemp_M = Multiply(dStemp_X, dTemp_X)
                        dTemp_M = Multiply(dTemp_M, dMat_Xh)
                        dTemp_Xh = Transpose(dTemp_M)
                        dTemp_M = Multiply(dTemp_Xh, dTemp_X)
                        dTemp_M = Multiply(dTemp_M, dMat_Xh)
                        Dim dtemp_Y As Double(,)
                        dtemp_Y = Transpose(dMat_Xh)
                        Dim dtemp_YY As Double(,)
                        dtemp_YY = Multiply(dtemp_Y, dMat_Xh)
                        Dim dResidual As Double
                        dResidual = dtemp_YY(1, 1) - dTemp_M(1, 1)
                        ' The zero test is relative: the residual is compared with 1e-18 times
                        ' ComSum2 of the response column.
                        If dResidual <= (10 ^ -18) * ComSum2(dMat_Xh) Then
                            IsIdentity(iIndexC) = True
                        End If
                    End If
                Next
            End If
        Next
        '
        For iIndex = UBound(M_X, 2) To FirstCol Step -1
            If Not IsIdentity(iIndex) Then
                Dim iNewIndexC As Double
                iNewIndexC = 0
                Dim dTemp_X As Double(,)
                Dim dTemp_Xh As Double(,)
                Dim dStemp_X As Double(,)
                For iIndexC = 1 To UBound(M_X, 2)
                    If iIndexC = iIndex Then
                        ReDim Preserve dMat_Xh(UBound(M_X, 1), 1)
                        For iIndexT = 1 To UBound(M_X, 1)
                            dMat_Xh(iIndexT, 1) = M_X(iIndexT, iIndexC)
                        Next
                    Else
                        If Not IsIdentity(iIndexC) Then
                            iNewIndexC = iNewIndexC + 1
                            ReDim Preserve dMat_X(UBound(M_X, 1), iNewIndexC)
                            For iIndexT = 1 To UBound(M_X, 1)
                                dMat_X(iIndexT, iNewIndexC) = M_X(iIndexT, iIndexC)
                            Next
                        End If
                    End If
                Next
                'check 1
                dTemp_X = Transpose(dMat_X)
                dTemp_M = Multiply(dTemp_X, dMat_X)
                dStemp_X = Inv(dTemp_M)
                dTemp_M = Multiply(dStemp_X, dTemp_X)
                dTemp_M = Multiply(dTemp_M, dMat_Xh)
                dTemp_Xh = Transpose(dTemp_M)
                dTemp_M = Multiply(dTemp_Xh, dTemp_X)
                dTemp_M = Multiply(dTemp_M, dMat_Xh)
                Dim dtemp_Y As Double(,)
                dtemp_Y = Transpose(dMat_Xh)
                Dim dtemp_YY As Double(,)
                dtemp_YY = Multiply(dtemp_Y, dMat_Xh)
                Dim dResidual As Double
                dResidual = dtemp_YY(1, 1) - dTemp_M(1, 1)
                If dResidual <= (10 ^ -18) * ComSum2(dMat_Xh) Then
                    IsIdentity(iIndex) = True
                End If
            End If
        Next
        ' Kept columns and their names are copied in order, so M_Xname must be 1-based with one
        ' name per column of M_X. If no column is kept, both come back as Nothing.
        Dim dNewX As Double(,)
        Dim sNewName() As String
        Dim iNewIndex As Double
        iNewIndex = 0
        For iIndexC = 1 To UBound(IsIdentity)
            If Not IsIdentity(iIndexC) Then
                iNewIndex = iNewIndex + 1
                ReDim Preserve dNewX(UBound(M_X, 1), iNewIndex)
                ReDim Preserve sNewName(iNewIndex)
                sNewName(iNewIndex) = M_Xname(iIndexC)
                For iIndexT = 1 To UBound(dNewX, 1)
                    dNewX(iIndexT, iNewIndex) = M_X(iIndexT, iIndexC)
                Next
            End If
        Next
        M_X = dNewX
        M_Xname = sNewName
    End Sub

    ''' <summary>
    ''' Fits M_Y on M_X through RegOutput with the intercept flag set. It then returns fitted
    ''' values, residuals and an index vector 1 to n. For each training row it also returns
    ''' confidence limits for the mean (LCL, UCL) and prediction limits (LPL, UPL) from the leverage
    ''' diagonal of M_X.
    ''' </summary>
    Public Sub RegSOutput(ByVal M_Y As Double(,), ByVal M_X As Double(,), ByVal CLevel As Double, ByRef FV As Double(), ByRef Resi As Double(), ByRef order As Double(), ByRef LCL As Double(), ByRef UCL As Double(), ByRef LPL As Double(), ByRef UPL As Double())
        Dim B_coef As Double()
        Dim XhT_PXh As Double()
        Dim XhT_SH_zz As Double()
        Dim XhT_SH_FV As Double()

        Dim dNewFV() As Double
        Dim dNewResidual() As Double
        Dim dNewZZ() As Double
        Call RegOutput(M_Y, M_X, B_coef, XhT_PXh, XhT_SH_zz, XhT_SH_FV, dNewFV, dNewResidual, dNewZZ, True, True)
        '
        Dim dCorrT As Double
        Dim dFit_SE() As Double
        ReDim dFit_SE(UBound(M_Y, 1))
        Dim dFitLCL() As Double
        ReDim dFitLCL(UBound(M_Y, 1))
        Dim dFitUCL() As Double
        ReDim dFitUCL(UBound(M_Y, 1))
        Dim dFita_SE() As Double
        ReDim dFita_SE(UBound(M_Y, 1))
        Dim dFitaLCL() As Double
        ReDim dFitaLCL(UBound(M_Y, 1))
        Dim dFitaUCL() As Double
        ReDim dFitaUCL(UBound(M_Y, 1))
        ' Errors from here on skip to Lerror, so the outputs keep whatever was filled. The limit
        ' arrays were already sized to the rows of M_Y and hold 0 where no value was set.
        On Error GoTo Lerror

        ' Degrees of freedom are rows minus columns; 20 rows and 3 columns give 17.
        dCorrT = oExcel.WorksheetFunction.TInv(1 - CLevel, UBound(M_Y, 1) - UBound(M_X, 2))
        Dim M_XT As Double(,)
        M_XT = Transpose(M_X)
        Dim XTX As Double(,)
        XTX = Multiply(M_XT, M_X)
        Dim XTXINV As Double(,)
        XTXINV = Inv(XTX)
        Dim dTemp_M As Double(,)
        Dim Hat_X As Double(,)
        dTemp_M = Multiply(M_X, XTXINV)
        Hat_X = Multiply(dTemp_M, M_XT)
        Dim iIndex As Integer
        For iIndex = 1 To UBound(dFit_SE)
            ' The eighth entry of dNewZZ scales the leverage. When it holds the 10^99 marker, the
            ' limits themselves become 10^99 instead of collapsing onto the fit as in
            ' GetPredictNew.
            If dNewZZ(8) <> 10 ^ 99 Then
                dFit_SE(iIndex) = (dNewZZ(8) * Hat_X(iIndex, iIndex)) ^ 0.5
                dFitLCL(iIndex) = dNewFV(iIndex) - dCorrT * dFit_SE(iIndex)
                dFitUCL(iIndex) = dNewFV(iIndex) + dCorrT * dFit_SE(iIndex)
            Else
                dFitLCL(iIndex) = 10 ^ 99
                dFitUCL(iIndex) = 10 ^ 99
            End If
        Next
        '
        For iIndex = 1 To UBound(dFita_SE)
            If dNewZZ(8) <> 10 ^ 99 Then
                dFita_SE(iIndex) = (dNewZZ(8) * (1 + Hat_X(iIndex, iIndex))) ^ 0.5
                dFitaLCL(iIndex) = dNewFV(iIndex) - dCorrT * dFita_SE(iIndex)
                dFitaUCL(iIndex) = dNewFV(iIndex) + dCorrT * dFita_SE(iIndex)
            Else
                dFitaLCL(iIndex) = 10 ^ 99
                dFitaUCL(iIndex) = 10 ^ 99
            End If
        Next
        '
Lerror:
        ' order numbers the fitted values 1 to n and is rebuilt even after an error, sized from
        ' dNewFV.
        ReDim order(UBound(dNewFV))
        For iIndex = 1 To UBound(order)
            order(iIndex) = iIndex
        Next
        FV = dNewFV
        Resi = dNewResidual
        LCL = dFitLCL
        UCL = dFitUCL
        LPL = dFitaLCL
        UPL = dFitaUCL
    End Sub
    ''' <summary>
    ''' Builds a polynomial design matrix from column 1 of dataarrayX: a constant column of ones and
    ''' x, then x^2 for "Quadratic" or "Cubic" and x^3 for "Cubic". Any other modeltype gives just
    ''' the constant and x. With XName "T" and "Cubic", the names are Constant, T, T^2, T^3, and a
    ''' row with x = 2 becomes 1, 2, 4, 8.
    ''' </summary>
    Public Sub GetNonLinear(ByVal dataarrayX As Double(,), ByVal XName As String, ByVal modeltype As String, ByRef dx As Double(,), ByRef dxN As String())
        Dim dxN1() As String
        Dim dx1(,) As Double
        Dim iCount As Double = 0
        iCount = iCount + 1
        ' ReDim Preserve changes only the last dimension, so each new term widens dx1 by one
        ' column while the row count stays that of dataarrayX.
        ReDim Preserve dx1(UBound(dataarrayX, 1), iCount)
        ReDim Preserve dxN1(iCount)
        Dim i As Integer
        For i = 1 To UBound(dx1, 1)
            dx1(i, iCount) = 1
        Next
        dxN1(iCount) = "Constant"

        iCount = iCount + 1
        ReDim Preserve dx1(UBound(dataarrayX, 1), iCount)
        ReDim Preserve dxN1(iCount)
        For i = 1 To UBound(dx1, 1)
            dx1(i, iCount) = dataarrayX(i, 1)
        Next
        dxN1(iCount) = XName

        If modeltype = "Quadratic" Or modeltype = "Cubic" Then
            iCount = iCount + 1
            ReDim Preserve dx1(UBound(dataarrayX, 1), iCount)
            ReDim Preserve dxN1(iCount)
            For i = 1 To UBound(dx1, 1)
                dx1(i, iCount) = dataarrayX(i, 1) ^ 2
            Next
            dxN1(iCount) = XName & "^2"
        End If
        '
        If modeltype = "Cubic" Then
            iCount = iCount + 1
            ReDim Preserve dx1(UBound(dataarrayX, 1), iCount)
            ReDim Preserve dxN1(iCount)
            For i = 1 To UBound(dx1, 1)
                dx1(i, iCount) = dataarrayX(i, 1) ^ 3
            Next
            dxN1(iCount) = XName & "^3"
        End If
        dx = dx1
        dxN = dxN1
    End Sub

End Class
