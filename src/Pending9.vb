' PENDING (issue 9): placeholders so the build links while the drawing routines are written.
Partial Module modMain
    Sub ColourShape(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub WriteSheet(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLProcess(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLExternal(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLShipment(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLData(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLInventory(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLOperator(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLPush(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLFIFO(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLBatchesK(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLPostK(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLBall(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLSupermarket(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLBuffer(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLSee(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLKaizen(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLTimeVA(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
    Sub DrawLTimeNVA(ByVal ParamArray a() As Object)
        Throw New NotImplementedException()
    End Sub
End Module
