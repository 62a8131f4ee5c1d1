' Stand-in for the SAF host (server and connection) on SQLite through Microsoft.Data.Sqlite: it
' makes the business objects by ProgId, hands them the data object (SAFDataObject.vb), runs their
' SQL after adapting the T-SQL forms they use, and keeps options, translations, log, locks and the
' calls of the ERP database's stored procedures in tables of its own.
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class SAFServer
    Implements ISAFServer

    Public ReadOnly Connect As SAFConnect
    Private Shared ReadOnly ProgIds As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Opens (or creates) the database; ":memory:" keeps it in memory.</summary>
    Public Sub New(ByVal dbFile As String, Optional ByVal userID As Integer = 1)
        Connect = New SAFConnect(Me, dbFile, userID)
    End Sub

    ''' <summary>Makes the classes of an assembly reachable by their ProgId "Name_NET.Name".</summary>
    Public Shared Sub Register(ByVal asm As Assembly)
        For Each t In asm.GetTypes()
            Dim p = t.GetCustomAttribute(Of System.Runtime.InteropServices.ProgIdAttribute)()
            If p IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(t) Then ProgIds(p.Value) = t
        Next
    End Sub

    Public Shared ReadOnly Property ObjectNames As IEnumerable(Of String)
        Get
            Return ProgIds.Keys.Select(Function(k) k.Substring(k.IndexOf("."c) + 1)).ToList()
        End Get
    End Property

    ''' <summary>What the host does on a database update: UpdateTableStruc of every object, tables first, then views; returns the errors.</summary>
    Public Function UpdateAllTables() As List(Of String)
        Dim errors As New List(Of String)
        For Each action In New String() {"Update_Table", "Update_View"}
            For Each name In ObjectNames
                Try
                    Dim p As ISAFParams = newISAFParams()
                    ParamsValue(p, "Action") = action
                    NewObject(name).Execute("UpdateTableStruc", p)
                Catch ex As Exception
                    errors.Add(name & " " & action & ": " & ex.Message)
                End Try
            Next
        Next
        Return errors
    End Function

    ''' <summary>Runs a SQL script (SQLite, statements separated by semicolons) on the database.</summary>
    Public Sub RunScript(ByVal sql As String)
        Connect.Run(sql)
    End Sub

    Public Function NewObject(ByVal objectName As String) As ISAFObject Implements ISAFServer.NewObject
        Dim t As Type = Nothing
        Dim obj As ISAFObject
        If ProgIds.TryGetValue(objectName & "_NET." & objectName, t) Then
            obj = CType(Activator.CreateInstance(t), ISAFObject)
        Else
            obj = New SAFDataObject(objectName)
        End If
        obj.SAFConnect = Connect
        If TypeOf obj Is SAFDataObject Then CType(obj, SAFDataObject).DeclareColumns()
        Return obj
    End Function

    Public Function InitObject(ByVal source As String, Optional ByVal arg2 As String = "", Optional ByVal filter As String = "", Optional ByVal arg4 As String = "", Optional ByVal recordSetType As SAFRecordSetType = 0) As ISAFObject Implements ISAFServer.InitObject
        ' A name gives the object of that name (this project's class, or the plain data object), a SELECT a recordset.
        Dim obj As ISAFObject = If(source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase), New SAFDataObject(""), NewObject(source.Trim()))
        obj.SAFConnect = Connect
        If obj.Query = "" Then obj.Query = source
        obj.Filter = filter
        obj.Init()
        Return obj
    End Function

    Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
        Return New SAFParams
    End Function

    Public Function Translate(ByVal key As String, Optional ByVal language As SAFLanguageEnum = 2, Optional ByVal fallbackLanguage As SAFLanguageEnum = 1) As String Implements ISAFServer.Translate
        Dim v = Connect.Scalar("SELECT Text FROM SAFTranslation WHERE Key = $k", key)
        Return If(v Is Nothing OrElse IsDBNull(v), key, CStr(v))
    End Function

    ''' <summary>Server attributes come from the options table, section "Server", key = the number; unset is True (modules on).</summary>
    Public ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
        Get
            Return Connect.GetOption(0, "Server", CInt(index).ToString(CultureInfo.InvariantCulture), True)
        End Get
    End Property
End Class

