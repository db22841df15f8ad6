' PENDING (issue 8): placeholders so the build links while the DOE table and chart colour are written.
Partial Class frmDialog
    Private Sub DOETableUpdate()
        Throw New NotImplementedException()
    End Sub
End Class
Partial Module modMain
    Dim lColour As Integer = -1
End Module
