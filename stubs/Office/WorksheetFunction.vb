' Stand-in for Excel's WorksheetFunction (Microsoft.Office.Interop.Excel.WorksheetFunction): the
' functions the add-in calls, with Excel's argument order and Excel's (2003-style) conventions.
' Where Excel returns an error value (#NUM!, #VALUE!, #DIV/0!, #N/A) the call raises, as it does
' through Excel's object model. Distributions and their inverses come from MathNet.Numerics.
Imports System.Collections.Generic
Imports MathNet.Numerics
Imports MathNet.Numerics.Distributions

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class WorksheetFunction

        ''' <summary>The value Excel's object model hands back for a #N/A cell of an array result.</summary>
        Public Const ErrNA As Integer = -2146826246

        Private Shared Function Fail(name As String) As Exception
            Return New System.Runtime.InteropServices.COMException("Unable to get the " & name & " property of the WorksheetFunction class", &H800A03EC)
        End Function

        ''' <summary>A scalar argument as Excel takes it: a number, a date, a logical or a numeric text.</summary>
        Private Shared Function Num(v As Object, name As String) As Double
            If TypeOf v Is Range Then v = CType(v, Range).Value
            If v Is Nothing Then Return 0
            If TypeOf v Is Date Then Return CDate(v).ToOADate()
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is String Then
                Dim d As Double
                If Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d) Then Return d
                Throw Fail(name)
            End If
            If TypeOf v Is Array Then Return Num(First(CType(v, Array)), name)
            Try
                Return Convert.ToDouble(v)
            Catch
                Throw Fail(name)
            End Try
        End Function

        Private Shared Function First(a As Array) As Object
            For Each x As Object In a
                Return x
            Next
            Return Nothing
        End Function

        Private Shared Function IsNumber(v As Object) As Boolean
            Return TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse
                TypeOf v Is Short OrElse TypeOf v Is Decimal OrElse TypeOf v Is Byte OrElse TypeOf v Is Date
        End Function

        ''' <summary>The cells of a range or the elements of an array (row by row), or the scalar itself.</summary>
        Private Shared Function Items(v As Object) As List(Of Object)
            Dim list As New List(Of Object)
            If TypeOf v Is Range Then v = CType(v, Range).Value
            If TypeOf v Is Array Then
                For Each x As Object In CType(v, Array)
                    list.Add(x)
                Next
            Else
                list.Add(v)
            End If
            Return list
        End Function

        ''' <summary>The numbers of the arguments as Excel's MAX, MIN, AVERAGE take them: in ranges and
        ''' arrays only numbers count (blanks, text and logicals are skipped); a direct argument may
        ''' also be a logical or a numeric text.</summary>
        Friend Shared Function Numbers(args() As Object, name As String) As List(Of Double)
            Dim list As New List(Of Double)
            For Each a As Object In args
                If TypeOf a Is Range OrElse TypeOf a Is Array Then
                    For Each x As Object In Items(a)
                        If IsNumber(x) Then list.Add(If(TypeOf x Is Date, CDate(x).ToOADate(), Convert.ToDouble(x)))
                    Next
                ElseIf a IsNot Nothing Then
                    list.Add(Num(a, name))
                End If
            Next
            Return list
        End Function

        ''' <summary>The pairs of two equally long arrays where both are numbers (SLOPE, CORREL ...).</summary>
        Private Shared Sub Pairs(a As Object, b As Object, name As String, ByRef x As List(Of Double), ByRef y As List(Of Double))
            Dim la As List(Of Object) = Items(a), lb As List(Of Object) = Items(b)
            If la.Count <> lb.Count Then Throw Fail(name)
            x = New List(Of Double) : y = New List(Of Double)
            For i As Integer = 0 To la.Count - 1
                If IsNumber(la(i)) AndAlso IsNumber(lb(i)) Then
                    x.Add(Convert.ToDouble(la(i))) : y.Add(Convert.ToDouble(lb(i)))
                End If
            Next
        End Sub

        Private Shared Function Check(ok As Boolean, name As String) As Boolean
            If Not ok Then Throw Fail(name)
            Return True
        End Function

        ' ---- Aggregates ----

        Public Function Max(ParamArray Args() As Object) As Double
            Dim l As List(Of Double) = Numbers(Args, "Max")
            Return If(l.Count = 0, 0, l.Max())
        End Function

        Public Function Min(ParamArray Args() As Object) As Double
            Dim l As List(Of Double) = Numbers(Args, "Min")
            Return If(l.Count = 0, 0, l.Min())
        End Function

        Public Function Sum(ParamArray Args() As Object) As Double
            Return Numbers(Args, "Sum").Sum()
        End Function

        Public Function Pi() As Double
            Return Math.PI
        End Function

        Public Function Average(ParamArray Args() As Object) As Double
            Dim l As List(Of Double) = Numbers(Args, "Average")
            Check(l.Count > 0, "Average")
            Return l.Average()
        End Function

        ''' <summary>SLOPE(known_y's, known_x's).</summary>
        Public Function Slope(Arg1 As Object, Arg2 As Object) As Double
            Dim y As List(Of Double) = Nothing, x As List(Of Double) = Nothing
            Pairs(Arg1, Arg2, "Slope", y, x)
            Dim mx As Double = x.DefaultIfEmpty().Average(), my As Double = y.DefaultIfEmpty().Average()
            Dim sxy As Double = 0, sxx As Double = 0
            For i As Integer = 0 To x.Count - 1
                sxy += (x(i) - mx) * (y(i) - my)
                sxx += (x(i) - mx) ^ 2
            Next
            Check(sxx > 0, "Slope")
            Return sxy / sxx
        End Function

        ''' <summary>INTERCEPT(known_y's, known_x's).</summary>
        Public Function Intercept(Arg1 As Object, Arg2 As Object) As Double
            Dim y As List(Of Double) = Nothing, x As List(Of Double) = Nothing
            Pairs(Arg1, Arg2, "Intercept", y, x)
            Return y.DefaultIfEmpty().Average() - Slope(Arg1, Arg2) * x.DefaultIfEmpty().Average()
        End Function

        Public Function Correl(Arg1 As Object, Arg2 As Object) As Double
            Dim x As List(Of Double) = Nothing, y As List(Of Double) = Nothing
            Pairs(Arg1, Arg2, "Correl", x, y)
            Dim mx As Double = x.DefaultIfEmpty().Average(), my As Double = y.DefaultIfEmpty().Average()
            Dim sxy As Double = 0, sxx As Double = 0, syy As Double = 0
            For i As Integer = 0 To x.Count - 1
                sxy += (x(i) - mx) * (y(i) - my)
                sxx += (x(i) - mx) ^ 2
                syy += (y(i) - my) ^ 2
            Next
            Check(sxx > 0 AndAlso syy > 0, "Correl")
            Return sxy / Math.Sqrt(sxx * syy)
        End Function

        ''' <summary>LINEST(known_y's, known_x's, const, stats) for one x: a 1-based array of 1 row
        ''' (slope, intercept), or with stats of 5 rows (se's; r2, sey; F, df; ssreg, ssresid).</summary>
        Public Function LinEst(Arg1 As Object, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing,
                               Optional Arg4 As Object = Nothing) As Object
            Dim y As List(Of Double) = Nothing, x As List(Of Double) = Nothing
            If Arg2 Is Nothing Then Arg2 = Enumerable.Range(1, Items(Arg1).Count).Cast(Of Object).ToArray()
            ' Only one x is fitted. A known_x's range of several columns is read as one list, so
            ' it does not pair up with y and the call fails, where Excel fits one coefficient per
            ' column.
            Pairs(Arg1, Arg2, "LinEst", y, x)
            Dim withConst As Boolean = Arg3 Is Nothing OrElse CBool(Arg3)
            Dim withStats As Boolean = Arg4 IsNot Nothing AndAlso CBool(Arg4)
            Dim n As Integer = x.Count
            Dim mx As Double = 0, my As Double = 0
            If withConst Then mx = x.DefaultIfEmpty().Average() : my = y.DefaultIfEmpty().Average()
            Dim sxy As Double = 0, sxx As Double = 0, syy As Double = 0
            For i As Integer = 0 To n - 1
                sxy += (x(i) - mx) * (y(i) - my)
                sxx += (x(i) - mx) ^ 2
                syy += (y(i) - my) ^ 2
            Next
            Check(sxx > 0, "LinEst")
            Dim b As Double = sxy / sxx, a As Double = my - b * mx
            Dim ssreg As Double = b * b * sxx, ssres As Double = Math.Max(syy - ssreg, 0)
            Dim df As Integer = n - If(withConst, 2, 1)
            Dim res(,) As Object = CType(Array.CreateInstance(GetType(Object), New Integer() {If(withStats, 5, 1), 2}, New Integer() {1, 1}), Object(,))
            res(1, 1) = b : res(1, 2) = a
            If withStats Then
                Dim sey As Double = If(df > 0, Math.Sqrt(ssres / df), Double.NaN)
                res(2, 1) = sey / Math.Sqrt(sxx)
                res(2, 2) = If(withConst, CObj(sey * Math.Sqrt(1.0 / n + mx * mx / sxx)), CObj(ErrNA))
                res(3, 1) = If(syy > 0, ssreg / syy, 1.0) : res(3, 2) = sey
                res(4, 1) = If(ssres > 0, ssreg / (ssres / df), Double.PositiveInfinity) : res(4, 2) = df
                res(5, 1) = ssreg : res(5, 2) = ssres
            End If
            Return res
        End Function

        ' ---- Rounding and integers ----

        ''' <summary>CEILING(number, significance): the multiple of significance at or above number
        ''' (away from zero); #NUM! when the signs differ.</summary>
        Public Function Ceiling(Arg1 As Object, Arg2 As Object) As Double
            Dim x As Double = Num(Arg1, "Ceiling"), s As Double = Num(Arg2, "Ceiling")
            If x = 0 OrElse s = 0 Then Return 0
            Check(Math.Sign(x) = Math.Sign(s) OrElse (x < 0 AndAlso s > 0), "Ceiling")
            Dim q As Double = x / s
            If Math.Abs(q - Math.Round(q)) <= 0.000000000001 * Math.Max(1, Math.Abs(q)) Then q = Math.Round(q) Else q = Math.Ceiling(q)
            Return Significant(q * s)
        End Function

        ''' <summary>ROUNDUP(number, digits): rounds away from zero.</summary>
        Public Function RoundUp(Arg1 As Object, Arg2 As Object) As Double
            Dim x As Double = Num(Arg1, "RoundUp"), d As Integer = CInt(Math.Truncate(Num(Arg2, "RoundUp")))
            Dim f As Double = 10 ^ d
            Return Math.Sign(x) * Math.Ceiling(Significant(Math.Abs(x) * f)) / f
        End Function

        ''' <summary>A number kept to 15 significant digits, as Excel keeps them.</summary>
        Private Shared Function Significant(x As Double) As Double
            If x = 0 OrElse Double.IsNaN(x) OrElse Double.IsInfinity(x) Then Return x
            Return Double.Parse(x.ToString("G15", Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function Gcd(ParamArray Args() As Object) As Double
            Dim g As Double = 0
            For Each v As Double In Numbers(Args, "Gcd")
                Dim a As Double = Math.Truncate(v)
                Check(a >= 0, "Gcd")
                Dim b As Double = g
                Do While a <> 0
                    Dim t As Double = b Mod a
                    b = a : a = t
                Loop
                g = b
            Next
            Return g
        End Function

        ''' <summary>WEEKDAY(serial, type): type 1 Sunday=1..Saturday=7, 2 Monday=1..Sunday=7, 3 Monday=0..Sunday=6.</summary>
        Public Function Weekday(Arg1 As Object, Optional Arg2 As Object = Nothing) As Double
            Dim d As Date
            If TypeOf Arg1 Is Range Then Arg1 = CType(Arg1, Range).Value
            If TypeOf Arg1 Is Date Then
                d = CDate(Arg1)
            ElseIf TypeOf Arg1 Is String AndAlso IsDate(Arg1) Then
                d = CDate(Arg1)
            Else
                Dim s As Double = Num(Arg1, "Weekday")
                Check(s >= 0, "Weekday")
                d = Date.FromOADate(s)
            End If
            Dim t As Integer = If(Arg2 Is Nothing, 1, CInt(Math.Truncate(Num(Arg2, "Weekday"))))
            Dim dow As Integer = CInt(d.DayOfWeek) ' Sunday = 0
            Select Case t
                Case 1 : Return dow + 1
                Case 2 : Return If(dow = 0, 7, dow)
                Case 3 : Return If(dow = 0, 6, dow - 1)
            End Select
            Throw Fail("Weekday")
        End Function

        ' ---- Normal and log-normal ----

        Public Function NormSDist(Arg1 As Object) As Double
            Return Normal.CDF(0, 1, Num(Arg1, "NormSDist"))
        End Function

        Public Function NormSInv(Arg1 As Object) As Double
            Dim p As Double = Num(Arg1, "NormSInv")
            Check(p > 0 AndAlso p < 1, "NormSInv")
            Return Normal.InvCDF(0, 1, p)
        End Function

        Public Function NormDist(Arg1 As Object, Arg2 As Object, Arg3 As Object, Arg4 As Object) As Double
            Dim x As Double = Num(Arg1, "NormDist"), m As Double = Num(Arg2, "NormDist"), s As Double = Num(Arg3, "NormDist")
            Check(s > 0, "NormDist")
            If CBool(Arg4) Then Return Normal.CDF(m, s, x)
            Return Normal.PDF(m, s, x)
        End Function

        Public Function NormInv(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim p As Double = Num(Arg1, "NormInv"), m As Double = Num(Arg2, "NormInv"), s As Double = Num(Arg3, "NormInv")
            Check(p > 0 AndAlso p < 1 AndAlso s > 0, "NormInv")
            Return Normal.InvCDF(m, s, p)
        End Function

        ''' <summary>LOGNORMDIST(x, mean, standard_dev): the cumulative log-normal.</summary>
        Public Function LogNormDist(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim x As Double = Num(Arg1, "LogNormDist"), m As Double = Num(Arg2, "LogNormDist"), s As Double = Num(Arg3, "LogNormDist")
            Check(x > 0 AndAlso s > 0, "LogNormDist")
            Return Normal.CDF(0, 1, (Math.Log(x) - m) / s)
        End Function

        Public Function LogInv(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim p As Double = Num(Arg1, "LogInv"), m As Double = Num(Arg2, "LogInv"), s As Double = Num(Arg3, "LogInv")
            Check(p > 0 AndAlso p < 1 AndAlso s > 0, "LogInv")
            Return Math.Exp(m + s * Normal.InvCDF(0, 1, p))
        End Function

        ' ---- t, chi-square, F (old Excel: right tails; degrees of freedom truncated) ----

        Private Shared Function Df(v As Object, name As String) As Double
            Dim d As Double = Math.Truncate(Num(v, name))
            Check(d >= 1 AndAlso d <= 10000000000.0, name)
            Return d
        End Function

        ''' <summary>TDIST(x, df, tails): P(T > x), or P(|T| > x) with tails = 2; x must not be negative.</summary>
        Public Function TDist(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim x As Double = Num(Arg1, "TDist"), n As Double = Df(Arg2, "TDist")
            Dim tails As Integer = CInt(Math.Truncate(Num(Arg3, "TDist")))
            Check(x >= 0 AndAlso (tails = 1 OrElse tails = 2), "TDist")
            Return tails * 0.5 * SpecialFunctions.BetaRegularized(n / 2, 0.5, n / (n + x * x))
        End Function

        ''' <summary>TINV(p, df): the t with P(|T| > t) = p (two-tailed).</summary>
        Public Function TInv(Arg1 As Object, Arg2 As Object) As Double
            Dim p As Double = Num(Arg1, "TInv"), n As Double = Df(Arg2, "TInv")
            Check(p > 0 AndAlso p <= 1, "TInv")
            If p = 1 Then Return 0
            Return StudentT.InvCDF(0, 1, n, 1 - p / 2)
        End Function

        ''' <summary>CHIDIST(x, df): the right tail P(X > x).</summary>
        Public Function ChiDist(Arg1 As Object, Arg2 As Object) As Double
            Dim x As Double = Num(Arg1, "ChiDist"), n As Double = Df(Arg2, "ChiDist")
            Check(x >= 0, "ChiDist")
            Return SpecialFunctions.GammaUpperRegularized(n / 2, x / 2)
        End Function

        ''' <summary>CHIINV(p, df): the x with right tail P(X > x) = p.</summary>
        Public Function ChiInv(Arg1 As Object, Arg2 As Object) As Double
            Dim p As Double = Num(Arg1, "ChiInv"), n As Double = Df(Arg2, "ChiInv")
            Check(p > 0 AndAlso p <= 1, "ChiInv")
            If p = 1 Then Return 0
            Return 2 * SpecialFunctions.GammaLowerRegularizedInv(n / 2, 1 - p)
        End Function

        ''' <summary>FDIST(x, df1, df2): the right tail P(F > x).</summary>
        Public Function FDist(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim x As Double = Num(Arg1, "FDist"), d1 As Double = Df(Arg2, "FDist"), d2 As Double = Df(Arg3, "FDist")
            Check(x >= 0, "FDist")
            Return SpecialFunctions.BetaRegularized(d2 / 2, d1 / 2, d2 / (d2 + d1 * x))
        End Function

        ''' <summary>FINV(p, df1, df2): the x with right tail P(F > x) = p.</summary>
        Public Function FInv(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim p As Double = Num(Arg1, "FInv"), d1 As Double = Df(Arg2, "FInv"), d2 As Double = Df(Arg3, "FInv")
            Check(p > 0 AndAlso p <= 1, "FInv")
            If p = 1 Then Return 0
            Return FisherSnedecor.InvCDF(d1, d2, 1 - p)
        End Function

        ' ---- Beta and gamma ----

        ''' <summary>BETAINV(p, alpha, beta[, A, B]).</summary>
        Public Function BetaInv(Arg1 As Object, Arg2 As Object, Arg3 As Object, Optional Arg4 As Object = Nothing,
                                Optional Arg5 As Object = Nothing) As Double
            Dim p As Double = Num(Arg1, "BetaInv"), a As Double = Num(Arg2, "BetaInv"), b As Double = Num(Arg3, "BetaInv")
            Dim lo As Double = If(Arg4 Is Nothing, 0, Num(Arg4, "BetaInv")), hi As Double = If(Arg5 Is Nothing, 1, Num(Arg5, "BetaInv"))
            Check(p > 0 AndAlso p <= 1 AndAlso a > 0 AndAlso b > 0 AndAlso lo < hi, "BetaInv")
            Return lo + (hi - lo) * Beta.InvCDF(a, b, p)
        End Function

        Public Function GammaLn(Arg1 As Object) As Double
            Dim x As Double = Num(Arg1, "GammaLn")
            Check(x > 0, "GammaLn")
            Return SpecialFunctions.GammaLn(x)
        End Function

        ''' <summary>GAMMAINV(p, alpha, beta) with beta the scale.</summary>
        Public Function GammaInv(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim p As Double = Num(Arg1, "GammaInv"), a As Double = Num(Arg2, "GammaInv"), b As Double = Num(Arg3, "GammaInv")
            Check(p >= 0 AndAlso p < 1 AndAlso a > 0 AndAlso b > 0, "GammaInv")
            If p = 0 Then Return 0
            Return b * SpecialFunctions.GammaLowerRegularizedInv(a, p)
        End Function

        ' ---- Weibull and exponential ----

        ''' <summary>WEIBULL(x, alpha, beta, cumulative) with alpha the shape and beta the scale.</summary>
        Public Function Weibull(Arg1 As Object, Arg2 As Object, Arg3 As Object, Arg4 As Object) As Double
            Dim x As Double = Num(Arg1, "Weibull"), a As Double = Num(Arg2, "Weibull"), b As Double = Num(Arg3, "Weibull")
            Check(x >= 0 AndAlso a > 0 AndAlso b > 0, "Weibull")
            If CBool(Arg4) Then Return Distributions.Weibull.CDF(a, b, x)
            Return Distributions.Weibull.PDF(a, b, x)
        End Function

        ''' <summary>EXPONDIST(x, lambda, cumulative) with lambda the rate.</summary>
        Public Function ExponDist(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim x As Double = Num(Arg1, "ExponDist"), l As Double = Num(Arg2, "ExponDist")
            Check(x >= 0 AndAlso l > 0, "ExponDist")
            If CBool(Arg3) Then Return Exponential.CDF(l, x)
            Return Exponential.PDF(l, x)
        End Function

        ' ---- Discrete ----

        ''' <summary>BINOMDIST(number_s, trials, probability_s, cumulative).</summary>
        Public Function BinomDist(Arg1 As Object, Arg2 As Object, Arg3 As Object, Arg4 As Object) As Double
            Dim k As Double = Math.Truncate(Num(Arg1, "BinomDist")), n As Double = Math.Truncate(Num(Arg2, "BinomDist"))
            Dim p As Double = Num(Arg3, "BinomDist")
            Check(k >= 0 AndAlso k <= n AndAlso p >= 0 AndAlso p <= 1, "BinomDist")
            If CBool(Arg4) Then Return Binomial.CDF(p, CInt(n), k)
            Return Binomial.PMF(p, CInt(n), CInt(k))
        End Function

        ''' <summary>BINOM.INV(trials, probability_s, alpha): the least k whose cumulative binomial is at least alpha.</summary>
        Public Function Binom_Inv(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim n As Integer = CInt(Math.Truncate(Num(Arg1, "Binom_Inv"))), p As Double = Num(Arg2, "Binom_Inv")
            Dim alpha As Double = Num(Arg3, "Binom_Inv")
            Check(n >= 0 AndAlso p >= 0 AndAlso p <= 1 AndAlso alpha >= 0 AndAlso alpha <= 1, "Binom_Inv")
            For k As Integer = 0 To n - 1
                If Binomial.CDF(p, n, k) >= alpha Then Return k
            Next
            Return n
        End Function

        ''' <summary>POISSON(x, mean, cumulative).</summary>
        Public Function Poisson(Arg1 As Object, Arg2 As Object, Arg3 As Object) As Double
            Dim x As Double = Math.Truncate(Num(Arg1, "Poisson")), m As Double = Num(Arg2, "Poisson")
            Check(x >= 0 AndAlso m >= 0, "Poisson")
            If CBool(Arg3) Then Return SpecialFunctions.GammaUpperRegularized(x + 1, m)
            If m = 0 Then Return If(x = 0, 1, 0)
            Return Math.Exp(x * Math.Log(m) - m - SpecialFunctions.GammaLn(x + 1))
        End Function

        ''' <summary>HYPGEOMDIST(sample_s, number_sample, population_s, number_population).</summary>
        Public Function HypGeomDist(Arg1 As Object, Arg2 As Object, Arg3 As Object, Arg4 As Object) As Double
            Dim k As Integer = CInt(Math.Truncate(Num(Arg1, "HypGeomDist"))), n As Integer = CInt(Math.Truncate(Num(Arg2, "HypGeomDist")))
            Dim bigK As Integer = CInt(Math.Truncate(Num(Arg3, "HypGeomDist"))), bigN As Integer = CInt(Math.Truncate(Num(Arg4, "HypGeomDist")))
            Check(k >= 0 AndAlso k <= Math.Min(n, bigK) AndAlso k >= Math.Max(0, n - bigN + bigK) AndAlso n > 0 AndAlso n <= bigN AndAlso bigK > 0 AndAlso bigK <= bigN, "HypGeomDist")
            Return Hypergeometric.PMF(bigN, bigK, n, k)
        End Function
    End Class
End Namespace
