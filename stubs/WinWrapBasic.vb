' Stand-in for the WinWrap Basic script engine (WinWrap.Basic.BasicNoUIObj), which no registry serves.
Namespace WinWrap.Basic
    Public Class BasicNoUIObj
        Public Property Secret As Guid
        Public Property EventMode As Boolean
        Public Property Code As String = ""
        Public Property Run As Boolean
        Public Sub Initialize()
        End Sub
        Public Sub AddExtension(ByVal extension As String, Optional ByVal target As Object = Nothing)
        End Sub
        Public Function SyntaxCheck() As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function Evaluate(ByVal expression As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub Shutdown()
        End Sub
        Public Sub Disconnect()
        End Sub
    End Class
End Namespace
