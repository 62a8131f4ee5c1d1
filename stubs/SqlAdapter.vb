' Part of the SAF host stand-in: the one SQL entry point. It turns the T-SQL forms that the business
' objects write into SQLite, and registers the SQL Server functions they call.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Module SqlAdapter
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Function ToSqlite(ByVal sql As String) As String
        ' A T-SQL batch may hold several statements without semicolons: each line that starts an
        ' INSERT, UPDATE or DELETE begins a new one.
        Dim parts = Regex.Split(sql, "\r?\n(?=[ \t]*(?:INSERT\s+INTO|UPDATE|DELETE)\s)", RegexOptions.IgnoreCase)
        If parts.Length > 1 Then Return String.Join(";" & vbLf, parts.Select(Function(x) ToSqlite(x)))
        Dim s = sql
        ' ISNULL is an operator keyword in SQLite: the function is IFNULL.
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", Opt)
        s = Regex.Replace(s, "\b(n?varchar)\s*\(\s*max\s*\)", "TEXT", Opt)
        s = Regex.Replace(s, "\bWITH\s*\(\s*NOLOCK\s*\)|\(\s*NOLOCK\s*\)", "", Opt)
        s = Regex.Replace(s, "(?<![\w'])N'", "'", Opt)
        s = Regex.Replace(s, "\bIF\s+OBJECT_ID\s*\(\s*'([^']+)'\s*(,\s*'\w*'\s*)?\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+(\S+)", "DROP TABLE IF EXISTS $3;", Opt)
        ' String concatenation with a literal: 'a' + x -> 'a' || x
        s = Regex.Replace(s, "(\+\s*)?('(?:[^']|'')*')(\s*\+)?", Function(x) If(x.Groups(1).Success, "|| ", "") & x.Groups(2).Value & If(x.Groups(3).Success, " ||", ""))
        s = Regex.Replace(s, "\b(DATEADD|DATEDIFF)\s*\(\s*(\w+)\s*,", "$1('$2',", Opt)
        ' cast(x as int|float) -> CASTINT(x) / CASTFLOAT(x), where a date counts days from 1900-01-01
        For i As Integer = 1 To 3
            s = Regex.Replace(s, "\bcast\s*\(((?:[^()]|\((?:[^()]|\([^()]*\))*\))*?)\s+as\s+(int|float)\s*\)", "CAST$2($1)", Opt)
        Next
        s = Regex.Replace(s, "\bint\s+identity(\s*\(\s*\d+\s*,\s*\d+\s*\))?", "INTEGER PRIMARY KEY AUTOINCREMENT", Opt)
        ' An index of a work table: SQLite index names are shared by all tables, and the options go.
        s = Regex.Replace(s, "^\s*CREATE\s+(?:UNIQUE\s+)?(?:(?:NON)?CLUSTERED\s+)?INDEX\s+(\w+)\s+ON\s+(\w+)\s*(\([^)]*\)).*$", "CREATE INDEX $1_$2 ON $2 $3", Opt)
        s = Regex.Replace(s, "#(\w+)", "temp_$1")
        ' SELECT cols INTO t FROM ... -> CREATE TABLE t AS SELECT cols FROM ...
        s = Regex.Replace(s, "^\s*SELECT\s+(.*?)\s+INTO\s+(\S+)\s+FROM\s", "CREATE TABLE $2 AS SELECT $1 FROM ", Opt)
        ' (SELECT TOP n ...) -> (SELECT ... LIMIT n) in a subquery
        Dim t = Regex.Match(s, "\(\s*SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", Opt)
        While t.Success
            Dim depth = 0, e = t.Index
            Do
                depth += If(s(e) = "("c, 1, If(s(e) = ")"c, -1, 0))
                e += 1
            Loop Until depth = 0 OrElse e >= s.Length
            s = s.Substring(0, t.Index) & "(SELECT " & t.Groups(1).Value & s.Substring(t.Index + t.Length, e - 1 - t.Index - t.Length) & " LIMIT " & t.Groups(2).Value & s.Substring(e - 1)
            t = Regex.Match(s, "\(\s*SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", Opt)
        End While
        ' SELECT TOP n ... -> SELECT ... LIMIT n (one statement)
        Dim m = Regex.Match(s, "^\s*SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", Opt)
        If m.Success Then s = "SELECT " & m.Groups(1).Value & s.Substring(m.Length) & " LIMIT " & m.Groups(2).Value
        ' UPDATE a SET ... FROM T1 x, T a <joins> WHERE ... -> UPDATE T AS a SET ... FROM T1 x, <joins as comma list> WHERE ...
        ' (ON conditions join the WHERE; the FROM and WHERE of the statement itself, not those of a subquery in SET)
        m = Regex.Match(s, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(.*)$", Opt)
        While m.Success AndAlso Depth(m.Groups(2).Value) > 0
            m = Regex.Match(s, "^\s*UPDATE\s+(\w+)\s+SET\s+(.{" & (m.Groups(2).Length + 1) & ",}?)\s+FROM\s+(.*)$", Opt)
        End While
        If m.Success Then
            Dim rest = m.Groups(3).Value
            Dim where = ""
            Dim w = Regex.Match(rest, "\sWHERE\s", Opt)
            While w.Success AndAlso Depth(rest.Substring(0, w.Index)) > 0
                w = w.NextMatch()
            End While
            If w.Success Then where = rest.Substring(w.Index) : rest = rest.Substring(0, w.Index)
            Dim target = ""
            Dim froms As New List(Of String), conds As New List(Of String)
            For Each j In Regex.Split(rest, "\s*,\s*|\s(?:INNER\s+|LEFT\s+(?:OUTER\s+)?)?JOIN\s", Opt)
                Dim p = Regex.Match(j, "^\s*(\[?\w+\]?)(?:\s+(?:AS\s+)?(?!ON\b)(\w+))?(?:\s+ON\s+(.*))?\s*$", Opt)
                If Not p.Success Then target = "" : Exit For
                Dim name = If(p.Groups(2).Success, p.Groups(2).Value, p.Groups(1).Value.Trim("["c, "]"c))
                If String.Equals(name, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then target = p.Groups(1).Value & " AS " & name Else froms.Add(p.Groups(1).Value & " " & name)
                If p.Groups(3).Success Then conds.Add("(" & p.Groups(3).Value & ")")
            Next
            If target <> "" Then
                s = "UPDATE " & target & " SET " & Regex.Replace(m.Groups(2).Value, "(^|,)(\s*)" & m.Groups(1).Value & "\.(\w+\s*=)", "$1$2$3", Opt)
                If froms.Count > 0 Then s &= " FROM " & String.Join(", ", froms)
                If conds.Count > 0 Then where = If(where = "", " WHERE ", where & " AND ") & String.Join(" AND ", conds)
                s &= where
            End If
        End If
        ' DELETE a FROM T a <joins> WHERE ... -> DELETE FROM T WHERE ID IN (SELECT a.ID FROM T a <joins> WHERE ...)
        m = Regex.Match(s, "^\s*DELETE\s+(\w+)\s+FROM\s+(\w+)\s+(?:AS\s+)?(\w+)\b(.*)$", Opt)
        If m.Success AndAlso String.Equals(m.Groups(1).Value, m.Groups(3).Value, StringComparison.OrdinalIgnoreCase) Then
            s = "DELETE FROM " & m.Groups(2).Value & " WHERE rowid IN (SELECT " & m.Groups(3).Value & ".rowid FROM " & m.Groups(2).Value & " " & m.Groups(3).Value & m.Groups(4).Value & ")"
        End If
        Return s
    End Function

    ''' <summary>How many more parentheses the text opens than it closes.</summary>
    Private Function Depth(ByVal text As String) As Integer
        Return text.Count(Function(ch) ch = "("c) - text.Count(Function(ch) ch = ")"c)
    End Function

    Private Function ToDate(ByVal v As Object) As Date?
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        If TypeOf v Is String Then Return Date.Parse(CStr(v), CultureInfo.InvariantCulture)
        Return Date.FromOADate(CDbl(v))
    End Function

    Private Function DateText(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The SQL Server functions that the business objects' SQL calls.</summary>
    Public Sub Register(ByVal db As SqliteConnection)
        db.CreateFunction("ISNULL", Function(a As Object, b As Object) If(a Is Nothing OrElse IsDBNull(a), b, a))
        db.CreateFunction("LEN", Function(a As String) If(a Is Nothing, 0, a.TrimEnd().Length))
        db.CreateFunction("YEAR", Function(d As Object) If(ToDate(d) Is Nothing, CType(DBNull.Value, Object), ToDate(d).Value.Year))
        db.CreateFunction("MONTH", Function(d As Object) If(ToDate(d) Is Nothing, CType(DBNull.Value, Object), ToDate(d).Value.Month))
        db.CreateFunction("DAY", Function(d As Object) If(ToDate(d) Is Nothing, CType(DBNull.Value, Object), ToDate(d).Value.Day))
        db.CreateFunction("GETDATE", Function() DateText(Now))
        db.CreateFunction("NEWID", Function() Guid.NewGuid().ToString().ToUpperInvariant())
        db.CreateFunction("CASTFLOAT", Function(a As Object) As Object
                                           If a Is Nothing OrElse IsDBNull(a) Then Return DBNull.Value
                                           Dim d As Double
                                           If TypeOf a Is String AndAlso Not Double.TryParse(CStr(a), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return (ToDate(a).Value - #1/1/1900#).TotalDays
                                           Return Convert.ToDouble(a, CultureInfo.InvariantCulture)
                                       End Function)
        db.CreateFunction("CASTINT", Function(a As Object) As Object
                                         If a Is Nothing OrElse IsDBNull(a) Then Return DBNull.Value
                                         Dim d As Double
                                         If TypeOf a Is String AndAlso Not Double.TryParse(CStr(a), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return CLng(Math.Round((ToDate(a).Value - #1/1/1900#).TotalDays, MidpointRounding.AwayFromZero))
                                         Return CLng(Math.Truncate(Convert.ToDouble(a, CultureInfo.InvariantCulture)))
                                     End Function)
        db.CreateFunction("DATEADD", Function(part As String, n As Double, d As Object) As Object
                                         Dim x = ToDate(d)
                                         If x Is Nothing Then Return DBNull.Value
                                         Select Case part.ToLowerInvariant()
                                             Case "day", "dd", "d" : Return DateText(x.Value.AddDays(n))
                                             Case "month", "mm", "m" : Return DateText(x.Value.AddMonths(CInt(n)))
                                             Case "year", "yy", "yyyy" : Return DateText(x.Value.AddYears(CInt(n)))
                                         End Select
                                         Return DateText(x.Value)
                                     End Function)
        db.CreateFunction("DATEDIFF", Function(part As String, a As Object, b As Object) As Object
                                          Dim x = ToDate(a), y = ToDate(b)
                                          If x Is Nothing OrElse y Is Nothing Then Return DBNull.Value
                                          Select Case part.ToLowerInvariant()
                                              Case "month", "mm", "m" : Return (y.Value.Year - x.Value.Year) * 12 + y.Value.Month - x.Value.Month
                                              Case "year", "yy", "yyyy" : Return y.Value.Year - x.Value.Year
                                          End Select
                                          Return CLng((y.Value.Date - x.Value.Date).TotalDays)
                                      End Function)
    End Sub
End Module
