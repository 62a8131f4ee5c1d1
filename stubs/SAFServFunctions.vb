' Stand-in for the SAF helper module Mellaria.SAF.ServFunctions.SAFServFunctions: params access,
' SQL literal formatting, rounding and the record helpers that the business objects call, written
' from their callers and working against the stand-in host's database.
Imports System.Globalization

Namespace Mellaria.SAF.ServFunctions
    Public Module SAFServFunctions

        Private Function Walk(ByVal params As ISAFParams, ByVal names() As Object, ByVal create As Boolean) As SAFParams
            Dim node As SAFParams = TryCast(params, SAFParams)
            If node Is Nothing Then Return Nothing
            For i As Integer = 0 To names.Length - 1
                Dim key As String = CStr(names(i))
                If key = "" Then Continue For
                ' The last part "Value" names the node's own value.
                If i = names.Length - 1 AndAlso i > 0 AndAlso String.Equals(key, "Value", StringComparison.OrdinalIgnoreCase) AndAlso Not node.Exists(key) Then Exit For
                node = node.Child(key, create)
                If node Is Nothing Then Return Nothing
            Next
            Return node
        End Function

        Public Property ParamsValue(ByVal params As ISAFParams, ByVal ParamArray names() As Object) As Object
            Get
                Dim node = Walk(params, names, False)
                If node Is Nothing Then Return Nothing
                Return node.Value
            End Get
            Set(ByVal value As Object)
                Walk(params, names, True).Value = value
            End Set
        End Property

        Public Function ParamsObject(ByVal params As ISAFParams, ByVal ParamArray names() As Object) As ISAFParams
            Dim node = Walk(params, names, False)
            If node Is Nothing Then Return New SAFParams
            Return node
        End Function

        Public Function ParamsCount(ByVal params As ISAFParams, ByVal name As String) As Integer
            Dim node = Walk(params, New Object() {name}, False)
            If node Is Nothing Then Return 0
            Return node.Keys.Count
        End Function

        Public Sub AddSPParams(ByVal params As ISAFParams, ByVal index As Integer, ByVal type As Integer, ByVal direction As Integer, Optional ByVal value As Object = Nothing, Optional ByVal size As Integer = 0)
            ParamsValue(params, "SPParams", index, "Type") = type
            ParamsValue(params, "SPParams", index, "Direction") = direction
            ParamsValue(params, "SPParams", index, "Size") = size
            ParamsValue(params, "SPParams", index) = value
        End Sub

        Public Function SQLDouble(ByVal value As Double) As String
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date literal in the form the stand-in database stores dates.</summary>
        Public Function SQLDate(ByVal value As Date, Optional ByVal withTime As Boolean = False, Optional ByVal flag2 As Boolean = True) As String
            If Not withTime Then value = value.Date
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function Round(ByVal value As Double, ByVal digits As Integer) As Double
            Return Math.Round(value, digits, MidpointRounding.AwayFromZero)
        End Function

        Public Function RunQuery(ByVal connect As ISAFConnect, ByVal sql As String) As Boolean
            Try
                connect.ExecuteSQL(sql)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function GetRowName(ByVal docName As String) As String
            Return docName & "Row"
        End Function

        Public Function GetIDFieldName(ByVal docName As String) As String
            Return "ID" & docName
        End Function

        Public Function GetSysName(ByVal docName As String) As String
            Return docName
        End Function

        ''' <summary>The employee of the connected user (SAFUser.IDEREmployee), 0 when none.</summary>
        Public Function GetEmployeeID(ByVal connect As ISAFConnect) As Integer
            Dim rs = connect.Parent.InitObject("SAFUser", "", "ID=" & connect.UserID.ToString(CultureInfo.InvariantCulture))
            If rs.EOF OrElse IsDBNull(rs.Field("IDEREmployee")) Then Return 0
            Return CInt(rs.Field("IDEREmployee"))
        End Function
        ''' <summary>The currency's rate on the date: its latest GRCurValue rate up to that day, else its FixedRate; 0 when it has neither.</summary>
        Public Function CurRate(ByVal connect As ISAFConnect, ByVal currencyID As Integer, ByVal rateDate As Date) As Double
            Dim c = CType(connect, SAFConnect)
            Dim v = c.Scalar("SELECT ConversionRate FROM GRCurValue WHERE IDGRCurrency = $c AND ChangeDate <= $d ORDER BY ChangeDate DESC LIMIT 1", currencyID, rateDate)
            If v Is Nothing OrElse IsDBNull(v) Then v = c.Scalar("SELECT FixedRate FROM GRCurrency WHERE ID = $c", currencyID)
            If v Is Nothing OrElse IsDBNull(v) Then Return 0
            Return CDbl(v)
        End Function

        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Throw New NotImplementedException()
        End Function

        Public Function AggrRec(ByVal obj As ISAFObject, ByVal id As Integer, ByVal params As ISAFParams) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal prefix As String = "") As String
            Throw New NotImplementedException()
        End Function

        Public Function MoveRecord(ByVal params As ISAFParams) As Object
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
