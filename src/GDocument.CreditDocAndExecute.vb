' Turns documents into reversing credit copies, checks for unbooked documents before a report, and
' routes named commands to the class's methods. CreateCreditDocument copies a document's header
' with logging off, links source and copy in GDocRel, and copies the top-level rows and then their
' child rows with amounts and quantities negated. It then turns logging back on, runs AfterUpdate
' and writes an audit entry. CheckUnBookedDoc may call EnterDocuments through a callback, and
' ISAFObject_Execute sends commands it does not list to mData. Option Compare Text makes every
' field-name and command-name comparison here case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


Partial Public Class GDocument
    Implements ISAFObject, ISAFCallback

    Public Function CreateCreditDocument(ByRef pParams As ISAFParams)
        Dim vSAFObject As ISAFObject
        Dim vFldName, vDocName As String
        Dim vIDDoc As Integer
        Dim vField As ISAFField
        Dim vSAFParams As ISAFParams
        Dim vData, vRows, vNDoc, vNRows, vPDoc, vPRows As ISAFObject
        Dim vNewIDDoc, vNewIDRows As Integer
        Dim vNewISAFParams As ISAFParams

        ' Each "ID" entry in pParams is handled on its own, so passing the same ID twice creates
        ' two credit documents.
        For Each vNewISAFParams In SAFServFunctions.ParamsObject(pParams, "ID")
            vIDDoc = SAFServFunctions.ParamsValue(vNewISAFParams, "")

            ' An ID of zero counts as False, so a zero entry is skipped and no query runs for it.
            If vIDDoc Then
                vSAFObject = mSAFConnect.Parent.InitObject("SELECT RefType, DocName FROM GDocument WHERE ID=" & vIDDoc)
                ' Each GoTo NextID here lands on the label inside the For loop, so a
                ' missing or unnamed document skips only this ID and the loop goes on with the
                ' next one.
                If vSAFObject.EOF Then GoTo NextID
                ' DocName is preferred as the object name, and RefType is used only when DocName
                ' is empty.
                If CStr(vSAFObject.Field("DocName")) <> "" Then
                    vDocName = vSAFObject.Field("DocName")
                ElseIf CStr(vSAFObject.Field("RefType")) <> "" Then
                    vDocName = vSAFObject.Field("RefType")
                Else
                    GoTo NextID
                End If

                vData = mSAFConnect.Parent.InitObject(vDocName, , "ID=" & vIDDoc)
                If vData.EOF Then GoTo NextID

                ' The "0=1" filter opens an empty set that serves only for adding the new header.
                vNDoc = mSAFConnect.Parent.InitObject(vDocName, , "0=1", , 4)
                With vNDoc
                    ' Logging stays off while the header and all rows are written, and is turned
                    ' back on before AfterUpdate runs.
                    .Execute("DisableLogging")
                    .AddNew()
                    For Each vField In vData.Fields
                        vFldName = vField.Name
                        ' Fields of type 1000 are skipped, and so are identity, numbering, GUID,
                        ' BookState, IsCertified, ReferenceNo and the
                        ' IDSDOrder/IDPDOrder/IDSDInvoice/IDPDInvoice links, so the copy takes
                        ' none of them from the source.
                        If vField.FType <> 1000 And vFldName <> "ID" And vFldName <> "IDRef" And vFldName <> "SYS_FLAGS" And vFldName <> "DocNo" And vFldName <> "SourceDocNo" And vFldName <> "DocGUID" And vFldName <> "BookState" And vFldName <> "IsCertified" And vFldName <> "ReferenceNo" And vFldName <> "IDSDOrder" And vFldName <> "IDPDOrder" And vFldName <> "IDSDInvoice" And vFldName <> "IDPDInvoice" Then
                            ' This is a prefix match, so TotalAmount and any longer TotalAmount…
                            ' or ApproxDifference… field is negated; for example 120.50 becomes
                            ' -120.50.
                            If Left(vFldName, 11) = "TotalAmount" Or Left(vFldName, 16) = "ApproxDifference" Then
                                .Field(vFldName) = -CDec(vData.Field(vFldName))
                            ElseIf vFldName = "DocDate" Or vFldName = "DealDate" Then
                                ' The credit document is dated today, not with the source's dates.
                                .Field(vFldName) = Today
                            ElseIf vFldName = "IDSAFUser" Then
                                .Field(vFldName) = mSAFConnect.UserID
                            ElseIf vFldName = "IDEREmployee" Then
                                .Field(vFldName) = mSAFConnect.SAFUser.User("").Field("IDEREmployee")
                            Else
                                .Field(vFldName) = vData.Field(vFldName)
                            End If
                        End If
                    Next
                    .Update()
                    ' The new header's ID is read after Update and used as the parent ID for every
                    ' copied row and for the GDocRel link.
                    vNewIDDoc = .Field("ID")
                End With

                ' Source and copy are both recorded under the same document name, with the source
                ' as the previous document and the copy as the next one; quotes in the name are
                ' doubled for the SQL literal.
                mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES ('" & Replace(vDocName, "'", "''") & "','" & Replace(vDocName, "'", "''") & "'," & vIDDoc & "," & vNewIDDoc & ")")

                ' Only top-level rows are read here, meaning rows whose IDFirst is NULL or 0.
                ' Child rows are copied inside the loop below, after their parent, so they can
                ' point to the parent's new ID.
                vRows = mSAFConnect.Parent.InitObject(SAFServFunctions.GetRowName(vDocName), , SAFServFunctions.GetIDFieldName(vDocName) & "=" & vIDDoc & " AND (IDFirst IS NULL OR IDFirst=0)")
                vNRows = mSAFConnect.Parent.InitObject(SAFServFunctions.GetRowName(vDocName), , "0=1", , 4)
                With vNRows
                    Do While Not vRows.EOF
                        .AddNew()
                        For Each vField In vRows.Fields
                            vFldName = vField.Name
                            If vField.FType <> 1000 And vFldName <> "ID" And vFldName <> "SYS_FLAGS" Then
                                ' The row's link to its header is switched to the new document's
                                ' ID, whichever of the two field names the row uses.
                                If vFldName = SAFServFunctions.GetIDFieldName(vDocName) Or vFldName = "IDDoc" Then
                                    .Field(vFldName) = vNewIDDoc
                                ElseIf Left(vFldName, 6) = "Amount" Or vFldName = "Cost" Or vFldName = "Quantity" Or vFldName = "BaseQuantity" Then
                                    .Field(vFldName) = -CDec(vRows.Field(vFldName))
                                Else
                                    .Field(vFldName) = vRows.Field(vFldName)
                                End If
                            End If
                        Next
                        .Update()
                        ' This ID is needed before the children are copied, because each child's
                        ' IDFirst is set to it.
                        vNewIDRows = .Field("ID")
                        ' Children of the current source row are those whose IDFirst equals that
                        ' row's ID. For example, source row 10 gets the new ID 55, and its
                        ' children are written with IDFirst=55.
                        vPDoc = mSAFConnect.Parent.InitObject(SAFServFunctions.GetRowName(vDocName), , "IDFirst=" & CStr(vRows.Field("ID")))
                        If Not vPDoc.EOF Then
                            vPRows = mSAFConnect.Parent.InitObject(SAFServFunctions.GetRowName(vDocName), , "0=1", , 4)
                            Do While Not vPDoc.EOF
                                .AddNew()
                                For Each vField In vPDoc.Fields
                                    vFldName = vField.Name
                                    If vField.FType <> 1000 And vFldName <> "ID" And vFldName <> "SYS_FLAGS" Then
                                        If vFldName = "IDFirst" Then
                                            .Field(vFldName) = vNewIDRows
                                        ElseIf vFldName = SAFServFunctions.GetIDFieldName(vDocName) Or vFldName = "IDDoc" Then
                                            .Field(vFldName) = vNewIDDoc
                                        ElseIf Left(vFldName, 6) = "Amount" Or vFldName = "Cost" Or vFldName = "Quantity" Or vFldName = "BaseQuantity" Then
                                            .Field(vFldName) = -CDec(vPDoc.Field(vFldName))
                                        Else
                                            .Field(vFldName) = vPDoc.Field(vFldName)
                                        End If
                                    End If
                                Next
                                .Update()
                                vPDoc.NextRec()
                            Loop
                        End If
                        ' The per-row objects are released before moving to the next top-level
                        ' row.
                        vPRows = Nothing
                        vPDoc = Nothing
                        vRows.NextRec()
                    Loop
                End With
                With vNDoc
                    .Execute("EnableLogging")
                    vSAFParams = mSAFConnect.Parent.newISAFParams()
                    ' AfterUpdate gets the new document's ID under "ID", and runs only after all
                    ' rows exist.
                    SAFServFunctions.ParamsValue(vSAFParams, "ID", "1") = vNewIDDoc
                    .Execute("AfterUpdate", vSAFParams)

                    ' Audit log entry
                    If mSAFConnect.GetAudit(0, "Document", vDocName, 0, 8) = 8 Then
                        ' The DocDate is passed as the whole-day part of its OLE Automation date
                        ' number.
                        mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, vDocName, .Field("ID"), vDocName & " Created/Updated (from: " & vDocName & ")", .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate()))
                    End If

                End With
            End If
