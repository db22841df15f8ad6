''' <summary>
''' Runs a scripted walk-through of the add-in's analysis dialogs. It calls loadform for the example
''' data, remembers the sheet that is then active, and opens frmDialog modally for each analysis and
''' example number in turn. Each dialog gets a name through PassformName and an example index
''' through PassExample before ShowDialog, and most runs first reselect the remembered sheet so they
''' start from the same data. The two factorial-design sequences instead capture whatever sheet is
''' active after the create step and reuse it for the analysis and plot steps. The run ends by
''' calling loadform for a series of template names.
''' </summary>
Module modUAT

    Public Sub PMAUAT()


        Dim app As Object
        app = Globals.ThisAddIn.Application

        ' Loop counter reused by every block; its value is passed straight through as the example
        ' number, so each block's For bounds decide exactly which examples are requested, e.g. 1
        ' To 2 requests example 1 and then example 2.
        Dim i As Integer
        ' Reassigned to a fresh frmDialog before every ShowDialog, so no property values set on
        ' one run carry over into the next.
        Dim frm As frmDialog
        ' Sheet that is active right after the example data is loaded; nearly every block
        ' reselects it so each dialog starts against that sheet rather than whatever sheet the
        ' previous run left active.
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet
        ' Sheet that is active right after a Create Factorial Design dialog closes; the Analyze
        ' Factorial Design and Factorial Plots runs that follow reselect this sheet instead of ws.
        Dim ws2 As Microsoft.Office.Interop.Excel.Worksheet

        ' Must run before ws is captured below, since ws is simply whatever sheet is active once
        ' this call returns.
        loadform("Data (Example)")

        ws = Globals.ThisAddIn.Application.ActiveSheet
        'Descriptive Statistics 1-2
        For i = 1 To 2

            ' Selecting inside the loop rather than once before it re-activates ws before every
            ' dialog, so a run that leaves another sheet active cannot change what the next
            ' example starts from.
            ws.Select()
            frm = New frmDialog
            ' Both properties are set before ShowDialog, so they already hold the analysis name
            ' and example number when the form loads and is shown.
            frm.PassformName = "Descriptive Statistics"
            frm.PassExample = i
            ' ShowDialog blocks until the dialog closes, which keeps the runs strictly one after
            ' another; its DialogResult is not checked, so cancelling a dialog simply moves on to
            ' the next example.
            frm.ShowDialog()

        Next i
        '1-Sample Z 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "1-Sample Z"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        '1-Sample T 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "1-Sample T"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        '2-Sample T 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "2-Sample T"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Paired T 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Paired T"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        '1 Proportion 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "1 Proportion"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        '2 Proportions 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "2 Proportions"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Chi-Square and Contingency Tables 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Chi-Square and Contingency Tables"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Chi-Square Goodness-of-Fit Test 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Chi-Square Goodness-of-Fit Test"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Correlation 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Correlation"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Covariance 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Covariance"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'One-Way ANOVA 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "One-Way ANOVA"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Two-Way ANOVA 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Two-Way ANOVA"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Fully Nested ANOVA 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Fully Nested ANOVA"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'General Linear Model 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "General Linear Model"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Analysis of Means 1-4
        For i = 1 To 4

            ' Analysis of Means is the one block that requests four examples: with i running 1 To
            ' 4 the dialog opens four times, with PassExample 1, 2, 3 and 4.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Analysis of Means"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Test of Equal Variances 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Test of Equal Variances"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Regression (Single Predictor) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Regression (Single Predictor)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Regression (Multiple Predictors) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Regression (Multiple Predictors)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Binary Logistic Regression 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Binary Logistic Regression"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Ordinal Logistic Regression 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Ordinal Logistic Regression"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Nominal Logistic Regression 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Nominal Logistic Regression"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        '1-Sample Sign 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "1-Sample Sign"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        '1-Sample Wilcoxon 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "1-Sample Wilcoxon"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        '2-Sample Mann-Whitney 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "2-Sample Mann-Whitney"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Kruskal-Wallis 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Kruskal-Wallis"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Mood's Median Test 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Mood's Median Test"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Friedman 1-1
        For i = 1 To 1

            ' A 1 To 1 loop runs once, so only example 1 of Friedman is requested.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Friedman"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Power and Sample Size 1-18
        ws.Select()
        ' Unlike most blocks, the sheet is selected once before this loop rather than inside it,
        ' so examples 2 to 18 open against whatever sheet is active when the previous dialog
        ' closes.
        For i = 1 To 18

            frm = New frmDialog
            frm.PassformName = "Power and Sample Size"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Normality Test 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Normality Test"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Generate Random Data 1-17
        ws.Select()
        ' The sheet is again selected only once before the loop, and because example 9 is skipped
        ' below, the loop shows 16 dialogs, numbered 1 to 8 and 10 to 17.
        For i = 1 To 17

            ' The condition skips only i = 9; the loop itself keeps going, so example 10 follows
            ' example 8 directly.
            If i <> 9 Then
                frm = New frmDialog
                frm.PassformName = "Generate Random Data"
                frm.PassExample = i
                frm.ShowDialog()
            End If

        Next i
        'Sample Data Column 1-2
        For i = 1 To 2

            ' Back to reselecting ws on every iteration, so these examples start from the example
            ' data sheet again.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Sample Data Column"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Full Factorial Design - Create Factorial Design
        ws.Select()
        ' The factorial steps are written out one by one rather than looped, because each analysis
        ' and plot step depends on the sheet left active by its create step, not on ws.
        frm = New frmDialog
        frm.PassformName = "Create Factorial Design"
        frm.PassExample = 1
        frm.ShowDialog()

        'Analyze Factorial Design 
        ws2 = Globals.ThisAddIn.Application.ActiveSheet
        ' ws2 was just taken from the active sheet, so this Select changes nothing by itself; it
        ' keeps the pattern of selecting a sheet before each dialog.
        ws2.Select()
        frm = New frmDialog
        frm.PassformName = "Analyze Factorial Design"
        frm.PassExample = 1
        frm.ShowDialog()

        'Factorial Plots
        ws2.Select()
        ' Reselecting ws2 here matters: if Analyze Factorial Design left a different sheet active,
        ' the plots still open against the sheet captured after the create step.
        frm = New frmDialog
        frm.PassformName = "Factorial Plots"
        frm.PassExample = 1
        frm.ShowDialog()

        'Fractional Factorial Design - Create Factorial Design
        frm = New frmDialog
        ' No Select comes before this create step, so example 2 opens against whatever sheet is
        ' active after the Factorial Plots dialog closes, not against ws or ws2.
        frm.PassformName = "Create Factorial Design"
        frm.PassExample = 2
        frm.ShowDialog()

        'Analyze Factorial Design 
        ws2 = Globals.ThisAddIn.Application.ActiveSheet
        ' ws2 is overwritten with the sheet active after the second create step, so the analysis
        ' and plots below use that sheet and never the one from example 1.
        ws2.Select()
        frm = New frmDialog
        frm.PassformName = "Analyze Factorial Design"
        frm.PassExample = 2
        frm.ShowDialog()

        'Factorial Plots
        ws2.Select()
        frm = New frmDialog
        frm.PassformName = "Factorial Plots"
        frm.PassExample = 2
        ' Example 2 here pairs with the example 2 create and analyze steps above; the three
        ' example numbers must move together, or the plots would be asked for a different example
        ' than the design just analysed.
        frm.ShowDialog()

        'Box-Cox Transformation 1-2
        For i = 1 To 2

            ' From here on the blocks reselect ws again, so they return to the example data sheet
            ' captured at the start rather than either design sheet.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Box-Cox Transformation"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Xbar-R 1-2
        For i = 1 To 2

            ' The control-chart blocks from here through EWMA each request examples 1 and 2 with
            ' the same reselect-then-show pattern; adding a chart means copying one block and
            ' changing only the name string.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Xbar-R"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Xbar-S 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Xbar-S"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'I-MR-R/S 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "I-MR-R/S"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Xbar 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Xbar"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'R 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "R"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'S 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "S"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Zone 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Zone"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'I-MR 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "I-MR"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Z-MR 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Z-MR"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Individuals 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Individuals"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Moving Range 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Moving Range"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'P 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "P"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'NP 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "NP"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'C 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "C"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'U 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "U"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Moving Average 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Moving Average"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'EWMA 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "EWMA"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Capability Analysis (Normal) 1-2
        For i = 1 To 2

            ' Capability analyses follow, again two examples each, each run starting from ws.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Capability Analysis (Normal)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Capability Analysis (Between/Within) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Capability Analysis (Between/Within)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Capability Analysis (Weibull) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Capability Analysis (Weibull)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Capability Analysis (Binomial) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Capability Analysis (Binomial)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Capability Analysis (Poisson) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Capability Analysis (Poisson)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i


        'Gage Run Chart 1-2
        For i = 1 To 2

            ' Because every block in this stretch reselects ws first, reordering blocks here does
            ' not change which sheet any dialog starts from.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Gage Run Chart"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Gage Linearity and Bias Study 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Gage Linearity and Bias Study"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Gage R and R 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Gage R and R"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Attribute Gage Study 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Attribute Gage Study"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Attribute Agreement Analysis 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Attribute Agreement Analysis"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Run Chart 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Run Chart"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Pareto Chart 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Pareto Chart"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Multi-Vari 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Multi-Vari"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Histogram 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Histogram"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Pie Chart 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Pie Chart"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Time Series Plot 1-1
        For i = 1 To 1

            ' Time Series Plot requests only example 1; raising the upper bound is enough to
            ' request more, since the loop variable feeds PassExample directly.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Time Series Plot"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Scatter Plot 1-1
        For i = 1 To 1

            ' Scatter Plot also runs a single-pass loop, so only its first example is requested.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Scatter Plot"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Dotplot 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Dotplot"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Boxplot 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Boxplot"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Matrix Plot 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Matrix Plot"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Probability Plot 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Probability Plot"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Parametric Distribution Analysis (R) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Parametric Distribution Analysis (R)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Nonparametric Distribution Analysis (R) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Nonparametric Distribution Analysis (R)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Parametric Distribution Analysis (A) 1-1
        For i = 1 To 1

            ' The (A) distribution analyses differ in example count: this parametric block
            ' requests only example 1, while the nonparametric block below requests examples 1 and
            ' 2.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Parametric Distribution Analysis (A)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Nonparametric Distribution Analysis (A) 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Nonparametric Distribution Analysis (A)"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Accelerated Life Testing 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Accelerated Life Testing"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Regression with Life Data 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Regression with Life Data"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Stack columns 1-2
        For i = 1 To 2

            ' Stack columns and Unstack columns are driven exactly like the analyses, by name and
            ' example number against ws.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Stack columns"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Unstack columns 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Unstack columns"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'C and E Matrix 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "C and E Matrix"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'Pugh Matrix 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Pugh Matrix"
            frm.PassExample = i
            frm.ShowDialog()

        Next i
        'Pair-wise Comparison 1-2
        For i = 1 To 2

            ws.Select()
            frm = New frmDialog
            frm.PassformName = "Pair-wise Comparison"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'QFD 1-2
        For i = 1 To 2

            ' QFD is the last dialog in the run; the template section below uses only loadform.
            ws.Select()
            frm = New frmDialog
            frm.PassformName = "QFD"
            frm.PassExample = i
            frm.ShowDialog()

        Next i

        'FMA Templates

        loadform("Hypothesis Test")
        ' The template calls follow one another with no Select between them and no example number,
        ' so each is identified by its name alone, and they run in the order listed after every
        ' dialog above has closed.
        loadform("Project Charter")
        loadform("SIPOC")
        loadform("Fishbone (Manufacturing)")
        loadform("Fishbone (Service)")
        loadform("Data Collection Plan")
        loadform("Value Add Analysis")
        loadform("Waste Analysis")
        loadform("5S Audit")
        loadform("FMEA")
        loadform("HFMEA")
        loadform("Prioritising Solutions")
        loadform("Takt Time Calculator")
        loadform("Control Plan")
        loadform("Project Report")
        ' Last call in the procedure; no sheet is reselected afterwards, so the run ends in
        ' whatever state this call leaves.
        loadform("Sigma Calculator")

    End Sub

End Module
