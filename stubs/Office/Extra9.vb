' Stand-in for Excel's application events and window selection (Microsoft.Office.Interop.Excel):
' Application.SheetChange, raised after a cell's value is written while EnableEvents is True, and
' Window.Selection, what the active sheet has selected (a shape, or else the active cell), and a
' chart object's Locked flag.

Namespace Microsoft.Office.Interop.Excel

    Public Delegate Sub AppEvents_SheetChangeEventHandler(Sh As Object, Target As Range)

    Partial Public Class Application
        Public Event SheetChange As AppEvents_SheetChangeEventHandler

        Friend Sub RaiseSheetChange(Sh As Worksheet, Target As Range)
            If EnableEvents Then RaiseEvent SheetChange(Sh, Target)
        End Sub
    End Class

    Partial Public Class Window
        Public ReadOnly Property Selection As Object
            Get
                Return mApp.Selection
            End Get
        End Property
    End Class

    Partial Public Class ChartObject
        Public Property Locked As Boolean = True
    End Class

End Namespace
