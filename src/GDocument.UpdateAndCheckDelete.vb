' Reprocesses a batch of uncertified documents and checks whether one document may be deleted, as
' two members of GDocument. UpdateDoc walks the ID list in params and repairs each document's rows
' according to its RefType. It then clears the session marks on the document's GDocRel links,
' reloads and updates it, runs its AfterUpdate step and may write an audit log entry, reporting
' progress through an optional callback. CheckDelete reads one document's RefType and, for sales
' and purchase orders, consignments, receipts and invoices, names the linked documents that block
' its removal. With Option Compare Text, the RefType and DocName comparisons ignore case.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

Partial Public Class GDocument
    Implements ISAFObject
    Implements ISAFCallback


    ''' <summary>
    ''' Returns Nothing; the caller gets the outcome through params, where ReturnID is set to the
    ''' first ID. A failing document is skipped without stopping the batch, and a document whose
    ''' GDocument row is certified or missing is left unchanged.
    ''' </summary>
    Public Function UpdateDoc(ByRef params As ISAFParams) As Object
        Dim I As Integer
        Dim CallBack As ISAFCallback
        Dim DocDate As Date
        Dim DocName As String
        Dim DocID As Integer
        Dim DocInfo As ISAFObject
        Dim Doc As ISAFObject = Nothing
        Dim DocRows As ISAFObject
        Dim DocParams As ISAFParams
        Dim Step1 As Integer
        Dim RefType As String, SrcDocNo As String
        Dim DocRecs As ISAFParams

        CallBack = Nothing
        ' An error outside the per-document loop ends the run at ERR_, which still sends the
        ' closing progress notifications.
        On Error GoTo ERR_

        If params.Exists("CallBack") Then
            CallBack = CType(ParamsValue(params, "CallBack"), ISAFCallback)
        End If
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.alProgressInit, "", 11)
        End If

        ' The progress bar starts with 11 steps. With fewer than 10 IDs the shortfall is ticked up
        ' front and every document ticks once, so 3 IDs give 7 + 3 ticks plus the last one at
        ' ERR_, 11 in all. With 10 or more IDs a tick comes every count \ 10 documents, so 25 IDs
        ' give Step1 = 2.
        If ParamsCount(params, "ID") >= 10 Then
            Step1 = ParamsCount(params, "ID") \ 10
        Else
            For I = 1 To 10 - ParamsCount(params, "ID")
                If Not CallBack Is Nothing Then
                    CallBack.Notify(1001, enuSAFNotifies.alProgress, "", Nothing)
                End If
            Next I
            Step1 = 1
        End If

        ' go through all the source documents
        For Each DocRecs In ParamsObject(params, "ID")
            ' Each entry of the ID list is itself a params object whose unnamed value is the
            ' document ID.
            DocID = ParamsValue(DocRecs, "")
            ' From here on a failure in one document jumps to NEXT_, which releases it and moves
            ' on to the next ID.
            On Error GoTo NEXT_

            I = I + 1

            ' A zero ID is skipped but still counts towards the progress ticks.
            If DocID Then
                ' define the document
                DocInfo = mSAFConnect.Parent.InitObject(
                        "SELECT RefType, DocName, DocDate, SourceDocNo FROM GDocument " &
                        "WHERE ID=" & DocID & " AND IsCertified=0", "", "", "", SAFRecordSetType.safSnapshot
                    )
                ' EOF here means the ID is unknown or already certified, so nothing is changed.
                If Not DocInfo.EOF Then
                    RefType = DocInfo.Field("RefType")
                    DocName = Trim(DocInfo.Field("DocName"))
                    ' A blank DocName falls back to RefType, which is then used as the object name
                    ' to load.
                    If DocName = "" Then DocName = RefType
                    DocDate = DocInfo.Field("DocDate")
                    SrcDocNo = DocInfo.Field("Sourcedocno")

                    ' Vouchers and bookings are only reloaded and updated, and their rows and
                    ' document links are not touched.
                    If (RefType = "VDVoucher") Or (RefType = "BDBookingO") Then
                        Doc = mSAFConnect.Parent.InitObject(DocName, "", "ID=" & DocID, "",
                       SAFRecordSetType.safSnapshot
                        )
                        Doc.Update()
                    Else
                        ' Every other type except WDocument first has BaseQuantity filled as
                        ' Quantity times the GRUnit Relation where it is still 0, e.g. Quantity 3
                        ' with Relation 12 gives 36; rows already set keep their value.
                        If RefType = "WDocument" Then
                            ' nothing to update
                        Else
                            ' update the base quantity of the rows where it is 0
                            mSAFConnect.ExecuteSQL(
                                "UPDATE R SET BaseQuantity=R.Quantity*U.Relation FROM " &
                                GetRowName(DocName) & " R, GRUnit U " &
                                "WHERE U.ID=R.IDGRUnit AND R.BaseQuantity=0 AND R." &
                             GetIDFieldName(DocName) &
                                "=" & DocID, SQLExecuteEnum.sqlExecDefault
                            )

                            ' Among CADocument types only CDMovement rows are recalculated. Types
                            ' other than CADocument instead lose rows whose ID link column and
                            ' IDFirst are both null, and rows whose IDFirst points at a row of the
                            ' same document with an empty CompletionType.
                            If RefType = "CADocument" Then
                                If DocName = "CDMovement" Then
                                    ' Only rows whose BasicCost is 0 are recalculated, each
                                    ' through its own CalculateMovementAmounts call with the
                                    ' document date passed in DocParams.
                                    DocRows = mSAFConnect.Parent.InitObject(
                                        "CADocRow", "", "(IDCADocument=" & DocID & " AND BasicCost=0)", "",
                                      SAFRecordSetType.safSnapshot
                                    )
                                    DocParams = mSAFConnect.Parent.newISAFParams()
                                    ParamsValue(DocParams, "DocDate") = DocInfo.Field("DocDate")
                                    Do Until DocRows.EOF
                                        DocRows.Execute("CalculateMovementAmounts", DocParams, 0)
                                        DocRows.NextRec()
                                    Loop
                                    DocParams = Nothing
                                    ' Setting safDestroy releases the row set; every object loaded
                                    ' in this file is released the same way.
                                    DocRows.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                                    DocRows = Nothing
                                End If
                            Else
                                ' delete every unlinked detail row
                                mSAFConnect.ExecuteSQL(
                                    "DELETE FROM " & GetRowName(DocName) & " WHERE IDDoc=" & DocID & " " & "AND ((" &
                                    GetIDFieldName(DocName) & " IS NULL AND IDFirst IS NULL) OR " & "(EXISTS(SELECT * FROM " & GetRowName(DocName) & " X WHERE X.IDDoc=" & DocID & " " & "AND X.ID=" & GetRowName(DocName) & ".IDFirst AND X.CompletionType=N'')))",
                                    SQLExecuteEnum.sqlExecDefault
                                    )
                            End If
                        End If
                        ' update the links between documents
                        mSAFConnect.ExecuteSQL(
                            "UPDATE GDocRel SET SessionID=0 WHERE SessionID<>0 AND (IDPrevDoc=" & DocID & " OR IDNextDoc=" & DocID & ")",
                            SQLExecuteEnum.sqlExecDefault
                        )

                        ' The document is loaded only after the SQL changes above, so Update works
                        ' on the repaired rows and reset links.
                        Doc = mSAFConnect.Parent.InitObject(
                            DocName, "", "ID=" & DocID, "",
                          SAFRecordSetType.safSnapshot
                        )
                        Doc.Update()
                    End If

                    ' AfterUpdate runs for every type that reached this point, vouchers and
                    ' bookings included, with OnUpdateDoc and NoCostUpdate set and the loaded
                    ' object passed as DocObj.
                    DocParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(DocParams, "ID", 1) = DocID
                    ParamsValue(DocParams, "OnUpdateDoc") = True
                    ParamsValue(DocParams, "NoCostUpdate") = True
                    ParamsValue(DocParams, "DocObj") = Doc
                    Doc.Execute("AfterUpdate", DocParams, 0)

                    ' A log entry is written only when the audit level for this document name is
                    ' 4. The date is passed as its OLE Automation value rounded to an Integer.
                    If mSAFConnect.GetAudit(0, "Document", DocName, 0, 4) = 4 Then
                        mSAFConnect.WriteLog(LogActionEnum.alUpdate, DocName, DocID, "Document updated", SrcDocNo, CInt(DocDate.ToOADate()))
                    End If
                End If
                DocInfo.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                DocInfo = Nothing
            End If
NEXT_:
            ' Ends the handling of a failed document, so that a failure in a later one jumps here too.
            On Error GoTo -1
            DocParams = Nothing
            ' Each document is released before the next one is loaded.
            If Not Doc Is Nothing Then Doc.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
            Doc = Nothing
            If I Mod Step1 = 0 Then
                If Not CallBack Is Nothing Then
                    CallBack.Notify(1001, enuSAFNotifies.alProgress, "", Nothing)
                End If
            End If
        Next

' The loop falls through into this block too, so it runs at the end of every call. Resume Next
' lets the Doc.Attributes line fail silently when Doc is already Nothing.
ERR_:
        On Error Resume Next
        DocParams = Nothing
        Doc.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
        Doc = Nothing
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.alProgress, "", Nothing)
            CallBack.Notify(1001, enuSAFNotifies.alNothing, "", Nothing)
        End If
        ' ReturnID echoes the first ID even if that document was skipped or failed.
        ParamsValue(params, "ReturnID") = ParamsValue(params, "ID", 1)
    End Function

    ''' <summary>
    ''' Returns a translated message naming the linked documents that block deletion of the first ID
    ''' in params. It returns Nothing when there are none, the ID is 0, the document is missing, its
    ''' RefType is not handled or any error occurs.
    ''' </summary>
    Public Function CheckDelete(ByRef params As ISAFParams) As Object
        Dim OtherModule As String = ""
        Dim ID As Integer
        Dim DocFrom As ISAFObject, RefType As String

        On Error GoTo ERR_

        ID = ParamsValue(params, "ID", 1)
        If ID = 0 Then Exit Function

        DocFrom = mSAFConnect.Parent.InitObject(
            "SELECT RefType FROM GDocument WHERE ID=" & ID,
            "",
            "",
            "",
            SAFRecordSetType.safSnapshot
        )
        If DocFrom.EOF Then GoTo ERR_

        ' RefType is upper-cased before the comparisons below, although Option Compare Text would
        ' match them in any case.
        RefType = UCase(DocFrom.Field("RefType"))
        If RefType = "SDORDER" Then
            ' An order is blocked by any consignment that refers to it.
            DocFrom = mSAFConnect.Parent.InitObject(
                "SDConsignmD", "", "IDSDOrder=" & ID, "", SAFRecordSetType.safSnapshot
            )
            If Not DocFrom.EOF Then
                OtherModule = mSAFConnect.Parent.Translate("SDConsignmD", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
            End If
        ElseIf RefType = "SDCONSIGNMD" Then
            ' A consignment is checked through its own order and invoice IDs. IDSDOrder 5 with
            ' IDSDInvoice 0 names only the order, and when both are nonzero both names are joined
            ' with a comma.
            DocFrom = mSAFConnect.Parent.InitObject(
                "SELECT IDSDOrder, IDSDInvoice FROM SDConsignmD WHERE ID=" & ID, "", "", "", SAFRecordSetType.safSnapshot
            )
            If Not DocFrom.EOF Then
                If CInt(DocFrom.Field("IDSDOrder")) <> 0 And CInt(DocFrom.Field("IDSDInvoice")) <> 0 Then
                    OtherModule = mSAFConnect.Parent.Translate("SDOrder", SAFLanguageEnum.language2, SAFLanguageEnum.language1) & _
                        ", " & mSAFConnect.Parent.Translate("SDInvoice", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
                ElseIf CInt(DocFrom.Field("IDSDOrder")) <> 0 Then
                    OtherModule = mSAFConnect.Parent.Translate("SDOrder", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
                ElseIf CInt(DocFrom.Field("IDSDInvoice")) <> 0 Then
                    OtherModule = mSAFConnect.Parent.Translate("SDInvoice", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
                End If
            End If
        ElseIf RefType = "SDINVOICE" Then
            DocFrom = mSAFConnect.Parent.InitObject(
                "SDConsignmD", "", "IDSDInvoice=" & ID, "", SAFRecordSetType.safSnapshot
            )
            If Not DocFrom.EOF Then
                OtherModule = mSAFConnect.Parent.Translate("SDConsignmD", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
            End If
        ElseIf RefType = "PDORDER" Then
            ' Purchase documents follow the sales pattern: an order is checked against its
            ' receipts, a receipt against its order and invoice, and an invoice against its
            ' receipts.
            DocFrom = mSAFConnect.Parent.InitObject(
                "PDReceiptD", "", "IDPDOrder=" & ID, "", SAFRecordSetType.safSnapshot
            )
            If Not DocFrom.EOF Then
                OtherModule = mSAFConnect.Parent.Translate("PDReceiptD", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
            End If
        ElseIf RefType = "PDRECEIPTD" Then
            DocFrom = mSAFConnect.Parent.InitObject(
                "SELECT IDPDOrder, IDPDInvoice FROM PDReceiptD WHERE ID=" & ID, "", "", "", SAFRecordSetType.safSnapshot
            )
            If Not DocFrom.EOF Then
                If CInt(DocFrom.Field("IDPDOrder")) <> 0 And CInt(DocFrom.Field("IDPDInvoice")) <> 0 Then
                    OtherModule = mSAFConnect.Parent.Translate("PDOrder", SAFLanguageEnum.language2, SAFLanguageEnum.language1) & _
                        ", " & mSAFConnect.Parent.Translate("PDInvoice", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
                ElseIf CInt(DocFrom.Field("IDPDOrder")) <> 0 Then
                    OtherModule = mSAFConnect.Parent.Translate("PDOrder", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
                ElseIf CInt(DocFrom.Field("IDPDInvoice")) <> 0 Then
                    OtherModule = mSAFConnect.Parent.Translate("PDInvoice", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
                End If
            End If
        ElseIf RefType = "PDINVOICE" Then
            DocFrom = mSAFConnect.Parent.InitObject(
                "PDReceiptD", "", "IDPDInvoice=" & ID, "", SAFRecordSetType.safSnapshot
            )
            If Not DocFrom.EOF Then
                OtherModule = mSAFConnect.Parent.Translate("PDReceiptD", SAFLanguageEnum.language2, SAFLanguageEnum.language1)
            End If
        Else
            ' Other document types produce no message.
            GoTo ERR_
        End If
        If OtherModule <> "" Then
            ' The message is the translated Err_ExistsLinkedDoc text followed by a colon and the
            ' names collected above.
            CheckDelete = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.language2, SAFLanguageEnum.language1) & _
                ": " & OtherModule
        End If

' Normal completion also passes through here.
ERR_:
        On Error Resume Next
        DocFrom = Nothing
    End Function

End Class
