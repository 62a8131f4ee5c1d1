Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("CreateDocFunc_NET.CreateDocFunc")>
Partial Public Class CreateDocFunc
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFCallback

    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect

    Private Function SAFCallback(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFCallback.CallBack
    End Function

    Private Function ISAFCallback_InputBox(ByVal callerID As Integer, ByRef Params As SAFParamsTypeLib.ISAFParams, Optional ByVal Buttons As SAFTypeLibNET.SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
    End Function

    Private Function ISAFCallback_MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFTypeLibNET.SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFTypeLibNET.SAFMsgBoxResult Implements ISAFCallback.MsgBox
    End Function

    ''' <summary>
    ''' Keeps two pairs of fields mutually exclusive, DocDate against DocDateValue and SourceDocNo
    ''' against DocNoValue, so that filling one field of a pair empties its partner; returns True
    ''' only when the notification names one of these four fields.
    ''' </summary>
    Private Function Notify(ByVal callerID As Integer, ByVal eNotify As Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFCallback.Notify

        Dim Params As SAFParamsTypeLib.ISAFParams

        ' Params is always Nothing at this point, so only the four field names decide. Option
        ' Compare Text makes these name checks case-insensitive.
        If Not Params Is Nothing Or (sMessage = "DocDateValue" Or sMessage = "DocDate" Or sMessage = "SourceDocNo" Or sMessage = "DocNoValue") Then

            If Params Is Nothing Then
                ' The changed parameter set arrives in vParam; the late-bound assignment raises an
                ' InvalidCastException if that object does not implement ISAFParams.
                Params = vParam
            End If

            ' Clearing happens only when the changed field is non-empty, so emptying one field
            ' never wipes the other.
            If sMessage = "DocDate" And CStr(SAFServFunctions.ParamsValue(Params, "DocDate", "Value")) <> "" Then
                ' And does not short-circuit, so the DocDate value is read for every one of the
                ' four messages, but only a DocDate change with a non-empty value reaches this
                ' line.
                SAFServFunctions.ParamsValue(Params, "DocDateValue", "Value") = ""
            ElseIf sMessage = "DocDateValue" And IsDate(SAFServFunctions.ParamsValue(Params, "DocDateValue", "Value")) Then
                ' Reached for DocDateValue only when its value parses as a date: entering "abc"
                ' leaves DocDate as it was, while a valid date empties it.
                SAFServFunctions.ParamsValue(Params, "DocDate", "Value") = ""
            End If

            ' Same rule for the document number pair, except that both directions test for a
            ' non-empty string rather than a date.
            If sMessage = "SourceDocNo" And CStr(SAFServFunctions.ParamsValue(Params, "SourceDocNo", "Value")) <> "" Then
                SAFServFunctions.ParamsValue(Params, "DocNoValue", "Value") = ""
            ElseIf sMessage = "DocNoValue" And CStr(SAFServFunctions.ParamsValue(Params, "DocNoValue", "Value")) <> "" Then
                ' For example, entering 42 in DocNoValue empties SourceDocNo here, and the 42
                ' itself is kept.
                SAFServFunctions.ParamsValue(Params, "SourceDocNo", "Value") = ""
            End If

            ' Other messages leave the default False.
            Notify = True
        End If

        ' Drops the reference to the COM parameter object.
        Params = Nothing

    End Function

End Class
