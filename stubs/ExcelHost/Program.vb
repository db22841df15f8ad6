' Stand-in for Excel as the add-in's host: one short console program that does the host's part.
' ExcelHost data.csv ["menu caption" outdir [control=value ...]]
' Opens data.csv as the first sheet (row 1 = column names), loads the add-in (start-up: licence
' check and menu), clicks the menu button with that caption, and when the tool returns writes every
' sheet to outdir as CSV, with a text list of each sheet's charts and shapes; then unloads the
' add-in. Given control=value pairs, it types them into the dialog the tool opens, as a user
' would, and presses the dialog's Submit button. With no caption it prints the menu tree.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel


    Public Module Program

        <STAThread>
        Public Function Main(args As String()) As Integer
            If args.Length < 1 Then
                Console.Error.WriteLine("usage: ExcelHost data.csv [""menu caption"" outdir [control=value ...]]")
                Return 2
            End If
            Dim app As New Excel.Application()
            Dim wb As Excel.Workbook = app.Workbooks.Add()
            OpenCsv(wb, args(0))

            Dim addIn As New MelriMex.ThisAddIn(app)
            addIn.OnStartup()
            Dim aldeRio As CommandBarControl = app.CommandBars.ActiveMenuBar.FindControl(Type:=MsoControlType.msoControlPopup, Tag:="AldeRioMenu", Recursive:=True)
            If args.Length < 2 Then
                PrintMenu(aldeRio, 0)
                addIn.OnShutdown()
                Return 0
            End If

            Dim button As CommandBarButton = FindButton(CType(aldeRio, CommandBarPopup).Controls, args(1))
            If button Is Nothing Then
                Console.Error.WriteLine("no menu item: " & args(1))
                Return 1
            End If
            Dim inputs As New List(Of String)
            For i As Integer = 3 To args.Length - 1
                inputs.Add(args(i))
            Next
            If inputs.Count > 0 Then
                Dim t As New Timer() With {.Interval = 200}
                Dim submitted As Boolean = False, answered As Boolean = False
                ' As a user: fill the dialog and submit; answer every open message box first (its text
                ' goes to standard error); a dialog still open after a message (a refused input) is
                ' closed only when no message box is left.
                AddHandler t.Tick, Sub()
                                       Dim boxes As Boolean = False
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If f.GetType().Name.Contains("MessageBox") Then
                                               Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                               Console.Error.WriteLine("message: " & If(text IsNot Nothing, CStr(text.GetValue(f)), f.Text))
                                               f.DialogResult = DialogResult.OK
                                               f.Close()
                                               answered = True
                                               boxes = True
                                           End If
                                       Next
                                       If boxes Then Return
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If f.Modal AndAlso Not submitted Then
                                               submitted = True
                                               Dim dialog As Form = f
                                               f.BeginInvoke(New Action(Sub() FillAndSubmit(dialog, inputs)))
                                               Exit For
                                           ElseIf f.Modal AndAlso answered Then
                                               f.Close()
                                               Exit For
                                           End If
                                       Next
                                   End Sub
                t.Start()
            End If
            button.Execute()

            Dim outDir As String = If(args.Length > 2, args(2), "out")
            Directory.CreateDirectory(outDir)
            For Each ws As Excel.Worksheet In wb.Sheets
                WriteSheet(ws, outDir)
            Next
            addIn.OnShutdown()
            Return 0
        End Function

        Private Sub OpenCsv(wb As Excel.Workbook, path As String)
            Dim ws As Excel.Worksheet = CType(wb.Sheets.Add(), Excel.Worksheet)
            ws.Name = System.IO.Path.GetFileNameWithoutExtension(path)
            Dim r As Integer = 0
            For Each line As String In File.ReadAllLines(path)
                r += 1
                Dim c As Integer = 0
                For Each field As String In SplitCsv(line)
                    c += 1
                    Dim d As Double
                    ' Only rows after the first are turned into numbers, while Excel, opening a
                    ' CSV, converts numeric text in every row, the first row included.
                    If r > 1 AndAlso Double.TryParse(field, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                        ws.Cells(r, c) = d
                    ElseIf field <> "" Then
                        ws.Cells(r, c) = field
                    End If
                Next
            Next
        End Sub

        Private Function SplitCsv(line As String) As List(Of String)
            Dim fields As New List(Of String)
            Dim cur As New Text.StringBuilder()
            Dim quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim ch As Char = line(i)
                If quoted Then
                    If ch = """"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        cur.Append(""""c) : i += 1
                    ElseIf ch = """"c Then
                        quoted = False
                    Else
                        cur.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    quoted = True
                ElseIf ch = ","c Then
                    fields.Add(cur.ToString()) : cur.Clear()
                Else
                    cur.Append(ch)
                End If
            Next
            fields.Add(cur.ToString())
            Return fields
        End Function

        Private Function FindButton(controls As CommandBarControls, caption As String) As CommandBarButton
            For Each c As CommandBarControl In controls
                If Not c.Visible Then Continue For
                If TypeOf c Is CommandBarButton AndAlso c.Caption = caption Then Return CType(c, CommandBarButton)
                If TypeOf c Is CommandBarPopup Then
                    Dim b As CommandBarButton = FindButton(CType(c, CommandBarPopup).Controls, caption)
                    If b IsNot Nothing Then Return b
                End If
            Next
            Return Nothing
        End Function

        Private Sub PrintMenu(c As CommandBarControl, depth As Integer)
            If Not c.Visible Then Return
            Console.WriteLine(New String(" "c, depth * 2) & c.Caption)
            If TypeOf c Is CommandBarPopup Then
                For Each child As CommandBarControl In CType(c, CommandBarPopup).Controls
                    PrintMenu(child, depth + 1)
                Next
            End If
        End Sub

        ''' <summary>Sets each named control (name=value, or name=true/false for a check box,
        ''' lbName=item to select a list item, imgName=x,y to click a picture there) and presses Submit
        ''' (or the button named by submit=; submit=close closes the window instead).</summary>
        Private Sub FillAndSubmit(f As Form, inputs As List(Of String))
            Dim submit As String = "butSubmit"
            For Each pair As String In inputs
                Dim k As Integer = pair.IndexOf("="c)
                Dim name As String = pair.Substring(0, k), value As String = pair.Substring(k + 1)
                If name = "submit" Then submit = value : Continue For
                Dim found() As Control = f.Controls.Find(name, True)
                If found.Length = 0 Then
                    Console.Error.WriteLine("no control: " & name)
                    Continue For
                End If
                Dim c As Control = found(0)
                If TypeOf c Is CheckBox Then
                    CType(c, CheckBox).Checked = Boolean.Parse(value)
                ElseIf TypeOf c Is RadioButton Then
                    CType(c, RadioButton).Checked = Boolean.Parse(value)
                ElseIf TypeOf c Is ComboBox Then
                    Dim cb As ComboBox = CType(c, ComboBox)
                    Dim idx As Integer = cb.FindStringExact(value)
                    If idx >= 0 Then cb.SelectedIndex = idx Else cb.Text = value
                ElseIf TypeOf c Is ListBox Then
                    Dim lb As ListBox = CType(c, ListBox)
                    lb.SelectedIndex = lb.FindStringExact(value)
                ElseIf TypeOf c Is TabControl Then
                    CType(c, TabControl).SelectedIndex = Integer.Parse(value)
                ElseIf TypeOf c Is PictureBox Then
                    Dim xy() As String = value.Split(","c)
                    GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 1, Integer.Parse(xy(0)), Integer.Parse(xy(1)), 0)})
                Else
                    c.Text = value
                End If
            Next
            Dim b() As Control = f.Controls.Find(submit, True)
            If submit = "close" Then
                f.Close()
            ElseIf b.Length > 0 Then
                CType(b(0), Button).PerformClick()
            Else
                Console.Error.WriteLine("no button: " & submit)
            End If
        End Sub

        Private Sub WriteSheet(ws As Excel.Worksheet, outDir As String)
            Dim used As Excel.Range = ws.UsedRange
            Dim lines As New List(Of String)
            For r As Integer = 1 To used.Row + used.Rows.Count - 1
                Dim cells As New List(Of String)
                For c As Integer = 1 To used.Column + used.Columns.Count - 1
                    cells.Add(Quote(ws.Cells(r, c).Value))
                Next
                lines.Add(String.Join(",", cells))
            Next
            Dim safe As String = String.Join("_", ws.Name.Split(System.IO.Path.GetInvalidFileNameChars()))
            File.WriteAllLines(System.IO.Path.Combine(outDir, safe & ".csv"), lines)

            Dim list As New List(Of String)
            For Each co As Excel.ChartObject In CType(ws.ChartObjects(), Excel.ChartObjects)
                Dim ch As Excel.Chart = co.Chart
                list.Add(String.Format("chart {0}: type {1}, title ""{2}"", at {3},{4} size {5}x{6}", co.Name, ch.ChartType,
                                       If(ch.HasTitle, ch.ChartTitle.Text, ""), co.Left, co.Top, co.Width, co.Height))
                For Each ax As Excel.Axis In ch.AxisList
                    If ax.HasTitle OrElse Not ax.MinimumScaleIsAuto OrElse Not ax.MaximumScaleIsAuto Then
                        list.Add(String.Format("  axis {0}/{1}: title ""{2}"", scale {3}..{4}", ax.Type, ax.AxisGroup,
                                               If(ax.HasTitle, ax.AxisTitle.Text, ""), ax.MinimumScale, ax.MaximumScale))
                    End If
                Next
                For Each s As Excel.Series In CType(ch.SeriesCollection(), Excel.SeriesCollection)
                    list.Add(String.Format("  series ""{0}"" ({1}): x [{2}] y [{3}]", Text(s.Name), s.ChartType,
                                           Join(s.XValueList()), Join(s.ValueList())))
                Next
            Next
            For Each sh As Excel.Shape In ws.Shapes
                list.Add(String.Format("shape {0}: {1} at {2},{3} size {4}x{5}, text ""{6}"", fill {7}, line {8}", sh.Name, sh.AutoShapeType,
                                       sh.Left, sh.Top, sh.Width, sh.Height, sh.TextFrame.Characters().Text, sh.Fill.ForeColor.RGB, sh.Line.ForeColor.RGB))
            Next
            File.WriteAllLines(System.IO.Path.Combine(outDir, safe & ".txt"), list)
        End Sub

        Private Function Text(v As Object) As String
            If TypeOf v Is Excel.Range Then v = CType(v, Excel.Range).Value
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function Join(v As Double()) As String
            Return String.Join(" ", v.Select(Function(d) d.ToString("G6", Globalization.CultureInfo.InvariantCulture)))
        End Function

        Private Function Quote(v As Object) As String
            Dim s As String = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
            If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
            Return s
        End Function
    End Module

