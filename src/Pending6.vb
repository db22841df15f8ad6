' PENDING (issues 6-8): placeholders so the build links while frmDialog's handlers are written.
Partial Class frmDialog
    Private Sub cb_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Throw New NotImplementedException()
    End Sub
    Private Sub tab2_TabIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Throw New NotImplementedException()
    End Sub
    Private Sub butSubmit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Throw New NotImplementedException()
    End Sub
    Private Sub cbPopulate(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Private Sub LoadColumns(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Private Sub MultiVariable(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Private Sub DOETableUpdate()
        Throw New NotImplementedException()
    End Sub
End Class
Partial Module modMain
    Dim lColour As Integer = -1
End Module
