' The host's part: opens the database through the stand-in host and drives the objects as the SAF
' host does. Usage: DBFILE setup | DBFILE sql FILE | DBFILE OBJECT COMMAND Name=Value ...
Imports System.Globalization

Module Program
    ''' <summary>The host's screen: messages are printed; questions are answered from SAF_ANSWER (Yes by default).</summary>
    Public Class ConsoleCallback
        Implements ISAFCallback
        ''' <summary>
        ''' Prints the command and its message, and returns True whatever was asked.
        ''' </summary>
        Public Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
            Console.WriteLine("[callback] " & sCommand & " " & sMessage)
            Return True
        End Function
        ''' <summary>
        ''' Runs the dialog headlessly. Choice lists are first narrowed to one value, then the
        ''' params are printed. Unless cancelled, each field takes its default, and then the
        ''' SAF_DIALOG pairs override those defaults in the order given.
        ''' </summary>
        Public Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
            Console.WriteLine("[dialog] " & Title)
            ' A choice list shows its DefaultValue (else its first item); the dialog returns the choice.
            For Each node As SAFParams In Params
                ' An Array value is a choice list. It takes its DefaultValue child's value, or
                ' element 0 when that child is missing or holds Nothing. An empty array makes
                ' GetValue(0) throw.
                If TypeOf node.Value Is Array Then node.Value = If(node.Child("DefaultValue", False)?.Value, CType(node.Value, Array).GetValue(0))
            Next
            Console.Write(CType(Params, SAFParams).Dump("  "))
            ' Cancel returns False before any default or SAF_DIALOG value is applied.
            If Environment.GetEnvironmentVariable("SAF_ANSWER") = "Cancel" Then Return False
            ' OK: each field keeps its default; SAF_DIALOG ("Name=Value;...") fills in fields as the
            ' user would, and the dialog's callback is told of each change.
            For Each name In CType(Params, SAFParams).Keys
                ' Defaults go in before the SAF_DIALOG loop, so an explicit pair always wins over
                ' a default.
                If CType(Params, SAFParams).Child(name, False).Exists("DefaultValue") Then ParamsValue(Params, name) = ParamsValue(Params, name, "DefaultValue")
            Next
            ' Parts without "=" are dropped. Split with a limit of 2 keeps later "=" in the value,
            ' so "Qty=5;Note=a=b" sets Qty to "5" and Note to "a=b".
            For Each pair In If(Environment.GetEnvironmentVariable("SAF_DIALOG"), "").Split(";"c).Where(Function(x) x.Contains("="c))
                Dim nv = pair.Split(New Char() {"="c}, 2)
                ParamsValue(Params, nv(0)) = Value(nv(1))
                ' Notify fires after the value is stored, so the dialog's callback already sees
                ' the new value.
                If TypeOf ParamsValue(Params, "Callback") Is ISAFCallback Then CType(ParamsValue(Params, "Callback"), ISAFCallback).Notify(callerID, 0, nv(0), Params)
                Console.WriteLine("[dialog] " & nv(0) & " = " & nv(1))
            Next
            Return True
        End Function
        Public Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine("[message] " & Prompt)
            ' With SAF_ANSWER unset the answer is Yes. The text is parsed case-insensitively, so
            ' "no" gives No. An unknown name makes Enum.Parse throw.
            Dim answer = If(Environment.GetEnvironmentVariable("SAF_ANSWER"), "Yes")
            Return CType([Enum].Parse(GetType(SAFMsgBoxResult), answer, True), SAFMsgBoxResult)
        End Function
        Public Function Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            If sMessage <> "" Then Console.WriteLine("[notify] " & sMessage)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Only exact yyyy-MM-dd or yyyy-MM-dd HH:mm:ss text becomes a Date. Everything else, numbers
    ''' included, stays a string.
    ''' </summary>
    Function Value(ByVal text As String) As Object
        Dim d As Date
        If Date.TryParseExact(text, New String() {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return text
    End Function

    Sub PrintRow(ByVal obj As ISAFObject)
        If obj.EOF Then Console.WriteLine("(no record)") : Return
        For Each f As ISAFField In obj.Fields
            ' Fields of type 1000 are skipped, the same test CopyFields applies. Invariant culture
            ' prints decimals with a point.
            If CInt(f.FType) <> 1000 Then Console.WriteLine(f.Name & " = " & Convert.ToString(obj.Field(f.Name), CultureInfo.InvariantCulture))
        Next
    End Sub

    ''' <summary>
    ''' Returns 2 for too few arguments, 1 when the object refuses a change, and 0 otherwise.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: DBFILE setup | DBFILE sql FILE | DBFILE OBJECT COMMAND Name=Value ...")
            Return 2
        End If
        ' Registration comes before the server is built and before any NewObject call.
        SAFServer.Register(GetType(Mellaria.SAF.SAFDocument.GRCurrency).Assembly)
        Dim server As New SAFServer(args(0))
        If args(1) = "setup" Then
            For Each e In server.UpdateAllTables()
                Console.WriteLine(e)
            Next
            Console.WriteLine("tables updated")
            Return 0
        End If
        If args(1) = "sql" Then
            ' The sql form needs a third argument; without it args(2) throws.
            server.RunScript(IO.File.ReadAllText(args(2)))
            Console.WriteLine("script run")
            Return 0
        End If
        Dim obj = server.NewObject(args(1))
        Dim command = args(2)
        ' Each later argument is split at its first "=". A bare name yields a one-element array.
        Dim pairs = args.Skip(3).Select(Function(a) a.Split(New Char() {"="c}, 2)).ToList()
        Select Case command
            Case "AddNew", "Update", "Delete"
                ' Parent=NAME: the object made inside that one (as the host sets Parent), e.g. a document of SDInvoice.
                If pairs.Any(Function(p) p(0) = "Parent") Then obj.Parent = server.NewObject(pairs.First(Function(p) p(0) = "Parent")(1))
                If command = "AddNew" Then
                    obj.Init()
                    obj.AddNew()
                Else
                    ' Update and Delete need an ID pair, since First throws when none exists. Its
                    ' text is pasted into the filter unchanged.
                    obj.Filter = "ID=" & pairs.First(Function(p) p(0) = "ID")(1)
                    obj.Init()
                End If
                If command = "Delete" Then
                    Try
                        ' A refusal can come as False, with the text read from the object's
                        ' attribute, or as a raised error.
                        If Not obj.Delete() Then Console.WriteLine("refused: " & CStr(obj.Attributes(CType(37, ISAFObjectAttributeEnum)))) : Return 1
                    Catch ex As Exception
                        ' An object refuses a delete by raising an error; the host shows its text.
                        Console.WriteLine("refused: " & ex.Message) : Return 1
                    End Try
                    Console.WriteLine("deleted")
                    Return 0
                End If
                ' ID and Parent were used above, and bare names are read later, so only the
                ' remaining Name=Value pairs are written as fields.
                For Each p In pairs.Where(Function(x) x(0) <> "ID" AndAlso x(0) <> "Parent" AndAlso x.Length = 2)
                    obj.Field(p(0)) = Value(p(1))
                Next
                ' IsValid is checked before Update, and either refusal ends with exit code 1.
                If Not obj.IsValid Then Console.WriteLine("refused: " & CStr(obj.Attributes(CType(37, ISAFObjectAttributeEnum)))) : Return 1
                If Not obj.Update() Then Console.WriteLine("refused: " & CStr(obj.Attributes(CType(37, ISAFObjectAttributeEnum)))) : Return 1
                PrintRow(obj)
                ' Bare names (LINK.Field) are read through the record's links.
                For Each p In pairs.Where(Function(x) x.Length = 1)
                    ' These are read after Update, so they reflect the saved record.
                    Console.WriteLine(p(0) & " = " & Convert.ToString(obj.Field(p(0)), CultureInfo.InvariantCulture))
                Next
                Return 0
        End Select
        Dim params As ISAFParams = server.newISAFParams()
        Dim records As New List(Of ISAFObject)
        ' The object reaches the console through this callback for messages and dialogs.
        ParamsValue(params, "CallBack") = New ConsoleCallback()
        For Each p In pairs
            ' "/" builds a path, so CreateDocParams/ORate=X sets ParamsValue(params,
            ' "CreateDocParams", "ORate").
            Dim path = p(0).Split("/"c)
            Dim values = p(1).Split(","c)
            ' "ID=3,7" becomes ID/1=3 and ID/2=7, the numbered list that CloneDoc walks. Another
            ' name with commas stays one string.
            If values.Length > 1 AndAlso p(0) = "ID" Then
                For i As Integer = 0 To values.Length - 1
                    ParamsValue(params, path.Cast(Of Object)().Concat(New Object() {CStr(i + 1)}).ToArray()) = Value(values(i))
                Next
            ElseIf p(1).StartsWith("@") Then
                ' @OBJECT:ID gives the object standing on that record (e.g. DocObj=@GDocument:5);
                ' @OBJECT:ID:FILTER stands on it among the rows FILTER gives, as in a grid.
                Dim spec = p(1).Substring(1).Split(New Char() {":"c}, 3)
                Dim rec = server.NewObject(spec(0))
                ' Without a filter part the object is limited to that single ID. With one, it
                ' opens every row the filter gives.
                rec.Filter = If(spec.Length > 2, spec(2), "ID=" & spec(1))
                rec.Init()
                ' Find then moves to the requested ID among those rows.
                If spec.Length > 2 Then rec.Find("ID=" & spec(1))
                ParamsValue(params, path.Cast(Of Object)().ToArray()) = rec
                ' Kept so its state can be shown after the command runs.
                records.Add(rec)
            ElseIf path.Length = 1 AndAlso path(0) = "ID" Then
                ' A single ID is still stored as ID/1, so commands always see the numbered form.
                ParamsValue(params, "ID", "1") = Value(p(1))
            Else
                ParamsValue(params, path.Cast(Of Object)().ToArray()) = Value(p(1))
            End If
        Next
        Dim result = obj.Execute(command, params)
        ' The params are dumped after Execute so values the command wrote back, such as TargetID
        ' or ReturnID, become visible.
        Console.WriteLine("result = " & If(result Is Nothing, "(nothing)", Convert.ToString(result, CultureInfo.InvariantCulture)))
        Console.Write(CType(params, SAFParams).Dump("  "))
        For Each rec In records
            ' The object's attribute text is added only when it is not empty.
            Console.WriteLine(rec.SAFType & " as the command left it:" & If(CStr(rec.Attributes(CType(37, ISAFObjectAttributeEnum))) <> "", " error: " & CStr(rec.Attributes(CType(37, ISAFObjectAttributeEnum))), ""))
            PrintRow(rec)
        Next
        Return 0
    End Function
End Module
