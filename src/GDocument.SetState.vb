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


    ''' <summary>
    ''' Sets a state on each listed document, then carries it further: a voucher set to F settles
    ''' its source documents, an invoice changing state updates the vouchers that contain it, and an
    ''' order copies the state to its rows. The IDs are handled in sequence, so an error ends the
    ''' loop with earlier IDs already changed.
    ''' </summary>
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

        ' Only the first character is kept, upper-cased, so "finished" becomes "F". A blank or
        ' missing State clears the state.
        If Trim(CStr(mse.ParamsValue(params, "State"))) = "" Then
            newState = ""
        Else
            newState = UCase(Left(CStr(mse.ParamsValue(params, "State")), 1))
        End If
        For Each idParam In mse.ParamsObject(params, "ID")
            docId = CInt(mse.ParamsValue(idParam, ""))
            If docId <> 0 Then
                rs = mSAFConnect.Parent.InitObject("SELECT DocState, DocName, RefType, DocDate, SourceDocNo FROM GDocument WHERE ID=" & CStr(docId), "", "", "", SAFRecordSetType.srtReadOnly)
                refType = CStr(rs.Field("RefType"))
                ' Audit is looked up for each document, using RefType when DocName is empty. The
                ' old values below are read only when a log entry will be written.
                auditOn = CBool(mSAFConnect.GetAudit(mSAFConnect.UserID, "Document", If(CStr(rs.Field("DocName")) = "", refType, CStr(rs.Field("DocName"))), 0, 4))
                If auditOn Then
                    oldState = CStr(rs.Field("DocState"))
                    docDate = CDate(rs.Field("DocDate"))
                    sourceDocNo = CStr(rs.Field("Sourcedocno"))
                    If CStr(rs.Field("DocName")) = "" Then
                        docName = refType
                    Else
                        docName = CStr(rs.Field("DocName"))
                    End If
                End If
                ' Drafts are skipped entirely, with no state change, no log entry and nothing
                ' passed on.
                If refType = "GDDraft" Then
                    Continue For
                ElseIf refType = "VDVOUCHER" And newState = "F" Then
                    ' Only a voucher that moves from H or P to F is later handed to
                    ' EnterDocuments.
                    If CStr(rs.Field("DocState")) = "H" Or CStr(rs.Field("DocState")) = "P" Then
                        enterDoc = True
                    End If
                    rs = mSAFConnect.Parent.InitObject("SELECT IsOutGo FROM VDVoucher WHERE ID=" & CStr(docId), "", "", "", SAFRecordSetType.srtForwardOnly)
                    If CBool(rs.Field("IsOutgo")) Then
                        invoiceObj = mSAFConnect.Parent.NewObject("PDInvoice")
                    Else
                        invoiceObj = mSAFConnect.Parent.NewObject("SDInvoice")
                    End If
                    ' Rows whose source is the voucher itself are excluded, and so are source
                    ' documents already in F.
                    rs = mSAFConnect.Parent.InitObject("SELECT DISTINCT A.IDSourceDoc FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDSourceDoc = B.ID WHERE A.IDVDVoucher = " & CStr(docId) & " AND A.IDSourceDoc <> A.IDVDVoucher AND B.DocState <> 'F'", "", "", "", SAFRecordSetType.srtForwardOnly)
                    tmpParams = mSAFConnect.Parent.newISAFParams()
                    mse.ParamsValue(tmpParams, "ComputePenalty") = True
                    Do While Not rs.EOF
                        ' The ID list is cleared after each call, so GetBalance always gets
                        ' exactly one document. True sets that document to F, and False clears its
                        ' state.
                        mse.ParamsValue(tmpParams, "ID", "1") = rs.Field("IDSourceDoc")
                        If CBool(invoiceObj.Execute("GetBalance", tmpParams, 0)) Then
                            mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState = 'F' WHERE ID = " & CStr(rs.Field("IDSourceDoc")), SQLExecuteEnum.seDefault)
                        Else
                            mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState = '' WHERE ID = " & CStr(rs.Field("IDSourceDoc")), SQLExecuteEnum.seDefault)
                        End If
                        mse.ParamsObject(tmpParams, "ID").Clear()
                        rs.NextRec()
                    Loop
                    tmpParams = Nothing
                    invoiceObj = Nothing
                End If
                ' The document's own state is written only after its voucher sources are settled,
                ' with quotes doubled for the SQL literal.
                mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState=N'" & Replace(newState, "'", "''") & "' WHERE ID=" & CStr(docId), SQLExecuteEnum.seDefault)
                If auditOn Then
                    mSAFConnect.WriteLog(LogActionEnum.laChange, docName, docId, "Document state changed: """ & oldState & """ -> """ & newState & """", sourceDocNo, CInt(docDate.ToOADate()))
                End If
                If refType = "SDOrder" Then
                    ' Only SDOrder has its rows updated. Errors here are ignored, so the loop goes
                    ' on.
                    mSAFConnect.ExecuteSQL("UPDATE " & refType & "Row SET DocState=N'" & Replace(newState, "'", "''") & "' WHERE IDDoc=" & CStr(docId), SQLExecuteEnum.seIgnoreErrors)
                End If
                ' Mid from position 2 matches any one-letter prefix, such as SDInvoice or
                ' PDInvoice. A voucher becomes F only when no other source document on it is
                ' unfinished. For example, with invoices 5 and 6 on voucher 9, finishing 5 while 6
                ' is still open leaves 9 unchanged.
                If newState = "F" And Mid(refType, 2) = "DInvoice" Then
                    mSAFConnect.ExecuteSQL("UPDATE V SET DocState=N'F' FROM GDocument V, VDVoucherRow R WHERE V.ID=R.IDVDVoucher AND R.IDVDVoucher<>R.IDSourceDoc AND V.DocState<>'F' AND R.IDSourceDoc=" & CStr(docId) & " AND NOT EXISTS(SELECT * FROM VDVoucherRow R2 INNER JOIN GDocument D ON D.ID=R2.IDSourceDoc WHERE D.DocState<>'F' AND V.ID=R2.IDVDVoucher AND R2.IDSourceDoc<>" & CStr(docId) & ")", SQLExecuteEnum.seDefault)
                End If
                If newState = "" And Mid(refType, 2) = "DInvoice" Then
                    ' Reopening an invoice clears the state of every voucher that lists it,
                    ' whatever its other sources are, and errors are ignored.
                    mSAFConnect.ExecuteSQL("UPDATE V SET DocState=N'' FROM GDocument V, VDVoucherRow R WHERE V.ID=R.IDVDVoucher AND R.IDSourceDoc=" & CStr(docId), SQLExecuteEnum.seIgnoreErrors)
                End If
                If enterDoc Then
                    ' A non-numeric or zero EnterDocument user option leaves the voucher
                    ' unentered.
                    If IsNumeric(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument", 0, False)) Then
                        If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument", 0, False)) <> 0 Then
                            tmpParams = mSAFConnect.Parent.newISAFParams()
                            mse.ParamsValue(tmpParams, "ID", "1") = docId
                            EnterDocuments(tmpParams)
                            tmpParams = Nothing
                        End If
                    End If
                End If
                ' This is reset so that the next ID starts without this document's voucher flag.
                enterDoc = False
                rs = Nothing
            End If
        Next
        ' ReturnID echoes the first ID entry.
        mse.ParamsValue(params, "ReturnID") = mse.ParamsValue(params, "ID", "1")
        SetState = True
ErrHandler:
        ' ErrorDescription gets a failure's text (none after success), and a failure returns Nothing.
        mErrorDescription = Err.Description
        Exit Function
        Resume
    End Function

End Class
