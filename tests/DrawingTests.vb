Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Drawing commands are run through MenuButton(...).Execute or the toolbar task pane, and each test
''' checks the cells, shapes, sheet names and charts they leave behind.
''' </summary>
Public Class DrawingTests

    Private Shared Sub ClickToolbar(ByVal bar As MelriMex.ucToolbar, ByVal index As Integer)
        ' Buttons are found by their Tag, which holds the button's number in the toolbar, not its
        ' place among Controls. First throws if no button has that Tag.
        bar.Controls.OfType(Of System.Windows.Forms.Button).First(Function(b) CInt(b.Tag) = index).PerformClick()
    End Sub

    <Fact>
    Public Sub NewMapWritesItsSettings()
        NewSheet({"x"})
        MenuButton("New Map").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        ' The map's settings go in I1 to I3. The last test shows I1 switches drawing as you type,
        ' and I2 and I3 give new shapes' height and width in steps of A1's width.
        Assert.StartsWith("Map(", ws.Name)
        Assert.Equal("On", ws.Range("I1").Value)
        Assert.Equal("4", ws.Range("I2").Value)
        Assert.Equal("6", ws.Range("I3").Value)
    End Sub

    <Fact>
    Public Sub ToolbarButtonDrawsAtTheActiveCellAndColourButtonRecolours()
        Dim ws As Excel.Worksheet = NewSheet({"x"})
        MenuButton("Toolbar").Execute()
        ' The pane just opened is the last one in CustomTaskPanes.
        Dim pane As Microsoft.Office.Tools.CustomTaskPane = AddIn.CustomTaskPanes(AddIn.CustomTaskPanes.Count - 1)
        Dim bar As MelriMex.ucToolbar = pane.Control
        Assert.True(pane.Visible)
        Assert.Equal(66, bar.Controls.OfType(Of System.Windows.Forms.Button).Count())
        ws.Range("C5").Select()
        ClickToolbar(bar, 0)
        Dim s As Excel.Shape = ws.Shapes(1)
        ' Shape sizes are multiples of column A's width: with the default settings 4 and 6, the
        ' shape is 6 steps wide and 4 high.
        Dim stepwidth As Single = ws.Cells(1, 1).Width
        Assert.Equal(MsoAutoShapeType.msoShapeFlowchartProcess, s.AutoShapeType)
        Assert.Equal(CDbl(ws.Range("C5").Left), CDbl(s.Left), 0.001)
        Assert.Equal(CDbl(ws.Range("C5").Top), CDbl(s.Top), 0.001)
        Assert.Equal(CDbl(stepwidth * 6), CDbl(s.Width), 0.001)
        Assert.Equal(CDbl(stepwidth * 4), CDbl(s.Height), 0.001)
        ' A new symbol starts with a white fill. The colour button acts on the selected shape, so
        ' the shape is selected first.
        Assert.Equal(RGB(255, 255, 255), s.Fill.ForeColor.RGB)
        s.Select()
        ClickToolbar(bar, 55)
        Assert.Equal(RGB(153, 204, 255), s.Fill.ForeColor.RGB)
    End Sub

    <Fact>
    Public Sub ToolbarValueStreamButtonDrawsItsSymbol()
        Dim ws As Excel.Worksheet = NewSheet({"x"})
        MenuButton("Toolbar").Execute()
        Dim bar As MelriMex.ucToolbar = AddIn.CustomTaskPanes(AddIn.CustomTaskPanes.Count - 1).Control
        ws.Range("B2").Select()
        ClickToolbar(bar, 51)
        Dim s As Excel.Shape = ws.Shapes(1)
        Assert.Equal(MsoAutoShapeType.msoShapeExplosion1, s.AutoShapeType)
        Assert.Equal(CDbl(ws.Range("B2").Left), CDbl(s.Left), 0.001)
    End Sub

    <Fact>
    Public Sub ToolbarColourWithNoShapeSelectedAsksForOne()
        Dim ws As Excel.Worksheet = NewSheet({"x"})
        MenuButton("Toolbar").Execute()
        Dim bar As MelriMex.ucToolbar = AddIn.CustomTaskPanes(AddIn.CustomTaskPanes.Count - 1).Control
        ws.Range("B2").Select()
        ' Messages is cleared so that Contains sees only what this click reports.
        Messages.Clear()
        ClickToolbar(bar, 56)
        Assert.Contains("Select a valid shape first", Messages)
        Assert.Equal(0, ws.Shapes.Count)
    End Sub

    <Fact>
    Public Sub MindMapTextBelowANodeAddsAChild()
        NewSheet({"x"})
        MenuButton("Mind Mapping").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        ' Typing under the Title node, at row 11 in column 4, turns the text into a child at row
        ' 10, column 5. The typed cell is cleared, and the new node is recorded in A2 as
        ' #101#Idea.
        ws.Cells(11, 4).Value = "Idea"
        Assert.Equal("#101#Idea", ws.Cells(2, 1).Value)
        Assert.Equal("Title", ws.Cells(10, 4).Value)
        Assert.Equal("Idea", ws.Cells(10, 5).Value)
        Assert.Null(ws.Cells(11, 4).Value)
    End Sub

    <Fact>
    Public Sub FishboneDrawsSixBonesOnTheProblem()
        NewSheet({"x"})
        MenuButton("Fishbone").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        Dim bones() As String = {"Measurement", "Material", "Method", "Machine", "Manpower", "Environment"}
        Assert.Equal("Problem", ws.Cells(17, 4).Value)
        For i As Integer = 0 To 5
            ' The six bones sit three rows apart in column 5, from row 10 to row 25.
            Assert.Equal(bones(i), ws.Cells(10 + 3 * i, 5).Value)
        Next
    End Sub

    <Fact>
    Public Sub FishboneHashBelowABoneDeletesIt()
        NewSheet({"x"})
        MenuButton("Fishbone").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        ' A # under Measurement, at row 10, removes it. Material moves up into row 10 and into A2.
        ws.Cells(11, 5).Value = "#"
        Assert.Equal("Material", ws.Cells(10, 5).Value)
        Assert.Equal("#102#Material", ws.Cells(2, 1).Value)
        ' Column A, counted from A1 down to its last filled cell before a gap, holds six entries
        ' once one bone is gone.
        Assert.Equal(6, ws.Range("A1", ws.Range("A1").End(Excel.XlDirection.xlDown)).Rows.Count)
    End Sub

    <Fact>
    Public Sub FiveWhysRenamesTheTitleAndHeadsTheWhys()
        NewSheet({"x"})
        MenuButton("5 Whys").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        Assert.Equal("#1#Problem", ws.Cells(1, 1).Value)
        Assert.Equal("Problem", ws.Cells(10, 4).Value)
        For i As Integer = 1 To 5
            ' The five Why headings run along row 5, from column 5 to column 9.
            Assert.Equal("Why " & i, ws.Cells(5, 4 + i).Value)
        Next
    End Sub

    <Fact>
    Public Sub GanttChartLaysOutTheTaskAndItsBars()
        NewSheet({"x"})
        MenuButton("Gantt Chart").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        Assert.StartsWith("Gantt(", ws.Name)
        Assert.Equal("Task 1", ws.Cells(2, 2).Value)
        Assert.Equal(Today, ws.Cells(2, 3).Value)
        Assert.Equal(1, CInt(ws.Cells(2, 4).Value))
        Dim co As Excel.ChartObject = ws.ChartObjects(1)
        Dim names() As String = {"Start", "GC", "GR", "M", "SC", "SR"}
        Dim ranges() As String = {"GCStart", "GCGC", "GCGR", "GCM", "GCSC", "GCSR"}
        For i As Integer = 0 To 5
            Dim ser As Excel.Series = co.Chart.SeriesCollection(i + 1)
            Assert.Equal(names(i), ser.Name)
            ' Each series' values refer by name to a range on the Gantt sheet, quoted because the
            ' sheet name contains brackets.
            Assert.Equal("='" & ws.Name & "'!" & ranges(i), ser.Values)
        Next
        ' The chart is placed from column P onward.
        Assert.Equal(CDbl(ws.Cells(1, 16).Left), CDbl(co.Left), 0.001)
    End Sub

    <Fact>
    Public Sub TypingPrefixOnAMapDrawsItsSymbolWhileDrawAsYouTypeIsOn()
        NewSheet({"x"})
        MenuButton("New Map").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        Dim stepwidth As Single = ws.Cells(1, 1).Width
        ' Height 3 and width 5 replace the defaults 4 and 6 before typing.
        ws.Range("I2").Value = 3
        ws.Range("I3").Value = 5
        ' A p> prefix draws a process box and ?> draws a decision. The text after the prefix
        ' becomes the shape's text, and the cell is emptied.
        ws.Range("C5").Value = "p>Mix"
        ws.Range("C12").Value = "?>Pass?"
        Dim p As Excel.Shape = ws.Shapes(1), d As Excel.Shape = ws.Shapes(2)
        Assert.Equal(MsoAutoShapeType.msoShapeFlowchartProcess, p.AutoShapeType)
        Assert.Equal("Mix", p.TextFrame.Characters.Text)
        Assert.Equal(CDbl(ws.Range("C5").Left), CDbl(p.Left), 0.001)
        Assert.Equal(CDbl(ws.Range("C5").Top), CDbl(p.Top), 0.001)
        Assert.Equal(CDbl(stepwidth * 5), CDbl(p.Width), 0.001)
        Assert.Equal(CDbl(stepwidth * 3), CDbl(p.Height), 0.001)
        Assert.Null(ws.Range("C5").Value)
        Assert.Equal(MsoAutoShapeType.msoShapeFlowchartDecision, d.AutoShapeType)
        Assert.Equal("Pass?", d.TextFrame.Characters.Text)
        Assert.Equal(CDbl(ws.Range("C12").Top), CDbl(d.Top), 0.001)
        Assert.Equal(CDbl(stepwidth * 5), CDbl(d.Width), 0.001)
        Dim n As Integer = ws.Shapes.Count
        ' With I1 Off, the typed text stays in the cell and no shape is added.
        ws.Range("I1").Value = "Off"
        ws.Range("C20").Value = "p>Mix"
        Assert.Equal(n, ws.Shapes.Count)
        Assert.Equal("p>Mix", ws.Range("C20").Value)
    End Sub
End Class
