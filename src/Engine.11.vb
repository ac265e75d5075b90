Partial Module Engine

    Sub runwindow(ByVal curprog As EngineObj.progdef)
    End Sub

End Module
