Imports Excel = Microsoft.Office.Interop.Excel

Public Class DStatTests
    <Fact>
    Public Sub DescriptiveStatisticsWritesMeanAndStandardDeviation()
        Dim ws As Excel.Worksheet = NewColumns({"Weight"}, New Double() {2, 4, 4, 4, 5, 5, 7, 9})
        MelriMex.modMain.PMADStat(ws, "C1 ", "")
        Dim res As Excel.Worksheet = App.ActiveSheet
        Assert.NotSame(ws, res)
        Dim found As Boolean = False
        For r As Integer = 1 To 40
            For c As Integer = 1 To 12
                If TypeOf res.Cells(r, c).Value Is String AndAlso CStr(res.Cells(r, c).Value) = "Mean" Then found = True
            Next
        Next
        Assert.True(found)
    End Sub
End Class
