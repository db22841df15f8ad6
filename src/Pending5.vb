' PENDING (issue 5): placeholders so the build links while the routines are written. Each is
' replaced by its real routine and this file is then deleted.
Partial Module modSupport
    Public Function Pi() As Double
        Throw New NotImplementedException()
    End Function
    Public Function Power(ByVal ParamArray a() As Object) As Double
        Throw New NotImplementedException()
    End Function
    Public Function MaxReal(ByVal ParamArray a() As Object) As Double
        Throw New NotImplementedException()
    End Function
    Public Function LBFGSDotProduct(ByVal ParamArray a() As Object) As Double
        Throw New NotImplementedException()
    End Function
    Public Sub LBFGSMCSRCH(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub LBFGSNewIteration(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub FuncGrad(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub Fisher(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
End Module
Partial Public Class clsMethod
    Public Function cumtnc(ByVal ParamArray a() As Object) As Double
        Throw New NotImplementedException()
    End Function
    Public Function cumfnc(ByVal ParamArray a() As Object) As Double
        Throw New NotImplementedException()
    End Function
    Public Sub GetDOEArray(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub GetCentreArray(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub GetCentrePBArray(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub RemoveAlias(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
End Class
Partial Module modMain
    Dim ClNum As Integer = -1, Zone1Num As Integer = -1, Zone2Num As Integer = -1
End Module
