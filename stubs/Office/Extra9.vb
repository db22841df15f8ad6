' Stand-in for Excel's application events (Microsoft.Office.Interop.Excel):
' Application.SheetChange, raised after a cell's value is written while EnableEvents is True.

Namespace Microsoft.Office.Interop.Excel

    Public Delegate Sub AppEvents_SheetChangeEventHandler(Sh As Object, Target As Range)

    Partial Public Class Application
        Public Event SheetChange As AppEvents_SheetChangeEventHandler

        Friend Sub RaiseSheetChange(Sh As Worksheet, Target As Range)
            If EnableEvents Then RaiseEvent SheetChange(Sh, Target)
        End Sub
    End Class

End Namespace