' The normal path and every skip jump both reach this label, so each ID's objects are released
' before the next ID.
NextID:
            vNRows = Nothing
            vRows = Nothing
            vNDoc = Nothing
            vData = Nothing
            vSAFObject = Nothing
        Next
    End Function

    ''' <summary>
    ''' Counts documents not booked (BookState other than OK or NE), limited by DealDate when the
    ''' period bounds are dates, and leaving out VDVoucher in state P or H. UnBookedCount is set
    ''' only when the count is above zero. With a callback, Yes books them with the same filter, No
    ''' goes on, and Cancel sets CancelReport; a booking error or any other error also sets CancelReport.
    ''' </summary>
    Public Function CheckUnBookedDoc(ByRef pParams As ISAFParams)
        Dim vActCheck As Boolean
        Dim vFilter As String
        Dim vRetVal As Integer
        Dim vRecSet As ISAFObject
        Dim vCallback As ISAFCallback = Nothing
        Dim vParams As ISAFParams

        ' Any error sets CancelReport, so the caller does not go on as if all were booked.
        On Error GoTo Err_Function

        ' Only a CallBack parameter turns on the prompt. Without one, the function just counts and
        ' sets UnBookedCount.
        If pParams.Exists("CallBack") Then
            vActCheck = True
            vCallback = ParamsValue(pParams, "CallBack")
        End If
        vFilter = "BookState<>'OK' AND BookState<>'NE'"
        ' A period bound that is not a date, such as an empty value, adds no DealDate limit.
        If IsDate(ParamsValue(pParams, "BeginPeriod")) Then
            vFilter = vFilter & " AND DealDate>=" & SQLDate(CDate(ParamsValue(pParams, "BeginPeriod")))
        End If
        If IsDate(ParamsValue(pParams, "EndPeriod")) Then
            vFilter = vFilter & " AND DealDate<=" & SQLDate(CDate(ParamsValue(pParams, "EndPeriod")))
        End If
        vFilter = vFilter & " AND NOT (RefType=N'VDVoucher' AND (DocState=N'P' OR DocState=N'H'))"
        ' The count uses the same filter that is later handed to EnterDocuments, so the booking
        ' covers exactly the documents that were counted.
        vRecSet = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument WHERE " & vFilter, , , , 4)
        If CInt(vRecSet.Field("C")) > 0 Then
            ParamsValue(pParams, "UnBookedCount") = vRecSet.Field("C")
            If vActCheck Then
                vRetVal = vCallback.MsgBox(1001, mSAFConnect.Parent.Translate("Err_ExistsUnBookedDoc", SAFLanguageEnum.SAFLanguageSK, SAFLanguageEnum.SAFLanguageEN), SAFMsgBoxStyle.SAFMsgBoxYesNoCancel Or SAFMsgBoxStyle.SAFMsgBoxQuestion)
                If vRetVal = MsgBoxResult.Yes Then
                    vParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(vParams, "Filter") = vFilter
                    ' If the callback's Notify returns False, booking is skipped and CancelReport
                    ' is left as it is.
                    If vCallback.Notify(1001, enuSAFNotifies.SAFNotifyStartProcess, mSAFConnect.Parent.Translate("Mes_EnterDocuments", SAFLanguageEnum.SAFLanguageSK, SAFLanguageEnum.SAFLanguageEN)) = False Then GoTo Exit_Function
                    ParamsValue(vParams, "Callback") = vCallback
                    EnterDocuments(vParams)
                    ' EnterDocuments reports failure through BookingError in its own params, and
                    ' that is copied here into CancelReport.
                    If ParamsValue(vParams, "BookingError") Then
                        ParamsValue(pParams, "CancelReport") = True
                    End If
                ElseIf vRetVal = MsgBoxResult.No Then
                Else
                    ParamsValue(pParams, "CancelReport") = True
                End If
            End If
        End If
