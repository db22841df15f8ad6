' Stand-in for Excel's WorksheetFunction (Microsoft.Office.Interop.Excel.WorksheetFunction).
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class WorksheetFunction
    End Class
End Namespace
