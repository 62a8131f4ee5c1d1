' Part of the SAF host stand-in: the data object that ISAFConnect.GetISAFObjectImpl hands to each
' business object (and that InitObject and NewObject give for plain tables and queries). It holds
' the declared fields, the query, filter and order, the rows and a cursor, and writes the table.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class SAFProperty
    Implements ISAFProperty
    Public Property Name As String = "" Implements ISAFProperty.Name
    Public Property Value As Object Implements ISAFProperty.Value
End Class

Public Class SAFField
    Implements ISAFField
    Private ReadOnly mAttributes As New HashSet(Of Integer)
    Private ReadOnly mLink As New SAFProperty
    Public Property Name As String = "" Implements ISAFField.Name
    Public Property FType As SAFDataType Implements ISAFField.FType
    Public Property Size As Integer Implements ISAFField.Size
    Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
    Public Property LinkObject As String = "" Implements ISAFField.LinkObject
    Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
    Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
    Public Property DefaultValue As Object Implements ISAFField.DefaultValue
    Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean Implements ISAFField.Attributes
        Get
            Return mAttributes.Contains(CInt(index))
        End Get
        Set(ByVal value As Boolean)
            If value Then mAttributes.Add(CInt(index)) Else mAttributes.Remove(CInt(index))
        End Set
    End Property
    Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFField.LinkProperty
        Get
            Return mLink
        End Get
    End Property
    Public ReadOnly Property IsLink As Boolean
        Get
            Return CInt(FType) = 1000
        End Get
    End Property
End Class

