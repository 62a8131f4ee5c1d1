Module CloneDocFunctions
    Public Function CloneDoc(ByRef params As ISAFParams, ByVal connect As ISAFConnect) As Object
        Throw New NotImplementedException()
    End Function
End Module
