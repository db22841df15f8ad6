' Stand-in for Excel's calculation of cell formulas (part of Microsoft.Office.Interop.Excel's
' Range.Value / Range.Formula): a cell given a text starting with "=" keeps the formula, and reading
' its value computes it anew from the cells it refers to. Only what the add-in's templates write:
' + - * / ^ & %, comparisons, cell and range references (A1, $A$1, A1:B5, C:C), and the functions
' listed in CallFunction. A formula it cannot read gives #NAME?, as Excel shows an unknown name.
Imports System.Collections.Generic
Imports System.Globalization

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>What a cell holds when it was given a formula.</summary>
    Friend Class CellFormula
        Friend ReadOnly Text As String
        ''' <summary>The last result, valid while Version equals Worksheet.Changes.</summary>
        Friend Result As Object
        Friend Version As Long
        Friend Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    ''' <summary>An error value (#DIV/0!, #N/A ...); Value hands it out as Excel's CVErr number.</summary>
    Friend Class CellError
        Friend ReadOnly Name As String
        Friend ReadOnly Code As Integer
        Private Sub New(name As String, code As Integer)
            Me.Name = name : Me.Code = code
        End Sub
        Friend Shared ReadOnly Null As New CellError("#NULL!", -2146826288)
        Friend Shared ReadOnly Div0 As New CellError("#DIV/0!", -2146826281)
        Friend Shared ReadOnly Value As New CellError("#VALUE!", -2146826273)
        Friend Shared ReadOnly Ref As New CellError("#REF!", -2146826265)
        Friend Shared ReadOnly Name_ As New CellError("#NAME?", -2146826259)
        Friend Shared ReadOnly Num As New CellError("#NUM!", -2146826252)
        Friend Shared ReadOnly NA As New CellError("#N/A", -2146826246)
        Friend Shared ReadOnly All As CellError() = {Null, Div0, Value, Ref, Name_, Num, NA}
    End Class

    Friend Class Formula
        Private Class Unreadable
            Inherits Exception
        End Class

        ''' <summary>The formula as filled down by rows: references without "$" before the row move
        ''' with it (A3 becomes A4 one row down); texts in quotes and [table references] stay.</summary>
        Friend Shared Function Shift(text As String, rows As Integer) As String
            Dim parts() As String = System.Text.RegularExpressions.Regex.Split(text, "(""[^""]*""|\[[^\]]*\]\]?)")
            For i As Integer = 0 To parts.Length - 1 Step 2
                parts(i) = System.Text.RegularExpressions.Regex.Replace(parts(i), "(?<![A-Za-z0-9_.$])(\$?[A-Za-z]{1,3})(\d+)(?![A-Za-z0-9_(])",
                    Function(m) m.Groups(1).Value & (CInt(m.Groups(2).Value) + rows).ToString())
            Next
            Return String.Concat(parts)
        End Function

        ''' <summary>The formula after rows (vertical) or columns were inserted or deleted: each
        ''' reference in columns (rows) lo..hi at row (column) at or beyond moves by delta, with or
        ''' without "$", as Excel keeps references on the cells they named.</summary>
        Friend Shared Function Moved(text As String, vertical As Boolean, lo As Integer, hi As Integer, at As Integer, delta As Integer) As String
            Dim parts() As String = System.Text.RegularExpressions.Regex.Split(text, "(""[^""]*""|\[[^\]]*\]\]?)")
            For i As Integer = 0 To parts.Length - 1 Step 2
                parts(i) = System.Text.RegularExpressions.Regex.Replace(parts(i), "(?<![A-Za-z0-9_.$])(\$?)([A-Za-z]{1,3})(\$?)(\d+)(?![A-Za-z0-9_(])",
                    Function(m)
                        Dim c As Integer = 0
                        For Each ch As Char In m.Groups(2).Value.ToUpperInvariant()
                            c = c * 26 + (AscW(ch) - 64)
                        Next
                        Dim r As Integer = CInt(m.Groups(4).Value)
                        ' A reference to a cell that a deletion removes is never turned into #REF!
                        ' here, unlike in Excel. It is only shifted by delta or left as it was, so
                        ' the formula goes on naming whatever cell now has that address.
                        If vertical AndAlso c >= lo AndAlso c <= hi AndAlso r >= at Then r += delta
                        If Not vertical AndAlso r >= lo AndAlso r <= hi AndAlso c >= at Then c += delta
                        Return m.Groups(1).Value & Range.ColumnLetter(c) & m.Groups(3).Value & r.ToString()
                    End Function)
            Next
            Return String.Concat(parts)
        End Function

        ''' <summary>A blank argument, as in IF(a,,b).</summary>
        Private Shared ReadOnly Missing As New Object()
        Private Shared mDepth As Integer

        Private ReadOnly mSheet As Worksheet
        Private ReadOnly s As String
        Private p As Integer
        ''' <summary>Above 0 while reading an IF branch that is not taken: read, not computed.</summary>
        Private mSkip As Integer

        ''' <summary>The cell the formula sits in, for a table's [@Column] references.</summary>
        Private ReadOnly mRow As Integer, mCol As Integer

        Private Sub New(ws As Worksheet, text As String, row As Integer, col As Integer)
            mSheet = ws
            s = text
            mRow = row : mCol = col
        End Sub

        ''' <summary>The range a reference formula gives (a defined name's OFFSET(...)), or Nothing.</summary>
        Friend Shared Function EvaluateReference(ws As Worksheet, text As String) As Range
            Try
                Dim f As New Formula(ws, text.TrimStart("="c), 0, 0)
                Return TryCast(f.Comparison(), Range)
            Catch ex As Unreadable
                Return Nothing
            End Try
        End Function

        ''' <summary>The result of the formula text (without its "="): a Double, String, Boolean or CellError.</summary>
        Friend Shared Function Evaluate(ws As Worksheet, text As String, row As Integer, col As Integer) As Object
            If mDepth > 1000 Then Return CellError.Ref
            mDepth += 1
            Try
                Dim f As New Formula(ws, text, row, col)
                Dim v As Object = f.Scalar(f.Comparison())
                f.Blank()
                If f.p < f.s.Length Then Return CellError.Name_
                If v Is Nothing OrElse v Is Missing Then Return 0.0
                Return v
            Catch ex As Unreadable
                Return CellError.Name_
            Catch ex As Exception When TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException
                Return CellError.Value
            Finally
                mDepth -= 1
            End Try
        End Function

        ' ---- reading ----

        Private Sub Blank()
            Do While p < s.Length AndAlso s(p) = " "c
                p += 1
            Loop
        End Sub

        Private Function Peek(t As String) As Boolean
            Blank()
            Return String.Compare(s, p, t, 0, t.Length, StringComparison.Ordinal) = 0
        End Function

        Private Function Take(t As String) As Boolean
            If Not Peek(t) Then Return False
            p += t.Length
            Return True
        End Function

        Private Function Comparison() As Object
            Dim a As Object = Concat()
            Do
                Dim op As String = Nothing
                For Each o As String In {"<>", "<=", ">=", "=", "<", ">"}
                    If Take(o) Then op = o : Exit For
                Next
                If op Is Nothing Then Return a
                a = Compare(Scalar(a), Scalar(Concat()), op)
            Loop
        End Function

        Private Function Concat() As Object
            Dim a As Object = Additive()
            Do While Take("&")
                Dim x As Object = Scalar(a), y As Object = Scalar(Additive())
                If TypeOf x Is CellError Then
                    a = x
                ElseIf TypeOf y Is CellError Then
                    a = y
                Else
                    a = ToText(x) & ToText(y)
                End If
            Loop
            Return a
        End Function

        Private Function Additive() As Object
            Dim a As Object = Multiplicative()
            Do
                If Take("+") Then
                    a = Arith(a, Multiplicative(), "+"c)
                ElseIf Take("-") Then
                    a = Arith(a, Multiplicative(), "-"c)
                Else
                    Return a
                End If
            Loop
        End Function

        Private Function Multiplicative() As Object
            Dim a As Object = Power()
            Do
                If Take("*") Then
                    a = Arith(a, Power(), "*"c)
                ElseIf Take("/") Then
                    a = Arith(a, Power(), "/"c)
                Else
                    Return a
                End If
            Loop
        End Function

        Private Function Power() As Object
            Dim a As Object = Unary()
            Do While Take("^")
                a = Arith(a, Unary(), "^"c)
            Loop
            Return a
        End Function

        Private Function Unary() As Object
            If Take("-") Then Return Arith(0.0, Unary(), "-"c)
            If Take("+") Then Return Unary()
            Dim a As Object = Primary()
            Do While Take("%")
                a = Arith(a, 100.0, "/"c)
            Loop
            Return a
        End Function

        Private Function Primary() As Object
            Blank()
            If p >= s.Length Then Throw New Unreadable()
            Dim ch As Char = s(p)
            If ch = "("c Then
                p += 1
                Dim v As Object = Comparison()
                If Not Take(")") Then Throw New Unreadable()
                Return v
            End If
            If ch = """"c Then
                Dim sb As New Text.StringBuilder()
                p += 1
                Do
                    If p >= s.Length Then Throw New Unreadable()
                    If s(p) = """"c Then
                        If p + 1 < s.Length AndAlso s(p + 1) = """"c Then
                            sb.Append(""""c) : p += 2
                        Else
                            p += 1 : Exit Do
                        End If
                    Else
                        sb.Append(s(p)) : p += 1
                    End If
                Loop
                Return sb.ToString()
            End If
            If Char.IsDigit(ch) OrElse ch = "."c Then
                Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(s.Substring(p), "^(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?")
                p += m.Length
                Return Double.Parse(m.Value, CultureInfo.InvariantCulture)
            End If
            If ch = "["c Then Return TableCell()
            If ch = "#"c Then
                For Each e As CellError In CellError.All
                    If Take(e.Name) Then Return e
                Next
                Throw New Unreadable()
            End If
            Dim id As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(s.Substring(p), "^[A-Za-z_$][A-Za-z0-9_.$]*")
            If Not id.Success Then Throw New Unreadable()
            p += id.Length
            Dim name As String = id.Value.ToUpperInvariant()
            If Take("(") Then
                If name = "IF" Then Return ReadIf()
                Dim args As New List(Of Object)
                If Not Take(")") Then
                    Do
                        If Peek(",") OrElse Peek(")") Then args.Add(Missing) Else args.Add(Comparison())
                        If Take(")") Then Exit Do
                        If Not Take(",") Then Throw New Unreadable()
                    Loop
                End If
                If mSkip > 0 Then Return Nothing
                Return CallFunction(name, args)
            End If
            If name = "TRUE" Then Return True
            If name = "FALSE" Then Return False
            Dim a As Range = Reference(name)
            If Peek(":") Then
                p += 1
                Blank()
                Dim id2 As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(s.Substring(p), "^[A-Za-z0-9$]+")
                p += id2.Length
                Dim b As Range = Reference(id2.Value.ToUpperInvariant())
                Return New Range(mSheet, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
            End If
            If a.R1 <> a.R2 Then Throw New Unreadable()
            Return a
        End Function

        ''' <summary>[@Column] or [@[Column Name]]: this row's cell of that column of the table the
        ''' formula sits in.</summary>
        Private Function TableCell() As Range
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(s.Substring(p), "^\[@(\[([^\]]*)\]|([^\]\[]*))\]")
            If Not m.Success Then Throw New Unreadable()
            p += m.Length
            Dim name As String = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
            For Each t As ListObject In mSheet.ListObjects
                Dim a As Range = t.Range
                If mRow > a.R1 AndAlso mRow <= a.R2 AndAlso mCol >= a.C1 AndAlso mCol <= a.C2 Then
                    For c As Integer = a.C1 To a.C2
                        If String.Equals(Convert.ToString(mSheet.Raw(a.R1, c)), name, StringComparison.OrdinalIgnoreCase) Then Return New Range(mSheet, mRow, c, mRow, c)
                    Next
                End If
            Next
            Throw New Unreadable()
        End Function

        ''' <summary>IF(test, then, else), computing only the branch taken, as Excel does.</summary>
        Private Function ReadIf() As Object
            Dim c As Object = ToBool(Scalar(Comparison()))
            Dim res As Object = If(TypeOf c Is CellError, c, CObj(CBool(c)))
            Dim taken As Boolean = TypeOf c Is Boolean AndAlso CBool(c)
            For branch As Integer = 1 To 2
                If Not Take(",") Then Exit For
                Dim isTaken As Boolean = TypeOf c Is Boolean AndAlso taken = (branch = 1)
                If Not isTaken Then mSkip += 1
                Dim v As Object = If(Peek(",") OrElse Peek(")"), Nothing, Scalar(Comparison()))
                If Not isTaken Then mSkip -= 1 Else res = v
            Next
            If Not Take(")") Then Throw New Unreadable()
            Return res
        End Function

        ''' <summary>A1, $A$1, a whole column (C) or a whole row (3) given before or after ":".</summary>
        Private Function Reference(name As String) As Range
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(name, "^\$?([A-Z]{1,3})?\$?(\d+)?$")
            If Not m.Success OrElse (Not m.Groups(1).Success AndAlso Not m.Groups(2).Success) Then Throw New Unreadable()
            Dim c As Integer = 0, r As Integer = 0
            For Each ch As Char In m.Groups(1).Value
                c = c * 26 + (AscW(ch) - 64)
            Next
            If m.Groups(2).Success Then r = Integer.Parse(m.Groups(2).Value)
            If c > Worksheet.MaxColumns OrElse r > Worksheet.MaxRows Then Throw New Unreadable()
            If c = 0 Then Return New Range(mSheet, r, 1, r, Worksheet.MaxColumns)
            If r = 0 Then Return New Range(mSheet, 1, c, Worksheet.MaxRows, c)
            Return New Range(mSheet, r, c, r, c)
        End Function

        ' ---- values ----

        ''' <summary>A cell's value as a formula sees it: Nothing when blank, numbers as Double.</summary>
        Private Shared Function CellValue(ws As Worksheet, r As Integer, c As Integer) As Object
            Dim v As Object = ws.Result(r, c)
            If v Is Nothing OrElse TypeOf v Is String OrElse TypeOf v Is Boolean OrElse TypeOf v Is CellError OrElse TypeOf v Is Double Then Return v
            ' ToOADate gives the same serial number as Excel only from 1 March 1900 on. For
            ' earlier dates it is one more, because Excel counts a 29 February 1900 that .NET
            ' dates do not have.
            If TypeOf v Is Date Then Return CDate(v).ToOADate()
            If IsNumeric(v) Then Return Convert.ToDouble(v)
            Return Convert.ToString(v)
        End Function

        ''' <summary>One value from a reference (Nothing for a blank cell); a block gives #VALUE!.</summary>
        Private Function Scalar(v As Object) As Object
            If mSkip > 0 Then Return Nothing
            If TypeOf v Is Range Then
                Dim a As Range = CType(v, Range)
                If a.R1 <> a.R2 OrElse a.C1 <> a.C2 Then Return CellError.Value
                Return CellValue(mSheet, a.R1, a.C1)
            End If
            If v Is Missing Then Return Nothing
            Return v
        End Function

        ''' <summary>Every value of a reference, row by row, or the value itself.</summary>
        Private Function Cells(v As Object) As List(Of Object)
            Dim list As New List(Of Object)
            If TypeOf v Is Range Then
                Dim a As Range = CType(v, Range)
                Dim last As Integer = a.R2, lastC As Integer = a.C2
                If a.R2 - a.R1 > 10000 OrElse a.C2 - a.C1 > 1000 Then
                    Dim used As Range = mSheet.UsedRange
                    last = Math.Min(a.R2, used.R2) : lastC = Math.Min(a.C2, used.C2)
                End If
                For r As Integer = a.R1 To last
                    For c As Integer = a.C1 To lastC
                        list.Add(CellValue(mSheet, r, c))
                    Next
                Next
            Else
                list.Add(Scalar(v))
            End If
            Return list
        End Function

        Private Shared Function ToNumber(v As Object) As Object
            If v Is Nothing Then Return 0.0
            If TypeOf v Is Double OrElse TypeOf v Is CellError Then Return v
            If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
            Dim d As Double
            If TypeOf v Is String AndAlso Worksheet.ParseNumber(CStr(v), d) Then Return d
            Return CellError.Value
        End Function

        Private Shared Function ToText(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Double Then Return CDbl(v).ToString("G15", CultureInfo.InvariantCulture)
            Return CStr(v)
        End Function

        Private Shared Function ToBool(v As Object) As Object
            If v Is Nothing Then Return False
            If TypeOf v Is Boolean OrElse TypeOf v Is CellError Then Return v
            If TypeOf v Is Double Then Return CDbl(v) <> 0
            Dim t As String = CStr(v).ToUpperInvariant()
            If t = "TRUE" Then Return True
            If t = "FALSE" Then Return False
            Return CellError.Value
        End Function

        Private Function Arith(a As Object, b As Object, op As Char) As Object
            Dim x As Object = ToNumber(Scalar(a)), y As Object = ToNumber(Scalar(b))
            If TypeOf x Is CellError Then Return x
            If TypeOf y Is CellError Then Return y
            Dim u As Double = CDbl(x), w As Double = CDbl(y)
            Select Case op
                Case "+"c : Return u + w
                Case "-"c : Return u - w
                Case "*"c : Return u * w
                Case "/"c : If w = 0 Then Return CellError.Div0 Else Return u / w
                Case Else
                    Dim r As Double = Math.Pow(u, w)
                    If Double.IsNaN(r) OrElse Double.IsInfinity(r) Then Return CellError.Num
                    Return r
            End Select
        End Function

        ''' <summary>Excel's comparison: numbers before text before logicals, text without case;
        ''' a blank cell counts as 0, "" or FALSE beside the other side.</summary>
        Private Shared Function Compare(a As Object, b As Object, op As String) As Object
            If TypeOf a Is CellError Then Return a
            If TypeOf b Is CellError Then Return b
            If a Is Nothing Then a = Blank(b)
            If b Is Nothing Then b = Blank(a)
            Dim k As Integer
            Dim ra As Integer = Rank(a), rb As Integer = Rank(b)
            If ra <> rb Then
                k = ra.CompareTo(rb)
            ElseIf TypeOf a Is Double Then
                k = CDbl(a).CompareTo(CDbl(b))
            ElseIf TypeOf a Is Boolean Then
                k = CBool(a).CompareTo(CBool(b))
            Else
                k = String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
            End If
            Select Case op
                Case "=" : Return k = 0
                Case "<>" : Return k <> 0
                Case "<" : Return k < 0
                Case ">" : Return k > 0
                Case "<=" : Return k <= 0
                Case Else : Return k >= 0
            End Select
        End Function

        Private Shared Function Blank(other As Object) As Object
            If TypeOf other Is String Then Return ""
            If TypeOf other Is Boolean Then Return False
            Return 0.0
        End Function

        Private Shared Function Rank(v As Object) As Integer
            If TypeOf v Is Double Then Return 0
            If TypeOf v Is String Then Return 1
            Return 2
        End Function

        ' ---- functions ----

        ''' <summary>The numbers of the arguments as SUM/MIN/MAX/AVERAGE take them: in references
        ''' only numbers count; a direct argument must read as a number.</summary>
        Private Function Numbers(args As List(Of Object), ByRef failed As CellError) As List(Of Double)
            Dim list As New List(Of Double)
            For Each a As Object In args
                If TypeOf a Is Range Then
                    For Each v As Object In Cells(a)
                        If TypeOf v Is CellError Then failed = CType(v, CellError) : Return list
                        If TypeOf v Is Double Then list.Add(CDbl(v))
                    Next
                ElseIf a IsNot Missing Then
                    Dim v As Object = ToNumber(a)
                    If TypeOf v Is CellError Then failed = CType(v, CellError) : Return list
                    list.Add(CDbl(v))
                End If
            Next
            Return list
        End Function

        Private Function Arg(args As List(Of Object), i As Integer) As Object
            If i >= args.Count Then Return Nothing
            Return Scalar(args(i))
        End Function

        ''' <summary>The i-th argument as a number, or the error it gives.</summary>
        Private Function NumArg(args As List(Of Object), i As Integer) As Object
            Return ToNumber(Arg(args, i))
        End Function

        ''' <summary>A WorksheetFunction of numeric arguments; what it raises gives #NUM!.</summary>
        Private Function Stat(args As List(Of Object), f As Func(Of Double(), Double)) As Object
            Dim x As New List(Of Double)
            For i As Integer = 0 To args.Count - 1
                Dim v As Object = NumArg(args, i)
                If TypeOf v Is CellError Then Return v
                x.Add(CDbl(v))
            Next
            Try
                Return f(x.ToArray())
            Catch ex As Exception
                Return CellError.Num
            End Try
        End Function

        Private Function CallFunction(name As String, args As List(Of Object)) As Object
            Dim wf As New WorksheetFunction()
            Dim failed As CellError = Nothing
            Select Case name
                Case "AND", "OR"
                    Dim res As Boolean = (name = "AND")
                    For Each a As Object In args
                        For Each v As Object In If(TypeOf a Is Range, Cells(a), New List(Of Object) From {ToBool(Scalar(a))})
                            If TypeOf v Is CellError Then Return v
                            If TypeOf v Is Double Then v = CDbl(v) <> 0
                            If TypeOf v Is Boolean Then res = If(name = "AND", res And CBool(v), res Or CBool(v))
                        Next
                    Next
                    Return res
                Case "NOT"
                    Dim c As Object = ToBool(Arg(args, 0))
                    If TypeOf c Is CellError Then Return c
                    Return Not CBool(c)
                Case "ISBLANK"
                    Dim a As Range = TryCast(args(0), Range)
                    Return a IsNot Nothing AndAlso mSheet.Raw(a.R1, a.C1) Is Nothing
                Case "SUM", "AVERAGE", "MIN", "MAX", "COUNT"
                    Dim l As List(Of Double) = Numbers(args, failed)
                    If failed IsNot Nothing Then Return failed
                    Select Case name
                        Case "SUM" : Return l.Sum()
                        Case "AVERAGE" : If l.Count = 0 Then Return CellError.Div0 Else Return l.Average()
                        Case "MIN" : Return If(l.Count = 0, 0.0, l.Min())
                        Case "MAX" : Return If(l.Count = 0, 0.0, l.Max())
                        Case Else : Return CDbl(l.Count)
                    End Select
                Case "COUNTA"
                    Dim n As Integer = 0
                    For Each a As Object In args
                        If TypeOf a Is Range Then
                            n += Cells(a).Where(Function(v) v IsNot Nothing).Count()
                        ElseIf a IsNot Missing Then
                            n += 1
                        End If
                    Next
                    Return CDbl(n)
                Case "COUNTIF"
                    Dim crit As Object = Arg(args, 1)
                    Return CDbl(Cells(args(0)).Where(Function(v) Matches(v, crit)).Count())
                Case "SUMPRODUCT"
                    Dim lists As New List(Of List(Of Object))
                    For Each a As Object In args
                        lists.Add(Cells(a))
                    Next
                    ' Only the number of values is checked, not the shape. A row of four cells and
                    ' a column of four cells are multiplied pair by pair here, where Excel gives
                    ' #VALUE! for arrays of different dimensions.
                    If lists.Exists(Function(l) l.Count <> lists(0).Count) Then Return CellError.Value
                    Dim sum As Double = 0
                    For i As Integer = 0 To lists(0).Count - 1
                        Dim prod As Double = 1
                        For Each l As List(Of Object) In lists
                            If TypeOf l(i) Is CellError Then Return l(i)
                            prod *= If(TypeOf l(i) Is Double, CDbl(l(i)), 0.0)
                        Next
                        sum += prod
                    Next
                    Return sum
                Case "RANK"
                    Dim x As Object = NumArg(args, 0)
                    If TypeOf x Is CellError Then Return x
                    Dim l As List(Of Double) = Numbers(New List(Of Object) From {args(1)}, failed)
                    If failed IsNot Nothing Then Return failed
                    If Not l.Contains(CDbl(x)) Then Return CellError.NA
                    Dim ascending As Boolean = args.Count > 2 AndAlso CDbl(ToNumber(Arg(args, 2))) <> 0
                    Return CDbl(1 + l.Where(Function(v) If(ascending, v < CDbl(x), v > CDbl(x))).Count())
                Case "OFFSET"
                    Dim a As Range = TryCast(args(0), Range)
                    If a Is Nothing Then Return CellError.Value
                    Dim n As New List(Of Double)
                    For i As Integer = 1 To args.Count - 1
                        Dim v As Object = If(args(i) Is Missing, Nothing, NumArg(args, i))
                        If TypeOf v Is CellError Then Return v
                        n.Add(If(v Is Nothing, Double.NaN, CDbl(v)))
                    Next
                    ' A rows or cols argument left blank is stored as NaN. CInt rejects NaN with
                    ' an OverflowException, which Evaluate turns into #VALUE!. Excel takes a blank
                    ' rows or cols argument as 0, as in the common OFFSET(A1,,,5).
                    Dim r1 As Integer = a.R1 + CInt(n(0)), c1 As Integer = a.C1 + CInt(n(1))
                    Dim h As Integer = If(n.Count > 2 AndAlso Not Double.IsNaN(n(2)), CInt(n(2)), a.R2 - a.R1 + 1)
                    Dim w As Integer = If(n.Count > 3 AndAlso Not Double.IsNaN(n(3)), CInt(n(3)), a.C2 - a.C1 + 1)
                    If r1 < 1 OrElse c1 < 1 OrElse h < 1 OrElse w < 1 Then Return CellError.Ref
                    Return New Range(mSheet, r1, c1, r1 + h - 1, c1 + w - 1)
                Case "ABS" : Return Stat(args, Function(a) Math.Abs(a(0)))
                Case "INT" : Return Stat(args, Function(a) Math.Floor(a(0)))
                Case "ROUND" : Return Stat(args, Function(a) RoundExcel(a(0), CInt(Math.Truncate(a(1)))))
                Case "NORMSINV" : Return Stat(args, Function(a) wf.NormSInv(a(0)))
                Case "NORMSDIST" : Return Stat(args, Function(a) wf.NormSDist(a(0)))
                Case "TINV" : Return Stat(args, Function(a) wf.TInv(a(0), a(1)))
                Case "TDIST" : Return Stat(args, Function(a) wf.TDist(a(0), a(1), a(2)))
                Case "CHIINV" : Return Stat(args, Function(a) wf.ChiInv(a(0), a(1)))
                Case "CHIDIST" : Return Stat(args, Function(a) wf.ChiDist(a(0), a(1)))
                Case "FDIST" : Return Stat(args, Function(a) wf.FDist(a(0), a(1), a(2)))
                Case "TODAY" : Return Date.Today.ToOADate()
                ' The year is used as written. DATE(100,1,1) tries year 100 here, while Excel adds
                ' 1900 to any year from 0 to 1899 and gives the year 2000.
                Case "DATE" : Return Stat(args, Function(a) New Date(CInt(a(0)), 1, 1).AddMonths(CInt(Math.Truncate(a(1))) - 1).AddDays(Math.Truncate(a(2)) - 1).ToOADate())
                Case "YEAR" : Return Stat(args, Function(a) Date.FromOADate(a(0)).Year)
                Case "MONTH" : Return Stat(args, Function(a) Date.FromOADate(a(0)).Month)
                Case "EDATE" : Return Stat(args, Function(a) Date.FromOADate(Math.Truncate(a(0))).AddMonths(CInt(Math.Truncate(a(1)))).ToOADate())
                Case "WEEKDAY" : Return Stat(args, Function(a) wf.Weekday(a(0), If(a.Length > 1, a(1), 1.0)))
                Case "UPPER"
                    Dim t As Object = Arg(args, 0)
                    If TypeOf t Is CellError Then Return t
                    Return ToText(t).ToUpperInvariant()
                Case "REPT"
                    Dim t As Object = Arg(args, 0), n As Object = NumArg(args, 1)
                    If TypeOf t Is CellError Then Return t
                    If TypeOf n Is CellError Then Return n
                    If CDbl(n) < 0 Then Return CellError.Value
                    Return String.Concat(Enumerable.Repeat(ToText(t), CInt(Math.Truncate(CDbl(n)))))
            End Select
            Return CellError.Name_
        End Function

        ''' <summary>COUNTIF's test: a number or text is compared for equality (text without case);
        ''' a text may start with =, <>, <, >, <= or >=.</summary>
        Private Shared Function Matches(v As Object, crit As Object) As Boolean
            If TypeOf v Is CellError Then Return False
            Dim op As String = "="
            If TypeOf crit Is String Then
                Dim t As String = CStr(crit)
                For Each o As String In {"<>", "<=", ">=", "=", "<", ">"}
                    If t.StartsWith(o) Then op = o : t = t.Substring(o.Length) : Exit For
                Next
                Dim d As Double
                ' Text criteria are compared literally. Excel's wildcards * and ? and the ~ escape
                ' have no effect here, so "a*" matches only the text a* itself.
                If Worksheet.ParseNumber(t, d) Then crit = d Else crit = t
            End If
            ' A blank cell never matches "" or "=" here, while Excel's COUNTIF(range,"") and
            ' COUNTIF(range,"=") count blank cells. The "<>" case agrees with Excel: with nothing
            ' after "<>", blanks are not counted and every other value is.
            If v Is Nothing Then Return op = "<>" AndAlso Not (TypeOf crit Is String AndAlso CStr(crit) = "")
            If Rank(v) <> Rank(crit) Then Return op = "<>"
            Return CBool(Compare(v, crit, op))
        End Function

        ''' <summary>ROUND: half away from zero on the number's 15 significant digits, as Excel.</summary>
        Friend Shared Function RoundExcel(x As Double, digits As Integer) As Double
            If Math.Abs(x) < 1.0E+15 AndAlso digits >= 0 AndAlso digits <= 15 Then
                Return CDbl(Math.Round(Convert.ToDecimal(x), digits, MidpointRounding.AwayFromZero))
            End If
            Dim f As Double = 10 ^ digits
            Return Math.Round(x * f, MidpointRounding.AwayFromZero) / f
        End Function
    End Class

End Namespace
