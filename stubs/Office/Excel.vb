' Stand-in for Microsoft Excel's object model (Microsoft.Office.Interop.Excel): the application,
' workbooks, sheets and ranges that the add-in calls. Cells hold real values; no drawing, no COM.
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Application
        Private ReadOnly mWorkbooks As Workbooks
        Private ReadOnly mFunction As WorksheetFunction
        Private mCommandBars As Microsoft.Office.Core.CommandBars

        Public Sub New()
            mWorkbooks = New Workbooks(Me)
            mFunction = New WorksheetFunction()
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return mWorkbooks
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return mWorkbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return ActiveWorkbook.Sheets
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return ActiveWorkbook.Worksheets
            End Get
        End Property

        Public ReadOnly Property Charts As Charts
            Get
                Return ActiveWorkbook.Charts
            End Get
        End Property

        Public Property ActiveChart As Chart

        Public ReadOnly Property ActiveCell As Range
            Get
                Dim ws As Worksheet = TryCast(ActiveSheet, Worksheet)
                If ws Is Nothing Then Return Nothing
                Return ws.ActiveCellRange
            End Get
        End Property

        ''' <summary>
        ''' Only the active cell or a selected shape comes back here, because this stub tracks no
        ''' multi-cell selection; Excel's Selection can be a larger range, a chart or other objects.
        ''' </summary>
        Public ReadOnly Property Selection As Object
            Get
                Dim ws As Worksheet = TryCast(ActiveSheet, Worksheet)
                If ws Is Nothing Then Return Nothing
                If ws.SelectedShape IsNot Nothing Then Return ws.SelectedShape
                Return ws.ActiveCellRange
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return New Window(Me)
            End Get
        End Property

        Public ReadOnly Property WorksheetFunction As WorksheetFunction
            Get
                Return mFunction
            End Get
        End Property

        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
            Get
                If mCommandBars Is Nothing Then mCommandBars = New Microsoft.Office.Core.CommandBars()
                Return mCommandBars
            End Get
        End Property

        Public Property DisplayAlerts As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property Visible As Boolean = True
        Public ReadOnly Property Hwnd As Integer
            Get
                ' Always 0 in this stub, whereas Excel returns the handle of its main window.
                Return 0
            End Get
        End Property
    End Class

    Partial Public Class Window
        Private ReadOnly mApp As Application
        Friend Sub New(app As Application)
            mApp = app
        End Sub
        Public ReadOnly Property Selection As Object
            Get
                Return mApp.Selection
            End Get
        End Property
        ''' <summary>
        ''' Only a flag on the active sheet is stored; Excel freezes the panes at the current split
        ''' or active cell, and this stub tracks neither.
        ''' </summary>
        Public Property FreezePanes As Boolean
            Get
                Dim ws As Worksheet = TryCast(mApp.ActiveSheet, Worksheet)
                Return ws IsNot Nothing AndAlso ws.FrozenPanes
            End Get
            Set(value As Boolean)
                Dim ws As Worksheet = TryCast(mApp.ActiveSheet, Worksheet)
                If ws IsNot Nothing Then ws.FrozenPanes = value
            End Set
        End Property
    End Class

    Partial Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly mApp As Application
        Private ReadOnly mList As New List(Of Workbook)
        Friend Active As Workbook

        Friend Sub New(app As Application)
            mApp = app
        End Sub

        ''' <summary>
        ''' Template is ignored, and the new workbook starts with no sheets, so its ActiveSheet is
        ''' Nothing until a sheet is added; Excel opens the template when one is given, and a new
        ''' Excel workbook always has at least one sheet.
        ''' </summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim wb As New Workbook(mApp, "Book" & (mList.Count + 1))
            mList.Add(wb)
            Active = wb
            Return wb
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                ' A name that matches no workbook gives Nothing in this stub, while Excel raises a
                ' "Subscript out of range" error.
                If TypeOf Index Is String Then Return mList.Find(Function(w) w.Name = CStr(Index))
                Return mList(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Partial Public Class Workbook
        Private ReadOnly mSheets As Sheets
        Private ReadOnly mCharts As Charts
        Friend Active As Object

        Friend Sub New(app As Application, name As String)
            Me.Application = app
            Me.Name = name
            mSheets = New Sheets(Me)
            mCharts = New Charts(Me)
        End Sub

        Public ReadOnly Property Application As Application
        Public Property Name As String

        Public ReadOnly Property Sheets As Sheets
            Get
                Return mSheets
            End Get
        End Property

        ''' <summary>
        ''' Worksheets is the same collection as Sheets in this stub and holds only worksheets; in
        ''' Excel, Sheets also holds chart sheets, and Worksheets leaves them out.
        ''' </summary>
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return mSheets
            End Get
        End Property

        Public ReadOnly Property Charts As Charts
            Get
                Return mCharts
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return Active
            End Get
        End Property

        Public Sub Activate()
            Application.Workbooks.Active = Me
        End Sub
    End Class

    ''' <summary>The sheets of a workbook, 1-based, by number or by name.</summary>
    Partial Public Class Sheets
        Implements IEnumerable
        Private ReadOnly mBook As Workbook
        Friend ReadOnly List As New List(Of Worksheet)

        Friend Sub New(book As Workbook)
            mBook = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then
                    Dim found As Worksheet = List.Find(Function(w) String.Equals(w.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                    Return found
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > List.Count Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                Return List(i - 1)
            End Get
        End Property

        ''' <summary>Adds a new sheet (before Before, after After, or before the active one) and activates it.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing,
                            Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Count and Type are ignored, so each call adds exactly one worksheet; Excel adds
            ' Count sheets and can add other kinds of sheet.
            Dim n As Integer = 1
            Do While List.Exists(Function(w) String.Equals(w.Name, "Sheet" & n, StringComparison.OrdinalIgnoreCase))
                n += 1
            Loop
            Dim ws As New Worksheet(mBook, "Sheet" & n)
            Dim pos As Integer
            If Before IsNot Nothing Then
                pos = List.IndexOf(CType(Before, Worksheet))
            ElseIf After IsNot Nothing Then
                pos = List.IndexOf(CType(After, Worksheet)) + 1
            Else
                pos = List.IndexOf(TryCast(mBook.Active, Worksheet))
                If pos < 0 Then pos = List.Count
            End If
            List.Insert(pos, ws)
            mBook.Active = ws
            Return ws
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class Worksheet
        Private mName As String
        Friend ReadOnly Cells_ As New Dictionary(Of Long, Object)
        Friend ReadOnly Styles As New List(Of FormatEntry)
        Friend ReadOnly Validations As New List(Of KeyValuePair(Of Range, Validation))
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)
        Friend ReadOnly RowHeights As New Dictionary(Of Integer, Double)
        Friend ReadOnly Merged As New List(Of Range)
        Friend ReadOnly Comments As New Dictionary(Of Long, Comment)
        Friend ActiveRow As Integer = 1, ActiveCol As Integer = 1
        Friend SelectedShape As Object
        Friend FrozenPanes As Boolean
        Private ReadOnly mShapes As Shapes
        Private ReadOnly mChartObjects As ChartObjects
        Private ReadOnly mCustomProperties As New CustomProperties()

        Public Const MaxRows As Integer = 1048576
        Public Const MaxColumns As Integer = 16384

        Friend Sub New(book As Workbook, name As String)
            Parent = book
            mName = name
            mShapes = New Shapes(Me)
            mChartObjects = New ChartObjects(Me)
        End Sub

        Public ReadOnly Property Parent As Workbook

        Public ReadOnly Property Application As Application
            Get
                Return Parent.Application
            End Get
        End Property

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) OrElse value.Length > 31 OrElse value.IndexOfAny("[]:*?/\".ToCharArray()) >= 0 Then
                    Throw New System.Runtime.InteropServices.COMException("That name is not valid for a sheet.")
                End If
                For Each w As Worksheet In Parent.Sheets.List
                    If w IsNot Me AndAlso String.Equals(w.Name, value, StringComparison.OrdinalIgnoreCase) Then
                        Throw New System.Runtime.InteropServices.COMException("That name is already taken.")
                    End If
                Next
                mName = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Parent.Sheets.List.IndexOf(Me) + 1
            End Get
        End Property

        Public Property Visible As Object = True

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                ' This range always starts at A1, while Excel's UsedRange starts at the first used
                ' row and column.
                Dim r2 As Integer = 1, c2 As Integer = 1
                For Each k As Long In Cells_.Keys
                    r2 = Math.Max(r2, CInt(k \ (MaxColumns + 1)))
                    c2 = Math.Max(c2, CInt(k Mod (MaxColumns + 1)))
                Next
                Return New Range(Me, 1, 1, r2, c2)
            End Get
        End Property

        ''' <summary>Range("A1"), Range("A1:C10"), Range("A:A"), or Range(cell1, cell2).</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a As Range = ToRange(Cell1)
                If Cell2 Is Nothing Then Return a
                Dim b As Range = ToRange(Cell2)
                Return New Range(Me, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
            End Get
        End Property

        Private Function ToRange(cell As Object) As Range
            If TypeOf cell Is Range Then Return CType(cell, Range)
            Return Global.Microsoft.Office.Interop.Excel.Range.Parse(Me, CStr(cell))
        End Function

        Public ReadOnly Property Shapes As Shapes
            Get
                Return mShapes
            End Get
        End Property

        Public Function ChartObjects(Optional Index As Object = Nothing) As Object
            If Index Is Nothing Then Return mChartObjects
            Return mChartObjects.Item(Index)
        End Function

        Public ReadOnly Property Names As New Names()
        Public ReadOnly Property ListObjects As New ListObjects()

        Public ReadOnly Property CustomProperties As CustomProperties
            Get
                Return mCustomProperties
            End Get
        End Property

        ''' <summary>
        ''' The sheet is removed without any check; Excel refuses to delete the last visible sheet
        ''' and, with DisplayAlerts on, asks before deleting.
        ''' </summary>
        Public Sub Delete()
            Parent.Sheets.List.Remove(Me)
            If Parent.Active Is Me Then
                Parent.Active = If(Parent.Sheets.List.Count > 0, Parent.Sheets.List(0), Nothing)
            End If
        End Sub

        Public Sub [Select](Optional Replace As Object = Nothing)
            Activate()
        End Sub

        Public Sub Activate()
            Parent.Active = Me
            Parent.Application.Workbooks.Active = Parent
        End Sub

        ''' <summary>
        ''' With neither Before nor After given, this stub moves the sheet to the end of its own
        ''' workbook; Excel moves it into a new workbook instead.
        ''' </summary>
        Public Sub Move(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim list As List(Of Worksheet) = Parent.Sheets.List
            list.Remove(Me)
            If Before IsNot Nothing Then
                list.Insert(list.IndexOf(CType(Before, Worksheet)), Me)
            ElseIf After IsNot Nothing Then
                list.Insert(list.IndexOf(CType(After, Worksheet)) + 1, Me)
            Else
                list.Add(Me)
            End If
        End Sub

        Public Property ProtectContents As Boolean

        Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = Nothing,
                           Optional Contents As Object = Nothing, Optional Scenarios As Object = Nothing,
                           Optional UserInterfaceOnly As Object = Nothing, Optional AllowFormattingCells As Object = Nothing,
                           Optional AllowFormattingColumns As Object = Nothing, Optional AllowFormattingRows As Object = Nothing,
                           Optional AllowInsertingColumns As Object = Nothing, Optional AllowInsertingRows As Object = Nothing,
                           Optional AllowInsertingHyperlinks As Object = Nothing, Optional AllowDeletingColumns As Object = Nothing,
                           Optional AllowDeletingRows As Object = Nothing, Optional AllowSorting As Object = Nothing,
                           Optional AllowFiltering As Object = Nothing, Optional AllowUsingPivotTables As Object = Nothing)
            ' Only ProtectContents is set; the password and every Allow option are ignored,
            ' whereas Excel stores them and enforces them.
            ProtectContents = True
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
            ' Any password, or none, unprotects the sheet here; Excel raises an error when the
            ' sheet was protected with a different password.
            ProtectContents = False
        End Sub

        Friend Shared Function Key(r As Integer, c As Integer) As Long
            Return CLng(r) * (MaxColumns + 1) + c
        End Function

        ''' <summary>A format setting of a cell ("Interior.ColorIndex"), or unset when never given.</summary>
        Friend Function GetFormat(r As Integer, c As Integer, name As String, unset As Object) As Object
            For i As Integer = Styles.Count - 1 To 0 Step -1
                Dim e As FormatEntry = Styles(i)
                If r >= e.R1 AndAlso r <= e.R2 AndAlso c >= e.C1 AndAlso c <= e.C2 Then
                    If e.Name = name Then Return e.Value
                    If e.Name = "*" Then Return unset
                End If
            Next
            Return unset
        End Function

        ''' <summary>What the cell shows: its constant, or its formula's result (an error as Excel's CVErr number).</summary>
        Friend Function GetValue(r As Integer, c As Integer) As Object
            Dim v As Object = Result(r, c)
            If TypeOf v Is CellError Then Return CType(v, CellError).Code
            Return v
        End Function

        ''' <summary>The cell's constant, or its formula computed now (an error as a CellError).</summary>
        Friend Function Result(r As Integer, c As Integer) As Object
            Dim v As Object = Raw(r, c)
            If TypeOf v Is CellFormula Then
                Dim f As CellFormula = CType(v, CellFormula)
                If f.Version <> Changes Then
                    f.Result = Formula.Evaluate(Me, f.Text.Substring(1), r, c)
                    f.Version = Changes
                End If
                Return f.Result
            End If
            Return v
        End Function

        ''' <summary>Counts the changes to any cell, so a formula computes again only after one.</summary>
        Friend Shared Changes As Long = 1

        ''' <summary>What the cell holds: a constant, a CellFormula, or Nothing when blank.</summary>
        Friend Function Raw(r As Integer, c As Integer) As Object
            Dim v As Object = Nothing
            Cells_.TryGetValue(Key(r, c), v)
            Return v
        End Function

        ''' <summary>Stores a value as Excel takes a typed entry: a text starting with "=" is a formula,
        ''' one starting with an apostrophe is kept as the text after it, and a text that reads as a
        ''' number (or TRUE/FALSE) becomes that number, unless the cell is formatted as text ("@").</summary>
        Friend Sub Enter(r As Integer, c As Integer, v As Object)
            If TypeOf v Is String Then
                Dim t As String = CStr(v), d As Double
                If CStr(GetFormat(r, c, "NumberFormat", "General")) = "@" Then
                ElseIf t.StartsWith("'") Then
                    v = t.Substring(1)
                ElseIf t.Length > 1 AndAlso t.StartsWith("=") Then
                    v = New CellFormula(t)
                    ' A formula put in a table column fills the whole column, as Excel's calculated columns.
                    For Each lo As ListObject In ListObjects
                        Dim a As Range = lo.Range
                        If a IsNot Nothing AndAlso r > a.R1 AndAlso r <= a.R2 AndAlso c >= a.C1 AndAlso c <= a.C2 Then
                            For i As Integer = a.R1 + 1 To a.R2
                                If i <> r Then SetValue(i, c, New CellFormula(Formula.Shift(t, i - r)))
                            Next
                        End If
                    Next
                ElseIf ParseNumber(t, d) Then
                    v = d
                ElseIf ParseDate(t, v) Then
                ElseIf String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                    v = String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase)
                End If
            End If
            SetValue(r, c, v)
        End Sub

        ''' <summary>A text that Excel reads as a date or time (digits with / - or :, as "15/03/2026",
        ''' "3/15/2026 10:30:00 AM" or "15 Mar 2026" in the current culture).</summary>
        Friend Shared Function ParseDate(t As String, ByRef v As Object) As Boolean
            Dim d As Date
            If Not t.Any(Function(ch) Char.IsDigit(ch)) OrElse t.IndexOfAny("/-:".ToCharArray()) < 0 AndAlso Not Text.RegularExpressions.Regex.IsMatch(t, "^\s*\d{1,2}\s+[A-Za-z]{3,9}\s+\d{2,4}\s*$") Then Return False
            If t.Contains(" - ") OrElse Not Date.TryParse(t, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, d) Then Return False
            ' A time alone is a fraction of a day, on Excel's day 0.
            If Not t.Any(Function(ch) Char.IsLetter(ch) OrElse ch = "/"c OrElse ch = "-"c) Then d = Date.FromOADate(d.TimeOfDay.TotalDays)
            v = d
            Return True
        End Function

        ''' <summary>A text that Excel reads as a number: digits with sign, point, exponent or a trailing %.</summary>
        Friend Shared Function ParseNumber(t As String, ByRef d As Double) As Boolean
            t = t.Trim()
            If Not t.Any(Function(ch) Char.IsDigit(ch)) Then Return False
            Dim pct As Boolean = t.EndsWith("%")
            If pct Then t = t.Substring(0, t.Length - 1)
            If Not Double.TryParse(t, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d) Then Return False
            If pct Then d /= 100
            Return True
        End Function

        Friend Sub SetValue(r As Integer, c As Integer, v As Object)
            Changes += 1
            If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then
                Cells_.Remove(Key(r, c))
            Else
                Cells_(Key(r, c)) = v
            End If
        End Sub

        ''' <summary>Last filled row of column c (0 when none), for End(xlUp).</summary>
        Friend Function LastRow(c As Integer) As Integer
            Dim last As Integer = 0
            For Each k As Long In Cells_.Keys
                If k Mod (MaxColumns + 1) = c Then last = Math.Max(last, CInt(k \ (MaxColumns + 1)))
            Next
            Return last
        End Function

        Friend Function LastColumn(r As Integer) As Integer
            Dim last As Integer = 0
            For Each k As Long In Cells_.Keys
                If k \ (MaxColumns + 1) = r Then last = Math.Max(last, CInt(k Mod (MaxColumns + 1)))
            Next
            Return last
        End Function

        Friend ReadOnly Property ActiveCellRange As Range
            Get
                Return New Range(Me, ActiveRow, ActiveCol, ActiveRow, ActiveCol)
            End Get
        End Property
    End Class

    ''' <summary>Keeps named properties of a sheet, as Excel's CustomProperties do.</summary>
    Partial Public Class CustomProperties
        Implements IEnumerable
        Private ReadOnly mList As New List(Of CustomProperty)

        Public Function Add(Name As String, Value As Object) As CustomProperty
            Dim p As New CustomProperty With {.Name = Name, .Value = Value}
            mList.Add(p)
            Return p
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As CustomProperty
            Get
                If TypeOf Index Is String Then Return mList.Find(Function(p) p.Name = CStr(Index))
                Return mList(CInt(Index) - 1)
            End Get
        End Property

        Friend Sub Remove(p As CustomProperty)
            mList.Remove(p)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>The defined names of a sheet, each with the formula it refers to.</summary>
    Partial Public Class Names
        Inherits List(Of Name)
        Public Overloads Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing,
                                      Optional Visible As Object = Nothing, Optional MacroType As Object = Nothing,
                                      Optional ShortcutKey As Object = Nothing, Optional Category As Object = Nothing,
                                      Optional NameLocal As Object = Nothing, Optional RefersToLocal As Object = Nothing) As Name
            Dim n As New Name With {.Name = CStr(Name), .RefersTo = CStr(If(RefersTo, RefersToLocal))}
            MyBase.Add(n)
            Return n
        End Function
    End Class

    Partial Public Class Name
        Public Property Name As String
        Public Property RefersTo As String
    End Class

    ''' <summary>The tables of a sheet: each keeps its name and range.</summary>
    Partial Public Class ListObjects
        Inherits List(Of ListObject)
        Public Overloads Function Add(Optional SourceType As XlListObjectSourceType = XlListObjectSourceType.xlSrcRange,
                                      Optional Source As Object = Nothing, Optional LinkSource As Object = Nothing,
                                      Optional XlListObjectHasHeaders As XlYesNoGuess = XlYesNoGuess.xlGuess,
                                      Optional Destination As Object = Nothing) As ListObject
            ' XlListObjectHasHeaders and Destination are ignored; as Worksheet.Enter shows, the
            ' first row of Source is always treated as the header, while Excel follows the headers
            ' argument.
            Dim t As New ListObject With {.Range = CType(Source, Range), .Name = "Table" & (Count + 1)}
            MyBase.Add(t)
            Return t
        End Function
    End Class

    Partial Public Class ListObject
        Public Property Name As String
        Public Property Range As Range
    End Class

    Partial Public Class CustomProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

End Namespace
