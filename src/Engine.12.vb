Partial Module Engine

    Function runKRDB(ByVal curprog As EngineObj.progdef) As String
        Return ""
    End Function

End Module
