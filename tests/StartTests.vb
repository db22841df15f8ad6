Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

Public Class StartTests

    <Fact>
    Public Sub StartUpBuildsTheWholeMenuForTheTrial()
        Dim captions() As String = {"Descriptive Statistics", "1-Sample Z", "One-Way ANOVA", "Binary Logistic Regression",
            "Friedman", "Create Factorial Design", "Xbar-R", "EWMA", "Define Tests", "Capability Analysis (Weibull)",
            "Attribute Agreement Analysis", "Mind Mapping", "New Map", "Toolbar", "Gantt Chart", "Project Report",
            "Probability Plot", "Regression with Life Data", "By DMAIC", "By Function", "Worksheet Manager",
            "Stack columns", "Unstack columns", "Data (Example)", "Register", "Setting", "Help", "About", "Call Last Dialog"}
        ' The caption is passed as the assertion message, so a failure names the missing or hidden
        ' button. MenuButton searches nested popups, so submenu items count too.
        For Each c As String In captions
            Dim b As CommandBarButton = MenuButton(c)
            Assert.True(b IsNot Nothing, c)
            Assert.True(b.Visible, c)
        Next
    End Sub

    <Fact>
    Public Sub AClickReachesTheTool()
        NewSheet({"x"})
        MenuButton("Mind Mapping").Execute()
        Dim ws As Excel.Worksheet = App.ActiveSheet
        Assert.StartsWith("MindMap(", ws.Name)
        Assert.Equal("Title", ws.Cells(10, 4).Value)
    End Sub

    <Fact>
    Public Sub ShutDownRemovesTheMenuAndStartUpBringsItBack()
        ' After shutdown, no control with the menu tag should remain anywhere in the menu bar.
        AddIn.OnShutdown()
        Assert.Null(App.CommandBars.ActiveMenuBar.FindControl(Tag:="AldeRioMenu", Recursive:=True))
        ' Startup runs again so the menu is back for later tests in the same Excel.
        AddIn.OnStartup()
        Assert.NotNull(MenuButton("Descriptive Statistics"))
    End Sub
End Class
