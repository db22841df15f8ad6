' Builds a panel of image buttons for an Excel add-in and runs the chosen action on the active
' sheet. On load, each image in ImageList1 gets a button in one of four groups, tagged with its
' image index and given a tooltip. A shared click handler turns that tag into a 1-based key. Keys
' 1 to 54 draw a new shape at the active cell, 55 to 62 recolour the selected shape, and 63 to 66
' run Drawing toolbar commands.
Imports Microsoft.Office.Interop
Public Class ucToolbar
    ''' <summary>
    ''' Untyped, so calls through it are late-bound; the constructor sets it so the load and click
    ''' handlers can use it.
    ''' </summary>
    Dim oExcel
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        oExcel = Globals.ThisAddIn.Application
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub ucToolbar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'add a button for each image in ImageList1
        'get a list of prefixes
        ' PMPrefixList (modMain, also read when typing on a Map sheet) gives 54 prefixes, one per
        ' shape image in ImageList order (indices 0 to 53). The loops below read aKeys by image
        ' index, so the list must keep that count and order.
        Dim aKeys() = Split(PMPrefixList, ">")
        Dim dRow As Double = 0
        Dim dColumn As Double = 1
        'left column
        For i = 0 To 27
            dRow = dRow + 1
            Dim dButton As New Button
            AddButton(dButton, dColumn, dRow, i, aKeys(i))
            ' Each group wraps after five buttons. AddButton takes its row argument first, so
            ' dColumn here sets the vertical position and dRow the horizontal one: i=4 lands at
            ' Left 146, Top 10, and i=5 at Left 10, Top 44.
            If dRow = 5 Then
                dColumn = dColumn + 1
                dRow = 0
            End If
        Next
        'middle column
        dRow = 0
        ' The half step leaves a gap between groups: the left group ends on dColumn 6 with three
        ' buttons, so the middle group starts at 7.5, which is Top 231.
        dColumn = dColumn + 1.5
        For i = 28 To 53
            dRow = dRow + 1
            Dim dButton As New Button
            AddButton(dButton, dColumn, dRow, i, aKeys(i))
            If dRow = 5 Then
                dColumn = dColumn + 1
                dRow = 0
            End If
        Next
        'right column
        dRow = 0
        dColumn = dColumn + 1.5
        For i = 54 To 61
            dRow = dRow + 1
            Dim dButton As New Button
            ' Colour and connector buttons get no prefix, so their tooltip is the trimmed image
            ' key alone.
            AddButton(dButton, dColumn, dRow, i, "")
            If dRow = 5 Then
                dColumn = dColumn + 1
                dRow = 0
            End If
        Next
        'far right column
        dRow = 0
        dColumn = dColumn + 1.5
        For i = 62 To 65
            dRow = dRow + 1
            Dim dButton As New Button
            AddButton(dButton, dColumn, dRow, i, "")
            If dRow = 5 Then
                dColumn = dColumn + 1
                dRow = 0
            End If
        Next
    End Sub
    Private Sub button_Click(sender As Object, e As EventArgs)
        Dim oWS As Excel.Worksheet
        oWS = Globals.ThisAddIn.Application.ActiveSheet
        Dim oLeft As Double, oTop As Double
        Dim sText As Object
        ' Tag holds the image index, so keys run from 1 to 66; image 54, the first colour button,
        ' gives key 55.
        Dim iKey As Integer = sender.Tag + 1
        If iKey >= 55 And iKey <= 62 Then
            SuperColour(oWS, iKey)
        ElseIf iKey >= 63 And iKey <= 66 Then
            Dim xB As Microsoft.Office.Core.CommandBarButton
            If iKey = 63 Then 'straight cd
                xB = oExcel.CommandBars("Drawing").FindControl(ID:=2640, Recursive:=True)
                ' Executed only while the button is up, so a click on keys 63 to 65 does not
                ' toggle off a connector tool that is already active.
                If xB.State = Microsoft.Office.Core.MsoButtonState.msoButtonUp Then xB.Execute()
            ElseIf iKey = 64 Then 'elbow
                xB = oExcel.CommandBars("Drawing").FindControl(ID:=2642, Recursive:=True)
                If xB.State = Microsoft.Office.Core.MsoButtonState.msoButtonUp Then xB.Execute()
            ElseIf iKey = 65 Then  'curve
                xB = oExcel.CommandBars("Drawing").FindControl(ID:=2644, Recursive:=True)
                If xB.State = Microsoft.Office.Core.MsoButtonState.msoButtonUp Then xB.Execute()
            ElseIf iKey = 66 Then
                xB = oExcel.CommandBars("Drawing").FindControl(ID:=549, Recursive:=True)
                ' Unlike the three connector keys, this one runs regardless of button state.
                xB.Execute()
            End If
            xB = Nothing
        Else
            ' Shape keys 1 to 54 place the new shape at the active cell's top-left corner, and
            ' PMShapeType picks the shape type from the key.
            oLeft = oExcel.ActiveCell.Left
            oTop = oExcel.ActiveCell.Top
            Dim sType As Microsoft.Office.Core.MsoAutoShapeType
            Dim iSerial As Integer = 1
            sType = PMShapeType(iKey, iSerial)
            DrawNewPM(oWS, sText, sType, iSerial, oLeft, oTop, "", 1, 4, 6)
        End If
    End Sub

    Sub SuperColour(aWS As Excel.Worksheet, SerialNum As Integer)
        ' Any failure, such as having no selection or a selection whose name matches no shape on
        ' the sheet, jumps to the message.
        On Error GoTo L0
        Dim u
        u = aWS.Shapes.Item(oExcel.ActiveWindow.Selection.Name)
        ' Maps keys 55 to 62 onto colour numbers 1 to 8 for ColourShape.
        ColourShape(u, SerialNum - 54)
        u = Nothing
        Exit Sub
L0:
        MsgBox("Select a valid shape first")
    End Sub

    Private Sub AddButton(dControl As Button, dRow As Single, dColumn As Single, dKey As Integer, dPrefix As String)
        Me.Controls.Add(dControl)
        With dControl
            ' dColumn sets Left and dRow sets Top, 34 pixels apart, so the 30-pixel buttons keep a
            ' 4-pixel gap.
            .Left = 10 + ((dColumn - 1) * 34)
            .Top = 10 + ((dRow - 1) * 34)
            .Height = 30
            .Width = 30
            .ImageList = ImageList1
            .ImageIndex = dKey
            .TextImageRelation = TextImageRelation.Overlay
            .AutoSize = False
            ' button_Click reads this tag to decide the action.
            .Tag = dKey
        End With
        'add the tooltip
        If dPrefix <> "" Then
            dPrefix = " - Prefix: " & dPrefix
        End If
        Dim aText As String = ImageList1.Images.Keys(dKey)
        ' Drops the first three and last four characters of the key, so a 15-character key keeps
        ' characters 4 to 11; a key shorter than seven characters makes Substring throw.
        aText = aText.Substring(3, Len(aText) - 7) & dPrefix
        Me.ToolTip1.SetToolTip(dControl, aText)
        'add the click handler
        AddHandler dControl.Click, AddressOf button_Click
    End Sub
End Class
