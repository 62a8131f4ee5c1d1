Option Compare Text

Partial Public Class CreateDocFunc

    ''' <summary>
    ''' Builds SDInvoice or PDInvoice documents from the source documents listed under "ID" in
    ''' Params (orders, consignments, receipts): one invoice per source, its rows copied into the
    ''' invoice's row table. Results go back through Params as TargetID entries, ReturnID and
    ''' FailedMessage, as in CreateOrder.
    ''' </summary>
    Public Function CreateInvoice(ByRef Params As ISAFParams, ByVal SAFConnect As ISAFConnect) As Object
        CreateInvoice = CreateFromSources(Params, SAFConnect, False)
    End Function

    ''' <summary>
    ''' Builds store documents (SDConsignmD, PDReceiptD, DDMovement, DDProduction, ...) from the
    ''' source documents the same way, their rows going to DDStoreDRow. CDAfterUpdate then checks
    ''' the stock balance, which can delete a new document or mark it DealState 'P'.
    ''' </summary>
    Public Function CreateStoreDocument(ByRef Params As ISAFParams, ByVal SAFConnect As ISAFConnect) As Object
        CreateStoreDocument = CreateFromSources(Params, SAFConnect, True)
    End Function

    ''' <summary>
    ''' The work of CreateInvoice and CreateStoreDocument. Each selected source is locked and
    ''' linked in GDocRel under this run's SessionID; a source that already has one target of this
    ''' kind re-fills it after the user's Yes (PrevCreated 1). Each target gets its header from the
    ''' source and the source's rows, and CDAfterUpdate finishes them (explanation, rates, update,
    ''' unlock, AfterUpdate, audit log, TargetID 1..n). Every exit passes through the cleanup
    ''' labels, which unlock, delete this run's unfinished targets and report.
    ''' </summary>
    Private Function CreateFromSources(ByRef Params As ISAFParams, ByVal SAFConnect As ISAFConnect, ByVal StoreDoc As Boolean) As Object
        Dim docfields() As String
        Dim i, sourceID, errLine, UserID, oppDirection, sessionID, DocType, DocSeries, TargetId, IDDRStore As Integer
        Dim server As ISAFServer
        Dim icallback As ISAFCallback = Nothing
        Dim lSourceDoc, lTargetDoc, sourceIDField, targetIDField, sourceNameField, targetNameField, sourceRowTable, targetRowTable, targetRowDocField, sourceRowStore, targetRowStore, storesel As String
        Dim docDateChoice, sourceDocNoChoice, docNoValue, rateChoice, headerFields, creastr, regfields As String
        Dim Locked, oneSource, handled, FillBRAccount As Boolean
        Dim docDateValue As Date
        Dim dialogParams, lockParams, idParam As ISAFParams
        Dim lObjRec, headerRows, targetObj As ISAFObject
        Dim rel As ISAFObject = Nothing
        Dim message As String = ""
        Dim lsErrDescription As String = ""
        Dim refilledTargets As String = ""
        Dim lockid As String = ""
        CreateFromSources = Nothing
        mSAFConnect = SAFConnect
        On Error GoTo cleanup
        UserID = mSAFConnect.UserID
        server = mSAFConnect.Parent
        lSourceDoc = ParamsValue(Params, "SourceDoc")
        lTargetDoc = ParamsValue(Params, "TargetDoc")
        ' As in CreateOrder: a PD source with an SD target sits in IDNextDoc and the new document
        ' in IDPrevDoc. sourceNameField always holds the source's name.
        If Left(lSourceDoc, 2) = "PD" And Left(lTargetDoc, 2) = "SD" Then
            sourceIDField = "IDNextDoc" : targetIDField = "IDPrevDoc" : sourceNameField = "NextDocName" : targetNameField = "PrevDocName" : oppDirection = 1
        Else
            sourceIDField = "IDPrevDoc" : targetIDField = "IDNextDoc" : sourceNameField = "PrevDocName" : targetNameField = "NextDocName"
        End If
        ' Orders and invoices keep their rows in <Doc>Row (a DDOrder in PDOrderRow), every other
        ' document is a store document with rows in DDStoreDRow. sourceRowStore is the source
        ' row's store.
        If lSourceDoc Like "??Order" Or lSourceDoc Like "??Invoice" Then
            sourceRowTable = If(lSourceDoc = "DDOrder", "PDOrderRow", lSourceDoc & "Row")
            sourceRowStore = If(lSourceDoc = "DDOrder", "R.IDSenderStore", "R.IDDRStore")
        Else
            sourceRowTable = "DDStoreDRow" : sourceRowStore = "isnull(R.IDSenderStore,R.IDReceiverStore)"
        End If
        IDDRStore = mSAFConnect.GetUserOption(UserID, lTargetDoc, "DRStore", 0)
        storesel = "isnull(" & sourceRowStore & "," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ")"
        ' A store document's rows name the store the goods leave (a receipt: the store they enter;
        ' a movement from a DDOrder: both).
        If Not StoreDoc Then
            targetRowTable = lTargetDoc & "Row" : targetRowDocField = "ID" & lTargetDoc : targetRowStore = "IDDRStore"
        ElseIf Left(lTargetDoc, 2) = "PD" Then
            targetRowTable = "DDStoreDRow" : targetRowDocField = "IDGDocument" : targetRowStore = "IDReceiverStore"
        ElseIf lTargetDoc = "DDMovement" And lSourceDoc = "DDOrder" Then
            targetRowTable = "DDStoreDRow" : targetRowDocField = "IDGDocument" : targetRowStore = "IDSenderStore, IDReceiverStore" : storesel = storesel & ", R.IDDRStore"
        Else
            targetRowTable = "DDStoreDRow" : targetRowDocField = "IDGDocument" : targetRowStore = "IDSenderStore"
        End If
        If Params.Exists("CallBack") Then icallback = ParamsValue(Params, "CallBack")
        FillBRAccount = mSAFConnect.GetUserOption(UserID, lTargetDoc, "FillBRAccount", 0)

        ' The dialog values in Params win over the user options of the source.target pair.
        docNoValue = ""
        If IsDate(ParamsValue(Params, "ODocDateValue")) Then docDateValue = ParamsValue(Params, "ODocDateValue")
        If docDateValue < #1/1/1900# Then docDateValue = Today
        If ParamsCount(Params, "ID") = 1 And Len(CStr(ParamsValue(Params, "DocNoValue"))) > 0 Then docNoValue = ParamsValue(Params, "DocNoValue")
        If Len(CStr(ParamsValue(Params, "ODocDate"))) > 0 Then
            docDateChoice = ParamsValue(Params, "ODocDate")
        Else
            docDateChoice = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "DocDate", "Current"))
        End If
        If Len(CStr(ParamsValue(Params, "ODocNo"))) > 0 Then
            sourceDocNoChoice = ParamsValue(Params, "ODocNo")
        Else
            sourceDocNoChoice = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "SourceDocNo", "Current"))
        End If
        If Len(CStr(ParamsValue(Params, "ORate"))) > 0 Then
            rateChoice = ParamsValue(Params, "ORate")
        Else
            rateChoice = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "ExchangeRate", "FromSourceDoc"))
        End If
        If docDateChoice = "DocDateValue" Then docDateChoice = ""
        If sourceDocNoChoice = "DocNoValue" Then sourceDocNoChoice = ""
        If Not icallback Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then
            dialogParams = server.newISAFParams()
            ParamsValue(dialogParams, "DocDate") = New Object() {"", "Current", "FromSourceDoc"}
            ParamsValue(dialogParams, "DocDate", "DefaultValue") = docDateChoice
            ParamsValue(dialogParams, "DocDate", "Translate") = True
            ParamsValue(dialogParams, "DocDate", "SelectOnly") = True
            ParamsValue(dialogParams, "DocDateValue") = docDateValue
            ParamsValue(dialogParams, "DocDateValue", "DateFormat") = True
            ParamsValue(dialogParams, "Sourcedocno") = New Object() {"", "Current", "FromSourceDoc"}
            ParamsValue(dialogParams, "Sourcedocno", "DefaultValue") = sourceDocNoChoice
            ParamsValue(dialogParams, "Sourcedocno", "Translate") = True
            ParamsValue(dialogParams, "Sourcedocno", "SelectOnly") = True
            If ParamsCount(Params, "ID") = 1 Then ParamsValue(dialogParams, "DocNoValue") = docNoValue
            ParamsValue(dialogParams, "ExchangeRate") = New Object() {"FromSourceDoc", "Current"}
            ParamsValue(dialogParams, "ExchangeRate", "DefaultValue") = rateChoice
            ParamsValue(dialogParams, "ExchangeRate", "Translate") = True
            ParamsValue(dialogParams, "ExchangeRate", "SelectOnly") = True
            ParamsValue(dialogParams, "Callback") = Me
            ' Cancelling sets handled so the cleanup shows no message.
            If Not icallback.InputBox(1001, dialogParams, SAFMsgBoxStyle.safMsgOk) Then handled = True : GoTo cleanup
            If IsDate(ParamsValue(dialogParams, "DocDateValue")) Then docDateValue = ParamsValue(dialogParams, "DocDateValue")
            docDateChoice = UCase(ParamsValue(dialogParams, "DocDate"))
            sourceDocNoChoice = UCase(ParamsValue(dialogParams, "Sourcedocno"))
            rateChoice = UCase(ParamsValue(dialogParams, "ExchangeRate"))
            If ParamsCount(Params, "ID") = 1 Then docNoValue = ParamsValue(dialogParams, "DocNoValue")
            dialogParams = Nothing
        End If
        ' A positive value in Params wins over the user options; the series is looked up under the
        ' source.target pair first. A zero type or series stops with its own message.
        If CInt(ParamsValue(Params, "IDGRDocType")) > 0 Then
            DocType = ParamsValue(Params, "IDGRDocType")
        Else
            DocType = mSAFConnect.GetUserOption(UserID, lTargetDoc, "GRDocType", 0)
        End If
        If CInt(ParamsValue(Params, "IDGRDocSeries")) > 0 Then
            DocSeries = ParamsValue(Params, "IDGRDocSeries")
        Else
            DocSeries = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "GRDocSeries", 0)
            If DocSeries = 0 Then DocSeries = mSAFConnect.GetUserOption(UserID, lTargetDoc, "GRDocSeries", 0)
        End If
        If DocType = 0 Then
            message = server.Translate(lTargetDoc) & " - " & server.Translate("Err_DocTypeMissing") : GoTo cleanup
        ElseIf DocSeries = 0 Then
            message = server.Translate(lTargetDoc) & " - " & server.Translate("Err_DocSeriesMissing") : GoTo cleanup
        End If
        If Not icallback Is Nothing Then icallback.Notify(1001, 2, "", 15)

        ' Lock and link every source under this run's SessionID and lock GUID, as CreateOrder does.
        Randomize()
        sessionID = Format(Int(1000000000 * Rnd() + 1), "000000000")
        lockid = Guid.NewGuid().ToString()
        lockParams = server.newISAFParams()
        i = 1
        For Each idParam In ParamsObject(Params, "ID")
            sourceID = ParamsValue(idParam, "")
            If Not sourceID = 0 Then
                ParamsValue(lockParams, "ID", 1) = sourceID
                ParamsValue(lockParams, "SAFType") = "GDocument"
                ParamsValue(lockParams, "LockType") = lockid
                If Not CBool(mSAFConnect.Execute("Lock", lockParams)) Then
                    Locked = True
                Else
                    ' An existing target of this kind is re-filled (PrevCreated 1) after Yes; No
                    ' ends the run, and several existing targets cannot be re-filled.
                    lObjRec = server.InitObject("select count(REL.ID) as C, max(REL." & targetIDField & ") as IDTarget" & vbCrLf &
                    "from GDocRel REL with (nolock) inner join " & lTargetDoc & " T with (nolock) on T.ID=REL." & targetIDField & vbCrLf &
                    "where REL.SessionID=0 and REL." & sourceIDField & "=" & sourceID, "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
                    If CInt(lObjRec.Field("C")) > 1 Then message = server.Translate("Err_RecreateMultipleDoc") : GoTo cleanup
                    If CInt(lObjRec.Field("C")) = 1 And Not icallback Is Nothing Then
                        If icallback.MsgBox(mSAFConnect.UserID, server.Translate("Mes_Exists" & lTargetDoc), SAFMsgBoxStyle.YesNo, "", "", 0) = MsgBoxResult.No Then handled = True : GoTo cleanup
                    End If
                    If rel Is Nothing Then rel = server.InitObject("GDocRel", "", "0=1", "", SAFRecordSetType.safRecordSetTypeTable)
                    rel.AddNew()
                    rel.Field("SessionID") = sessionID : rel.Field(sourceIDField) = sourceID : rel.Field("SortNo") = i : rel.Field("OppDirection") = oppDirection
                    rel.Field(sourceNameField) = lSourceDoc : rel.Field(targetNameField) = lTargetDoc
                    If CInt(lObjRec.Field("C")) = 1 Then rel.Field("PrevCreated") = 1 : rel.Field("PrevTargetID") = lObjRec.Field("IDTarget")
                    rel.Update()
                    lObjRec.Attributes(-93) = True : lObjRec = Nothing
                End If
                i += 1
            End If
        Next
        lockParams = Nothing
        ' A locked single source stops the run; with several, the locked ones get no target.
        oneSource = i < 3
        If Locked And oneSource Then GoTo cleanup
        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then handled = True : GoTo cleanup
        End If

        ' The header taken from the source. Only sources that have rows give a header.
        ReDim docfields(19)
        docfields(0) = "DocDate" : docfields(1) = "DealDate" : docfields(2) = "SourceDocNo" : docfields(3) = "ExchangeRate" : docfields(4) = "ExchangeRateRef"
        docfields(5) = "IDEREmployee" : docfields(6) = "IDDRStore" : docfields(7) = "IDPartner" : docfields(8) = "IDGRCompany" : docfields(9) = "IDGRCurrency"
        docfields(10) = "IDWorker" : docfields(11) = "IDGRTax" : docfields(12) = "PromptDate" : docfields(13) = "ReferenceNo" : docfields(14) = "PenaltyPercent"
        docfields(15) = "IDGDContract" : docfields(16) = "IDPartnerBAcc" : docfields(17) = "IDOwnerBAcc" : docfields(18) = "Description" : docfields(19) = "IsApproximated"
        If docDateChoice = "" Then
            headerFields = ", " & SQLDate(docDateValue, False, True) & " as DocDate, " & SQLDate(docDateValue, False, True) & " as DealDate"
        ElseIf docDateChoice = "FROMSOURCEDOC" Then
            headerFields = ", D.DocDate, D.DealDate"
        Else
            headerFields = ", " & SQLDate(Today, False, True) & " as DocDate, " & SQLDate(Today, False, True) & " as DealDate"
        End If
        ' A typed number (one source, no choice) is set on the target below.
        If sourceDocNoChoice = "FROMSOURCEDOC" Then
            headerFields = headerFields & ", D.SourceDocNo"
        Else
            headerFields = headerFields & ", N'' AS SourceDocNo"
        End If
        If rateChoice = "FROMSOURCEDOC" Then
            headerFields = headerFields & ", D.ExchangeRate, D.ExchangeRateRef"
        Else
            headerFields = headerFields & ", 0 AS ExchangeRate, 0 AS ExchangeRateRef"
        End If
        headerFields = headerFields & ", " & GetEmployeeID(mSAFConnect) & " as IDEREmployee, isnull(D.IDDRStore," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ") as IDDRStore"
        For i = 7 To UBound(docfields)
            headerFields = headerFields & ", D." & docfields(i)
        Next
        ' Enabled registers are copied to the header and the rows.
        regfields = ""
        If mSAFConnect.GetOption(UserID, "UseRegister", "GRProject", 0) Then regfields = regfields & ",IDGRProject"
        If mSAFConnect.GetOption(UserID, "UseRegister", "GRDepartment", 0) Then regfields = regfields & ",IDGRDepartment"
        For i = 1 To 5
            If mSAFConnect.GetOption(UserID, "UseRegister", "GARegister" & i, 0) Then regfields = regfields & ",IDGARegister" & i
            If mSAFConnect.GetOption(UserID, "UseRegister", "GBRegister" & i, 0) Then regfields = regfields & ",IDGBRegister" & i
        Next
        For Each creastr In Split(Mid(regfields, 2), ",")
            If creastr <> "" Then
                ReDim Preserve docfields(UBound(docfields) + 1) : docfields(UBound(docfields)) = creastr
                headerFields = headerFields & ", D." & creastr
            End If
        Next
        headerRows = server.InitObject("select D.ID, REL.PrevCreated, REL.PrevTargetID" & headerFields & vbCrLf &
        "from " & lSourceDoc & " D with (nolock) inner join GDocRel REL with (nolock) on D.ID=REL." & sourceIDField & vbCrLf &
        "where REL.SessionID=" & sessionID & " and exists(select * from " & sourceRowTable & " R with (nolock) where R.IDDoc=D.ID)" & vbCrLf &
        "order by REL.SortNo", "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
        If headerRows.EOF Then
            If message = "" Then message = server.Translate("Err_Exists" & lTargetDoc)
            GoTo cleanup
        End If
        Do While Not headerRows.EOF
            If CDate(headerRows.Field("DocDate")) < #1/1/1900# Then
                message = server.Translate("Err_CreateDoc") & vbCrLf & server.Translate("Err_DocDateMissing") : GoTo cleanup
            End If
            If CInt(headerRows.Field("PrevCreated")) = 0 Then
                targetObj = server.InitObject(lTargetDoc, "", "0=1", "", SAFRecordSetType.safRecordSetTypeTable)
                targetObj.AddNew()
            Else
                ' The existing target is locked with the same GUID; a locked or certified one is
                ' left alone.
                lockParams = server.newISAFParams()
                ParamsValue(lockParams, "ID", 1) = headerRows.Field("PrevTargetID")
                ParamsValue(lockParams, "SAFType") = "GDocument"
                ParamsValue(lockParams, "LockType") = lockid
                If Not CBool(mSAFConnect.Execute("Lock", lockParams)) Then Locked = True : GoTo nextHeader
                lockParams = Nothing
                targetObj = server.InitObject(lTargetDoc, "", "ID = " & CStr(headerRows.Field("PrevTargetID")), "", SAFRecordSetType.safRecordSetTypeTable)
                If CBool(targetObj.Field("ISCertified")) Then
                    If Not icallback Is Nothing Then icallback.MsgBox(mSAFConnect.UserID, server.Translate("Mes_NoRecreate_IsCertified"), SAFMsgBoxStyle.safMsgExlc, "", "", 0)
                    If oneSource Then handled = True : GoTo cleanup
                    GoTo nextHeader
                End If
                refilledTargets = refilledTargets & "," & CStr(headerRows.Field("PrevTargetID"))
            End If
            targetObj.Execute("DisableLogging", Nothing)
            targetObj.let_Field("BookState", "DE")
            targetObj.let_Field("IDSAFUser", UserID)
            targetObj.let_Field("IDGRDocType", DocType)
            targetObj.let_Field("IDGRDocSeries", DocSeries)
            For i = 0 To UBound(docfields)
                If Not (docfields(i) = "SourceDocNo" AndAlso CStr(headerRows.Field("SourceDocNo")) = "") Then targetObj.let_Field(docfields(i), headerRows.Field(docfields(i)))
            Next
            If Not docNoValue = "" And sourceDocNoChoice = "" Then targetObj.let_Field("SourceDocNo", docNoValue)
            targetObj.Update()
            If Not targetObj.IsValid Then
                message = server.Translate("Err_CreateDoc") & vbCrLf & CStr(targetObj.Attributes(ISAFObjectAttributeEnum.safObjectAttributeValidationMessage))
                targetObj.Execute("EnableLogging", Nothing)
                GoTo cleanup
            End If
            TargetId = targetObj.Field("ID")
            targetObj.Execute("EnableLogging", Nothing)
            mSAFConnect.ExecuteSQL("update GDocRel set " & targetIDField & "=" & TargetId & " where SessionID=" & sessionID & " and " & sourceIDField & "=" & CStr(headerRows.Field("ID")), SQLExecuteEnum.sqlExecuteTypeCommand)
nextHeader:
            targetObj = Nothing
            headerRows.NextRec()
        Loop
        headerRows.Attributes(-93) = True : headerRows = Nothing
        ' Re-filled targets lose their committed links and their old rows first.
        If Not refilledTargets = "" Then
            mSAFConnect.ExecuteSQL("delete from GDocRel where " & targetIDField & " in(" & Mid(refilledTargets, 2) & ") and SessionID=0")
            mSAFConnect.ExecuteSQL("delete from " & targetRowTable & " where IDDoc in(" & Mid(refilledTargets, 2) & ")")
        End If
        ' The rows, in source order; rows with neither amount nor quantity are left out.
        creastr = "IDGRArticle, ArticleType, Name, IDGRUnit, Quantity, BaseQuantity, AltQuantity, AltUnit, UnitPrice, Amount, AmountBase, AmountRef, IDGRTax, NetMass, CNQuantity, StatAmount, SortNo" & Replace(regfields, ",", ", ")
        mSAFConnect.ExecuteSQL("insert into " & targetRowTable & " (" & targetRowDocField & ", IDDoc, " & targetRowStore & ", " & creastr & ", Explanation)" & vbCrLf &
        "select REL." & targetIDField & ", REL." & targetIDField & ", " & storesel & ", R." & Replace(creastr, ", ", ", R.") & ", cast(R.Explanation as nvarchar(4000))" & vbCrLf &
        "from GDocRel REL with (nolock) inner join " & sourceRowTable & " R with (nolock) on R.IDDoc=REL." & sourceIDField & vbCrLf &
        "where REL.SessionID=" & sessionID & " and REL." & targetIDField & " is not null and not(R.Amount=0 and R.BaseQuantity=0)" & vbCrLf &
        "order by R.ID", SQLExecuteEnum.sqlExecuteTypeRecords)
        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then handled = True : GoTo cleanup
        End If
        ' The creation choices that CDAfterUpdate reads; the tax change options belong to the
        ' source.target pair.
        ParamsValue(Params, "CreateDocParams", "ORate") = rateChoice
        ParamsValue(Params, "CreateDocParams", "ODocDate") = docDateChoice
        ParamsValue(Params, "CreateDocParams", "OptFillBRAccount") = FillBRAccount
        ParamsValue(Params, "CreateDocParams", "ChangeTax") = CBool(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "ChangeTax", 0))
        ParamsValue(Params, "CreateDocParams", "TaxChangeDate") = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "TaxChangeDate", #12/30/1899#)
        ParamsValue(Params, "CreateDocParams", "TaxChangeOld") = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "TaxChangeOld", 0)
        ParamsValue(Params, "CreateDocParams", "TaxChangeNew") = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "TaxChangeNew", 0)
        message = CDAfterUpdate(server, Params, sessionID, oneSource, lSourceDoc, lTargetDoc, sourceIDField, targetIDField, lockid)
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", 1)
        ' Links to targets that CDAfterUpdate deleted go too; the rest become permanent.
        mSAFConnect.ExecuteSQL("delete from GDocRel where SessionID=" & sessionID & " and (IDPrevDoc is null or IDNextDoc is null or not exists(select * from GDocument D with (nolock) where D.ID=GDocRel." & targetIDField & "))", SQLExecuteEnum.sqlExecuteTypeCommand)
        mSAFConnect.ExecuteSQL("update GDocRel set SessionID=0 where SessionID=" & sessionID)
        handled = True
cleanup:
        errLine = Erl()
        lsErrDescription = Err.Description
        If Err.Number = -2147220883 Then message = Err.Description
        ' Cleanup steps ignore their own errors so that unlocking and reporting always run.
        On Error Resume Next
        lockParams = server.newISAFParams()
        ParamsValue(lockParams, "IDSAFUser") = UserID
        ParamsValue(lockParams, "LockType") = lockid
        mSAFConnect.Execute("UnLock", lockParams)
        lockParams = Nothing
        If Locked Then
            If Not oneSource Then message = server.Translate("Mes_EndCreatingDoc") & vbCrLf
            message = message & server.Translate("Err_DocumentLocked")
        End If
        If Not handled And message = "" Then
            message = server.Translate("Err_CreateDoc") & " (" & errLine & ")" & vbCrLf & lsErrDescription
        End If
        ' Targets of an unfinished run are deleted, except re-filled ones, which keep their link.
        If sessionID <> 0 Then
            mSAFConnect.ExecuteSQL("delete D from GDocument D" & vbCrLf &
            "where exists(select * from GDocRel X with (nolock) where X." & targetIDField & "=D.ID and X.SessionID=" & sessionID & ")" & vbCrLf &
            vbTab & "and D.ID not in(0" & refilledTargets & ")")
            mSAFConnect.ExecuteSQL("delete from GDocRel where SessionID=" & sessionID & " and (IDPrevDoc is null or IDNextDoc is null or not exists(select * from GDocument D with (nolock) where D.ID=GDocRel." & targetIDField & "))", SQLExecuteEnum.sqlExecuteTypeCommand)
            mSAFConnect.ExecuteSQL("update GDocRel set SessionID=0 where SessionID=" & sessionID)
        End If
        headerRows = Nothing
        targetObj = Nothing
        rel = Nothing
        If Not icallback Is Nothing Then
            icallback.Notify(1001, 3, "", Nothing)
            If Not message = "" Then
                icallback.MsgBox(1001, message, 64, "", "", 0)
                ParamsValue(Params, "FailedMessage", 1) = message
            End If
            icallback.Notify(1001, 0, "", Nothing)
        End If
    End Function

    ''' <summary>
    ''' An article's stock balance in a store: what its stock rows (DDStoreDRow) brought into the
    ''' store less what they took out of it, passive rows (DealState 'P') left out. The rows of a
    ''' document just written count, so a negative balance is a shortage. The callers pass no
    ''' exclusion (0) and no flags.
    ''' </summary>
    Private Function CountStockBalance(ByVal SAFConnect As ISAFConnect, ByVal IDGRArticle As Integer, ByVal IDStore As Integer, ByVal IDExclude As Integer, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Double
        Dim rs As ISAFObject = SAFConnect.Parent.InitObject("select isnull(sum(case when R.IDReceiverStore=" & CStr(IDStore) & " then R.BaseQuantity else 0 end),0)" & vbCrLf &
            vbTab & "-isnull(sum(case when R.IDSenderStore=" & CStr(IDStore) & " then R.BaseQuantity else 0 end),0) as Balance" & vbCrLf &
            "from DDStoreDRow R with (nolock)" & vbCrLf &
            "where R.IDGRArticle=" & CStr(IDGRArticle) & " and isnull(R.DealState,N'')<>N'P'", "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
        CountStockBalance = CDbl(rs.Field("Balance"))
        rs.Attributes(-93) = True
    End Function
End Class