Public Class SAFFields
    Implements ISAFFields
    Public ReadOnly List As New List(Of SAFField)
    Default Public ReadOnly Property Item(ByVal index As Object) As ISAFField Implements ISAFFields.Item
        Get
            If TypeOf index Is String Then Return List.FirstOrDefault(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
            Return List(CInt(index))
        End Get
    End Property
    Public Function newField() As ISAFField Implements ISAFFields.newField
        Return New SAFField
    End Function
    Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
        List.Add(CType(field, SAFField))
    End Sub
    Public Sub Clear() Implements ISAFFields.Clear
        List.Clear()
    End Sub
    Public Function Exists(ByVal name As String) As Boolean Implements ISAFFields.Exists
        Return Item(name) IsNot Nothing
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

Public Class SAFDataObject
    Implements ISAFObject

    Private Const ErrorText As Integer = 37, TableAttr As Integer = 20, JoinAttr As Integer = 21
    ' Attribute 19: the object whose fields this one shows (the common object a script gets as DocOB).
    Private Const SourceAttr As Integer = 19
    Private ReadOnly mName As String
    Private mConnect As Global.SAFConnect
    Private mParent As ISAFObject
    Private ReadOnly mFields As New SAFFields
    Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
    Private mRows As New List(Of Dictionary(Of String, Object))
    Private mPos As Integer
    Private mEdit As Dictionary(Of String, Object)
    Private mAdding As Boolean
    Public Property Query As String = "" Implements ISAFObject.Query
    Public Property Filter As String = "" Implements ISAFObject.Filter
    Public Property Order As String = "" Implements ISAFObject.Order
    Public Property Tag As Object Implements ISAFObject.Tag

    ''' <summary>name: the table (or view) of a plain data object; "" for a business object's data object.</summary>
    Public Sub New(ByVal name As String)
        mName = name
        If name <> "" Then Query = "SELECT * FROM " & name
    End Sub

    ''' <summary>The table that records are written to.</summary>
    Public ReadOnly Property TableName As String
        Get
            If mAttributes.ContainsKey(TableAttr) Then Return CStr(mAttributes(TableAttr))
            If mName <> "" Then Return If(LinkedTable() <> "", "L_" & mName, mName)
            Dim m = Regex.Match(Query, "^\s*SELECT\s+[\w\s,.*]+?\s+FROM\s+\[?(\w+)\]?(\s+WHERE\s.*)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then Return m.Groups(1).Value
            If mParent IsNot Nothing Then Return mParent.SAFType
            Return ""
        End Get
    End Property

    ''' <summary>For a document of another module kept as L_Name joined to GDOCUMENT: "L_Name".</summary>
    Private Function LinkedTable() As String
        If mName = "" OrElse mConnect Is Nothing Then Return ""
        If ColumnsOf("L_" & mName).Count > 0 AndAlso ColumnsOf("GDOCUMENT").Count > 0 AndAlso Not IsTable(mName) Then Return "L_" & mName
        Return ""
    End Function

    ''' <summary>A linked document's record: its L_ table joined to GDOCUMENT.</summary>
    Private Function LinkedQuery() As String
        Return "SELECT * FROM L_" & mName & " INNER JOIN GDOCUMENT ON L_" & mName & ".IDREF = GDOCUMENT.ID"
    End Function

    Private Function IsTable(ByVal name As String) As Boolean
        Return CLng(mConnect.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = $n COLLATE NOCASE", name)) > 0
    End Function

    ''' <summary>The base table that the join query puts beside the own table, and the two key columns.</summary>
    Private Function JoinParts() As String()
        Dim q As String = Nothing
        If mAttributes.ContainsKey(JoinAttr) Then q = CStr(mAttributes(JoinAttr))
        If q Is Nothing AndAlso LinkedTable() <> "" Then q = LinkedQuery()
        If q Is Nothing Then Return Nothing
        Dim m = Regex.Match(q, "JOIN\s+(\w+)\s+ON\s+\w+\.(\w+)\s*=\s*\w+\.(\w+)", RegexOptions.IgnoreCase)
        Return New String() {m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value}
    End Function

    Private Function ColumnsOf(ByVal table As String) As List(Of String)
        Dim cols As New List(Of String)
        Using cmd = mConnect.Command("SELECT name FROM pragma_table_info($t)", New Object() {table})
            Using r = cmd.ExecuteReader()
                While r.Read()
                    cols.Add(r.GetString(0))
                End While
            End Using
        End Using
        Return cols
    End Function

    Private Function EffectiveQuery() As String
        Dim q = Query
        If mName <> "" AndAlso LinkedTable() <> "" Then q = LinkedQuery()
        Dim sql = "SELECT * FROM (" & SqlAdapter.ToSqlite(q) & ") AS q"
        If Filter <> "" Then sql &= " WHERE " & SqlAdapter.ToSqlite(Filter)
        If Order <> "" Then sql &= " ORDER BY " & Order
        Return sql
    End Function

    Public Function Init() As Boolean Implements ISAFObject.Init
        mRows = New List(Of Dictionary(Of String, Object))
        Using cmd = mConnect.Command(EffectiveQuery(), New Object() {})
            Using r = cmd.ExecuteReader()
                If mFields.List.Count = 0 Then DeclareColumns(r)
                While r.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim n = r.GetName(i)
                        If n.Contains(":"c) Then n = n.Substring(0, n.IndexOf(":"c))
                        If Not row.ContainsKey(n) Then row(n) = If(r.IsDBNull(i), EmptyValue(n, r.GetDataTypeName(i)), FromDb(n, r.GetValue(i)))
                    Next
                    mRows.Add(row)
                End While
            End Using
        End Using
        mPos = 0
        mEdit = Nothing
        mAdding = False
        Return True
    End Function

    ''' <summary>Another module's object knows its table's columns as fields when it is made (NewObject).</summary>
    Public Sub DeclareColumns()
        If mName = "" OrElse mFields.List.Count > 0 Then Return
        If ColumnsOf(mName).Count = 0 AndAlso LinkedTable() = "" Then Return
        Using cmd = mConnect.Command(EffectiveQuery() & " LIMIT 0", New Object() {})
            Using r = cmd.ExecuteReader()
                DeclareColumns(r)
            End Using
        End Using
    End Sub

    ''' <summary>A plain object (no declared fields: another module's object, a recordset) has the columns it reads as its fields: ID the key, the SYS_ columns system, the rest updatable.</summary>
    Private Sub DeclareColumns(ByVal r As Microsoft.Data.Sqlite.SqliteDataReader)
        Dim linked = LinkedTable()
        Dim own = If(linked <> "", ColumnsOf(linked), Nothing)
        For i As Integer = 0 To r.FieldCount - 1
            Dim n = r.GetName(i).Split(":"c)(0)
            If mFields(n) Is Nothing AndAlso r.GetDataTypeName(i) <> "" AndAlso r.GetDataTypeName(i) <> "BLOB" Then
                Dim f As New SAFField With {.Name = n, .FType = ColumnFType(r.GetDataTypeName(i))}
                f.Attributes(ISAFFieldAttributeEnum.Key) = String.Equals(n, "ID", StringComparison.OrdinalIgnoreCase)
                f.Attributes(ISAFFieldAttributeEnum.System) = n.StartsWith("SYS_", StringComparison.OrdinalIgnoreCase)
                f.Attributes(ISAFFieldAttributeEnum.Updatable) = Not f.Attributes(ISAFFieldAttributeEnum.Key) AndAlso Not f.Attributes(ISAFFieldAttributeEnum.System)
                ' A document's GDOCUMENT columns are read through the join (the SQL buffer), not from its own table.
                f.Attributes(ISAFFieldAttributeEnum.SAFFieldIsSQLBuffer) = own IsNot Nothing AndAlso Not own.Contains(n, StringComparer.OrdinalIgnoreCase)
                mFields.Add(f)
            End If
        Next
        ' A document of another module also has GDocument's link fields (GRDocSeries, GRCurrency, ...).
        If linked <> "" Then
            For Each f As SAFField In mConnect.Parent.NewObject("GDocument").Fields
                If f.IsLink AndAlso mFields(f.Name) Is Nothing Then mFields.Add(f)
            Next
        End If
    End Sub

    Private Shared ReadOnly DateText As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")

    Private Function FromDb(ByVal name As String, ByVal v As Object) As Object
        If TypeOf v Is String AndAlso DateText.IsMatch(CStr(v)) Then Return Date.ParseExact(CStr(v), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf v Is Long Then
            Dim f = mFields(name)
            If f IsNot Nothing AndAlso CInt(f.FType) = 1 Then Return CLng(v) <> 0
            If CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
        End If
        Return v
    End Function

    ''' <summary>A NULL read from the database comes back as the empty value of the field's type (0, "", the zero date, False) as the SAF data object gives it; an untyped NULL (a NULL literal or expression) counts as an integer, as in SQL Server.</summary>
    Private Function EmptyValue(ByVal name As String, ByVal dbType As String) As Object
        Dim f = CType(mFields(name), SAFField)
        If f IsNot Nothing AndAlso CInt(f.FType) = 1 Then Return False
        Select Case If(f IsNot Nothing, ColumnType(f).Split(" "c)(0), dbType.ToUpperInvariant())
            Case "INTEGER", "INT" : Return 0
            Case "REAL", "FLOAT" : Return 0.0
            Case "DATETIME" : Return #12/30/1899#
            Case "TEXT" : Return ""
        End Select
        Return 0
    End Function

    Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Dim id = If(EOF, Nothing, CurrentValue("ID"))
        Init()
        If id IsNot Nothing Then
            Dim i = mRows.FindIndex(Function(r) r.ContainsKey("ID") AndAlso Equals(r("ID"), id))
            If i >= 0 Then mPos = i
            ' A record added under a filter that leaves it out ("0=1") stays the current one.
            If i < 0 Then
                mRows.AddRange(ReadRecords("ID=" & SqlLiteral(id)))
                mPos = mRows.Count - 1
            End If
        End If
        Return True
    End Function

    Private Function CurrentValue(ByVal name As String) As Object
        If mEdit IsNot Nothing AndAlso mEdit.ContainsKey(name) Then Return mEdit(name)
        If mAdding Then Return DBNull.Value
        If mPos < 0 OrElse mPos >= mRows.Count Then Return DBNull.Value
        Dim v As Object = Nothing
        If mRows(mPos).TryGetValue(name, v) Then Return v
        Return DBNull.Value
    End Function

    Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            If mAttributes.ContainsKey(SourceAttr) AndAlso TypeOf mAttributes(SourceAttr) Is ISAFObject Then Return CType(mAttributes(SourceAttr), ISAFObject).Field(pIndex)
            Dim dot = pIndex.IndexOf("."c)
            If dot > 0 Then
                Dim linked = TryCast(Field(pIndex.Substring(0, dot)), ISAFObject)
                If linked Is Nothing OrElse linked.EOF Then Return Nothing
                Return linked.Field(pIndex.Substring(dot + 1))
            End If
            Dim f = CType(mFields(pIndex), SAFField)
            If f IsNot Nothing AndAlso f.IsLink Then Return LinkedObject(f)
            ' A NULL (or no current row) reads as Empty, which converts to 0, "", False or no date,
            ' as the callers' CInt/CStr/CBool/CDate on unset fields take it.
            Dim v = CurrentValue(pIndex)
            Return If(IsDBNull(v), Nothing, v)
        End Get
        Set(ByVal value As Object)
            If mEdit Is Nothing Then
                If EOF Then Throw New InvalidOperationException("No current record for " & pIndex)
                mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End If
            mEdit(pIndex) = If(value Is Nothing, DBNull.Value, value)
        End Set
    End Property

    ''' <summary>The record(s) a link field points at: LinkObject filtered by LinkQuery, "&lt;?&gt;" being the value of the LinkProperty's field.</summary>
    Private Function LinkedObject(ByVal f As SAFField) As ISAFObject
        Dim v = CurrentValue(CStr(f.LinkProperty.Value))
        Dim obj = mConnect.Parent.NewObject(f.LinkObject)
        obj.Filter = f.LinkQuery.Replace("<?>", If(IsDBNull(v), "NULL", SqlLiteral(v)))
        obj.Init()
        Return obj
    End Function

    Private Shared Function SqlLiteral(ByVal v As Object) As String
        If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
        If TypeOf v Is Date Then Return "'" & CStr(Global.SAFConnect.ToDb(v)) & "'"
        Return Convert.ToString(Global.SAFConnect.ToDb(v), CultureInfo.InvariantCulture)
    End Function

    Public Function AddNew() As Boolean Implements ISAFObject.AddNew
        mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        mAdding = True
        For Each f In mFields.List
            If f.DefaultValue IsNot Nothing AndAlso Not f.IsLink Then mEdit(f.Name) = f.DefaultValue
        Next
        Return True
    End Function

    Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        mEdit = Nothing
        mAdding = False
        Return True
    End Function

    Public Function Update() As Boolean Implements ISAFObject.Update
        If mEdit Is Nothing Then Return True
        ' The record is validated (by the business object when there is one) before it is written;
        ' callers read IsValid after Update for the reason of a refusal.
        If Not If(mParent IsNot Nothing, mParent.IsValid, IsValid) Then Return False
        Dim table = TableName
        Dim join = JoinParts()
        Dim own = ColumnsOf(table)
        Dim values = mEdit.Where(Function(kv) own.Contains(kv.Key, StringComparer.OrdinalIgnoreCase)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value, StringComparer.OrdinalIgnoreCase)
        Dim baseValues As Dictionary(Of String, Object) = Nothing
        If join IsNot Nothing Then
            Dim baseCols = ColumnsOf(join(0))
            baseValues = mEdit.Where(Function(kv) baseCols.Contains(kv.Key, StringComparer.OrdinalIgnoreCase) AndAlso Not values.ContainsKey(kv.Key)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value, StringComparer.OrdinalIgnoreCase)
        End If
        Dim id As Object
        If mAdding Then
            If join IsNot Nothing Then
                baseValues.Remove(join(2))
                If LinkedTable() <> "" AndAlso Not baseValues.ContainsKey("RefType") Then baseValues("RefType") = mName
                Insert(join(0), baseValues)
                values(join(1)) = CInt(mConnect.Scalar("SELECT last_insert_rowid()"))
                Insert(table, values)
                id = values(join(1))
            Else
                Insert(table, values)
                id = CInt(mConnect.Scalar("SELECT last_insert_rowid()"))
            End If
        Else
            Dim key = If(join IsNot Nothing, join(1), "ID")
            id = CurrentValue(key)
            Save(table, values, key, id)
            If join IsNot Nothing Then Save(join(0), baseValues, join(2), id)
        End If
        Dim wasAdding = mAdding
        mEdit = Nothing
        mAdding = False
        ' Read the saved record back and stand on it.
        Dim keyName = If(join IsNot Nothing, join(1), "ID")
        Dim saved = ReadRecords(keyName & "=" & SqlLiteral(id))
        If saved.Count > 0 Then
            If wasAdding Then
                mRows.Add(saved(0))
                mPos = mRows.Count - 1
            Else
                mRows(mPos) = saved(0)
            End If
        End If
        Return True
    End Function

    ''' <summary>The records of this object's query that the filter gives, whatever this object's own filter.</summary>
    Private Function ReadRecords(ByVal recordFilter As String) As List(Of Dictionary(Of String, Object))
        Dim copy As New SAFDataObject(mName) With {.mConnect = mConnect, .mParent = mParent, .Query = Query, .Filter = recordFilter}
        For Each kv In mAttributes
            copy.mAttributes(kv.Key) = kv.Value
        Next
        copy.Init()
        Return copy.mRows
    End Function

    Private Sub Insert(ByVal table As String, ByVal values As Dictionary(Of String, Object))
        Dim cols = values.Keys.ToList()
        If cols.Count = 0 Then
            mConnect.Run("INSERT INTO [" & table & "] DEFAULT VALUES")
            Return
        End If
        mConnect.Run("INSERT INTO [" & table & "] (" & String.Join(", ", cols.Select(Function(c) "[" & c & "]")) & ") VALUES (" &
                     String.Join(", ", cols.Select(Function(c, i) "$p" & i)) & ")", cols.Select(Function(c) values(c)).ToArray())
    End Sub

    Private Sub Save(ByVal table As String, ByVal values As Dictionary(Of String, Object), ByVal key As String, ByVal id As Object)
        Dim cols = values.Keys.Where(Function(c) Not String.Equals(c, key, StringComparison.OrdinalIgnoreCase)).ToList()
        If cols.Count = 0 Then Return
        Dim args = cols.Select(Function(c) values(c)).ToList()
        args.Add(id)
        mConnect.Run("UPDATE [" & table & "] SET " & String.Join(", ", cols.Select(Function(c, i) "[" & c & "] = $p" & i)) & " WHERE [" & key & "] = $key", args.ToArray())
    End Sub

    Public Function Delete() As Boolean Implements ISAFObject.Delete
        If mAdding Then Return CancelUpdate()
        If EOF Then Return False
        Dim join = JoinParts()
        If join IsNot Nothing Then
            Dim id = CurrentValue(join(1))
            mConnect.Run("DELETE FROM [" & TableName & "] WHERE [" & join(1) & "] = $id", id)
            mConnect.Run("DELETE FROM [" & join(0) & "] WHERE [" & join(2) & "] = $id", id)
        Else
            mConnect.Run("DELETE FROM [" & TableName & "] WHERE ID = $id", CurrentValue("ID"))
        End If
        mRows.RemoveAt(mPos)
        mEdit = Nothing
        Return True
    End Function

    ''' <summary>The stored record is valid; the business objects check their own rules (field attribute 1 marks the text fields of every kind, not the must-enter ones).</summary>
    Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            mAttributes(ErrorText) = ""
            Return True
        End Get
    End Property

    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If String.Equals(name, "UpdateTableStruc", StringComparison.OrdinalIgnoreCase) Then
            UpdateTableStruc()
            Return True
        End If
        ' The host's filter parser: this object's fields in SelectQuery get the alias A (A10 after "<<<10>>>"); From names the object.
        If String.Equals(name, "ParseFields", StringComparison.OrdinalIgnoreCase) Then
            Dim q = CStr(ParamsValue(params, "SelectQuery"))
            Dim m = Regex.Match(q, "^<<<(\d+)>>>")
            Dim tableAlias = "A" & m.Groups(1).Value
            ParamsValue(params, "From") = If(mName <> "", mName, mParent.SAFType) & " " & tableAlias
            ParamsValue(params, "Where") = ""
            Return Regex.Replace(q.Substring(m.Length), "'[^']*'|\b\w+\b", Function(w) If(mFields(w.Value) IsNot Nothing, tableAlias & "." & w.Value, w.Value))
        End If
        ' A command of another module's object is that module's work: a procedure written for it (SAFProcedure "<Object>.<Command>", the IDs as $1, $2, ...) answers it.
        Dim ids = CType(ParamsObject(params, "ID"), SAFParams)
        Dim answer = If(mName = "", Nothing, mConnect.RunProcedure(mName & "." & name, ids.Keys.ToDictionary(Function(k) k, Function(k) ParamsValue(ids, k))))
        ' A document of another module is a GDocument: GDocument's commands run standing on this record.
        If LinkedTable() <> "" AndAlso answer Is Nothing Then
            If params Is Nothing Then params = mConnect.Parent.newISAFParams()
            If ParamsValue(params, "DocObj") Is Nothing Then ParamsValue(params, "DocObj") = Me
            Return mConnect.Parent.NewObject("GDocument").Execute(name, params, pID)
        End If
        ' The call is recorded like a stored procedure's.
        If mName <> "" Then mConnect.Run("INSERT INTO SAFSPCall (Name, Params) VALUES ($n, $p)", mName & "." & name, If(params Is Nothing, "", CType(params, SAFParams).Dump()))
        Return If(answer Is Nothing, Nothing, answer(0))
    End Function

    ''' <summary>Creates the table from the declared fields (link fields are not columns) or adds the missing columns; an own table with a join query also gets the view.</summary>
    Private Sub UpdateTableStruc()
        Dim table = TableName
        Dim cols = ColumnsOf(table)
        Dim join = JoinParts()
        Dim key = If(join IsNot Nothing, join(1), "ID")
        ' The fields that the base object (or its table) holds stay in the base table only.
        Dim baseCols As New List(Of String)
        If join IsNot Nothing Then
            baseCols = ColumnsOf(join(0))
            For Each bf As ISAFField In mConnect.Parent.NewObject(join(0)).Fields
                baseCols.Add(bf.Name)
            Next
        End If
        For Each f In mFields.List.Where(Function(x) Not x.IsLink)
            If cols.Contains(f.Name, StringComparer.OrdinalIgnoreCase) OrElse baseCols.Contains(f.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
            If cols.Count = 0 Then
                mConnect.Run("CREATE TABLE [" & table & "] ([" & key & "] INTEGER PRIMARY KEY)")
                cols.Add(key)
                If String.Equals(f.Name, key, StringComparison.OrdinalIgnoreCase) Then Continue For
            End If
            mConnect.Run("ALTER TABLE [" & table & "] ADD COLUMN [" & f.Name & "] " & ColumnType(f))
            cols.Add(f.Name)
        Next
        If mAttributes.ContainsKey(JoinAttr) Then
            mConnect.Run("DROP VIEW IF EXISTS [" & mParent.SAFType & "]")
            mConnect.Run("CREATE VIEW [" & mParent.SAFType & "] AS " & SqlAdapter.ToSqlite(CStr(mAttributes(JoinAttr))))
        End If
    End Sub

    ''' <summary>The field type of a column from its declared type: integer 4, number 5, date 8, text 10.</summary>
    Private Shared Function ColumnFType(ByVal declared As String) As SAFDataType
        Dim t = declared.ToUpperInvariant()
        If t.Contains("INT") Then Return CType(4, SAFDataType)
        If t.Contains("REAL") OrElse t.Contains("FLOA") OrElse t.Contains("DOUB") OrElse t.Contains("NUM") OrElse t.Contains("DEC") OrElse t.Contains("MONEY") Then Return CType(5, SAFDataType)
        If t.Contains("DATE") OrElse t.Contains("TIME") Then Return CType(8, SAFDataType)
        Return CType(10, SAFDataType)
    End Function

    Private Shared Function ColumnType(ByVal f As SAFField) As String
        ' A link to another record (IDxxx) stays NULL until it is set.
        If f.Name.Length > 2 AndAlso f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) Then Return "INTEGER"
        Select Case CInt(f.FType)
            Case 1, 3, 4 : Return "INTEGER DEFAULT 0"
            Case 5, 6, 20, 21, 22 : Return "REAL DEFAULT 0"
            Case 8 : Return "DATETIME DEFAULT '1899-12-30 00:00:00'"
            Case Else : Return "TEXT DEFAULT ''"
        End Select
    End Function

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            If mAdding Then Return False
            Return mPos >= mRows.Count OrElse mRows.Count = 0
        End Get
    End Property
    Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mPos < 0 OrElse mRows.Count = 0
        End Get
    End Property
    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return mRows.Count
        End Get
    End Property
    Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return MoveTo(0)
    End Function
    Public Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return MoveTo(mRows.Count - 1)
    End Function
    Public Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return MoveTo(mPos + 1)
    End Function
    Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return MoveTo(mPos - 1)
    End Function
    Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return MoveTo(If(start Is Nothing, mPos, CInt(start)) + off)
    End Function
    Private Function MoveTo(ByVal pos As Integer) As Boolean
        mEdit = Nothing
        mAdding = False
        mPos = Math.Max(-1, Math.Min(pos, mRows.Count))
        Return mPos >= 0 AndAlso mPos < mRows.Count
    End Function

    ''' <summary>Moves to the first row from the current one on that meets "Name op value [AND ...]".</summary>
    Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Dim conds = Regex.Split(vFind, "\s+AND\s+", RegexOptions.IgnoreCase).Select(Function(c) Regex.Match(c.Trim(), "^\[?(\w+)\]?\s*(=|<>|>=|<=|>|<)\s*'?(.*?)'?$")).ToList()
        For i As Integer = 0 To mRows.Count - 1
            Dim row = mRows(i)
            If conds.All(Function(m) Matches(row, m)) Then Return MoveTo(i)
        Next
        Return False
    End Function

    Private Shared Function Matches(ByVal row As Dictionary(Of String, Object), ByVal m As Match) As Boolean
        Dim v As Object = Nothing
        If Not row.TryGetValue(m.Groups(1).Value, v) OrElse IsDBNull(v) Then Return False
        Dim c As Integer
        Dim d As Double
        If Double.TryParse(m.Groups(3).Value, NumberStyles.Float, CultureInfo.InvariantCulture, d) AndAlso Not TypeOf v Is String Then
            c = CDbl(Global.SAFConnect.ToDb(v)).CompareTo(d)
        Else
            c = String.Compare(CStr(Global.SAFConnect.ToDb(v)), m.Groups(3).Value, StringComparison.OrdinalIgnoreCase)
        End If
        Select Case m.Groups(2).Value
            Case "=" : Return c = 0
            Case "<>" : Return c <> 0
            Case ">" : Return c > 0
            Case "<" : Return c < 0
            Case ">=" : Return c >= 0
            Case Else : Return c <= 0
        End Select
    End Function

    Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        mFields.Clear()
        For Each f As ISAFField In newFields
            mFields.Add(f)
        Next
        Return True
    End Function

    ''' <summary>The rows as an array (field, row), like a recordset's GetRows.</summary>
    Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        If mRows.Count = 0 Then Return Nothing
        Dim names = mRows(0).Keys.ToList()
        ' Only the rows argument is used here: start, fields and includeBookmarks are ignored. The
        ' array always begins at the current row and holds every column of the first row, whereas
        ' ADO's Recordset.GetRows begins at the bookmark given as Start and returns only the
        ' columns named in Fields.
        Dim n = If(rows < 0, mRows.Count - mPos, Math.Min(rows, mRows.Count - mPos))
        Dim result(names.Count - 1, n - 1) As Object
        For r As Integer = 0 To n - 1
            For c As Integer = 0 To names.Count - 1
                result(c, r) = mRows(mPos + r)(names(c))
            Next
        Next
        Return result
    End Function

    Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mFields
        End Get
    End Property
    Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return If(mName <> "", mName, TableName)
        End Get
    End Property
    Public Property Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mPos
        End Get
        Set(ByVal value As Object)
            MoveTo(CInt(value))
        End Set
    End Property
    Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim v As Object = Nothing
            If mAttributes.TryGetValue(CInt(index), v) Then Return v
            Return If(CInt(index) = ErrorText, "", False)
        End Get
        Set(ByVal value As Object)
            mAttributes(CInt(index)) = value
        End Set
    End Property
    Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mConnect = CType(value, Global.SAFConnect)
        End Set
    End Property
    Public Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
