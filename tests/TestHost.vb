' Test helpers: a fresh in-memory database with the objects' tables, and a scripted host screen.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Class TestHost
    Public ReadOnly Server As SAFServer

    Public Sub New()
        SAFServer.Register(GetType(Mellaria.SAF.SAFDocument.GRCurrency).Assembly)
        ' Each TestHost gets its own empty in-memory database, so tests share no rows.
        Server = New SAFServer(":memory:")
        Server.UpdateAllTables()
    End Sub

    Public Sub Sql(ByVal script As String)
        Server.RunScript(script)
    End Sub

    Public Function Scalar(ByVal sql As String) As Object
        Return Server.Connect.Scalar(sql)
    End Function

    ''' <summary>The column x of the query's rows, joined by spaces.</summary>
    Public Function Rows(ByVal sql As String) As String
        ' The query must name its output column x. For rows 1 and 2 this gives "1 2". With no
        ' rows, group_concat yields NULL, which IFNULL turns into an empty string.
        Return CStr(Scalar("SELECT IFNULL(group_concat(x, ' '), '') FROM (" & sql & ")"))
    End Function

    Public Function Params(ParamArray pairs() As Object) As ISAFParams
        Dim p = Server.newISAFParams()
        ' Arguments alternate between key and value. With an odd count the last key has no value
        ' and is skipped: for five items, i takes only 0 and 2.
        For i As Integer = 0 To pairs.Length - 2 Step 2
            ' A key such as "A/B" is split into the path parts "A" and "B".
            ParamsValue(p, CStr(pairs(i)).Split("/"c).Cast(Of Object)().ToArray()) = pairs(i + 1)
        Next
        Return p
    End Function
End Class

''' <summary>The host's screen in a test: records what was shown and gives the answers set.</summary>
Public Class ScriptedCallback
    Implements ISAFCallback
    Public Answer As SAFMsgBoxResult = SAFMsgBoxResult.Yes
    Public InputOK As Boolean = True
    Public ReadOnly Messages As New List(Of String)

    Public Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
        ' Records the command and message together, separated by a space.
        Messages.Add(sCommand & " " & sMessage)
        Return True
    End Function
    Public Overridable Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
        ' Leaves Params unchanged and reports only the preset outcome.
        Return InputOK
    End Function
    Public Overridable Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(Prompt)
        Return Answer
    End Function
    ''' <summary>
    ''' Notifications are acknowledged but not recorded in Messages.
    ''' </summary>
    Public Function Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        Return True
    End Function
End Class
