''' <summary>
''' The add-in class that the host loads. Start-up runs the licence check, builds the menu for
''' its result and listens to sheet changes; shut-down removes the menu and stops listening.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Public Sub New(ByVal oApplication As Microsoft.Office.Interop.Excel.Application)
        Application = oApplication
        Globals.ThisAddIn = Me
    End Sub

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        Dim nCheck As Integer
        nCheck = CheckColor()
        AddMenuBar(nCheck)
        AddHandler Application.SheetChange, AddressOf Application_SheetChange
    End Sub

    ''' <summary>
    ''' Excel's sheet change event, for the sheets the drawing tools leave to be typed on. On a mind
    ''' map (also the fishbone and 5 Whys), text typed in the cell below a node adds a child to it,
    ''' "\text" renames the node and "#" deletes it. On the Gantt chart drawn in cells (PMAGanttNew2,
    ''' "Gantt Chart" in A1) an edited task is written through (GCWrite) and the chart refreshed
    ''' (GCRefresh); a new start date, interval or non-working days in C1:E1 redraws it
    ''' (ManualChangeAll). On a New Map sheet ("Map(") with I1 "On", "prefix>text" typed with a
    ''' toolbar prefix (PMPrefixList) draws that symbol at the cell through DrawNewPM, with the text
    ''' in it and the height and width of I2/I3, and clears the cell; other entries stay as typed.
    ''' Events stay off meanwhile, since these routines write cells themselves.
    ''' </summary>
    Private Sub Application_SheetChange(ByVal Sh As Object, ByVal Target As Microsoft.Office.Interop.Excel.Range)
        Dim oWS As Microsoft.Office.Interop.Excel.Worksheet = Sh
        Dim sText As String
        Dim i As Integer
        Dim NonWD As String
        Dim Interval As String
        Dim iKey As Integer
        Dim iSerial As Integer
        Dim sType As Microsoft.Office.Core.MsoAutoShapeType
        Dim nShape As Object

        If Target.Count <> 1 Then Exit Sub
        sText = CStr(Target.Value)
        If Left(oWS.Name, 8) = "MindMap(" Then
            If sText = "" Then Exit Sub
            ' Column B holds each node's "row|column", so only the cell below a node is taken.
            i = 1
            Do While CStr(oWS.Cells(i, 2).Value) <> ""
                If oWS.Cells(i, 2).Value = Target.Row - 1 & "|" & Target.Column Then
                    Application.EnableEvents = False
                    If Left(sText, 1) = "#" Then
                        DeleteMM(oWS, Target.Row, Target.Column)
                    ElseIf Left(sText, 1) = "\" Then
                        ChangeMM(oWS, Target.Row, Target.Column, Mid(sText, 2))
                    Else
                        AddMM(oWS, Target.Row, Target.Column, sText)
                    End If
                    Application.EnableEvents = True
                    Exit Do
                End If
                i = i + 1
            Loop
        ElseIf Left(oWS.Name, 6) = "Gantt(" And CStr(oWS.Cells(1, 1).Value) = "Gantt Chart" Then
            ' E1 names the non-working days, passed on as Monday-based weekday digits.
            Select Case UCase(CStr(oWS.Cells(1, 5).Value))
                Case "SUN ONLY"
                    NonWD = "7"
                Case "SAT & SUN"
                    NonWD = "67"
                Case Else
                    NonWD = "0"
            End Select
            Interval = UCase(CStr(oWS.Cells(1, 4).Value))
            Application.EnableEvents = False
            If Target.Row = 1 And Target.Column >= 3 And Target.Column <= 5 Then
                ManualChangeAll(oWS, NonWD, Interval, oWS.Cells(1, 3).Value)
            ElseIf Target.Row >= 4 Then
                GCWrite(oWS, Target.Row, Target.Column, NonWD, Interval, oWS.Cells(1, 3).Value)
                GCRefresh(oWS, NonWD, Interval, oWS.Cells(1, 3).Value)
            End If
            Application.EnableEvents = True
        ElseIf Left(oWS.Name, 4) = "Map(" And CStr(oWS.Range("I1").Value) = "On" Then
            i = InStr(sText, ">")
            If i < 2 Then Exit Sub
            ' The key is the prefix's place in the toolbar's list, as the toolbar button's Tag + 1.
            iKey = Array.IndexOf(Split(PMPrefixList, ">"), Left(sText, i - 1)) + 1
            If iKey = 0 Then Exit Sub
            iSerial = 1
            sType = PMShapeType(iKey, iSerial)
            Application.EnableEvents = False
            DrawNewPM(oWS, nShape, sType, iSerial, Target.Left, Target.Top, Mid(sText, i + 1), 1, oWS.Range("I2").Value, oWS.Range("I3").Value)
            Target.ClearContents()
            Application.EnableEvents = True
        End If
    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        RemoveMenubar()
        RemoveHandler Application.SheetChange, AddressOf Application_SheetChange
    End Sub

End Class

''' <summary>The loaded add-in, for the code that reads Globals.ThisAddIn.</summary>
Public NotInheritable Class Globals
    Public Shared Property ThisAddIn As ThisAddIn
End Class
