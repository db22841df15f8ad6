Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Public Class SelectorPaneTests
    ''' <summary>
    ''' Ticks run on the message loop a modal dialog pumps while it blocks the caller. That is how a
    ''' test can act on a dialog its own call opened.
    ''' </summary>
    Private WithEvents mTimer As New Timer() With {.Interval = 100}
    ''' <summary>
    ''' The pending answer, set by OnOpen and run once by the next tick that finds a modal form.
    ''' </summary>
    Private mAnswer As Action(Of Form)

    ''' <summary>Runs answer on the first modal form (other than a message box) once it shows.</summary>
    Private Sub OnOpen(ByVal answer As Action(Of Form))
        mAnswer = answer
        ' The timer must start before the call that shows the dialog, since that call does not
        ' return until the dialog closes.
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        ' A copy of OpenForms is walked because the answer may close the form and change the
        ' collection. Message boxes are skipped because the host's own timer answers those.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.Modal AndAlso f.Visible AndAlso Not f.GetType().Name.Contains("MessageBox") Then
                ' The timer stops before answering, so a slow answer, or a dialog opened by it, is
                ' not answered twice.
                mTimer.Stop()
                mAnswer(f)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>A left click at x, y on the control, as the user's mouse gives it.</summary>
    Private Sub Click(ByVal c As Control, ByVal x As Integer, ByVal y As Integer)
        ' OnMouseDown is protected, so it is reached by reflection. It raises the control's
        ' MouseDown handlers with one left click at that point without moving the real cursor.
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    Private Function Charters() As Integer
        ' Comparing this count before and after a run shows whether the tool added exactly one
        ' charter sheet.
        Return App.ActiveWorkbook.Sheets.Cast(Of Excel.Worksheet).Count(Function(w) w.Name.StartsWith("Project Charter("))
    End Function

    <Fact>
    Public Sub SelectorOpensAndItsTileOpensTheTool()
        Dim before As Integer = Charters()
        Dim title As String = ""
        NewSheet({"x"})
        ' By DMAIC opens on page s01, whose top-left tile is the Project Charter template.
        OnOpen(Sub(f)
                   title = f.Text
                   ' The click point is given on imgRight but scaled from the form's width and
                   ' height.
                   Click(CType(f, MelriMex.frmSelector).imgRight, CInt(0.34 * f.Width), CInt(0.2 * f.Height))
                   f.Close()
               End Sub)
        MenuButton("By DMAIC").Execute()
        Assert.Equal("Tool Selector By DMAIC", title)
        Assert.Equal(before + 1, Charters())
        Assert.Equal("Project Name", CType(App.ActiveSheet, Excel.Worksheet).Cells(1, 1).Value)
    End Sub

    <Fact>
    Public Sub WorksheetManagerRenamesAndDeletesASheet()
        Dim ws As Excel.Worksheet = NewSheet({"x"})
        Dim old As String = ws.Name
        MenuButton("Worksheet Manager").Execute()
        ' The pane the button adds is the last in the add-in's collection.
        Dim pane As Microsoft.Office.Tools.CustomTaskPane = AddIn.CustomTaskPanes(AddIn.CustomTaskPanes.Count - 1)
        Dim pma As MelriMex.ucPMA = CType(pane.Control, MelriMex.ucPMA)
        ' The list is expected to show one entry per sheet in the workbook.
        Assert.Equal(App.ActiveWorkbook.Sheets.Count, pma.ListBox1.Items.Count)

        pma.ListBox1.SelectedItem = old
        OnOpen(Sub(f)
                   ' The rename prompt is answered by filling its first text box and pressing its
                   ' accept button.
                   f.Controls.OfType(Of TextBox).First().Text = "Renamed" & old
                   f.AcceptButton.PerformClick()
               End Sub)
        pma.butRename.PerformClick()
        Assert.Equal("Renamed" & old, ws.Name)
        Assert.Contains("Renamed" & old, pma.ListBox1.Items.Cast(Of String))

        pma.ListBox1.SelectedItem = ws.Name
        pma.butDelete.PerformClick()
        Assert.DoesNotContain(ws, App.ActiveWorkbook.Sheets.Cast(Of Excel.Worksheet))
        Assert.DoesNotContain("Renamed" & old, pma.ListBox1.Items.Cast(Of String))
        ' The pane is hidden so it stays out of later tests that share the one Excel.
        pane.Visible = False
    End Sub

    <Fact>
    Public Sub CallLastDialogReopensTheSavedTool()
        Dim ws As Excel.Worksheet = NewSheet({"x"})
        Dim before As Integer = Charters()
        ' A second sheet becomes active, so the tool can land next to ws only if the saved sheet
        ' name is used rather than the active sheet.
        NewSheet({"y"})
        ' SaveSetting stores these under the current user's Visual Basic settings key, where the
        ' button is expected to find the last tool and sheet.
        SaveSetting("ALDERIO", "LAST", "TOOL", "Project Charter")
        SaveSetting("ALDERIO", "LAST", "SHEET", ws.Name)
        MenuButton("Call Last Dialog").Execute()
        Assert.Equal(before + 1, Charters())
        ' The saved sheet was made active first, so the new sheet is added just before it.
        Dim res As Excel.Worksheet = App.ActiveSheet
        Assert.StartsWith("Project Charter(", res.Name)
        Assert.Equal(ws.Index - 1, res.Index)
    End Sub
End Class
