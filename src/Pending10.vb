' PENDING (issue 10): placeholders so the build links while the templates are written.
Partial Module modMain
    Const cHead2 As Integer = -1
    Const CONST_PROCESS As Integer = -1, CONST_THICKNESS As Integer = -1, CONST_ORGANISM As Integer = -1
    Sub PMATFishboneS()
        Throw New NotImplementedException()
    End Sub
    Sub PMATDCP()
        Throw New NotImplementedException()
    End Sub
    Sub PMATVA()
        Throw New NotImplementedException()
    End Sub
    Sub PMATWA()
        Throw New NotImplementedException()
    End Sub
    Sub PMAT5S()
        Throw New NotImplementedException()
    End Sub
    Sub PMATSolution()
        Throw New NotImplementedException()
    End Sub
    Sub PMATFMEA()
        Throw New NotImplementedException()
    End Sub
    Sub PMATHFMEA()
        Throw New NotImplementedException()
    End Sub
    Sub PMATTakt()
        Throw New NotImplementedException()
    End Sub
    Sub PMATControl()
        Throw New NotImplementedException()
    End Sub
    Sub PMATReport()
        Throw New NotImplementedException()
    End Sub
End Module
