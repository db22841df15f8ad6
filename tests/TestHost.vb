Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One stand-in Excel for the whole run, with the add-in loaded as the host loads it (the add-in's
''' modules keep the Application they first read, as they do in Excel).
''' </summary>
Public Module TestHost
    Private mApp As Excel.Application
    Private mAddIn As MelriMex.ThisAddIn
    Private mCloser As System.Windows.Forms.Timer

    ''' <summary>The text of each message box the add-in showed; each is answered with its first button.</summary>
    Public ReadOnly Messages As New System.Collections.Generic.List(Of String)

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
            If f.GetType().Name.Contains("MessageBox") Then
                Dim field = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(If(field IsNot Nothing, CStr(field.GetValue(f)), f.Text))
                f.DialogResult = System.Windows.Forms.DialogResult.OK
                f.Close()
            End If
        Next
    End Sub

    Public ReadOnly Property App As Excel.Application
        Get
            If mApp Is Nothing Then
                mApp = New Excel.Application()
                mApp.Workbooks.Add()
                mAddIn = New MelriMex.ThisAddIn(mApp)
                mAddIn.OnStartup()
                mCloser = New System.Windows.Forms.Timer() With {.Interval = 50}
                AddHandler mCloser.Tick, AddressOf CloseMessageBoxes
                mCloser.Start()
            End If
            Return mApp
        End Get
    End Property

    Public ReadOnly Property AddIn As MelriMex.ThisAddIn
        Get
            Dim a As Excel.Application = App
            Return mAddIn
        End Get
    End Property

    ''' <summary>A new active sheet with the given header row and rows of values.</summary>
    Public Function NewSheet(ByVal header() As String, ByVal ParamArray rows()() As Object) As Excel.Worksheet
        Dim ws As Excel.Worksheet = App.ActiveWorkbook.Sheets.Add()
        For c As Integer = 0 To header.Length - 1
            ws.Cells(1, c + 1) = header(c)
        Next
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To rows(r).Length - 1
                ws.Cells(r + 2, c + 1) = rows(r)(c)
            Next
        Next
        ws.Activate()
        Return ws
    End Function

    ''' <summary>A new active sheet with one numeric column per array.</summary>
    Public Function NewColumns(ByVal names() As String, ByVal ParamArray columns()() As Double) As Excel.Worksheet
        Dim ws As Excel.Worksheet = App.ActiveWorkbook.Sheets.Add()
        For c As Integer = 0 To names.Length - 1
            ws.Cells(1, c + 1) = names(c)
            For r As Integer = 0 To columns(c).Length - 1
                ws.Cells(r + 2, c + 1) = columns(c)(r)
            Next
        Next
        ws.Activate()
        Return ws
    End Function

    ''' <summary>The menu button with this caption, as the user sees it.</summary>
    Public Function MenuButton(ByVal caption As String) As CommandBarButton
        Dim menu As CommandBarPopup = App.CommandBars.ActiveMenuBar.FindControl(Type:=MsoControlType.msoControlPopup, Tag:="AldeRioMenu", Recursive:=True)
        Return Find(menu.Controls, caption)
    End Function

    Private Function Find(ByVal controls As CommandBarControls, ByVal caption As String) As CommandBarButton
        For Each c As CommandBarControl In controls
            If TypeOf c Is CommandBarButton AndAlso c.Caption = caption Then Return c
            If TypeOf c Is CommandBarPopup Then
                Dim b As CommandBarButton = Find(CType(c, CommandBarPopup).Controls, caption)
                If b IsNot Nothing Then Return b
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The sheet of the workbook with this name.</summary>
    Public Function Sheet(ByVal name As String) As Excel.Worksheet
        Return App.ActiveWorkbook.Sheets(name)
    End Function

    ''' <summary>The dialog of a caption as the menu opens it, built on the active sheet.</summary>
    Public Function Open(ByVal caption As String) As System.Windows.Forms.Form
        Dim host As Excel.Application = App
        Dim f As New MelriMex.frmDialog
        f.PassformName = caption
        f.Show()
        Return f
    End Function

    ''' <summary>Opens the dialog of a caption on the active sheet, sets name=value inputs (check
    ''' boxes true/false, combo boxes by item text, tabs by index) and presses Submit.</summary>
    Public Function Submit(ByVal caption As String, ByVal ParamArray inputs() As String) As System.Windows.Forms.Form
        Dim f As System.Windows.Forms.Form = Open(caption)
        For Each pair As String In inputs
            Dim k As Integer = pair.IndexOf("="c)
            Dim c As System.Windows.Forms.Control = f.Controls.Find(pair.Substring(0, k), True)(0)
            Dim value As String = pair.Substring(k + 1)
            If TypeOf c Is System.Windows.Forms.CheckBox Then
                CType(c, System.Windows.Forms.CheckBox).Checked = Boolean.Parse(value)
            ElseIf TypeOf c Is System.Windows.Forms.ComboBox Then
                CType(c, System.Windows.Forms.ComboBox).SelectedIndex = CType(c, System.Windows.Forms.ComboBox).FindStringExact(value)
            ElseIf TypeOf c Is System.Windows.Forms.TabControl Then
                CType(c, System.Windows.Forms.TabControl).SelectedIndex = Integer.Parse(value)
            Else
                c.Text = value
            End If
        Next
        Messages.Clear()
        CType(f.Controls.Find("butSubmit", True)(0), System.Windows.Forms.Button).PerformClick()
        Return f
    End Function

    ''' <summary>The newest result sheet the tool wrote: prefix(n) with the highest n.</summary>
    Public Function Result(ByVal prefix As String) As Excel.Worksheet
        Dim best As Excel.Worksheet = Nothing, bestN As Integer = 0
        For Each ws As Excel.Worksheet In App.ActiveWorkbook.Sheets
            If ws.Name.StartsWith(prefix & "(") AndAlso CInt(ws.Name.Substring(prefix.Length + 1).TrimEnd(")"c)) > bestN Then
                best = ws : bestN = CInt(ws.Name.Substring(prefix.Length + 1).TrimEnd(")"c))
            End If
        Next
        Return best
    End Function
End Module
