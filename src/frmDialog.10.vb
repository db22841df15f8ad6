Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class frmDialog
    Inherits System.Windows.Forms.Form

#Region "Statistics tools"

    ''' <summary>
    ''' Builds the dialog of a tool on the Statistics menu (and Manipulate, Setting, Register,
    ''' About). Returns False when formName is not one of them.
    ''' </summary>
    Private Function LoadStatisticsTool() As Boolean

        LoadStatisticsTool = True

        If formName = "Descriptive Statistics" Then
            AddListbox()
            AddLabel(lblc1, 1, "Variable")
            AddTextbox(txtc1, 1)
            AddLabel(lblc2, 2, "By Variable (optional)")
            AddTextbox(txtc2, 2)
            AddSubmit(5)
            AddCancel(5)
            AddHelp(5)

        ElseIf formName = "Setting" Then
            AddLabel(lblp1, 1, "Decimal places", False, True, 10)
            AddTextbox2(txtp1, 1, CStr(GetDecimal()))
            AddSubmit(2, False)
            AddCancel(2, False)

        Else
            LoadStatisticsTool = False
        End If

    End Function

    ''' <summary>
    ''' Checks the inputs of a Statistics tool and runs its routine on the active sheet. Returns 0
    ''' when formName is not one of them, 1 when the tool ran and -1 when a check failed.
    ''' </summary>
    Private Function SubmitStatisticsTool() As Integer

        SubmitStatisticsTool = 1

        If formName = "Descriptive Statistics" Then
            If Not CheckInputC(txtc1, lblc1, True, "Numeric") Then Return -1
            If Not CheckInputC(txtc2, lblc2, False, "", , , , , False, txtc1, lblc1) Then Return -1
            PMADStat(aWS, txtc1.Text, txtc2.Text)

        ElseIf formName = "Setting" Then
            If Not CheckInputP(txtp1, lblp1, True, "Integer", 0, True, 15, True) Then Return -1
            SaveSetting("ALDERIO", "SETTING", "DECIMAL", Trim(txtp1.Text))

        Else
            SubmitStatisticsTool = 0
        End If

    End Function

    ''' <summary>
    ''' A combo box of a Statistics tool changed: the labels and inputs follow the choice.
    ''' </summary>
    Private Sub ComboStatisticsTool(ByVal sender As Object)

    End Sub

#End Region

End Class
