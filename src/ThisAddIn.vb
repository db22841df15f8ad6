''' <summary>
''' The add-in class that the host loads. Start-up runs the licence check and builds the menu for
''' its result; shut-down removes the menu.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Public Sub New(ByVal oApplication As Microsoft.Office.Interop.Excel.Application)
        Application = oApplication
        Globals.ThisAddIn = Me
    End Sub

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        Dim nCheck As Integer
        nCheck = CheckColor()
        AddMenuBar(nCheck)
    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        RemoveMenubar()
    End Sub

End Class

''' <summary>The loaded add-in, for the code that reads Globals.ThisAddIn.</summary>
Public NotInheritable Class Globals
    Public Shared Property ThisAddIn As ThisAddIn
End Class
