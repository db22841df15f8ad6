Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Statistics menu's tools, each through frmDialog as the menu opens it: the dialog is built
''' for the caption, its inputs are set by control name, Submit is pressed, and the result sheet
''' the tool wrote is read.
''' </summary>
Public Class DialogStatisticsTests

    ''' <summary>Opens the dialog of a caption on the active sheet, sets name=value inputs (check
    ''' boxes true/false, combo boxes by item text, tab1/tab2 by index) and presses Submit.</summary>
    Private Function Submit(ByVal caption As String, ByVal ParamArray inputs() As String) As Form
        Dim f As New MelriMex.frmDialog
        f.PassformName = caption
        f.Show()
        For Each pair As String In inputs
            Dim k As Integer = pair.IndexOf("="c)
            Dim c As Control = f.Controls.Find(pair.Substring(0, k), True)(0)
            Dim value As String = pair.Substring(k + 1)
            If TypeOf c Is CheckBox Then
                CType(c, CheckBox).Checked = Boolean.Parse(value)
            ElseIf TypeOf c Is ComboBox Then
                CType(c, ComboBox).SelectedIndex = CType(c, ComboBox).FindStringExact(value)
            ElseIf TypeOf c Is TabControl Then
                CType(c, TabControl).SelectedIndex = Integer.Parse(value)
            Else
                c.Text = value
            End If
        Next
        Messages.Clear()
        CType(f.Controls.Find("butSubmit", True)(0), Button).PerformClick()
        Return f
    End Function

    ''' <summary>The newest result sheet the tool wrote: prefix(n) with the highest n.</summary>
    Private Function Result(ByVal prefix As String) As Excel.Worksheet
        Dim best As Excel.Worksheet = Nothing, bestN As Integer = 0
        For Each ws As Excel.Worksheet In App.ActiveWorkbook.Sheets
            If ws.Name.StartsWith(prefix & "(") AndAlso CInt(ws.Name.Substring(prefix.Length + 1).TrimEnd(")"c)) > bestN Then
                best = ws : bestN = CInt(ws.Name.Substring(prefix.Length + 1).TrimEnd(")"c))
            End If
        Next
        Return best
    End Function

    ''' <summary>The value offset columns right of the first cell of ws whose text is label.</summary>
    Private Function ValueBeside(ByVal ws As Excel.Worksheet, ByVal label As String, Optional ByVal offset As Integer = 1) As Object
        For r As Integer = 1 To 80
            For c As Integer = 1 To 20
                If CStr(ws.Cells(r, c).Value) = label Then Return ws.Cells(r, c + offset).Value
            Next
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub DescriptiveStatistics()
        NewColumns({"Weight"}, New Double() {2, 4, 4, 4, 5, 5, 7, 9})
        Submit("Descriptive Statistics", "txtc1=A   - Weight")
        Dim res As Excel.Worksheet = Result("DSTAT")
        Assert.Equal(5.0, CDbl(ValueBeside(res, "Mean")))
        Assert.Equal(8.0, CDbl(ValueBeside(res, "Count")))
    End Sub

    <Fact>
    Public Sub AnEmptyCompulsoryColumnIsRefusedAndTheDialogStaysOpen()
        NewColumns({"Weight"}, New Double() {2, 4, 4})
        Dim f As Form = Submit("Descriptive Statistics")
        Assert.Equal({"Select data column for 'Variable'"}, Messages)
        Assert.True(f.Visible)
        f.Close()
    End Sub

End Class
