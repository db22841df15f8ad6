' Stand-in for members of Excel's chart object model (Microsoft.Office.Interop.Excel) that the
' graphs, DOE and reliability tools call and the other stand-in files lack. Like the rest of the
' chart stand-in, they keep what the code sets.

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Axis
        ''' <summary>The axis line's format (Format.Line.Visible hides the line).</summary>
        Public ReadOnly Property Format As New ChartFormat()
    End Class

End Namespace
