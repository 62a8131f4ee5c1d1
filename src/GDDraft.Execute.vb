' Routes named commands to GDDraft's own handlers and passes every other name to mData.Execute.
Option Compare Text
Option Strict On
Option Explicit On

Partial Public Class GDDraft
    Implements SAFTypeLibNET.ISAFCallback, SAFTypeLibNET.ISAFObject


    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' Params is ByRef, so a newly created params object reaches the caller; a zero pID leaves
        ' ID unset.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes these name matches case-insensitive.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CreateDocument"
                Return CreateDocument(params)
            Case Else
                Return mData.Execute(name, params)
        End Select

    End Function

End Class
