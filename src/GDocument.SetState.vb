Option Compare Text

Imports System.Xml.XPath

Imports Microsoft.VisualBasic

Imports mDefs = Mellaria.SAF.SAFDocument.mDefinitions
Imports mse = Mellaria.SAF.ServFunctions.SAFServFunctions



Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Linq
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class GDocument
    Implements SAFTypeLibNET.ISAFObject
    Implements SAFTypeLibNET.ISAFCallback


    Public Function SetState(ByRef params As ISAFParams) As Object
        Dim docDate As Date
        Dim enterDoc As Boolean
        Dim docName As String = ""
        Dim docId As Integer
        Dim auditOn As Boolean
        Dim invoiceObj As ISAFObject
        Dim tmpParams As ISAFParams
        Dim rs As ISAFObject
        Dim oldState As String = ""
        Dim refType As String
        Dim sourceDocNo As String = ""
        Dim newState As String
        Dim idParam As ISAFParams

        On Error GoTo ErrHandler

1:      If Trim(CStr(mse.ParamsValue(params, "State"))) = "" Then
2:          newState = ""
3:      Else
4:          newState = UCase(Left(CStr(mse.ParamsValue(params, "State")), 1))
5:      End If
6:      For Each idParam In mse.ParamsObject(params, "ID")
7:          docId = CInt(mse.ParamsValue(idParam, ""))
8:          If docId <> 0 Then
9:              rs = mSAFConnect.Parent.InitObject("SELECT DocState, DocName, RefType, DocDate, SourceDocNo FROM GDocument WHERE ID=" & CStr(docId), "", "", "", SAFRecordSetType.srtReadOnly)
10:             refType = CStr(rs.Field("RefType"))
11:             auditOn = CBool(mSAFConnect.GetAudit(mSAFConnect.UserID, "Document", If(CStr(rs.Field("DocName")) = "", refType, CStr(rs.Field("DocName"))), 0, 4))
12:             If auditOn Then
13:                 oldState = CStr(rs.Field("DocState"))
14:                 docDate = CDate(rs.Field("DocDate"))
15:                 sourceDocNo = CStr(rs.Field("Sourcedocno"))
16:                 If CStr(rs.Field("DocName")) = "" Then
17:                     docName = refType
18:                 Else
19:                     docName = CStr(rs.Field("DocName"))
20:                 End If
21:             End If
22:             If refType = "GDDraft" Then
23:                 Continue For
24:             ElseIf refType = "VDVOUCHER" And newState = "F" Then
25:                 If CStr(rs.Field("DocState")) = "H" Or CStr(rs.Field("DocState")) = "P" Then
26:                     enterDoc = True
27:                 End If
28:                 rs = mSAFConnect.Parent.InitObject("SELECT IsOutGo FROM VDVoucher WHERE ID=" & CStr(docId), "", "", "", SAFRecordSetType.srtForwardOnly)
29:                 If CBool(rs.Field("IsOutgo")) Then
30:                     invoiceObj = mSAFConnect.Parent.NewObject("PDInvoice")
31:                 Else
32:                     invoiceObj = mSAFConnect.Parent.NewObject("SDInvoice")
33:                 End If
34:                 rs = mSAFConnect.Parent.InitObject("SELECT DISTINCT A.IDSourceDoc FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDSourceDoc = B.ID WHERE A.IDVDVoucher = " & CStr(docId) & " AND A.IDSourceDoc <> A.IDVDVoucher AND B.DocState <> 'F'", "", "", "", SAFRecordSetType.srtForwardOnly)
35:                 tmpParams = mSAFConnect.Parent.newISAFParams()
36:                 mse.ParamsValue(tmpParams, "ComputePenalty") = True
37:                 Do While Not rs.EOF
38:                     mse.ParamsValue(tmpParams, "ID", "1") = rs.Field("IDSourceDoc")
39:                     If CBool(invoiceObj.Execute("GetBalance", tmpParams, 0)) Then
40:                         mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState = 'F' WHERE ID = " & CStr(rs.Field("IDSourceDoc")), SQLExecuteEnum.seDefault)
41:                     Else
42:                         mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState = '' WHERE ID = " & CStr(rs.Field("IDSourceDoc")), SQLExecuteEnum.seDefault)
43:                     End If
44:                     mse.ParamsObject(tmpParams, "ID").Clear()
45:                     rs.NextRec()
46:                 Loop
47:                 tmpParams = Nothing
48:                 invoiceObj = Nothing
49:             End If
50:             mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState=N'" & Replace(newState, "'", "''") & "' WHERE ID=" & CStr(docId), SQLExecuteEnum.seDefault)
51:             If auditOn Then
52:                 mSAFConnect.WriteLog(LogActionEnum.laChange, docName, docId, "Document state changed: """ & oldState & """ -> """ & newState & """", sourceDocNo, CInt(docDate.ToOADate()))
53:             End If
54:             If refType = "SDOrder" Then
55:                 mSAFConnect.ExecuteSQL("UPDATE " & refType & "Row SET DocState=N'" & Replace(newState, "'", "''") & "' WHERE IDDoc=" & CStr(docId), SQLExecuteEnum.seIgnoreErrors)
56:             End If
57:             If newState = "F" And Mid(refType, 2) = "DInvoice" Then
58:                 mSAFConnect.ExecuteSQL("UPDATE V SET DocState=N'F' FROM GDocument V, VDVoucherRow R WHERE V.ID=R.IDVDVoucher AND R.IDVDVoucher<>R.IDSourceDoc AND V.DocState<>'F' AND R.IDSourceDoc=" & CStr(docId) & " AND NOT EXISTS(SELECT * FROM VDVoucherRow R2 INNER JOIN GDocument D ON D.ID=R2.IDSourceDoc WHERE D.DocState<>'F' AND V.ID=R2.IDVDVoucher AND R2.IDSourceDoc<>" & CStr(docId) & ")", SQLExecuteEnum.seDefault)
59:             End If
60:             If newState = "" And Mid(refType, 2) = "DInvoice" Then
61:                 mSAFConnect.ExecuteSQL("UPDATE V SET DocState=N'' FROM GDocument V, VDVoucherRow R WHERE V.ID=R.IDVDVoucher AND R.IDSourceDoc=" & CStr(docId), SQLExecuteEnum.seIgnoreErrors)
62:             End If
63:             If enterDoc Then
64:                 If IsNumeric(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument", 0, False)) Then
65:                     If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument", 0, False)) <> 0 Then
66:                         tmpParams = mSAFConnect.Parent.newISAFParams()
67:                         mse.ParamsValue(tmpParams, "ID", "1") = docId
68:                         EnterDocuments(tmpParams)
69:                         tmpParams = Nothing
70:                     End If
71:                 End If
72:             End If
73:             enterDoc = False
74:             rs = Nothing
75:         End If
76:     Next
77:     mse.ParamsValue(params, "ReturnID") = mse.ParamsValue(params, "ID", "1")
78:     SetState = True
ErrHandler:
        ' ErrorDescription gets a failure's text (none after success), and a failure returns Nothing.
        mErrorDescription = Err.Description
79:     Exit Function
80:     Resume
81: End Function

End Class
