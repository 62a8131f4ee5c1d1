' Stand-in for the SAF params object (the ISAFParams that ISAFServer.newISAFParams makes): a tree of
' named nodes, each with a value. Names are matched without regard to case; a node's value and its
' child "Value" are one and the same (dialog fields and stored-procedure parameters use both forms).
Public Class SAFParams
    Implements ISAFParams

    Public Value As Object
    Private ReadOnly mKeys As New List(Of String)
    Private ReadOnly mNodes As New Dictionary(Of String, SAFParams)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The child node of that name; with create, a missing one is added.</summary>
    Public Function Child(ByVal name As String, ByVal create As Boolean) As SAFParams
        Dim node As SAFParams = Nothing
        If mNodes.TryGetValue(name, node) Then Return node
        If Not create Then Return Nothing
        node = New SAFParams
        mNodes(name) = node
        mKeys.Add(name)
        Return node
    End Function

    Public ReadOnly Property Keys As List(Of String)
        Get
            Return mKeys
        End Get
    End Property

    Public Function Exists(ByVal name As String) As Boolean Implements ISAFParams.Exists
        Return mNodes.ContainsKey(name)
    End Function

    Public Sub Clear() Implements ISAFParams.Clear
        mNodes.Clear()
        mKeys.Clear()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mKeys.Select(Function(k) mNodes(k)).ToList().GetEnumerator()
    End Function

    ''' <summary>The tree as indented text: "Name = value" a line.</summary>
    Public Function Dump(Optional ByVal indent As String = "") As String
        Dim sb As New System.Text.StringBuilder
        For Each k In mKeys
            Dim v = mNodes(k).Value
            sb.AppendLine(indent & k & If(v Is Nothing, "", " = " & If(Not TypeOf v Is IConvertible, "(object)", CStr(If(IsDBNull(v), "NULL", v)))))
            sb.Append(mNodes(k).Dump(indent & "  "))
        Next
        Return sb.ToString()
    End Function
End Class