Public Class SAFConnect
    Implements ISAFConnect

    Private ReadOnly mServer As SAFServer
    Private ReadOnly mUserID As Integer
    Public ReadOnly Db As SqliteConnection

    Public Sub New(ByVal server As SAFServer, ByVal dbFile As String, ByVal userID As Integer)
        mServer = server
        mUserID = userID
        Db = New SqliteConnection("Data Source=" & dbFile)
        Db.Open()
        SqlAdapter.Register(Db)
        Run("CREATE TABLE IF NOT EXISTS SAFOption (UserID INTEGER, Section TEXT, Key TEXT, Value, PRIMARY KEY (UserID, Section, Key));" &
            "CREATE TABLE IF NOT EXISTS SAFTranslation (Key TEXT PRIMARY KEY, Text TEXT);" &
            "CREATE TABLE IF NOT EXISTS SAFLog (ID INTEGER PRIMARY KEY, Action INTEGER, ObjectType TEXT, RecordID INTEGER, Description TEXT, Name TEXT, DocDate INTEGER, UserID INTEGER, TS TEXT, SAFType TEXT, RecID INTEGER, IDSAFUser INTEGER);" &
            "CREATE TABLE IF NOT EXISTS SAFLock (SAFType TEXT, RecordID INTEGER, UserID INTEGER, LockType TEXT, PRIMARY KEY (SAFType, RecordID));" &
            "CREATE TABLE IF NOT EXISTS SAFSPCall (ID INTEGER PRIMARY KEY, Name TEXT, Params TEXT);" &
            "CREATE TABLE IF NOT EXISTS SAFProcedure (Name TEXT PRIMARY KEY, Body TEXT);" &
            "CREATE TABLE IF NOT EXISTS SAFUser (ID INTEGER PRIMARY KEY, Name TEXT, IDEREmployee INTEGER)")
    End Sub

    ''' <summary>Runs SQL as written (SQLite), its $name parameters bound to the values in the order they first appear.</summary>
    Public Function Run(ByVal sql As String, ParamArray values() As Object) As Integer
        Using cmd = Command(sql, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
        Using cmd = Command(sql, values)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Command(ByVal sql As String, ByVal values() As Object) As SqliteCommand
        Dim cmd = Db.CreateCommand()
        cmd.CommandText = sql
        Dim names = Regex.Matches(sql, "\$\w+").Cast(Of Match)().Select(Function(m) m.Value).Distinct().ToList()
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue(names(i), ToDb(values(i)))
        Next
        Return cmd
    End Function

    ''' <summary>A value as the database keeps it: dates as text, booleans as 0/1, nothing as NULL.</summary>
    Public Shared Function ToDb(ByVal v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is [Enum] Then Return CInt(v)
        Return v
    End Function

    Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
        Get
            Return mServer
        End Get
    End Property

    Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
        Get
            Return mUserID
        End Get
    End Property

    Public ReadOnly Property DBType As DBTypeEnum Implements ISAFConnect.DBType
        Get
            Return DBTypeEnum.DBSQLServer
        End Get
    End Property

    Public ReadOnly Property SAFUser As Object Implements ISAFConnect.SAFUser
        Get
            Return Me
        End Get
    End Property

    ''' <summary>SAFUser.User(""): the connected user's record.</summary>
    Public Function User(ByVal name As String) As ISAFObject
        Return mServer.InitObject("SAFUser", "", "ID=" & mUserID.ToString(CultureInfo.InvariantCulture))
    End Function

    Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
        Return New SAFDataObject("")
    End Function

    Public Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object Implements ISAFConnect.ExecuteSQL
        Try
            Return Run(SqlAdapter.ToSqlite(sql))
        Catch ex As SqliteException When (options And SQLExecuteEnum.IgnoreErrors) <> 0
            Return 0
        End Try
    End Function

    Public Function Execute(ByVal name As String, ByRef params As ISAFParams) As Object Implements ISAFConnect.Execute
        Select Case name.ToUpperInvariant()
            Case "CREATEVIEW"
                Dim view = CStr(ParamsValue(params, "Name"))
                Run("DROP VIEW IF EXISTS [" & view & "]")
                Run("CREATE VIEW [" & view & "] AS " & SqlAdapter.ToSqlite(CStr(ParamsValue(params, "Select"))))
                Return True
            Case "LOCK", "UNLOCK"
                Dim safType = CStr(If(ParamsValue(params, "SAFType"), ""))
                Dim lockType = CStr(If(ParamsValue(params, "LockType"), ""))
                Dim ok = True
                ' UnLock without IDs releases every lock that the user (IDSAFUser, else this connection's) took under that LockType.
                If name.ToUpperInvariant() = "UNLOCK" AndAlso ParamsCount(params, "ID") = 0 Then Run("DELETE FROM SAFLock WHERE UserID = $u AND LockType = $l", CInt(If(ParamsValue(params, "IDSAFUser"), mUserID)), lockType)
                For Each idNode As SAFParams In ParamsObject(params, "ID")
                    Dim id = CInt(idNode.Value)
                    If name.ToUpperInvariant() = "UNLOCK" Then
                        Run("DELETE FROM SAFLock WHERE SAFType = $t AND RecordID = $id AND UserID = $u", safType, id, mUserID)
                    Else
                        Dim holder = Scalar("SELECT UserID FROM SAFLock WHERE SAFType = $t AND RecordID = $id", safType, id)
                        If holder Is Nothing Then
                            Run("INSERT INTO SAFLock (SAFType, RecordID, UserID, LockType) VALUES ($t, $id, $u, $l)", safType, id, mUserID, lockType)
                        ElseIf CInt(holder) <> mUserID Then
                            ok = False
                        End If
                    End If
                Next
                Return ok
            Case "PARSESQL"
                ' The SQL is already the database's dialect (SQL Server); ExecuteSQL adapts it when it runs.
                Return ParamsValue(params, "SQL")
            Case "EXECUTESP"
                Run("INSERT INTO SAFSPCall (Name, Params) VALUES ($n, $p)", CStr(ParamsValue(params, "Name")), CType(params, SAFParams).Dump())
                ' A procedure written for the database runs; the output parameters take its result row's columns in order.
                Dim spParams = CType(ParamsObject(params, "SPParams"), SAFParams)
                Dim row = RunProcedure(CStr(ParamsValue(params, "Name")), spParams.Keys.ToDictionary(Function(k) k, Function(k) ParamsValue(spParams, k, "Value")))
                If row Is Nothing Then Return True
                Dim column = 0
                For Each key In spParams.Keys
                    If CInt(ParamsValue(spParams, key, "Direction")) = SAFDirectionEnum.SAFDirectionOutPut AndAlso column < row.Length Then ParamsValue(spParams, key, "Value") = row(column) : column += 1
                Next
                Return True
        End Select
        Return Nothing
    End Function

    ''' <summary>Runs the procedure written under that name (SAFProcedure: one SELECT taking the arguments as $1, $2, ...); the first row of its result (Nothing values when it has none), or Nothing when no procedure is written.</summary>
    Public Function RunProcedure(ByVal name As String, ByVal args As Dictionary(Of String, Object)) As Object()
        Dim body = Scalar("SELECT Body FROM SAFProcedure WHERE Name = $n", name)
        If body Is Nothing OrElse IsDBNull(body) Then Return Nothing
        Using cmd = Db.CreateCommand()
            cmd.CommandText = SqlAdapter.ToSqlite(CStr(body))
            For Each kv In args
                If cmd.CommandText.Contains("$" & kv.Key) Then cmd.Parameters.AddWithValue("$" & kv.Key, ToDb(kv.Value))
            Next
            Using r = cmd.ExecuteReader()
                Dim row(r.FieldCount - 1) As Object
                If r.Read() Then r.GetValues(row)
                Return row
            End Using
        End Using
    End Function

    Public Function GetOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object Implements ISAFConnect.GetOption
        Dim v = Scalar("SELECT Value FROM SAFOption WHERE UserID = $u AND Section = $s AND Key = $k", 0, section, key)
        Return If(v Is Nothing, defaultValue, v)
    End Function

    Public Function GetUserOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, ByVal defaultValue As Object, Optional ByVal flag As Boolean = False) As Object Implements ISAFConnect.GetUserOption
        Dim v = Scalar("SELECT Value FROM SAFOption WHERE UserID IN ($u, 0) AND Section = $s AND Key = $k ORDER BY UserID DESC", userID, section, key)
        Return If(v Is Nothing, defaultValue, v)
    End Function

    ''' <summary>Audit flags: option section "Audit", key "SECTION/Object" (no row: no audit).</summary>
    Public Function GetAudit(ByVal userID As Integer, ByVal section As String, ByVal objectName As String, Optional ByVal reserved As Integer = 0, Optional ByVal mask As Integer = 0) As Integer Implements ISAFConnect.GetAudit
        Dim v = CInt(GetOption(0, "Audit", section & "/" & objectName, 0))
        Return If(mask = 0, v, v And mask)
    End Function

    ''' <summary>Access rights: option section "Access", key "SECTION/Object" (no row: full access).</summary>
    Public Function GetAccess(ByVal userID As Integer, ByVal section As String, ByVal objectName As String, ByVal reserved As Integer, ByVal mask As Integer, Optional ByVal extra As String = "") As Integer Implements ISAFConnect.GetAccess
        Dim v = CInt(GetUserOption(userID, "Access", section & "/" & objectName, -1))
        Return If(mask = 0, v, v And mask)
    End Function

    Public Sub WriteLog(ByVal action As LogActionEnum, ByVal objectType As String, ByVal recordID As Integer, ByVal description As String, ByVal name As String, Optional ByVal docDate As Integer = 0) Implements ISAFConnect.WriteLog
        Run("INSERT INTO SAFLog (Action, ObjectType, RecordID, Description, Name, DocDate, UserID, TS, SAFType, RecID, IDSAFUser) VALUES ($a, $o, $r, $d, $n, $dd, $u, $ts, $o, $r, $u)",
            CInt(action), objectType, recordID, description, name, docDate, mUserID, Now)
    End Sub

    Public Sub Rollback() Implements ISAFConnect.Rollback
    End Sub
End Class
