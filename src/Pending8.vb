' PENDING (issue 8): placeholders so the build links while the graphs, DOE, reliability and
' template tools' dialogs are written in frmDialog.12.vb.
Partial Class frmDialog
    Private Function LoadGraphTool() As Boolean
        Return False
    End Function
    Private Function SubmitGraphTool() As Integer
        Return 0
    End Function
    Private Sub ComboGraphTool(ByVal sender As Object)
    End Sub
    Private Sub Tab2GraphTool()
    End Sub
End Class