Exit_Function:
        vRecSet = Nothing
        vParams = Nothing
        Exit Function
Err_Function:
        ParamsValue(pParams, "CancelReport") = True
        Resume Exit_Function
    End Function

    Public Function CloneDocument(ByRef pParams As ISAFParams)
        ' Cloning is handed to CloneDocFunctions with this object's connection, and its result is
        ' returned unchanged.
        CloneDocument = CloneDocFunctions.CloneDoc(pParams, mSAFConnect)
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When no params are given, a fresh set is made, and a nonzero pID is stored under "ID" so
        ' the called method can find its document.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        ' Command names match without regard to case because of Option Compare Text.
        Select Case name
            Case "AfterUpdate" : ISAFObject_Execute = AfterUpdate(params)
            Case "Approximate" : ISAFObject_Execute = Approximate(params)
            Case "CalculatePrices" : ISAFObject_Execute = CalculatePrices(params)
            Case "CertifyDoc" : ISAFObject_Execute = CertifyDoc(params)
            Case "ChangeCurrency" : ISAFObject_Execute = ChangeCurrency(params)
            Case "ChangeDocNumbers" : ISAFObject_Execute = ChangeDocNumbers(params)
            Case "CheckDelete" : ISAFObject_Execute = CheckDelete(params)
            Case "CheckUnBookedDoc" : ISAFObject_Execute = CheckUnBookedDoc(params)
            Case "CloneDocument" : ISAFObject_Execute = CloneDocument(params)
            Case "CreateCreditDocument" : ISAFObject_Execute = CreateCreditDocument(params)
            Case "CreateDocument" : ISAFObject_Execute = CreateDocument(params)
            Case "DocUpdate" : ISAFObject_Execute = DocUpdate(params)
            Case "EnterDocuments" : ISAFObject_Execute = EnterDocuments(params)
            Case "EnterOneDoc" : ISAFObject_Execute = EnterOneDoc(params)
            Case "GetExplanation" : ISAFObject_Execute = GetExplanation(params)
            Case "MakeBookings" : ISAFObject_Execute = MakeBookings(params)
            Case "SetState" : ISAFObject_Execute = SetState(params)
            Case "SetStateToEmpty" : ISAFObject_Execute = SetStateToEmpty(params)
            Case "SetStateToFinished" : ISAFObject_Execute = SetStateToFinished(params)
            Case "UpdateDoc" : ISAFObject_Execute = UpdateDoc(params)
            Case "UpdateTableStruc" : ISAFObject_Execute = UpdateTableStruc(params)
            Case "WriteDocNo" : ISAFObject_Execute = WriteDocNo(params)
            Case "WriteReferenceNo" : ISAFObject_Execute = WriteReferenceNo(params)
            Case "WriteSourceDocNo" : ISAFObject_Execute = WriteSourceDocNo(params)
            Case "WriteStateReferenceNo" : ISAFObject_Execute = WriteStateReferenceNo(params)
            Case Else
                ' Any name not listed here goes on to mData.Execute with the same params.
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

End Class
