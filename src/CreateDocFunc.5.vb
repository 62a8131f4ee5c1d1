Partial Public Class CreateDocFunc
    Public Function CreateInvoice(ByRef Params As ISAFParams, ByVal SAFConnect As ISAFConnect) As Object
        Throw New NotImplementedException()
    End Function

    Public Function CreateStoreDocument(ByRef Params As ISAFParams, ByVal SAFConnect As ISAFConnect) As Object
        Throw New NotImplementedException()
    End Function

    Private Function CountStockBalance(ByVal SAFConnect As ISAFConnect, ByVal IDGRArticle As Integer, ByVal IDStore As Integer, ByVal IDExclude As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Double
        Throw New NotImplementedException()
    End Function
End Class
