' Stand-in for Excel's charts (Microsoft.Office.Interop.Excel.Chart and its parts). Nothing is
' drawn: each chart keeps what the code sets (type, series, axes, titles, position, colours).
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The chart sheets of a workbook. Add makes a chart and makes it the active one.</summary>
    Partial Public Class Charts
        Implements IEnumerable
        Private ReadOnly mBook As Workbook
        Friend ReadOnly List As New List(Of Chart)

        Friend Sub New(book As Workbook)
            mBook = book
        End Sub

        ''' <summary>
        ''' Before, After and Count are ignored, so each call makes exactly one chart, whereas Excel
        ''' adds Count chart sheets at the position given.
        ''' </summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing,
                            Optional Count As Object = Nothing) As Chart
            Dim c As New Chart(mBook)
            List.Add(c)
            mBook.Application.ActiveChart = c
            Return c
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Chart
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class Chart
        Private ReadOnly mBook As Workbook
        Private ReadOnly mSeries As SeriesCollection
        Private ReadOnly mAxes As New Dictionary(Of Integer, Axis)
        Private ReadOnly mGroups As New List(Of ChartGroup)

        Friend ReadOnly Property Book As Workbook
            Get
                Return mBook
            End Get
        End Property

        Friend Sub New(book As Workbook)
            mBook = book
            mSeries = New SeriesCollection(Me)
            Legend = New Legend(Me)
        End Sub

        ''' <summary>The ChartObject that holds the chart once it sits on a sheet.</summary>
        Public Property Parent As Object
        Public Property ChartType As XlChartType = XlChartType.xlColumnClustered
        Public Property HasTitle As Boolean
        Public Property HasLegend As Boolean = True
        Public Property DisplayBlanksAs As XlDisplayBlanksAs = XlDisplayBlanksAs.xlNotPlotted
        Public Property PlotVisibleOnly As Boolean = True
        Public ReadOnly Property ChartTitle As New ChartTitle()
        Public ReadOnly Property Legend As Legend
        Public ReadOnly Property PlotArea As New ChartFormatArea()
        Public ReadOnly Property ChartArea As New ChartFormatArea()
        Public Property Name As String = ""

        Public Sub ApplyCustomType(ChartType As XlChartType, Optional TypeName As Object = Nothing)
            Me.ChartType = ChartType
        End Sub

        Public Function SeriesCollection(Optional Index As Object = Nothing) As Object
            If Index Is Nothing Then Return mSeries
            Return mSeries.Item(Index)
        End Function

        ''' <summary>
        ''' A missing axis is created on first request, while Excel raises an error for an axis the
        ''' chart lacks. With Type omitted, this returns one Axis stored as type 0 rather than
        ''' Excel's Axes collection.
        ''' </summary>
        Public Function Axes(Optional Type As Object = Nothing, Optional AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Object
            Dim k As Integer = CInt(Type) * 10 + CInt(AxisGroup)
            Dim a As Axis = Nothing
            If Not mAxes.TryGetValue(k, a) Then
                a = New Axis With {.Type = CType(CInt(Type), XlAxisType), .AxisGroup = AxisGroup}
                mAxes(k) = a
            End If
            Return a
        End Function

        Public Property HasAxis(Optional Index1 As Object = Nothing, Optional Index2 As Object = Nothing) As Object
            Get
                Return CType(Axes(Index1, If(Index2 Is Nothing, XlAxisGroup.xlPrimary, CType(CInt(Index2), XlAxisGroup))), Axis).Shown
            End Get
            Set(value As Object)
                CType(Axes(Index1, If(Index2 Is Nothing, XlAxisGroup.xlPrimary, CType(CInt(Index2), XlAxisGroup))), Axis).Shown = CBool(value)
            End Set
        End Property

        ''' <summary>The axes that the code has touched, for a listing.</summary>
        Public ReadOnly Property AxisList As IEnumerable(Of Axis)
            Get
                Return mAxes.Values
            End Get
        End Property

        ''' <summary>
        ''' Groups are created up to the index asked for, while Excel has one group per chart type
        ''' in use and fails on a higher index. With no index, this returns a plain list rather than
        ''' a ChartGroups collection.
        ''' </summary>
        Public Function ChartGroups(Optional Index As Object = Nothing) As Object
            Dim i As Integer = If(Index Is Nothing, 1, CInt(Index))
            Do While mGroups.Count < i
                mGroups.Add(New ChartGroup())
            Loop
            If Index Is Nothing Then Return mGroups
            Return mGroups(i - 1)
        End Function

        ''' <summary>Moves the chart onto the sheet named Name as an embedded chart; it stays active.</summary>
        Public Function Location(Where As XlChartLocation, Optional Name As Object = Nothing) As Chart
            mBook.Charts.List.Remove(Me)
            If Where = XlChartLocation.xlLocationAsObject Then
                Dim ws As Worksheet = CType(mBook.Sheets(CStr(Name)), Worksheet)
                CType(ws.ChartObjects(), ChartObjects).AddChart(Me)
                ws.Activate()
            End If
            mBook.Application.ActiveChart = Me
            Return Me
        End Function

        Public Sub Delete()
            mBook.Charts.List.Remove(Me)
            If TypeOf Parent Is ChartObject Then CType(Parent, ChartObject).Delete()
        End Sub

        Public Sub [Select](Optional Replace As Object = Nothing)
            mBook.Application.ActiveChart = Me
        End Sub

        Public Sub Activate()
            mBook.Application.ActiveChart = Me
        End Sub
    End Class

    Partial Public Class ChartObjects
        Implements IEnumerable
        Private ReadOnly mSheet As Worksheet
        Friend ReadOnly List As New List(Of ChartObject)

        Friend Sub New(ws As Worksheet)
            mSheet = ws
        End Sub

        Friend Sub AddChart(c As Chart)
            Dim o As New ChartObject(Me, c) With {.Name = "Chart " & (List.Count + 1)}
            c.Parent = o
            List.Add(o)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As ChartObject
            Get
                If TypeOf Index Is String Then Return List.Find(Function(o) o.Name = CStr(Index))
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Sub Delete()
            List.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class ChartObject
        Private ReadOnly mOwner As ChartObjects
        Friend Sub New(owner As ChartObjects, c As Chart)
            mOwner = owner
            Chart = c
        End Sub
        Public ReadOnly Property Chart As Chart
        Public Property Name As String
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double = 360
        Public Property Height As Double = 216
        Public Property Locked As Boolean = True
        Public Sub Delete()
            mOwner.List.Remove(Me)
        End Sub
        Public Sub [Select](Optional Replace As Object = Nothing)
            Chart.Activate()
        End Sub
    End Class

    Partial Public Class SeriesCollection
        Implements IEnumerable
        Private ReadOnly mChart As Chart
        Friend ReadOnly Property Chart As Chart
            Get
                Return mChart
            End Get
        End Property
        Friend ReadOnly List As New List(Of Series)

        Friend Sub New(c As Chart)
            mChart = c
        End Sub

        Public Function NewSeries() As Series
            Dim s As New Series(Me) With {.Name = "Series" & (List.Count + 1), .ChartType = mChart.ChartType}
            List.Add(s)
            Return s
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Series
            Get
                If TypeOf Index Is String Then Return List.Find(Function(s) s.Name = CStr(Index))
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class Series
        Private ReadOnly mOwner As SeriesCollection
        Private ReadOnly mPoints As New Dictionary(Of Integer, Point)

        Friend Sub New(owner As SeriesCollection)
            mOwner = owner
        End Sub

        Public Property Name As Object
        ''' <summary>
        ''' Values and XValues read back whatever was assigned (a range, a reference text or an
        ''' array), whereas Excel reads them back as an array of numbers; here ValueList and
        ''' XValueList do that conversion instead.
        ''' </summary>
        Public Property Values As Object
        Public Property XValues As Object
        Public Property ChartType As XlChartType
        Public Property AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary
        Public Property MarkerStyle As XlMarkerStyle = XlMarkerStyle.xlMarkerStyleAutomatic
        Public Property MarkerSize As Integer = 5
        Public Property MarkerBackgroundColorIndex As Object
        Public Property MarkerForegroundColorIndex As Object
        Public Property MarkerBackgroundColor As Object
        Public Property MarkerForegroundColor As Object
        Public Property Smooth As Boolean
        Public Property HasDataLabels As Boolean
        ''' <summary>False once its legend entry is deleted.</summary>
        Public Property InLegend As Boolean = True
        Friend ReadOnly LegendFont As New Font()
        Public ReadOnly Property Border As New Border()
        Public ReadOnly Property Interior As New Interior()
        Public ReadOnly Property Format As New ChartFormat()

        ''' <summary>
        ''' A point is created when first indexed, and with no index only the points already touched
        ''' come back. Excel's Points covers every plotted point and rejects an index past the last.
        ''' </summary>
        Public Function Points(Optional Index As Object = Nothing) As Object
            If Index Is Nothing Then Return mPoints.Values
            Dim p As Point = Nothing
            If Not mPoints.TryGetValue(CInt(Index), p) Then
                p = New Point()
                mPoints(CInt(Index)) = p
            End If
            Return p
        End Function

        ''' <summary>What the labels show, as ApplyDataLabels last set it.</summary>
        Public Property DataLabelsShow As DataLabelOptions

        ''' <summary>
        ''' Type, LegendKey, AutoText, HasLeaderLines and ShowBubbleSize are ignored, and labels are
        ''' always switched on, whereas in Excel a Type of xlDataLabelsShowNone removes them.
        ''' </summary>
        Public Function ApplyDataLabels(Optional Type As Object = Nothing, Optional LegendKey As Object = Nothing,
                                        Optional AutoText As Object = Nothing, Optional HasLeaderLines As Object = Nothing,
                                        Optional ShowSeriesName As Object = Nothing, Optional ShowCategoryName As Object = Nothing,
                                        Optional ShowValue As Object = Nothing, Optional ShowPercentage As Object = Nothing,
                                        Optional ShowBubbleSize As Object = Nothing, Optional Separator As Object = Nothing) As Object
            HasDataLabels = True
            DataLabelsShow = New DataLabelOptions(ShowSeriesName, ShowCategoryName, ShowValue, ShowPercentage, Separator)
            Return True
        End Function

        Public Sub Delete()
            mOwner.List.Remove(Me)
        End Sub

        ''' <summary>The numbers the series plots: its Values, read from a range where it is one.</summary>
        Public Function ValueList() As Double()
            Return ToDoubles(Source(Values))
        End Function

        Public Function XValueList() As Double()
            Return ToDoubles(Source(XValues))
        End Function

        ''' <summary>The range a reference text stands for: "='Sheet'!Name" (a defined name of that
        ''' sheet) or "=Sheet!$A$1:$A$9"; other values as they are.</summary>
        Private Function Source(v As Object) As Object
            If Not TypeOf v Is String OrElse Not CStr(v).StartsWith("=") OrElse CStr(v).StartsWith("={") Then Return v
            Dim t As String = CStr(v).Substring(1)
            Dim bang As Integer = t.LastIndexOf("!"c)
            If bang < 0 Then Return v
            Dim sheetName As String = t.Substring(0, bang).Trim("'"c), ref As String = t.Substring(bang + 1)
            Dim ws As Worksheet = mOwner.Chart.Book.Sheets.List.Find(Function(w) String.Equals(w.Name, sheetName, StringComparison.OrdinalIgnoreCase))
            If ws Is Nothing Then Return v
            Dim n As Name = ws.Names.Find(Function(x) String.Equals(x.Name, ref, StringComparison.OrdinalIgnoreCase))
            If n IsNot Nothing Then Return Formula.EvaluateReference(ws, n.RefersTo)
            Try
                Return ws.Range(ref)
            Catch ex As System.Runtime.InteropServices.COMException
                Return v
            End Try
        End Function

        Friend Shared Function ToDoubles(v As Object) As Double()
            If TypeOf v Is Range Then v = CType(v, Range).Value2
            Dim list As New List(Of Double)
            If TypeOf v Is String AndAlso CStr(v).StartsWith("={") Then
                ' An array constant such as "={0,1}", as Excel takes it for Values and XValues.
                For Each part As String In CStr(v).Trim("="c, "{"c, "}"c).Split(","c, ";"c)
                    Dim d As Double
                    If Double.TryParse(part, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then list.Add(d)
                Next
                Return list.ToArray()
            End If
            If TypeOf v Is Array Then
                For Each x As Object In CType(v, Array)
                    ' An error value (#N/A) is a gap, as Excel plots it.
                    If TypeOf x Is Integer AndAlso CInt(x) <= CellError.NA.Code Then Continue For
                    If x IsNot Nothing AndAlso IsNumeric(x) Then list.Add(CDbl(x))
                Next
            ElseIf v IsNot Nothing AndAlso IsNumeric(v) AndAlso Not (TypeOf v Is Integer AndAlso CInt(v) <= CellError.NA.Code) Then
                list.Add(CDbl(v))
            End If
            Return list.ToArray()
        End Function
    End Class

    Partial Public Class Point
        Public Property HasDataLabel As Boolean
        Public Property MarkerStyle As Object
        Public Property MarkerSize As Object
        Public Property MarkerBackgroundColorIndex As Object
        Public Property MarkerForegroundColorIndex As Object
        Public ReadOnly Property DataLabel As New DataLabel()
        Public ReadOnly Property Border As New Border()
        Public ReadOnly Property Interior As New Interior()
        Public ReadOnly Property Format As New ChartFormat()
        Public Property DataLabelShow As DataLabelOptions
        Public Function ApplyDataLabels(Optional Type As Object = Nothing, Optional LegendKey As Object = Nothing,
                                        Optional AutoText As Object = Nothing, Optional HasLeaderLines As Object = Nothing,
                                        Optional ShowSeriesName As Object = Nothing, Optional ShowCategoryName As Object = Nothing,
                                        Optional ShowValue As Object = Nothing, Optional ShowPercentage As Object = Nothing,
                                        Optional ShowBubbleSize As Object = Nothing, Optional Separator As Object = Nothing) As Object
            HasDataLabel = True
            DataLabelShow = New DataLabelOptions(ShowSeriesName, ShowCategoryName, ShowValue, ShowPercentage, Separator)
            Return True
        End Function
    End Class

    ''' <summary>The parts a data label shows (Excel's defaults when not given: the value only).</summary>
    Partial Public Class DataLabelOptions
        Public ReadOnly ShowSeriesName As Boolean, ShowCategoryName As Boolean, ShowValue As Boolean, ShowPercentage As Boolean
        Public ReadOnly Separator As String
        Friend Sub New(seriesName As Object, categoryName As Object, value As Object, percentage As Object, sep As Object)
            ShowSeriesName = seriesName IsNot Nothing AndAlso CBool(seriesName)
            ShowCategoryName = categoryName IsNot Nothing AndAlso CBool(categoryName)
            ShowValue = value Is Nothing OrElse CBool(value)
            ShowPercentage = percentage IsNot Nothing AndAlso CBool(percentage)
            Separator = If(sep Is Nothing, ", ", CStr(sep))
        End Sub
    End Class

    Partial Public Class DataLabel
        Public Property Text As Object
        Public Property Caption As Object
        Public Property Position As Object
        Public Property Orientation As Object
        Public Property NumberFormat As Object
        Public ReadOnly Property Font As New Font()
        ''' <summary>
        ''' Start and Length are ignored, so the whole label is addressed, whereas Excel returns
        ''' only that span of characters.
        ''' </summary>
        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Get
                Return New Characters(Me)
            End Get
        End Property
    End Class

    Partial Public Class Axis
        Public Property Type As XlAxisType
        Public Property AxisGroup As XlAxisGroup
        Public Property Shown As Boolean = True
        Public Property HasTitle As Boolean
        Public ReadOnly Property AxisTitle As New ChartTitle()
        Public Property MinimumScale As Double
        Public Property MaximumScale As Double
        Public Property MinimumScaleIsAuto As Boolean = True
        Public Property MaximumScaleIsAuto As Boolean = True
        Public Property MajorUnit As Double
        Public Property MinorUnit As Double
        Public Property MajorTickMark As XlTickMark = XlTickMark.xlTickMarkOutside
        Public Property MinorTickMark As XlTickMark = XlTickMark.xlTickMarkNone
        Public Property TickLabelPosition As XlTickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNextToAxis
        Public Property HasMajorGridlines As Boolean
        Public Property HasMinorGridlines As Boolean
        Public Property CrossesAt As Double
        Public Property Crosses As Object
        Public Property ReversePlotOrder As Boolean
        Public ReadOnly Property TickLabels As New TickLabels()
        Public ReadOnly Property Border As New Border()
        Public ReadOnly Property Format As New ChartFormat()
    End Class

    Partial Public Class TickLabels
        Public Property NumberFormat As Object
        Public Property Orientation As Object
        Public Property Offset As Object
        Public ReadOnly Property Font As New Font()
    End Class

    Partial Public Class ChartTitle
        Private mText As String = ""
        Public Property Text As String
            Get
                Return mText
            End Get
            Set(value As String)
                mText = value
            End Set
        End Property
        Public Property Caption As String
            Get
                Return mText
            End Get
            Set(value As String)
                mText = value
            End Set
        End Property
        ''' <summary>
        ''' Start and Length are ignored here too, unlike Excel, which returns only that span of the
        ''' title.
        ''' </summary>
        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Get
                Return New Characters(Me)
            End Get
        End Property
        Public ReadOnly Property Font As New Font()
        Public Property Orientation As Object
        Public Property Left As Double
        Public Property Top As Double
    End Class

    ''' <summary>The legend: one entry for each series not taken out of it, in series order, so
    ''' that deleting an entry moves the later ones up, as in Excel.</summary>
    Partial Public Class Legend
        Private ReadOnly mChart As Chart
        Friend Sub New(c As Chart)
            mChart = c
        End Sub
        Public Property Position As XlLegendPosition = XlLegendPosition.xlLegendPositionRight
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property Border As New Border()
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        ''' <summary>
        ''' With no index, this returns a plain list of entries rather than Excel's LegendEntries
        ''' collection.
        ''' </summary>
        Public Function LegendEntries(Optional Index As Object = Nothing) As Object
            Dim shown As List(Of Series) = CType(mChart.SeriesCollection(), SeriesCollection).List.FindAll(Function(x) x.InLegend)
            If Index Is Nothing Then Return shown.ConvertAll(Function(x) New LegendEntry(x))
            Return New LegendEntry(shown(CInt(Index) - 1))
        End Function
    End Class

    ''' <summary>A legend entry: its key shows its series' line and marker.</summary>
    Partial Public Class LegendEntry
        Private ReadOnly mSeries As Series
        Friend Sub New(s As Series)
            mSeries = s
        End Sub
        Public ReadOnly Property Font As Font
            Get
                Return mSeries.LegendFont
            End Get
        End Property
        Public ReadOnly Property LegendKey As ChartFormatArea
            Get
                Return New ChartFormatArea(mSeries.Border, mSeries.Interior)
            End Get
        End Property
        Public Sub Delete()
            mSeries.InLegend = False
        End Sub
    End Class

    ''' <summary>A chart's plot or chart area, or a legend key: size and colours as set.</summary>
    Partial Public Class ChartFormatArea
        Public Sub New()
            Me.New(New Border(), New Interior())
        End Sub
        Friend Sub New(b As Border, i As Interior)
            Border = b
            Interior = i
        End Sub
        Public ReadOnly Property Border As Border
        Public ReadOnly Property Interior As Interior
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property Format As New ChartFormat()
        Public Property AutoScaleFont As Object
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property InsideLeft As Double
        Public Property InsideTop As Double
        Public Property InsideWidth As Double
        Public Property InsideHeight As Double
        Public Property MarkerStyle As Object
        Public Property MarkerSize As Object
        Public Property MarkerBackgroundColorIndex As Object
        Public Property MarkerForegroundColorIndex As Object
    End Class

    Partial Public Class ChartFormat
        Public ReadOnly Property Fill As New Microsoft.Office.Core.FillFormat()
        Public ReadOnly Property Line As New Microsoft.Office.Core.LineFormat()
    End Class

    Partial Public Class ChartGroup
        Public Property GapWidth As Integer = 150
        Public Property Overlap As Integer
        Public Property VaryByCategories As Boolean
    End Class

End Namespace
