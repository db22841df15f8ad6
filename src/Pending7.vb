' PENDING (issue 7): placeholders so the build links while the control-chart and quality tools'
' dialogs are written in frmDialog.11.vb.
Partial Class frmDialog
    Private Function LoadQualityTool() As Boolean
        Return False
    End Function
    Private Function SubmitQualityTool() As Integer
        Return 0
    End Function
    Private Sub ComboQualityTool(ByVal sender As Object)
    End Sub
    Private Sub Tab2QualityTool()
    End Sub
End Class
