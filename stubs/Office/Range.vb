' Stand-in for Excel's Range (Microsoft.Office.Interop.Excel.Range): a block of cells of one sheet.
' Values are read from and written to the sheet; formats are kept as they are set.
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel

    Public Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    Partial Public Class Range
        Implements IEnumerable
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer
        Friend ReadOnly Kind As RangeKind

        Friend Sub New(ws As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional kind As RangeKind = RangeKind.Cells)
            Sheet = ws
            Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
            Me.Kind = kind
        End Sub

        ''' <summary>Parses "A1", "A1:C10", "A:C" or "3:5" on the sheet.</summary>
        Friend Shared Function Parse(ws As Worksheet, address As String) As Range
            Dim parts() As String = address.Replace("$", "").Trim().Split(":"c)
            Dim a As Integer() = ParseCell(parts(0), True)
            Dim b As Integer() = ParseCell(parts(parts.Length - 1), False)
            Return New Range(ws, a(0), a(1), b(0), b(1))
        End Function

        Private Shared Function ParseCell(s As String, first As Boolean) As Integer()
            Dim col As Integer = 0, i As Integer = 0
            s = s.Trim().ToUpperInvariant()
            Do While i < s.Length AndAlso Char.IsLetter(s(i))
                col = col * 26 + (AscW(s(i)) - 64)
                i += 1
            Loop
            Dim row As Integer = 0
            If i < s.Length AndAlso Char.IsDigit(s(i)) AndAlso Not Integer.TryParse(s.Substring(i), row) Then row = Worksheet.MaxRows + 1
            If (col = 0 AndAlso row = 0) OrElse col > Worksheet.MaxColumns OrElse row > Worksheet.MaxRows OrElse i < s.Length AndAlso Not Char.IsDigit(s(i)) Then
                Throw New System.Runtime.InteropServices.COMException("Method 'Range' of object '_Worksheet' failed")
            End If
            If col = 0 Then col = If(first, 1, Worksheet.MaxColumns)
            If row = 0 Then row = If(first, 1, Worksheet.MaxRows)
            Return New Integer() {row, col}
        End Function

        Public Shared Function ColumnLetter(c As Integer) As String
            Dim s As String = ""
            Do While c > 0
                Dim m As Integer = (c - 1) Mod 26
                s = ChrW(65 + m) & s
                c = (c - 1) \ 26
            Loop
            Return s
        End Function

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Application
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return C1
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case Kind
                    Case RangeKind.Rows : Return R2 - R1 + 1
                    Case RangeKind.Columns : Return C2 - C1 + 1
                    Case Else : Return (R2 - R1 + 1) * (C2 - C1 + 1)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' RowAbsolute and ColumnAbsolute are ignored, so the address always carries both dollar
        ''' signs. Excel drops them from the row or column part when the matching argument is False.
        ''' </summary>
        Public ReadOnly Property Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True) As String
            Get
                Dim a As String = "$" & ColumnLetter(C1) & "$" & R1
                If R1 = R2 AndAlso C1 = C2 Then Return a
                Return a & ":$" & ColumnLetter(C2) & "$" & R2
            End Get
        End Property

        ''' <summary>Item(row, column) relative to the range; Item(n) is the n-th cell, row by row,
        ''' or the n-th row or column of a Rows or Columns range.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return Cell(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                Cell(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Private Function Cell(RowIndex As Object, ColumnIndex As Object) As Range
            If ColumnIndex Is Nothing AndAlso TypeOf RowIndex Is String Then
                Dim p As Range = Parse(Sheet, CStr(RowIndex))
                Return New Range(Sheet, p.R1, p.C1, p.R2, p.C2, Kind)
            End If
            If ColumnIndex Is Nothing Then
                Dim n As Integer = CInt(RowIndex)
                Select Case Kind
                    Case RangeKind.Rows
                        Return New Range(Sheet, R1 + n - 1, C1, R1 + n - 1, C2, RangeKind.Rows)
                    Case RangeKind.Columns
                        Return New Range(Sheet, R1, C1 + n - 1, R2, C1 + n - 1, RangeKind.Columns)
                    Case Else
                        Dim w As Integer = C2 - C1 + 1
                        Return New Range(Sheet, R1 + (n - 1) \ w, C1 + (n - 1) Mod w, R1 + (n - 1) \ w, C1 + (n - 1) Mod w)
                End Select
            End If
            Dim r As Integer = R1 + CInt(RowIndex) - 1
            Dim col As Integer
            If TypeOf ColumnIndex Is String Then
                col = Parse(Sheet, CStr(ColumnIndex) & "1").C1
            Else
                col = C1 + CInt(ColumnIndex) - 1
            End If
            Return New Range(Sheet, r, col, r, col)
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, R1, C1, R2, C2, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, R1, 1, R2, Worksheet.MaxColumns, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, 1, C1, Worksheet.MaxRows, C2, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim r As Range = Sheet.Range(Cell1, Cell2)
                Return New Range(Sheet, R1 + r.R1 - 1, C1 + r.C1 - 1, R1 + r.R2 - 1, C1 + r.C2 - 1)
            End Get
        End Property

        ''' <summary>
        ''' Excel fails when the moved block would leave the sheet. This stub instead builds the
        ''' range from whatever rows and columns the offsets give, zero or negative ones included.
        ''' </summary>
        Public ReadOnly Property Offset(Optional RowOffset As Object = 0, Optional ColumnOffset As Object = 0) As Range
            Get
                Dim dr As Integer = CInt(RowOffset), dc As Integer = CInt(ColumnOffset)
                Return New Range(Sheet, R1 + dr, C1 + dc, R2 + dr, C2 + dc)
            End Get
        End Property

        ''' <summary>
        ''' A zero or negative size is not rejected here, whereas Excel raises an error for it.
        ''' </summary>
        Public ReadOnly Property Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Get
                Dim nr As Integer = If(RowSize Is Nothing, R2 - R1 + 1, CInt(RowSize))
                Dim nc As Integer = If(ColumnSize Is Nothing, C2 - C1 + 1, CInt(ColumnSize))
                Return New Range(Sheet, R1, C1, R1 + nr - 1, C1 + nc - 1)
            End Get
        End Property

        ''' <summary>As Ctrl+arrow in Excel: from a filled cell to the last filled one before a blank,
        ''' from a blank cell to the next filled one, else to the sheet's edge.</summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim dr As Integer = 0, dc As Integer = 0
                Select Case Direction
                    Case XlDirection.xlUp : dr = -1
                    Case XlDirection.xlDown : dr = 1
                    Case XlDirection.xlToLeft : dc = -1
                    Case Else : dc = 1
                End Select
                Dim r As Integer = R1, c As Integer = C1
                If dr = -1 AndAlso Sheet.Raw(r, c) Is Nothing Then
                    Dim last As Integer = Sheet.LastRow(c)
                    If last > 0 AndAlso last < r Then Return New Range(Sheet, last, c, last, c)
                    Return New Range(Sheet, 1, c, 1, c)
                End If
                If dc = -1 AndAlso Sheet.Raw(r, c) Is Nothing Then
                    Dim last As Integer = Sheet.LastColumn(r)
                    If last > 0 AndAlso last < c Then Return New Range(Sheet, r, last, r, last)
                    Return New Range(Sheet, r, 1, r, 1)
                End If
                Dim filled As Boolean = Sheet.Raw(r, c) IsNot Nothing
                Dim nextFilled As Boolean = InSheet(r + dr, c + dc) AndAlso Sheet.Raw(r + dr, c + dc) IsNot Nothing
                If filled AndAlso nextFilled Then
                    Do While InSheet(r + dr, c + dc) AndAlso Sheet.Raw(r + dr, c + dc) IsNot Nothing
                        r += dr : c += dc
                    Loop
                Else
                    Do While InSheet(r + dr, c + dc)
                        r += dr : c += dc
                        If Sheet.Raw(r, c) IsNot Nothing Then Exit Do
                        If dr = 1 AndAlso r > Sheet.LastRow(c) Then r = Worksheet.MaxRows : Exit Do
                        If dc = 1 AndAlso c > Sheet.LastColumn(r) Then c = Worksheet.MaxColumns : Exit Do
                    Loop
                End If
                Return New Range(Sheet, r, c, r, c)
            End Get
        End Property

        Private Shared Function InSheet(r As Integer, c As Integer) As Boolean
            Return r >= 1 AndAlso c >= 1 AndAlso r <= Worksheet.MaxRows AndAlso c <= Worksheet.MaxColumns
        End Function

        ''' <summary>One cell: its value. Several: a 1-based 2-D array. A number in a cell with a
        ''' date format comes as a Date, as Excel's Value gives it (Value2 gives the number).</summary>
        Public Property Value As Object
            Get
                Return Values(True)
            End Get
            Set(value As Object)
                If TypeOf value Is Range Then value = CType(value, Range).Value
                If TypeOf value Is Array AndAlso CType(value, Array).Rank = 2 Then
                    Dim a As Array = CType(value, Array)
                    Dim lr As Integer = a.GetLowerBound(0), lc As Integer = a.GetLowerBound(1)
                    For r As Integer = R1 To R2
                        For c As Integer = C1 To C2
                            Dim i As Integer = lr + r - R1, j As Integer = lc + c - C1
                            If i <= a.GetUpperBound(0) AndAlso j <= a.GetUpperBound(1) Then Sheet.Enter(r, c, a.GetValue(i, j))
                        Next
                    Next
                ElseIf TypeOf value Is Array AndAlso CType(value, Array).Rank = 1 Then
                    Dim a As Array = CType(value, Array)
                    For r As Integer = R1 To R2
                        For c As Integer = C1 To C2
                            Dim j As Integer = a.GetLowerBound(0) + c - C1
                            If j <= a.GetUpperBound(0) Then Sheet.Enter(r, c, a.GetValue(j))
                        Next
                    Next
                Else
                    For r As Integer = R1 To R2
                        For c As Integer = C1 To C2
                            Sheet.Enter(r, c, value)
                        Next
                    Next
                End If
                Sheet.Application.RaiseSheetChange(Sheet, Me)
            End Set
        End Property

        Private Function Values(dates As Boolean) As Object
            If R1 = R2 AndAlso C1 = C2 Then Return CellValue(R1, C1, dates)
            Dim a(,) As Object = CType(Array.CreateInstance(GetType(Object), New Integer() {R2 - R1 + 1, C2 - C1 + 1}, New Integer() {1, 1}), Object(,))
            For r As Integer = R1 To R2
                For c As Integer = C1 To C2
                    a(r - R1 + 1, c - C1 + 1) = CellValue(r, c, dates)
                Next
            Next
            Return a
        End Function

        Private Function CellValue(r As Integer, c As Integer, dates As Boolean) As Object
            Dim v As Object = Sheet.GetValue(r, c)
            If dates AndAlso TypeOf v Is Double Then
                If IsDateFormat(CStr(Sheet.GetFormat(r, c, "NumberFormat", "General"))) Then
                    Try
                        Return Date.FromOADate(CDbl(v))
                    Catch ex As ArgumentException
                    End Try
                End If
            ElseIf Not dates AndAlso TypeOf v Is Date Then
                Return CDate(v).ToOADate()
            End If
            Return v
        End Function

        ''' <summary>A number format that shows a date: d, m or y outside quotes (not "General").</summary>
        Private Shared Function IsDateFormat(fmt As String) As Boolean
            If fmt Is Nothing OrElse fmt = "General" Then Return False
            Dim plain As String = System.Text.RegularExpressions.Regex.Replace(fmt, """[^""]*""|\\.|\[[^\]]*\]", "")
            Return plain.IndexOfAny("dmyDMY".ToCharArray()) >= 0
        End Function

        Public Property Value2 As Object
            Get
                Return Values(False)
            End Get
            Set(value As Object)
                Me.Value = value
            End Set
        End Property

        ''' <summary>The shown text of the first cell, through its number format.</summary>
        Public ReadOnly Property Text As Object
            Get
                ' For several cells this reads only the first cell, while Excel returns Null when
                ' the shown texts differ. Number formats are handed to .NET format strings, which
                ' do not read every Excel format code the same way.
                Dim v As Object = Sheet.Result(R1, C1)
                If v Is Nothing Then Return ""
                If TypeOf v Is CellError Then Return CType(v, CellError).Name
                Dim fmt As String = CStr(NumberFormat)
                Try
                    If IsDateFormat(fmt) AndAlso (TypeOf v Is Date OrElse TypeOf v Is Double) Then
                        Dim d As Date = If(TypeOf v Is Date, CDate(v), Date.FromOADate(CDbl(v)))
                        If fmt.IndexOfAny("hs".ToCharArray()) < 0 Then fmt = fmt.Replace("m", "M")
                        Return d.ToString(fmt.Replace("""", ""))
                    End If
                    If fmt <> "General" AndAlso fmt <> "@" AndAlso TypeOf v Is Double Then Return CDbl(v).ToString(fmt.Replace("""", ""))
                Catch ex As FormatException
                End Try
                Return Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        ''' <summary>The number format of the first cell; kept on the sheet for the whole block set.</summary>
        Public Property NumberFormat As Object
            Get
                ' Excel gives Null when the cells of the block hold different number formats. This
                ' stub always returns the first cell's format.
                Return Sheet.GetFormat(R1, C1, "NumberFormat", "General")
            End Get
            Set(value As Object)
                Sheet.Styles.Add(New FormatEntry(Me, "NumberFormat", CStr(value)))
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                ' Only the first column's width is read, where Excel returns Null if the columns
                ' of the range differ in width.
                Dim w As Double
                If Not Sheet.ColumnWidths.TryGetValue(C1, w) Then w = 8.43
                Return w
            End Get
            Set(value As Object)
                ' Columns past 1000 are left unchanged, so a whole-row or wide range does not get
                ' the width on all its columns as it does in Excel.
                For c As Integer = C1 To Math.Min(C2, 1000)
                    Sheet.ColumnWidths(c) = CDbl(value)
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Dim h As Double
                ' Only the first row's height is read, where Excel returns Null if the rows differ
                ' in height.
                If Not Sheet.RowHeights.TryGetValue(R1, h) Then h = 15
                Return h
            End Get
            Set(value As Object)
                ' Rows past 100000 are left unchanged, unlike Excel, which sets the height on
                ' every row of the range.
                For r As Integer = R1 To Math.Min(R2, 100000)
                    Sheet.RowHeights(r) = CDbl(value)
                Next
            End Set
        End Property

        Public ReadOnly Property Left As Object
            Get
                Dim x As Double = 0
                For c As Integer = 1 To C1 - 1
                    x += CDbl(Sheet.Range(ColumnLetter(c) & "1").ColumnWidth) * 5.25 + 5
                Next
                Return x
            End Get
        End Property

        Public ReadOnly Property Top As Object
            Get
                Dim y As Double = 0
                For r As Integer = 1 To R1 - 1
                    y += CDbl(Sheet.Range("A" & r).RowHeight)
                Next
                Return y
            End Get
        End Property

        Public ReadOnly Property Width As Object
            Get
                Dim x As Double = 0
                For c As Integer = C1 To Math.Min(C2, 1000)
                    x += CDbl(Sheet.Range(ColumnLetter(c) & "1").ColumnWidth) * 5.25 + 5
                Next
                Return x
            End Get
        End Property

        Public ReadOnly Property Height As Object
            Get
                Dim y As Double = 0
                For r As Integer = R1 To Math.Min(R2, 10000)
                    y += CDbl(Sheet.Range("A" & r).RowHeight)
                Next
                Return y
            End Get
        End Property

        Public Property MergeCells As Object
            Get
                ' True only for a block matching a merged block exactly. Excel also gives True for
                ' a cell lying inside a merged area, and Null for a partly merged range.
                Return Sheet.Merged.Exists(Function(m) m.R1 = R1 AndAlso m.C1 = C1 AndAlso m.R2 = R2 AndAlso m.C2 = C2)
            End Get
            Set(value As Object)
                Sheet.Merged.RemoveAll(Function(m) m.R1 = R1 AndAlso m.C1 = C1 AndAlso m.R2 = R2 AndAlso m.C2 = C2)
                If CBool(value) Then Sheet.Merged.Add(Me)
            End Set
        End Property

        ''' <summary>
        ''' Across is ignored. When it is True, Excel merges each row of the range on its own; here
        ''' the whole block is merged as one.
        ''' </summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            MergeCells = True
        End Sub

        ''' <summary>
        ''' These settings live on this Range object alone, so another Range for the same cells
        ''' reads them unset. Excel keeps alignment and protection on the cells.
        ''' </summary>
        Public Property HorizontalAlignment As Object
        Public Property VerticalAlignment As Object
        Public Property WrapText As Object
        Public Property Orientation As Object
        Public Property IndentLevel As Object
        Public Property ShrinkToFit As Object
        Public Property AddIndent As Object
        Public Property Locked As Object = True
        Public Property FormulaHidden As Object
        Public Property Hidden As Object
        ''' <summary>The formula text of the first cell, or its constant.</summary>
        Public Property Formula As Object
            Get
                ' Only the first cell is read, while for a range of several cells Excel's Formula
                ' returns an array of the formulas.
                Dim v As Object = Sheet.Raw(R1, C1)
                If TypeOf v Is CellFormula Then Return CType(v, CellFormula).Text
                If v Is Nothing Then Return ""
                Return v
            End Get
            Set(value As Object)
                Me.Value = value
            End Set
        End Property

        Private mFont As Font
        Public ReadOnly Property Font As Font
            Get
                If mFont Is Nothing Then mFont = New Font(Me)
                Return mFont
            End Get
        End Property

        Private mInterior As Interior
        Public ReadOnly Property Interior As Interior
            Get
                If mInterior Is Nothing Then mInterior = New Interior(Me)
                Return mInterior
            End Get
        End Property

        Private mBorders As Borders
        Public ReadOnly Property Borders(Optional Index As Object = Nothing) As Object
            Get
                ' The borders belong to this Range object and are not kept on the sheet, so a
                ' fresh Range for the same cells starts without them, unlike Excel.
                If mBorders Is Nothing Then mBorders = New Borders()
                If Index Is Nothing Then Return mBorders
                Return mBorders.Item(Index)
            End Get
        End Property

        ''' <summary>The data validation of these cells, kept on the sheet: the one given to this block,
        ''' else the last one given to a block holding the first cell, else a new one for this block.</summary>
        Public ReadOnly Property Validation As Validation
            Get
                Dim found As KeyValuePair(Of Range, Validation) = Sheet.Validations.FindLast(
                    Function(kv) kv.Key.R1 = R1 AndAlso kv.Key.C1 = C1 AndAlso kv.Key.R2 = R2 AndAlso kv.Key.C2 = C2)
                If found.Value Is Nothing Then
                    found = Sheet.Validations.FindLast(Function(kv) R1 >= kv.Key.R1 AndAlso R1 <= kv.Key.R2 AndAlso C1 >= kv.Key.C1 AndAlso C1 <= kv.Key.C2)
                    If found.Value Is Nothing OrElse R1 <> R2 OrElse C1 <> C2 Then
                        found = New KeyValuePair(Of Range, Validation)(Me, New Validation())
                        Sheet.Validations.Add(found)
                    End If
                End If
                Return found.Value
            End Get
        End Property

        Public ReadOnly Property Comment As Comment
            Get
                Dim c As Comment = Nothing
                Sheet.Comments.TryGetValue(Worksheet.Key(R1, C1), c)
                Return c
            End Get
        End Property

        ''' <summary>
        ''' Excel fails when the cell already has a comment. This stub replaces it.
        ''' </summary>
        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Dim c As New Comment With {.TextValue = CStr(Text)}
            Sheet.Comments(Worksheet.Key(R1, C1)) = c
            Return c
        End Function

        ''' <summary>
        ''' Start and Length are ignored, so the result always covers the whole text. Excel's covers
        ''' only the chosen characters.
        ''' </summary>
        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Get
                Return New Characters(Me)
            End Get
        End Property

        Public Function ClearContents() As Object
            Worksheet.Changes += 1
            For Each k As Long In Keys()
                Sheet.Cells_.Remove(k)
            Next
            Return True
        End Function

        Public Function Clear() As Object
            Worksheet.Changes += 1
            Sheet.Styles.Add(New FormatEntry(Me, "*", Nothing))
            For Each k As Long In Keys()
                Sheet.Cells_.Remove(k)
            Next
            Return True
        End Function

        Private Function Keys() As List(Of Long)
            Dim list As New List(Of Long)
            For Each k As Long In Sheet.Cells_.Keys
                Dim r As Integer = CInt(k \ (Worksheet.MaxColumns + 1)), c As Integer = CInt(k Mod (Worksheet.MaxColumns + 1))
                If r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2 Then list.Add(k)
            Next
            Return list
        End Function

        ''' <summary>Deletes the cells, moving those below (or to the right) into their place.</summary>
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            ' With no Shift on a plain cell block this always shifts up, where Excel chooses the
            ' direction from the shape of the range.
            Dim up As Boolean = Kind = RangeKind.Rows OrElse (Shift IsNot Nothing AndAlso CInt(Shift) = XlDirection.xlUp) OrElse
                (Shift Is Nothing AndAlso Kind <> RangeKind.Columns)
            MoveCells(up, -1)
            Return True
        End Function

        ''' <summary>Inserts blank cells here, moving the others down (or to the right).</summary>
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            ' CopyOrigin is ignored, and with no Shift a plain block always moves down. Excel
            ' picks the direction from the range's shape and by default takes the new cells'
            ' format from above or the left.
            Dim down As Boolean = Kind = RangeKind.Rows OrElse (Shift IsNot Nothing AndAlso CInt(Shift) = XlDirection.xlDown) OrElse
                (Shift Is Nothing AndAlso Kind <> RangeKind.Columns)
            MoveCells(down, 1)
            Return True
        End Function

        ''' <summary>
        ''' Only cell contents move. Formats, merged blocks, comments, validations, row heights and
        ''' column widths stay where they were, whereas Excel moves them with the cells.
        ''' </summary>
        Private Sub MoveCells(vertical As Boolean, sign As Integer)
            Dim n As Integer = If(vertical, R2 - R1 + 1, C2 - C1 + 1)
            Dim moved As New Dictionary(Of Long, Object)
            For Each kv As KeyValuePair(Of Long, Object) In Sheet.Cells_
                Dim r As Integer = CInt(kv.Key \ (Worksheet.MaxColumns + 1)), c As Integer = CInt(kv.Key Mod (Worksheet.MaxColumns + 1))
                If vertical AndAlso c >= C1 AndAlso c <= C2 Then
                    If sign < 0 AndAlso r >= R1 AndAlso r <= R2 Then Continue For
                    If r >= R1 Then r += If(sign < 0, -n, n) Else If r > R2 Then r -= n
                ElseIf Not vertical AndAlso r >= R1 AndAlso r <= R2 Then
                    If sign < 0 AndAlso c >= C1 AndAlso c <= C2 Then Continue For
                    If c >= C1 Then c += If(sign < 0, -n, n)
                End If
                Dim v As Object = kv.Value
                If TypeOf v Is CellFormula Then
                    Dim lo As Integer = If(vertical, C1, R1), hi As Integer = If(vertical, C2, R2)
                    Dim at As Integer = If(vertical, If(sign < 0, R2 + 1, R1), If(sign < 0, C2 + 1, C1))
                    v = New CellFormula(Global.Microsoft.Office.Interop.Excel.Formula.Moved(CType(v, CellFormula).Text, vertical, lo, hi, at, sign * n))
                End If
                moved(Worksheet.Key(r, c)) = v
            Next
            Sheet.Cells_.Clear()
            Worksheet.Changes += 1
            For Each kv As KeyValuePair(Of Long, Object) In moved
                Sheet.Cells_(kv.Key) = kv.Value
            Next
        End Sub

        Public Function [Select]() As Object
            Sheet.Activate()
            ' Only the first cell becomes active and the block itself is not kept as a selection,
            ' unlike Excel, which selects the whole range.
            Sheet.ActiveRow = R1 : Sheet.ActiveCol = C1
            Sheet.SelectedShape = Nothing
            Return True
        End Function

        Public Function Activate() As Object
            Return [Select]()
        End Function

        Public Function AutoFit() As Object
            ' Does nothing here, while Excel changes the column widths or row heights to fit the
            ' contents.
            Return True
        End Function

        ''' <summary>Sorts the rows of the range by the column of Key1 (and Key2), as Excel's Sort.</summary>
        Public Function Sort(Optional Key1 As Object = Nothing, Optional Order1 As Object = Nothing,
                             Optional Key2 As Object = Nothing, Optional Type As Object = Nothing,
                             Optional Order2 As Object = Nothing, Optional Key3 As Object = Nothing,
                             Optional Order3 As Object = Nothing, Optional Header As Object = Nothing,
                             Optional OrderCustom As Object = Nothing, Optional MatchCase As Object = Nothing,
                             Optional Orientation As Object = Nothing) As Object
            ' Type, Key3, Order3, OrderCustom, MatchCase and Orientation are ignored, so at most
            ' two keys are used and text always compares without case. Header xlGuess counts as no
            ' header rather than being guessed as Excel does.
            Dim first As Integer = R1
            If Header IsNot Nothing AndAlso CInt(Header) = XlYesNoGuess.xlYes Then first += 1
            Dim lastRow As Integer = R2
            For c As Integer = C1 To C2
                lastRow = Math.Min(lastRow, Math.Max(Sheet.LastRow(c), first))
            Next
            lastRow = 0
            For c As Integer = C1 To Math.Min(C2, 1000)
                lastRow = Math.Max(lastRow, Math.Min(R2, Sheet.LastRow(c)))
            Next
            Dim rows As New List(Of Object())
            For r As Integer = first To lastRow
                Dim a(C2 - C1) As Object
                For c As Integer = C1 To C2
                    a(c - C1) = Sheet.Raw(r, c)
                Next
                rows.Add(a)
            Next
            Dim k1 As Integer = If(Key1 Is Nothing, 0, KeyColumn(Key1))
            Dim k2 As Integer = If(Key2 Is Nothing, -1, KeyColumn(Key2))
            Dim d1 As Integer = If(Order1 IsNot Nothing AndAlso CInt(Order1) = XlSortOrder.xlDescending, -1, 1)
            Dim d2 As Integer = If(Order2 IsNot Nothing AndAlso CInt(Order2) = XlSortOrder.xlDescending, -1, 1)
            Dim sorted As List(Of Object()) = rows.OrderBy(Function(a) a(k1), New CellComparer(d1)).ToList()
            If k2 >= 0 Then
                sorted = rows.OrderBy(Function(a) a(k1), New CellComparer(d1)).ThenBy(Function(a) a(k2), New CellComparer(d2)).ToList()
            End If
            For i As Integer = 0 To sorted.Count - 1
                For c As Integer = C1 To C2
                    Sheet.SetValue(first + i, c, sorted(i)(c - C1))
                Next
            Next
            Return True
        End Function

        Private Function KeyColumn(key As Object) As Integer
            Dim r As Range = If(TypeOf key Is Range, CType(key, Range), Sheet.Range(key))
            Return r.C1 - C1
        End Function

        Private Class CellComparer
            Implements IComparer(Of Object)
            Private ReadOnly mSign As Integer
            Public Sub New(sign As Integer)
                mSign = sign
            End Sub
            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
                If x Is Nothing AndAlso y Is Nothing Then Return 0
                ' Blanks come last only before the sign below is applied, so a descending sort
                ' puts them first. Excel keeps blanks last in both orders.
                If x Is Nothing Then Return 1
                If y Is Nothing Then Return -1
                Dim res As Integer
                If IsNumeric(x) AndAlso IsNumeric(y) AndAlso Not TypeOf x Is String AndAlso Not TypeOf y Is String Then
                    res = CDbl(x).CompareTo(CDbl(y))
                ElseIf IsNumeric(x) AndAlso Not TypeOf x Is String Then
                    res = -1
                ElseIf IsNumeric(y) AndAlso Not TypeOf y Is String Then
                    res = 1
                Else
                    res = String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase)
                End If
                Return res * mSign
            End Function
        End Class

        ''' <summary>
        ''' Without a Destination the block goes to a shared field rather than the system clipboard.
        ''' With one, only values are written, whereas Excel also copies formats.
        ''' </summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If Destination Is Nothing Then
                Clipboard.Copied = Me
            Else
                Dim d As Range = CType(Destination, Range)
                d.Resize(R2 - R1 + 1, C2 - C1 + 1).Value = Me.Value
            End If
            Return True
        End Function

        ''' <summary>
        ''' Paste, Operation, SkipBlanks and Transpose are ignored and only values are pasted. By
        ''' default Excel pastes everything, formats included.
        ''' </summary>
        Public Function PasteSpecial(Optional Paste As Object = Nothing, Optional Operation As Object = Nothing,
                                     Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Dim src As Range = Clipboard.Copied
            If src IsNot Nothing Then Resize(src.R2 - src.R1 + 1, src.C2 - src.C1 + 1).Value = src.Value
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Object)
            ' Enumeration stops after 1000000 items, where Excel goes through every cell.
            For i As Integer = 1 To Math.Min(Count, 1000000)
                list.Add(Cell(i, Nothing))
            Next
            Return list.GetEnumerator()
        End Function
    End Class

    Friend Class Clipboard
        Friend Shared Copied As Range
    End Class

    ''' <summary>Format settings of a range, kept on its sheet so that another Range object for
    ''' the same cells reads them back (as Excel keeps a cell's format); a chart's part keeps its own.</summary>
    Public MustInherit Class FormatSettings
        Private ReadOnly mOwner As Range
        Private ReadOnly mPrefix As String
        Private ReadOnly mLocal As New Dictionary(Of String, Object)

        Friend Sub New(owner As Range, prefix As String)
            mOwner = owner
            mPrefix = prefix
        End Sub

        Friend Function GetSetting(name As String, unset As Object) As Object
            ' Excel returns Null when the block's cells differ in a setting. This always returns
            ' the first cell's setting.
            If mOwner IsNot Nothing Then Return mOwner.Sheet.GetFormat(mOwner.R1, mOwner.C1, mPrefix & name, unset)
            Dim v As Object = Nothing
            If mLocal.TryGetValue(name, v) Then Return v
            Return unset
        End Function

        Friend Sub SetSetting(name As String, value As Object)
            If mOwner IsNot Nothing Then
                mOwner.Sheet.Styles.Add(New FormatEntry(mOwner, mPrefix & name, value))
            Else
                mLocal(name) = value
            End If
        End Sub
    End Class

    ''' <summary>One format setting given to a block of cells; the last one covering a cell counts.</summary>
    Friend Class FormatEntry
        Friend ReadOnly R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer
        Friend ReadOnly Name As String, Value As Object
        ''' <summary>Name "*" clears every setting of the block (Range.Clear).</summary>
        Friend Sub New(r As Range, name As String, value As Object)
            R1 = r.R1 : C1 = r.C1 : R2 = r.R2 : C2 = r.C2
            Me.Name = name : Me.Value = value
        End Sub
    End Class

    Partial Public Class Font
        Inherits FormatSettings
        Public Sub New()
            MyBase.New(Nothing, "Font.")
        End Sub
        Friend Sub New(owner As Range)
            MyBase.New(owner, "Font.")
        End Sub
        Public Property Name As Object
            Get
                Return GetSetting("Name", "Calibri")
            End Get
            Set(value As Object)
                SetSetting("Name", value)
            End Set
        End Property
        Public Property Size As Object
            Get
                Return GetSetting("Size", 11.0)
            End Get
            Set(value As Object)
                SetSetting("Size", value)
            End Set
        End Property
        Public Property Bold As Object
            Get
                Return GetSetting("Bold", False)
            End Get
            Set(value As Object)
                SetSetting("Bold", value)
            End Set
        End Property
        Public Property Italic As Object
            Get
                Return GetSetting("Italic", False)
            End Get
            Set(value As Object)
                SetSetting("Italic", value)
            End Set
        End Property
        Public Property Underline As Object
            Get
                Return GetSetting("Underline", XlUnderlineStyle.xlUnderlineStyleNone)
            End Get
            Set(value As Object)
                SetSetting("Underline", value)
            End Set
        End Property
        Public Property Strikethrough As Object
            Get
                Return GetSetting("Strikethrough", False)
            End Get
            Set(value As Object)
                SetSetting("Strikethrough", value)
            End Set
        End Property
        Public Property Superscript As Object
            Get
                Return GetSetting("Superscript", False)
            End Get
            Set(value As Object)
                SetSetting("Superscript", value)
            End Set
        End Property
        Public Property Subscript As Object
            Get
                Return GetSetting("Subscript", False)
            End Get
            Set(value As Object)
                SetSetting("Subscript", value)
            End Set
        End Property
        Public Property OutlineFont As Object
            Get
                Return GetSetting("OutlineFont", False)
            End Get
            Set(value As Object)
                SetSetting("OutlineFont", value)
            End Set
        End Property
        Public Property Shadow As Object
            Get
                Return GetSetting("Shadow", False)
            End Get
            Set(value As Object)
                SetSetting("Shadow", value)
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return GetSetting("ColorIndex", XlColorIndex.xlColorIndexAutomatic)
            End Get
            Set(value As Object)
                SetSetting("ColorIndex", value)
            End Set
        End Property
        Public Property Color As Object
            Get
                Return GetSetting("Color", 0.0)
            End Get
            Set(value As Object)
                SetSetting("Color", value)
            End Set
        End Property
        Public Property FontStyle As Object
            Get
                Return GetSetting("FontStyle", "Regular")
            End Get
            Set(value As Object)
                SetSetting("FontStyle", value)
            End Set
        End Property
    End Class

    Partial Public Class Interior
        Inherits FormatSettings
        Public Sub New()
            MyBase.New(Nothing, "Interior.")
        End Sub
        Friend Sub New(owner As Range)
            MyBase.New(owner, "Interior.")
        End Sub
        Public Property ColorIndex As Object
            Get
                Return GetSetting("ColorIndex", XlColorIndex.xlColorIndexNone)
            End Get
            Set(value As Object)
                SetSetting("ColorIndex", value)
            End Set
        End Property
        Public Property Color As Object
            Get
                Return GetSetting("Color", 16777215.0)
            End Get
            Set(value As Object)
                SetSetting("Color", value)
            End Set
        End Property
        Public Property Pattern As Object
            Get
                Return GetSetting("Pattern", XlPattern.xlPatternNone)
            End Get
            Set(value As Object)
                SetSetting("Pattern", value)
            End Set
        End Property
        Public Property PatternColorIndex As Object
            Get
                Return GetSetting("PatternColorIndex", XlColorIndex.xlColorIndexAutomatic)
            End Get
            Set(value As Object)
                SetSetting("PatternColorIndex", value)
            End Set
        End Property
    End Class

    Partial Public Class Borders
        Implements IEnumerable
        Private ReadOnly mItems As New Dictionary(Of Integer, Border)
        Default Public ReadOnly Property Item(Index As Object) As Border
            Get
                Dim b As Border = Nothing
                If Not mItems.TryGetValue(CInt(Index), b) Then
                    b = New Border()
                    mItems(CInt(Index)) = b
                End If
                Return b
            End Get
        End Property
        ''' <summary>
        ''' Setting these on the collection stores them here only and changes none of the single
        ''' borders. In Excel it sets every edge of the range.
        ''' </summary>
        Public Property LineStyle As Object
        Public Property Weight As Object
        Public Property ColorIndex As Object
        Public Property Color As Object
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.Values.GetEnumerator()
        End Function
    End Class

    Partial Public Class Border
        Public Property LineStyle As Object
        Public Property Weight As Object
        Public Property ColorIndex As Object
        Public Property Color As Object
    End Class

    Partial Public Class Validation
        Public Property Type As Integer
        Public Property AlertStyle As Object
        Public Property [Operator] As Object
        Public Property Formula1 As String
        Public Property Formula2 As String
        Public Property IgnoreBlank As Boolean = True
        Public Property InCellDropdown As Boolean = True
        Public Property InputTitle As String = ""
        Public Property ErrorTitle As String = ""
        Public Property InputMessage As String = ""
        Public Property ErrorMessage As String = ""
        Public Property ShowInput As Boolean = True
        Public Property ShowError As Boolean = True

        Public Sub Add(Type As XlDVType, Optional AlertStyle As Object = Nothing, Optional [Operator] As Object = Nothing,
                       Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing)
            Me.Type = Type
            Me.AlertStyle = AlertStyle
            Me.[Operator] = [Operator]
            Me.Formula1 = If(Formula1 Is Nothing, Nothing, CStr(Formula1))
            Me.Formula2 = If(Formula2 Is Nothing, Nothing, CStr(Formula2))
        End Sub

        Public Sub Delete()
            Type = 0
            Formula1 = Nothing
            Formula2 = Nothing
        End Sub
    End Class

    Partial Public Class Comment
        Friend TextValue As String
        ''' <summary>
        ''' Start and Overwrite are ignored, so new text always replaces the whole comment. Excel
        ''' places it at Start when that is given.
        ''' </summary>
        Public Function Text(Optional NewText As Object = Nothing, Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            If NewText IsNot Nothing Then TextValue = CStr(NewText)
            Return TextValue
        End Function
        Public Property Visible As Boolean
        Public ReadOnly Property Shape As Shape
            Get
                Return New Shape(Nothing, Office.Core.MsoShapeType.msoComment)
            End Get
        End Property
        ''' <summary>
        ''' Excel removes the comment, so the cell's Comment becomes Nothing. Here the entry stays
        ''' on the sheet with its text cleared.
        ''' </summary>
        Public Sub Delete()
            TextValue = Nothing
        End Sub
    End Class

    Partial Public Class Characters
        Private ReadOnly mOwner As Object
        Friend Sub New(owner As Object)
            mOwner = owner
        End Sub
        Public Property Text As String
            Get
                If TypeOf mOwner Is Range Then Return CStr(CType(mOwner, Range).Text)
                Return CStr(mOwner.Text)
            End Get
            Set(value As String)
                If TypeOf mOwner Is Range Then
                    CType(mOwner, Range).Value = value
                Else
                    mOwner.Text = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' This font is not tied to the owner's cells, so setting it formats nothing. In Excel it
        ''' formats the chosen characters.
        ''' </summary>
        Private ReadOnly mFont As New Font()
        Public ReadOnly Property Font As Font
            Get
                Return mFont
            End Get
        End Property
    End Class

End Namespace
