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

        ''' <summary>A number as an SQL float literal: it keeps a decimal point, so that the database does not divide it as an integer.</summary>
        Public Function SQLDouble(ByVal value As Double) As String
            Dim text = value.ToString("R", CultureInfo.InvariantCulture)
            Return If(text.Contains("."c) OrElse text.Contains("E"c), text, text & ".0")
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

        ' Store documents keep their rows in DDStoreDRow keyed by IDGDocument, a DDOrder in PDOrderRow keyed by IDPDOrder.
        Private ReadOnly StoreDocs As String() = {"SDConsignmD", "PDReceiptD", "DDMovement", "DDProduction", "DDCostInvD"}

        Public Function GetRowName(ByVal docName As String) As String
            If StoreDocs.Contains(docName, StringComparer.OrdinalIgnoreCase) Then Return "DDStoreDRow"
            If String.Equals(docName, "DDOrder", StringComparison.OrdinalIgnoreCase) Then Return "PDOrderRow"
            Return docName & "Row"
        End Function

        ''' <summary>The row table's key to its document: IDGDocument in DDStoreDRow, else ID and the row table's document (IDPDOrder for PDOrderRow).</summary>
        Public Function GetIDFieldName(ByVal docName As String) As String
            Dim rowName = GetRowName(docName)
            Return If(rowName = "DDStoreDRow", "IDGDocument", "ID" & rowName.Substring(0, rowName.Length - 3))
        End Function

        Public Function GetSysName(ByVal docName As String) As String
            Return docName
        End Function

        ''' <summary>The employee of the connected user (SAFUser.IDEREmployee), 0 when none.</summary>
        Public Function GetEmployeeID(ByVal connect As ISAFConnect) As Integer
            Dim rs = CType(connect, SAFConnect).User("")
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

        ''' <summary>The business object that declares the attributes: a data object's parent, else the object itself.</summary>
        Private Function Owner(ByVal obj As ISAFObject) As ISAFObject
            If TypeOf obj Is SAFDataObject AndAlso obj.Parent IsNot Nothing Then Return obj.Parent
            Return obj
        End Function

        Private Function IsColumn(ByVal c As SAFConnect, ByVal table As String, ByVal column As String) As Boolean
            Return CLng(c.Scalar("SELECT COUNT(*) FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table' AND m.name = $t COLLATE NOCASE AND p.name = $c COLLATE NOCASE", table, column)) > 0
        End Function

        ''' <summary>Checks the record being saved against the unique indexes that its object declares (attribute 101: nodes with Unique and Field_1..n); "" when no other record holds the same values, else the message naming the fields.</summary>
        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Dim c = CType(obj.SAFConnect, SAFConnect)
            Dim indexes = TryCast(Owner(obj).Attributes(CType(101, ISAFObjectAttributeEnum)), SAFParams)
            Dim msg As String = ""
            If indexes Is Nothing Then Return msg
            For Each name In indexes.Keys
                Dim idx As ISAFParams = indexes.Child(name, False)
                If Not CBool(If(ParamsValue(idx, "Unique"), False)) Then Continue For
                Dim cols As New List(Of String), values As New List(Of Object)
                While idx.Exists("Field_" & (cols.Count + 1))
                    cols.Add(CStr(ParamsValue(idx, "Field_" & (cols.Count + 1))))
                    values.Add(obj.Field(cols.Last()))
                End While
                If cols.Count = 0 OrElse values.Any(Function(v) v Is Nothing OrElse IsDBNull(v)) Then Continue For
                values.Add(obj.Field("ID"))
                If CLng(c.Scalar("SELECT COUNT(*) FROM [" & obj.SAFType & "] WHERE " & String.Join(" AND ", cols.Select(Function(col, i) "[" & col & "] = $v" & i & " COLLATE NOCASE")) & " AND ID IS NOT $id", values.ToArray())) > 0 Then
                    msg &= If(msg = "", "", vbCrLf) & String.Join(", ", cols.Select(Function(col) c.Parent.Translate(col))) & c.Parent.Translate("Err_MustBeUnique")
                End If
            Next
            Return msg
        End Function

        ''' <summary>Merges the record id into params' TargetID: every (table, column) pair of the object's relations (attribute 102) is repointed from id to the target, then the record is deleted. False when the record or the target is missing.</summary>
        Public Function AggrRec(ByVal obj As ISAFObject, ByVal id As Integer, ByVal params As ISAFParams) As Boolean
            Dim c = CType(obj.SAFConnect, SAFConnect)
            Dim target = CInt(Val(CStr(ParamsValue(params, "TargetID"))))
            If id = target Then Return True
            If CLng(c.Scalar("SELECT COUNT(*) FROM [" & obj.SAFType & "] WHERE ID IN ($a, $b)", id, target)) < 2 Then Return False
            Dim rel = TryCast(Owner(obj).Attributes(CType(102, ISAFObjectAttributeEnum)), Object(,))
            For i As Integer = 0 To If(rel Is Nothing, -1, rel.GetUpperBound(0))
                Dim table = CStr(rel(i, 0)), col = CStr(rel(i, 1))
                ' A document of another module may be kept as L_Name beside GDOCUMENT.
                If Not IsColumn(c, table, col) Then table = "L_" & table
                If IsColumn(c, table, col) Then c.Run("UPDATE [" & table & "] SET [" & col & "] = $t WHERE [" & col & "] = $id", target, id)
            Next
            c.Run("DELETE FROM [" & obj.SAFType & "] WHERE ID = $id", id)
            Return True
        End Function

        ''' <summary>A DXCode for the record being saved: prefix and Code (the object's type when it has none), made unique in the table's DXCODE column by a "_n" suffix.</summary>
        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal prefix As String = "") As String
            Dim c = CType(obj.SAFConnect, SAFConnect)
            Dim code = obj.Field("Code")
            Dim first = prefix & If(code Is Nothing OrElse IsDBNull(code), "", CStr(code).Trim())
            If first = prefix Then first = prefix & Owner(obj).SAFType
            Dim result = first
            Dim n = 1
            While CLng(c.Scalar("SELECT COUNT(*) FROM [" & obj.SAFType & "] WHERE DXCODE = $d COLLATE NOCASE AND ID IS NOT $id", result, obj.Field("ID"))) > 0
                n += 1
                result = first & "_" & n
            End While
            Return result
        End Function

        ''' <summary>Moves the current row of params' OB one place up (Direction 107, the previous-row attribute, or below 0) or down: its SortNo swaps with the neighbour's, and OB is read again standing on the moved row. False when there is no neighbour that way.</summary>
        Public Function MoveRecord(ByVal params As ISAFParams) As Object
            Dim ob = CType(ParamsValue(params, "OB"), ISAFObject)
            If ob.EOF Then Return False
            Dim c = CType(ob.SAFConnect, SAFConnect)
            Dim direction = CInt(ParamsValue(params, "Direction"))
            Dim id = ob.Field("ID"), sortNo = ob.Field("SortNo")
            Dim mark = ob.Bookmark
            Dim found = If(direction = 107 OrElse direction < 0, ob.PrevRec(), ob.NextRec())
            Dim otherID = ob.Field("ID"), otherSortNo = ob.Field("SortNo")
            ob.Bookmark = mark
            If Not found Then Return False
            c.Run("UPDATE [" & ob.SAFType & "] SET SortNo = $s WHERE ID = $id", otherSortNo, id)
            c.Run("UPDATE [" & ob.SAFType & "] SET SortNo = $s WHERE ID = $id", sortNo, otherID)
            ob.Requery()
            Return True
        End Function
    End Module
End Namespace
