' Creates order documents (PDOrder, DDOrder or SDOrder) from one or more source documents named in
' Params. Depending on an option, the work is done either by one stored procedure or by SQL built
' in this method. The method reads the creation choices from Params, from user options or from a
' dialog on the callback, then locks each source and writes GDocRel link rows tagged with a random
' session number. A header query built from those links drives a loop that saves one target header
' per link; set-based inserts then copy the source rows, and a last pass renumbers rows, sets
' explanation and currency, unlocks each target and records it in Params. Every exit except the
' stored-procedure path runs the shared cleanup, and Option Compare Text makes each string =
' comparison here ignore case.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class CreateDocFunc
    Implements ISAFCallback

    ''' <summary>
    ''' Params carries SourceDoc, TargetDoc, the source IDs under ID, optional O... choices and
    ''' flags such as NoUI and PartialShipment. On return it holds the TargetID entries, ReturnID
    ''' and, when a callback exists, FailedMessage. The function never assigns its own result, so it
    ''' returns Nothing and callers read everything from Params.
    ''' </summary>
    Public Function CreateOrder(ByRef Params As ISAFParams, ByRef SAFConnect As ISAFConnect) As Object
        Dim docfields(), rowfields(), rowsstr(), rows_a(), rows_b(), rowsArr(), targetids(), fldlist() As String
        Dim i, i2, x, pos, UserID, nodoc_maxlen, fieldcount, extrastart, oppDirection As Integer
        Dim SAFUI As ISAFServer
        Dim icallback As ISAFCallback
        Dim lSourceDoc, lTargetDoc, sourceIDField, targetIDField, sourceNameField, targetNameField, rowname, rowfield, sname, sourcerow2, sourceid2, sname2 As String
        Dim TermPayment, DeliveryTerm, DefWorker, IDGRTax, IDGRCompany, IDDRStore, IDReceiverStore As Integer
        Dim disable, PartnerVal, Locked, oneSource, handled, PreviousCreated As Boolean
        Dim hdn_FromDate As Date
        Dim wsDocDateVal, sourceDocNoChoice, referenceNoChoice, wsDocNoVal, wsPromptDateVal, ref_cur, receiverStoreCode, WorkerStr, UseWorker, ExchangeRate, partnerCode As String
        Dim lObjRec, lObjRec2, lsdSourceRow, lsdSourceRow2, lsdTargetRow2, targetObj, tmpSAFRowObj, voucherRows, targetrec As ISAFObject
        Dim SAFDocObj, adoperation, idParam As ISAFParams
        Dim tvalues, costtype As String
        Dim sessionID, TargetId, DocType, DocSeries, defaultPriceListID, priceListID As Integer
        Dim priceCut As Double
        Dim creasql, creastr, dcq, dateFP, cntdk, hdn_ToDate, dateLookup, memoFields As String
        Dim FillBRAccount, SummarizeRows, Completion, CostByStore As Boolean
        Dim fldslen, irow As Integer, rowsame As Short
        Dim insfields, targetidsel, selfields, rowsum, rowjoin, pricecalc As String
        Dim ExplanationStr, tosqlstr, sqllookup, oldfld As String
        Dim message As String = ""
        Dim lsErrDescription As String = ""
        Dim TargetReverses As String = ""
        Dim NamePrevRowCalc As String = ""
        Dim prevcalctable As String = ""
        Dim lockid As String = ""
        ' The connection is stored in the class field first, so every later call, including those
        ' in the cleanup, goes through it.
        mSAFConnect = SAFConnect
        ' From here any runtime error jumps to goCreateDoc and falls into the shared cleanup with
        ' handled still False. The user then sees the generic error with the failing position,
        ' unless message was already set.
        On Error GoTo goCreateDoc
        'CREATING THE DOCUMENTS
        UserID = mSAFConnect.UserID
        SAFUI = mSAFConnect.Parent
        ' docfields lists the header columns copied from the header query to the new target.
        ' Indexes 0 to 32 are the fixed set. Indexes fieldcount to extrastart-1 (33 to 37) get
        ' special handling when the query is built. From extrastart on, the array holds optional
        ' register and user fields appended below, and nodoc_maxlen always tracks the last index.
        nodoc_maxlen = 37
        ReDim docfields(nodoc_maxlen)
        docfields(0) = "DealDate" : docfields(1) = "IDSAFUser" : docfields(2) = "IDGRDocType" : docfields(3) = "IDGRDocSeries"
        docfields(4) = "IsApproximated" : docfields(5) = "SourceDocNo" : docfields(6) = "ReferenceNo" : docfields(7) = "DealState" : docfields(8) = "ExchangeRate"
        docfields(9) = "DocDate" : docfields(10) = "PromptDate" : docfields(11) = "IDGRTermPayment" : docfields(12) = "IDEREmployee" : docfields(13) = "IDWorker"
        docfields(14) = "IDDRStore" : docfields(15) = "IDGRCompany" : docfields(16) = "CompanyName" : docfields(17) = "CompanyAddr" : docfields(18) = "PartnerName"
        docfields(19) = "PartnerAddr" : docfields(20) = "IDGRPriceList" : docfields(21) = "PriceList" : docfields(22) = "PriceCut" : docfields(23) = "IDGRCompContPerson"
        docfields(24) = "IDPartnerBAcc" : docfields(25) = "IDGRTermDelivery" : docfields(26) = "DeliveryDate" : docfields(27) = "IDOwnerBAcc" : docfields(28) = "TaxAmount"
        docfields(29) = "ApproxDifference" : docfields(30) = "ApproxDifferenceBase" : docfields(31) = "ApproxDifferenceRef" : docfields(32) = "ExchangeRateRef"
        fieldcount = 33 : docfields(33) = "IDGRCurrency" : docfields(34) = "IDGRTax" : docfields(35) = "IDPartner" : docfields(36) = "PenaltyPercent"
        docfields(37) = "IDGDContract" : extrastart = 38
        ' Each enabled register adds one header column. It also adds a row column later, because
        ' the row list takes every docfields entry from extrastart on that does not start with U_.
        ' Example: with GRProject and GARegister2 enabled, IDGRProject lands at 38 and
        ' IDGARegister2 at 39, so nodoc_maxlen ends at 39.
        If mSAFConnect.GetOption(UserID, "UseRegister", "GRProject", 0) Then
            nodoc_maxlen = nodoc_maxlen + 1
            ReDim Preserve docfields(nodoc_maxlen)
            docfields(nodoc_maxlen) = "IDGRProject"
        End If
        If mSAFConnect.GetOption(UserID, "UseRegister", "GRDepartment", 0) Then
            nodoc_maxlen = nodoc_maxlen + 1
            ReDim Preserve docfields(nodoc_maxlen)
            docfields(nodoc_maxlen) = "IDGRDepartment"
        End If
        For i = 1 To 5
            If mSAFConnect.GetOption(UserID, "UseRegister", "GARegister" & i, 0) Then
                nodoc_maxlen = nodoc_maxlen + 1
                ReDim Preserve docfields(nodoc_maxlen)
                docfields(nodoc_maxlen) = "IDGARegister" & i
            End If
            If mSAFConnect.GetOption(UserID, "UseRegister", "GBRegister" & i, 0) Then
                nodoc_maxlen = nodoc_maxlen + 1
                ReDim Preserve docfields(nodoc_maxlen)
                docfields(nodoc_maxlen) = "IDGBRegister" & i
            End If
        Next
        ' Document names are used directly as table-name parts in SQL. The source header is read
        ' from L_<source> and its rows from <source>Row, and the target object is opened by its
        ' own name.
        lSourceDoc = ParamsValue(Params, "SourceDoc")
        lTargetDoc = ParamsValue(Params, "TargetDoc")
        ' Only a PD source with an SD target links the source through IDNextDoc and the new
        ' document through IDPrevDoc, with OppDirection 1. Every other pair keeps oppDirection at 0.
        ' sourceIDField always names the GDocRel column holding the source and targetIDField the column
        ' holding the target.
        If Left(lSourceDoc, 2) = "PD" And Left(lTargetDoc, 2) = "SD" Then
            sourceIDField = "IDNextDoc" : targetIDField = "IDPrevDoc" : sourceNameField = "NextDocName" : targetNameField = "PrevDocName" : oppDirection = 1
        Else
            sourceIDField = "IDPrevDoc" : targetIDField = "IDNextDoc" : sourceNameField = "PrevDocName" : targetNameField = "NextDocName"
        End If
        ' rowname is the source row table and rowfield the column in it that points at the source
        ' header. sname is the store column read from each source row.
        rowname = lSourceDoc & "Row" : rowfield = "ID" & lSourceDoc
        sname = "IDDRStore"
        ' sourcerow2, sourceid2 and sname2 name the table that receives the new rows, its header
        ' column and the store column to fill. A DDOrder keeps its rows in PDOrderRow under
        ' IDPDOrder and writes the source row's store into IDSenderStore. Every other target uses
        ' its own <target>Row table and IDDRStore.
        If lTargetDoc = "DDOrder" Then
            sourcerow2 = "PDOrderRow" : sourceid2 = "IDPDOrder" : sname2 = "IDSenderStore"
        Else
            sourcerow2 = lTargetDoc & "Row" : sourceid2 = "ID" & lTargetDoc : sname2 = "IDDRStore"
        End If
        ' These target defaults are read only in the SDOrder to PDOrder copy loop, where each one
        ' applies when the supplier has no value of its own: payment term, delivery term, worker
        ' and tax.
        TermPayment = mSAFConnect.GetUserOption(UserID, lTargetDoc, "GRTermPayment", 0)
        DeliveryTerm = mSAFConnect.GetUserOption(UserID, lTargetDoc, "GRTermDelivery", 0)
        DefWorker = mSAFConnect.GetUserOption(UserID, lTargetDoc, "Worker", 0)
        IDGRTax = mSAFConnect.GetUserOption(UserID, lTargetDoc, "GRTax", 0)

        icallback = Nothing
        ' disable is True unless the user's access level for the target document is exactly 4. It
        ' blocks rebuilding an existing target in the copy loop.
        disable = Not mSAFConnect.GetAccess(UserID, "Document", lTargetDoc, 0, 4, "") = 4
        If lTargetDoc = "PDOrder" Then  ' OrderSupplier
            ' For a supplier order the caller may fix the supplier and the store. A nonzero
            ' IDGRCompany makes every link point at that supplier and skips the split by article
            ' supplier.
            IDGRCompany = ParamsValue(Params, "IDGRCompany")
            IDDRStore = ParamsValue(Params, "IDDRStore")
        End If
        ' A store from Params wins; otherwise the user's DRStore default for the target applies. A
        ' 0 here becomes NULL in the isnull(D.IDDRStore, ...) columns, so the source header's own
        ' store still comes first.
        If IDDRStore = 0 Then IDDRStore = mSAFConnect.GetUserOption(UserID, lTargetDoc, "DRStore", 0)

        ' Without a callback the run shows no dialog, no progress and no messages.
        If Params.Exists("CallBack") Then icallback = ParamsValue(Params, "CallBack")

        wsDocDateVal = "" : sourceDocNoChoice = "" : referenceNoChoice = "" : wsDocNoVal = "" : wsPromptDateVal = "" : ref_cur = "" : receiverStoreCode = ""
        WorkerStr = "" : UseWorker = "" : ExchangeRate = "" : ReDim rows_b(-1) : ReDim rows_a(-1) : partnerCode = "" : ReDim rowsArr(-1)
        Dim DocReadOnly As String = ""
        ' Here DocReadOnly is an SQL filter that hides archived records from the dialog lists.
        ' Later the same variable is reused to hold the IsApproximated option.
        If Not CBool(mSAFConnect.GetUserOption(UserID, "GDocument", "ShowArchiveRegisters", 0)) Then DocReadOnly = " AND RECORD_STATE<>'A'"
        If lTargetDoc = "PDOrder" Then 'Order Supplier
            ' The saved supplier option may hold a company ID. While reading the company list
            ' below, such an ID is replaced by the matching code.
            partnerCode = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "GRCompany", "")
        End If
        SAFDocObj = SAFUI.newISAFParams()
        ' hdn_FromDate is the typed document date. It keeps Date's default when ODocDateValue is
        ' not a date, and is set to today further down.
        If IsDate(ParamsValue(Params, "ODocDateValue")) Then hdn_FromDate = ParamsValue(Params, "ODocDateValue")
        ' A typed source document number is taken only when exactly one ID entry is given.
        If ParamsCount(Params, "ID") = 1 And Len(CStr(ParamsValue(Params, "DocNoValue"))) > 0 Then wsDocNoVal = ParamsValue(Params, "DocNoValue")
        If lTargetDoc = "DDOrder" Then receiverStoreCode = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "ReceiverStore", ""))

        ' Each choice below takes the caller's O... value when it is non-empty, else the user
        ' option stored for the source.target pair with the shown default. Option values are
        ' upper-cased and caller values are kept as given, but the later tests ignore case anyway.
        If Len(CStr(ParamsValue(Params, "OCountPDate"))) > 0 Then
            wsPromptDateVal = ParamsValue(Params, "OCountPDate")
        Else
            wsPromptDateVal = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "PromptDate", "Count"))
        End If
        If Len(CStr(ParamsValue(Params, "ODocDate"))) > 0 Then
            wsDocDateVal = ParamsValue(Params, "ODocDate")
        Else
            wsDocDateVal = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "DocDate", "Current"))
        End If
        If Len(CStr(ParamsValue(Params, "ODocNo"))) > 0 Then
            sourceDocNoChoice = ParamsValue(Params, "ODocNo")
        Else
            sourceDocNoChoice = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "SourceDocNo", "Current"))
        End If
        If Len(CStr(ParamsValue(Params, "ORefNo"))) > 0 Then
            referenceNoChoice = ParamsValue(Params, "ORefNo")
        Else
            ' By default, only sources whose name starts with PD copy the reference number. All
            ' other sources default to Current, which writes an empty ReferenceNo.
            If Left(lSourceDoc, 2) = "PD" Then
                referenceNoChoice = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "ReferenceNo", "FromSourceDoc"))
            Else
                referenceNoChoice = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "ReferenceNo", "Current"))
            End If
        End If

        If Len(CStr(ParamsValue(Params, "OEmployee"))) > 0 Then
            WorkerStr = ParamsValue(Params, "OEmployee")
        Else
            WorkerStr = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "EREmployee", "EREmployee"))
        End If
        If Len(CStr(ParamsValue(Params, "OWorker"))) > 0 Then
            UseWorker = ParamsValue(Params, "OWorker")
        Else
            UseWorker = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "Worker", "FromSourceDoc"))
        End If
        If Len(CStr(ParamsValue(Params, "ORate"))) > 0 Then
            ExchangeRate = ParamsValue(Params, "ORate")
        Else
            ExchangeRate = UCase(mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "ExchangeRate", "FromSourceDoc"))
        End If
        ' DocDateValue and DocNoValue mean that the typed value applies, which the rest of the
        ' method represents as an empty choice. Example: ODocDate=DocDateValue with a typed
        ' ODocDateValue gives wsDocDateVal "" and puts that date on both DocDate and DealDate.
        If wsDocDateVal = "DocDateValue" Then wsDocDateVal = ""
        If sourceDocNoChoice = "DocNoValue" Then sourceDocNoChoice = ""
        ' The dialog needs a list of store codes for a DDOrder, or of payment term codes for other
        ' targets. While reading stores, a saved receiver store held as an ID is turned into its
        ' code.
        If lTargetDoc = "DDOrder" Then
            lObjRec = SAFUI.InitObject("select ID, Code from DRStore with (nolock) where 1=1 " & DocReadOnly & " order by Code", "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            If Not lObjRec.EOF Then
                If Not CStr(lObjRec.Field("Code")) = "" Then
                    ReDim rows_a(0) : rows_a(0) = lObjRec.Field("Code")
                    If receiverStoreCode = CStr(lObjRec.Field("ID")) Then receiverStoreCode = lObjRec.Field("Code")
                End If
                lObjRec.NextRec()
            End If
            Do While Not lObjRec.EOF
                If Not CStr(lObjRec.Field("Code")) = "" Then
                    ReDim Preserve rows_a(UBound(rows_a) + 1) : rows_a(UBound(rows_a)) = lObjRec.Field("Code")
                    If receiverStoreCode = CStr(lObjRec.Field("ID")) Then receiverStoreCode = lObjRec.Field("Code")
                End If
                lObjRec.NextRec()
            Loop
            lObjRec.Attributes(-93) = True : lObjRec = Nothing
        Else
            ' rows_b starts with the translated Count and FromSourceDoc labels, followed by every
            ' non-empty term code. The dialog's PromptDate list therefore mixes both kinds of
            ' value, and the labels are mapped back after the dialog.
            ReDim rows_b(1) : rows_b(0) = SAFUI.Translate("Count") : rows_b(1) = SAFUI.Translate("FromSourceDoc")
            lObjRec = SAFUI.InitObject("select Code from GRTermPayment with (nolock) where 1=1 " & DocReadOnly & " order by Code", "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            Do While Not lObjRec.EOF
                If Not CStr(lObjRec.Field("Code")) = "" Then
                    ReDim Preserve rows_b(UBound(rows_b) + 1) : rows_b(UBound(rows_b)) = lObjRec.Field("Code")
                End If
                lObjRec.NextRec()
            Loop
            lObjRec.Attributes(-93) = True : lObjRec = Nothing
        End If
        ' The supplier list starts with an empty entry, followed by every non-empty company code
        ' in code order. A partnerCode given as an ID is resolved to its code while the list is
        ' read.
        If lTargetDoc = "PDOrder" Then
            lObjRec = SAFUI.InitObject("select ID, Code from GRCompany with (nolock) where 1=1 " & DocReadOnly & " order by Code", "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            ReDim rowsArr(0)
            rowsArr(0) = ""
            If Not lObjRec.EOF Then
                If Not CStr(lObjRec.Field("Code")) = "" Then
                    ReDim rowsArr(1)
                    rowsArr(1) = lObjRec.Field("Code") : If partnerCode = CStr(lObjRec.Field("ID")) Then partnerCode = lObjRec.Field("Code")
                End If
                lObjRec.NextRec()
            End If
            Do While Not lObjRec.EOF
                If Not CStr(lObjRec.Field("Code")) = "" Then
                    ReDim Preserve rowsArr(UBound(rowsArr) + 1) : rowsArr(UBound(rowsArr)) = lObjRec.Field("Code")
                    If partnerCode = CStr(lObjRec.Field("ID")) Then partnerCode = lObjRec.Field("Code")
                End If
                lObjRec.NextRec()
            Loop
            lObjRec.Attributes(-93) = True : lObjRec = Nothing
        End If

        ' A missing or pre-1900 typed date falls back to today, both for the dialog default and
        ' for the header query.
        If hdn_FromDate < #1/1/1900# Then hdn_FromDate = Today
        ' The dialog opens only with a callback and without NoUI; otherwise the defaults gathered
        ' above are used as they are.
        If Not icallback Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then
            ' A caller can hide the date choice by setting HideInDialog on ODocDate. In that case
            ' wsDocDateVal and hdn_FromDate keep their earlier values after the dialog as well.
            If Not CBool(ParamsValue(Params, "ODocDate", "HideInDialog")) Then
                ParamsValue(SAFDocObj, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
                ParamsValue(SAFDocObj, "DocDate", "DefaultValue") = wsDocDateVal
                ParamsValue(SAFDocObj, "DocDate", "Translate") = True
                ParamsValue(SAFDocObj, "DocDate", "SelectOnly") = True
                ParamsValue(SAFDocObj, "DocDateValue", "DateFormat") = True
                If wsDocDateVal = "" Then ParamsValue(SAFDocObj, "DocDateValue") = Today : ParamsValue(SAFDocObj, "DocDateValue", "DefaultValue") = Today
            End If
            ParamsValue(SAFDocObj, "Sourcedocno", "DefaultValue") = sourceDocNoChoice
            ParamsValue(SAFDocObj, "Sourcedocno", "Translate") = True
            ParamsValue(SAFDocObj, "Sourcedocno", "SelectOnly") = True
            ' The typed document number field is offered only for a single ID or an SDSupply
            ' source, the same test used when its value is read back.
            If ParamsCount(Params, "ID") = 1 Or lSourceDoc = "SDSupply" Then
                ParamsValue(SAFDocObj, "Sourcedocno") = New Object() {"", "Current", "FromSourceDoc"}
                ParamsValue(SAFDocObj, "DocNoValue") = "" : ParamsValue(SAFDocObj, "DocNoValue", "DefaultValue") = ""
            Else
                ParamsValue(SAFDocObj, "Sourcedocno") = New Object() {"Current", "FromSourceDoc"}
            End If
            If lTargetDoc = "PDOrder" Then
                ' A UsePartnerValue of Yes sets PartnerVal after the dialog. The chosen supplier
                ' then replaces the suppliers found on the articles.
                ParamsValue(SAFDocObj, "UsePartnerValue") = New Object() {"Yes", "No"}
                ParamsValue(SAFDocObj, "UsePartnerValue", "DefaultValue") = "Yes"
                ParamsValue(SAFDocObj, "UsePartnerValue", "Translate") = True
                ParamsValue(SAFDocObj, "UsePartnerValue", "SelectOnly") = True
                ParamsValue(SAFDocObj, "Partner") = rowsArr
                ' An empty saved supplier makes the list default to its first entry.
                If partnerCode = "" Then
                    ParamsValue(SAFDocObj, "Partner", "DefaultValue") = rowsArr(0)
                Else
                    ParamsValue(SAFDocObj, "Partner", "DefaultValue") = partnerCode
                End If
                ParamsValue(SAFDocObj, "Partner", "SelectOnly") = True
            End If
            If lTargetDoc = "DDOrder" Then
                ParamsValue(SAFDocObj, "ReceiverStore") = rows_a
                ' Without a saved receiver store, the first store code in code order is the
                ' default.
                If receiverStoreCode = "" Then
                    ParamsValue(SAFDocObj, "ReceiverStore", "DefaultValue") = rows_a(0)
                Else
                    ParamsValue(SAFDocObj, "ReceiverStore", "DefaultValue") = SAFUI.Translate(receiverStoreCode)
                End If
                ParamsValue(SAFDocObj, "ReceiverStore", "SelectOnly") = True
            Else
                ParamsValue(SAFDocObj, "PromptDate") = rows_b
                ParamsValue(SAFDocObj, "PromptDate", "DefaultValue") = SAFUI.Translate(wsPromptDateVal)
                ParamsValue(SAFDocObj, "PromptDate", "SelectOnly") = True
            End If
            ParamsValue(SAFDocObj, "EREmployee") = New Object() {"EREmployee", "FromSourceDoc"}
            ParamsValue(SAFDocObj, "EREmployee", "DefaultValue") = WorkerStr
            ParamsValue(SAFDocObj, "EREmployee", "Translate") = True
            ParamsValue(SAFDocObj, "EREmployee", "SelectOnly") = True
            ParamsValue(SAFDocObj, "Worker") = New Object() {"Worker", "FromSourceDoc", ""}
            ParamsValue(SAFDocObj, "Worker", "DefaultValue") = UseWorker
            ParamsValue(SAFDocObj, "Worker", "Translate") = True
            ParamsValue(SAFDocObj, "Worker", "SelectOnly") = True
            If Not lTargetDoc = "DDOrder" Then
                ParamsValue(SAFDocObj, "ExchangeRate") = New Object() {"FromSourceDoc", "Current"}
                ParamsValue(SAFDocObj, "ExchangeRate", "DefaultValue") = ExchangeRate
                ParamsValue(SAFDocObj, "ExchangeRate", "Translate") = True
                ParamsValue(SAFDocObj, "ExchangeRate", "SelectOnly") = True
            End If
            ParamsValue(SAFDocObj, "Callback") = Me
            ' Cancelling sets handled so the cleanup shows no generic error message.
            If icallback.InputBox(1001, SAFDocObj, SAFMsgBoxStyle.safMsgOk) Then
                If Not CBool(ParamsValue(Params, "ODocDate", "HideInDialog")) Then
                    If IsDate(ParamsValue(SAFDocObj, "DocDateValue")) Then hdn_FromDate = ParamsValue(SAFDocObj, "DocDateValue")
                    wsDocDateVal = UCase(ParamsValue(SAFDocObj, "DocDate"))
                End If
                sourceDocNoChoice = UCase(ParamsValue(SAFDocObj, "Sourcedocno"))
                If lTargetDoc = "PDOrder" Then
                    If CStr(ParamsValue(SAFDocObj, "UsePartnerValue")) = "Yes" Then PartnerVal = True Else PartnerVal = False
                    partnerCode = ParamsValue(SAFDocObj, "Partner")
                End If
                If lTargetDoc = "DDOrder" Then ' Store
                    receiverStoreCode = UCase(ParamsValue(SAFDocObj, "ReceiverStore"))
                Else
                    wsPromptDateVal = UCase(ParamsValue(SAFDocObj, "PromptDate"))
                    ' The list showed translated labels, so the two fixed choices are mapped back
                    ' to COUNT and FROMSOURCEDOC. Any other pick stays a term code.
                    If wsPromptDateVal = UCase(SAFUI.Translate("Count")) Then
                        wsPromptDateVal = "COUNT"
                    ElseIf wsPromptDateVal = UCase(SAFUI.Translate("FromSourceDoc")) Then
                        wsPromptDateVal = "FROMSOURCEDOC"
                    End If
                End If
                WorkerStr = UCase(ParamsValue(SAFDocObj, "EREmployee"))
                UseWorker = UCase(ParamsValue(SAFDocObj, "Worker"))
                If Not lTargetDoc = "DDOrder" Then
                    ExchangeRate = UCase(ParamsValue(SAFDocObj, "ExchangeRate"))
                End If
                ' The typed number is read back only where the field was offered.
                If ParamsCount(Params, "ID") = 1 Or lSourceDoc = "SDSupply" Then
                    wsDocNoVal = ParamsValue(SAFDocObj, "DocNoValue")
                End If
            Else
                handled = True
                GoTo goCreateDoc
            End If
        End If
        tvalues = "" : costtype = ""
        ' When the SDOrder_CreatePDOrder option is on (default 1), SDOrder to PDOrder creation is
        ' left entirely to that stored procedure. None of the SQL built below runs in that case.
        If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" AndAlso mSAFConnect.GetOption(0, "StoredProcs", "SDOrder_CreatePDOrder", 1) Then
            ' The procedure receives a term ID, so a term code is replaced by its ID. An unknown
            ' code is passed on unchanged.
            If wsPromptDateVal <> "COUNT" AndAlso wsPromptDateVal <> "FROMSOURCEDOC" Then
                lObjRec = SAFUI.InitObject("SELECT ID FROM GRTermPayment where Code=N'" & Replace(wsPromptDateVal, "'", "''") & "'", "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
                If Not lObjRec.EOF Then
                    wsPromptDateVal = lObjRec.Field("ID")
                End If
                lObjRec.Attributes(-93) = True : lObjRec = Nothing
            End If
            ' Only the first source ID is passed. A zero first ID goes straight to cleanup, where
            ' the empty message and an unset handled give the generic creation error.
            x = ParamsValue(Params, "ID", 1)
            If x <> 0 Then
                ' costtype packs every choice into one 'key:value; ' string. Example: ID 15 with
                ' PartnerVal True and a CURRENT number choice starts 'ID:15; IgnoreSupplier:1;
                ' SourceDocNo:CURRENT; PartnerCode:...'.
                costtype = "ID:" & x
                costtype = costtype & "; IgnoreSupplier:" & If(PartnerVal, "1", "0")
                costtype = costtype & "; SourceDocNo:" & If(Not wsDocNoVal = "" And sourceDocNoChoice = "", wsDocNoVal, sourceDocNoChoice)
                costtype = costtype & "; PartnerCode:" & partnerCode
                costtype = costtype & "; ReferenceNo:" & referenceNoChoice
                costtype = costtype & "; ExchangeRate:" & ExchangeRate
                costtype = costtype & "; ODocDate:" & wsDocDateVal
                ' DocDate is sent as SQLDate's text with its quotes removed; a pre-1900 date is
                ' sent as fixed base-date text.
                costtype = costtype & "; DocDate:" & If(hdn_FromDate < #1/1/1900#, "1899-12-30T00:00:00", Replace(SQLDate(hdn_FromDate, False, False), "'", ""))
                costtype = costtype & "; TermPayment:" & wsPromptDateVal
                costtype = costtype & "; Employee:" & WorkerStr
                costtype = costtype & "; Worker:" & UseWorker
                costtype = costtype & "; IDDRStore:" & IDDRStore
                costtype = costtype & "; IDGRTax:" & CStr(ParamsValue(Params, "IDGRTax"))
                costtype = costtype & "; IDGRDocType:" & CStr(ParamsValue(Params, "IDGRDocType"))
                costtype = costtype & "; IDGRDocSeries:" & CStr(ParamsValue(Params, "IDGRDocSeries"))
                adoperation = mSAFConnect.Parent.newISAFParams()
                ParamsValue(adoperation, "Name") = "SDOrder_CreatePDOrder"
                ' Parameter 1 carries costtype. Parameters 2 and 3 are read back afterwards, as
                ' the message and as a comma list of created target IDs.
                SAFServFunctions.AddSPParams(adoperation, 1, 203, 1, costtype)
                SAFServFunctions.AddSPParams(adoperation, 2, 203, 2)
                SAFServFunctions.AddSPParams(adoperation, 3, 203, 2)
                mSAFConnect.Execute("ExecuteSP", adoperation)
                message = ParamsValue(adoperation, "SPParams", 2, "Value")
                If Not IsDBNull(ParamsValue(adoperation, "SPParams", 3, "Value")) Then tvalues = ParamsValue(adoperation, "SPParams", 3, "Value")
                If tvalues <> "" Then
                    ' Each non-empty ID becomes TargetID(i+1). Example: '31,,33' sets TargetID 1
                    ' to 31 and TargetID 3 to 33, and leaves TargetID 2 unset.
                    targetids = tvalues.Split(","c)
                    For i = 0 To UBound(targetids)
                        If Not targetids(i) = "" Then ParamsValue(Params, "TargetID", i + 1) = targetids(i)
                    Next
                End If
                adoperation = Nothing
                ' This path jumps past the cleanup, because nothing has been locked or linked yet.
                ' Only the closing callback calls remain, and they show the procedure's message.
                GoTo pmcreated
            Else
                GoTo goCreateDoc
            End If
        End If
        ' With PartnerVal, the chosen supplier code is turned into IDGRCompany, which routes the
        ' link inserts and the header query to their fixed-supplier branches. An unknown code
        ' leaves IDGRCompany as it was.
        If PartnerVal And Not partnerCode = "" Then
            lObjRec = SAFUI.InitObject("select ID from GRCompany with (nolock) where Code=N'" & Replace(partnerCode, "'", "''") & "'", "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            If Not lObjRec.EOF Then
                IDGRCompany = lObjRec.Field("ID")
            End If
            lObjRec.Attributes(-93) = True : lObjRec = Nothing
        End If
        If Not icallback Is Nothing Then
            icallback.Notify(1001, 2, "", 15)
        End If
        ' sessionID is a random number from 1 to 1000000000 that tags every GDocRel row of this run.
        ' Rows with SessionID 0 are committed links; rows with this number are removed or
        ' committed at the end.
        Randomize()
        sessionID = Format(Int(1000000000 * Rnd() + 1), "000000000")
        ' lockid is the lock type for every lock taken in this run. The final UnLock calls that
        ' pass it release these locks, per target or all at once in the cleanup.
        Dim lockGuid As Guid = Guid.NewGuid()
        lockid = lockGuid.ToString()
        adoperation = SAFUI.newISAFParams()
        i = 1
        ' Each nonzero source ID is locked and linked in turn, and SortNo records that order. i
        ' counts the nonzero IDs, whether or not their lock succeeded. A source that cannot be
        ' locked sets Locked and gets no link, so a multi-source run goes on without it.
        For Each idParam In ParamsObject(Params, "ID")
            x = ParamsValue(idParam, "")
            If Not x = 0 Then
                ParamsValue(adoperation, "ID", 1) = x
                ParamsValue(adoperation, "SAFType") = "GDocument"
                ParamsValue(adoperation, "LockType") = lockid
                If Not CBool(mSAFConnect.Execute("Lock", adoperation)) Then
                    Locked = True
                Else
                    If lTargetDoc = "PDOrder" Then
                        If IDGRCompany = 0 Then
                            ' Without a fixed supplier, one link is written per distinct supplier
                            ' of the source's articles, with PrevTargetID holding that supplier
                            ' (NULL for articles without one). Rows that are the IDFirst of
                            ' another row of the same order are ignored. Example: articles from
                            ' suppliers 5 and 7 give two links and later two PDOrders.
                            mSAFConnect.ExecuteSQL("insert into GDocRel (SessionID, IDPrevDoc, SortNo, OppDirection, PrevTargetID, " & sourceNameField & ", " & targetNameField & ")" & vbCrLf &
                            "select distinct " & sessionID & ", D.ID, " & i & ", " & oppDirection & ", A.IDGRCompany, N'" & lSourceDoc & "', N'" & lTargetDoc & "'" & vbCrLf &
                            "from " & lSourceDoc & " D inner join " & rowname & " R with (nolock) on D.ID=R.IDDoc" & vbCrLf &
                            vbTab & "inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf &
                            "where D.ID=" & x & vbCrLf &
                            vbTab & "and not exists(select * from SDOrderRow X with (nolock) where X.IDDoc=" & x & " and R.ID=X.IDFirst)" & vbCrLf &
                            "order by A.IDGRCompany")
                        Else
                            ' A fixed supplier gives one link per source, with that supplier in
                            ' PrevTargetID.
                            mSAFConnect.ExecuteSQL("insert into GDocRel (SessionID, " & sourceIDField & ", SortNo, OppDirection, PrevTargetID, " & sourceNameField & ", " & targetNameField & ")" & vbCrLf &
                            "values (" & sessionID & ", " & x & ", " & i & ", " & oppDirection & ", " & IDGRCompany & ", N'" & lSourceDoc & "', N'" & lTargetDoc & "')")
                        End If
                    ElseIf lTargetDoc = "DDOrder" Then
                        ' A DDOrder source gets one link per distinct store and delivery day among
                        ' the order's rows that are not of type S and have a store. PrevTargetID
                        ' holds the store and PrevCreated the day number from cast(DeliveryDate as
                        ' int). Example: rows for stores 2 and 3 on the same day give two links.
                        creastr = "insert into GDocRel (SessionID, " & sourceIDField & ", SortNo, OppDirection, " & sourceNameField & ", " & targetNameField & ", PrevTargetID, PrevCreated)" & vbCrLf &
                        "select " & sessionID & ", D.ID, " & i & ", 0, N'" & lSourceDoc & "', N'" & lTargetDoc & "', R.IDDRStore, cast(R.DeliveryDate as int)" & vbCrLf &
                        "from SDOrder D" & vbCrLf &
                        vbTab & "inner join (select distinct IDDoc, IDDRStore, DeliveryDate from SDOrderRow with (nolock) where ArticleType<>N'S') R on D.ID=R.IDDoc" & vbCrLf &
                        "where R.IDDRStore is not null and D.ID=" & x
                        mSAFConnect.ExecuteSQL(creastr)
                    ElseIf lTargetDoc = "SDOrder" Then
                        ' An SDOrder target gets exactly one link per source.
                        mSAFConnect.ExecuteSQL("insert into GDocRel (SessionID, " & sourceIDField & ", SortNo, OppDirection, " & sourceNameField & ", " & targetNameField & ")" & vbCrLf &
                        "values (" & sessionID & ", " & x & ", " & i & ", 0, N'" & lSourceDoc & "', N'" & lTargetDoc & "')")
                    End If
                End If
                i += 1
            End If
        Next
        adoperation = Nothing
        ' oneSource means exactly one nonzero source ID (i ends at 2), except for SDOrder to
        ' PDOrder, which always uses the multi-source logic.
        If i < 3 And Not (lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder") Then oneSource = True

        ' A single locked source ends the run at once, and the cleanup adds Err_DocumentLocked to
        ' the message.
        If Locked And oneSource Then GoTo goCreateDoc
        ' A False return from Notify means the user stopped the run. handled keeps the cleanup
        ' silent.
        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then
                handled = True : GoTo goCreateDoc
            End If
        End If
        creasql = "" : dcq = "" : dateFP = "" : cntdk = "" : hdn_ToDate = "" : DocReadOnly = "" : dateLookup = ""
        ' creasql collects the header query's column list. Each piece starts with a comma, since
        ' it follows the fixed D.ID, IDSAFUser, IDGRDocType and IDGRDocSeries columns.
        FillBRAccount = mSAFConnect.GetUserOption(UserID, lTargetDoc, "FillBRAccount", 0)
        ' For IsApproximated, FromSourceDoc copies the value, Current uses the target's user
        ' option, and anything else writes 0.
        DocReadOnly = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "IsApproximated", "")
        If DocReadOnly = "FromSourceDoc" Then
            creasql = creasql & ", D.IsApproximated"
        ElseIf DocReadOnly = "Current" Then
            If mSAFConnect.GetUserOption(UserID, lTargetDoc, "IsApproximated", 0) Then
                creasql = creasql & ", 1 as IsApproximated"
            Else
                creasql = creasql & ", 0 as IsApproximated"
            End If
        Else
            creasql = creasql & ", 0 AS IsApproximated"
        End If
        ' dcq is the FROM clause of the header query: the source's L_ table (a DDOrder source
        ' reads L_PDOrder) joined to GDocument and to this run's links through sourceIDField.
        dcq = "L_" & If(lSourceDoc = "DDOrder", "PDOrder", lSourceDoc) & " LD with (nolock)" & vbCrLf &
        vbTab & "inner join GDocument D with (nolock) on LD.IDRef=D.ID" & vbCrLf &
        vbTab & "inner join GDocRel REL with (nolock) on LD.IDRef=REL." & sourceIDField
        If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" Then
            ' A DDOrder brings along the link's store and day number, so each header carries its
            ' own store and delivery day.
            creasql = creasql & ", REL.PrevTargetID AS RowStoreID, REL.PrevCreated AS RowDeliveryDate"
        End If
        ' A typed number wins only when sourceDocNoChoice is empty. An empty SourceDocNo is never written
        ' to the target, so the target's own default remains.
        If Not wsDocNoVal = "" And sourceDocNoChoice = "" Then
            creasql = creasql & ", N'" & Replace(wsDocNoVal, "'", "''") & "' AS SourceDocNo"
        ElseIf sourceDocNoChoice = "FROMSOURCEDOC" Then
            creasql = creasql & ", D.SourceDocNo"
        Else
            creasql = creasql & ", N'' AS SourceDocNo"
        End If
        ' Only FROMSOURCEDOC copies the reference number; every other choice writes an empty one.
        If referenceNoChoice = "FROMSOURCEDOC" Then
            creasql = creasql & ", D.ReferenceNo AS ReferenceNo"
        Else
            creasql = creasql & ", '' AS ReferenceNo"
        End If
        ' Any choice other than FromSourceDoc writes 0 for both rates here, and the final pass
        ' sets them to 0 again before the last save.
        If ExchangeRate = "FROMSOURCEDOC" Then
            creasql = creasql & ", D.ExchangeRate, D.ExchangeRateRef"
        Else
            creasql = creasql & ", 0 AS ExchangeRate, 0 AS ExchangeRateRef"
        End If
        ' hdn_ToDate keeps the SQL expression of the chosen document date, so the prompt date can
        ' be counted from it. Example: DELIVERYDATE gives DocDate = LD.DeliveryDate, and a term
        ' with PromptTime 14 then gives DATEADD(d,14,LD.DeliveryDate).
        If wsDocDateVal = "" And hdn_FromDate > #1/1/1900# Then
            creasql = creasql & ", " & SQLDate(hdn_FromDate, False, True) & " as DocDate, " & SQLDate(hdn_FromDate, False, True) & " as DealDate"
            hdn_ToDate = SQLDate(hdn_FromDate, False, True)
        ElseIf wsDocDateVal = "DELIVERYDATE" Then
            creasql = creasql & ", LD.DeliveryDate as DocDate, LD.DeliveryDate as DealDate"
            hdn_ToDate = "LD.DeliveryDate"
        ElseIf wsDocDateVal = "FROMSOURCEDOC" Then
            creasql = creasql & ", D.DocDate, D.DealDate"
            hdn_ToDate = "D.DocDate"
        Else
            ' Any other date choice, CURRENT included, uses today.
            creasql = creasql & ", " & SQLDate(Today, False, True) & " as DocDate, " & SQLDate(Today, False, True) & " as DealDate"
            hdn_ToDate = SQLDate(Today, False, True)
        End If
        ' PromptDate has four cases: copy from the source, none (12/30/1899 with no term), COUNT,
        ' or a term code picked in the dialog.
        If wsPromptDateVal = "FROMSOURCEDOC" Then
            creasql = creasql & ", D.PromptDate, LD.IDGRTermPayment"
        ElseIf wsPromptDateVal = "" Then
            creasql = creasql & ", " & SQLDate(#12/30/1899#, False, True) & " as PromptDate, NULL as IDGRTermPayment"
        Else
            If wsPromptDateVal = "COUNT" Then
                ' For SDOrder to PDOrder the term is left empty here and filled per supplier in
                ' the copy loop.
                If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
                    creasql = creasql & ", NULL as IDGRTermPayment, " & SQLDate(#12/30/1899#, False, True) & " as PromptDate"
                Else
                    ' Other COUNT cases keep the source's term and add its smallest PromptTime in
                    ' days to the document date. A term without rows gives 12/30/1899.
                    creasql = creasql & ", LD.IDGRTermPayment, case when PR.PromptTime is null then " & SQLDate(#12/30/1899#, False, True) & " else DATEADD(d,PR.PromptTime," & hdn_ToDate & ") end as PromptDate"
                    dcq = dcq & vbCrLf &
                    vbTab & "left join (select RR.IDGRTermPayment, min(RR.PromptTime) as PromptTime from GRTermPaymentRow RR with (nolock) group by RR.IDGRTermPayment) PR on LD.IDGRTermPayment=PR.IDGRTermPayment"
                End If
            Else
                ' A picked term code is looked up once, and its ID and smallest PromptTime are
                ' written into the query as constants. An unknown code ends the run with the
                ' generic error.
                lObjRec = SAFUI.InitObject("select P.ID as IDGRTermPayment, min(PR.PromptTime) as PromptTime" & vbCrLf &
                "from GRTermPayment P with (nolock) left join GRTermPaymentRow PR with (nolock) on P.ID=PR.IDGRTermPayment" & vbCrLf &
                "where P.Code=N'" & Replace(wsPromptDateVal, "'", "''") & "'" & vbCrLf &
                "group by P.ID", "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                If lObjRec.EOF Then
                    GoTo goCreateDoc
                Else
                    creasql = creasql & "," & CStr(lObjRec.Field("IDGRTermpayment")) & " as IDGRTermPayment"
                    creasql = creasql & ", DATEADD(d," & CStr(lObjRec.Field("PromptTime")) & "," & hdn_ToDate & ") as PromptDate"
                End If
                lObjRec.Attributes(-93) = True : lObjRec = Nothing
            End If
        End If
        ' FROMSOURCEDOC copies the source's employee; any other choice uses the employee that
        ' GetEmployeeID returns for this connection.
        If WorkerStr = "FROMSOURCEDOC" Then
            creasql = creasql & ", D.IDEREmployee"
        Else
            creasql = creasql & ", " & GetEmployeeID(mSAFConnect) & " as IDEREmployee"
        End If
        ' For the worker, FROMSOURCEDOC copies it, an empty choice writes NULL, and any other
        ' choice uses GetEmployeeID. For SDOrder to PDOrder, the copy loop may still replace a
        ' non-copied worker with the supplier's purchasing agent.
        If UseWorker = "FROMSOURCEDOC" Then
            creasql = creasql & ", D.IDWorker"
        ElseIf UseWorker = "" Then
            creasql = creasql & ", NULL as IDWorker"
        Else
            creasql = creasql & ", " & GetEmployeeID(mSAFConnect) & " as IDWorker"
        End If
        ' The header price list comes from the supplier in PrevTargetID: its own purchase list, or
        ' else its price category's list. defaultPriceListID keeps the user's default list for the
        ' fallback in the copy loop.
        If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
            defaultPriceListID = mSAFConnect.GetUserOption(0, lTargetDoc, "GRPriceList", 0)
            ' The subqueries read REL.PrevTargetID, so each header row gets its own supplier's
            ' list and price cut. PriceList is written empty and filled from the list's code in
            ' the copy loop.
            creasql = creasql & vbCrLf & vbTab & ", (select isnull(X.IDGRPriceListP,Y.IDGRPriceList) from GRCompany X with (nolock) left join GRCompanyPriceCat Y with (nolock) on X.IDGRCompanyPriceCatP=Y.ID where X.ID=REL.PrevTargetID) as IDGRPriceList" _
                       & vbCrLf & vbTab & ", N'' AS PriceList" _
                       & vbCrLf & vbTab & ", (select X.PriceCutP from GRCompany X with (nolock) where X.ID=REL.PrevTargetID) as PriceCut"
        ElseIf lTargetDoc = "SDOrder" Then
            ' An SDOrder target copies the price list, price cut and E_mail from the source's L_
            ' table.
            creasql = creasql & ", LD.IDGRPriceList, LD.PriceList, LD.PriceCut, LD.E_mail"
        Else
            creasql = creasql & ", NULL as IDGRPriceList, N'' AS PriceList, 0 as PriceCut"
        End If
        ' The receiver store code picked for a DDOrder must exist. Its ID goes into every header
        ' row and, through IDReceiverStore, into the row inserts. An unknown code ends the run.
        If lTargetDoc = "DDOrder" And Not receiverStoreCode = "" Then
            lObjRec = SAFUI.InitObject("select ID from DRStore with (nolock) where Code=N'" & Replace(receiverStoreCode, "'", "''") & "'", "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
            If lObjRec.EOF Then
                GoTo goCreateDoc
            Else
                IDReceiverStore = lObjRec.Field("ID") : creasql = creasql & "," & CStr(lObjRec.Field("ID")) & " as IDReceiverStore"
            End If
            lObjRec.Attributes(-93) = True : lObjRec = Nothing
        End If
        ' rowfields lists L_-table columns that are copied to each header. It starts with six
        ' fixed ones, and i2 always holds the last index.
        memoFields = "" : i2 = 5
        ReDim Preserve rowfields(i2) : rowfields(0) = "IDDRIntrTermDelivery" : rowfields(1) = "IDDRIntrTransport" : rowfields(2) = "IDDRIntrCustomsProc"
        rowfields(3) = "DeliveryLocation" : rowfields(4) = "Country" : rowfields(5) = "InRegionFlow"
        ' HeaderU_Fields is a comma list of extra header fields, and a field is used only when
        ' both the source and the target object have it. Virtual source fields go into docfields
        ' and are read from D; the others go into rowfields and are read from LD. Memo fields are
        ' noted so the query casts them to nvarchar(4000).
        Dim userFields As String = mSAFConnect.GetOption(0, lSourceDoc & "." & lTargetDoc, "HeaderU_Fields", "")
        If userFields <> "" Then
            lsdSourceRow2 = SAFUI.InitObject(lSourceDoc, "", "0=1", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            lsdTargetRow2 = SAFUI.InitObject(lTargetDoc, "", "0=1", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            fldlist = Split(userFields, ",")
            For i = 0 To UBound(fldlist)
                If IsReference(lsdSourceRow2.Fields(Trim(fldlist(i)))) And IsReference(lsdTargetRow2.Fields(Trim(fldlist(i)))) Then
                    If lsdSourceRow2.Fields(Trim(fldlist(i))).Attributes(ISAFFieldAttributeEnum.safFieldAttributeIsVirtual) Then
                        nodoc_maxlen = nodoc_maxlen + 1 : ReDim Preserve docfields(nodoc_maxlen) : docfields(nodoc_maxlen) = Trim(fldlist(i))
                    Else
                        i2 = i2 + 1 : ReDim Preserve rowfields(i2) : rowfields(i2) = Trim(fldlist(i))
                    End If
                    If lsdSourceRow2.Fields(Trim(fldlist(i))).FType = SAFDataType.safMemo Then memoFields = memoFields & Trim(fldlist(i)) & ","
                Else
                End If
            Next
            lsdSourceRow2.Attributes(-93) = True : lsdSourceRow2 = Nothing
            lsdTargetRow2.Attributes(-93) = True : lsdTargetRow2 = Nothing
        End If
        If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
            If IDGRCompany = 0 Then
                ' Without a fixed supplier, each header row joins the supplier held in its own
                ' link.
                dcq = dcq & vbCrLf & vbTab & "left join GRCompany C with (nolock) on C.ID=REL.PrevTargetID"
                If partnerCode = "" Then
                    ' With no supplier picked, any link whose articles have no supplier stops the
                    ' run with Err_DocCompanyMissing.
                    lObjRec = SAFUI.InitObject("select count(*) as C from GDocRel with (nolock) where SessionID=" & sessionID & " and (PrevTargetID=0 or PrevTargetID IS NULL)", "", "", "", SAFRecordSetType.safRecordSetTypeFieldList)
                    If CInt(lObjRec.Field("C")) > 0 Then
                        lObjRec = Nothing
                        message = SAFUI.Translate("Err_CreateDoc") & vbCrLf & SAFUI.Translate("Err_DocCompanyMissing")
                        GoTo goCreateDoc
                    End If
                    lObjRec.Attributes(-93) = True : lObjRec = Nothing

                    creasql = creasql & vbCrLf & vbTab & ", C.IDGRTax, C.ID as IDPartner, C.ID as IDGRCompany, C.Name as PartnerName, C.LocationAddr as PartnerAddr, C.Name as CompanyName, C.LocationAddr as CompanyAddr"
                Else
                    ' With a supplier picked, links without a supplier are moved to it. First, the
                    ' picked supplier's own link is deleted wherever the same source also has a
                    ' supplier-less link. Then the supplier-less links are set to the picked
                    ' supplier with SYS_FLAGS 2. Example: links (source 10, supplier 5) and
                    ' (source 10, NULL) with supplier 5 picked leave one link (10, 5, flag 2).
                    lObjRec = SAFUI.InitObject("select ID, Name, LocationAddr, IDGRTax from GRCompany with (nolock) WHERE Code=N'" & Replace(partnerCode, "'", "''") & "'", "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                    If Not lObjRec.EOF Then
                        IDGRCompany = lObjRec.Field("ID")
                        ' The isnull fallbacks supply the picked supplier's name, address and tax
                        ' wherever C finds no row.
                        creasql = creasql & vbCrLf & vbTab & ", isnull(C.ID," & IDGRCompany & ") as IDPartner, isnull(C.ID," & IDGRCompany & ") as IDGRCompany, isnull(C.Name,N'" & Replace(CStr(lObjRec.Field("Name")), "'", "''") & "') as PartnerName, isnull(C.LocationAddr,N'" & Replace(CStr(lObjRec.Field("LocationAddr")), "'", "''") & "') as PartnerAddr, isnull(C.Name,N'" & Replace(CStr(lObjRec.Field("Name")), "'", "''") & "') as CompanyName, isnull(C.LocationAddr,N'" & Replace(CStr(lObjRec.Field("LocationAddr")), "'", "''") & "') as CompanyAddr" _
                            & vbTab & ", isnull(C.IDGRTax," & If(CInt(lObjRec.Field("IDGRTax")) = 0, "NULL", CStr(lObjRec.Field("IDGRTax"))) & ") as IDGRTax"
                        mSAFConnect.ExecuteSQL("delete from GDocRel" & vbCrLf &
                            "where SessionID=" & sessionID & " and PrevTargetID=" & IDGRCompany & vbCrLf &
                            vbTab & "and exists(select * from GDocRel X where X.SessionID=" & sessionID & " and GDocRel.IDPrevDoc=X.IDPrevDoc and (X.PrevTargetID=0 or X.PrevTargetID is null))")
                        mSAFConnect.ExecuteSQL("update GDocRel" & vbCrLf &
                            "set PrevTargetID=" & IDGRCompany & ", SYS_FLAGS=2" & vbCrLf &
                            "where SessionID=" & sessionID & " and (PrevTargetID=0 or PrevTargetID is null)", SQLExecuteEnum.sqlExecuteTypeCommand)
                        ' Reset so that the row copy filters by article supplier plus flagged
                        ' links, rather than by one fixed supplier.
                        IDGRCompany = 0
                        lObjRec.Attributes(-93) = True : lObjRec = Nothing
                    End If
                End If
                If FillBRAccount Then
                    creasql = creasql & ", C.IDPurchaseAccount as IDBRAccount"
                Else
                    creasql = creasql & ", NULL as IDBRAccount"
                End If
            Else
                ' A fixed supplier is joined as a constant, and every header row takes its
                ' partner, names, tax and purchase account.
                dcq = dcq & vbCrLf & vbTab & "inner join GRCompany C with (nolock) on C.ID=" & IDGRCompany
                creasql = creasql & ", C.ID as IDPartner, C.ID as IDGRCompany, C.Name as PartnerName, C.LocationAddr as PartnerAddr, C.Name as CompanyName, C.LocationAddr as CompanyAddr, C.IDGRTax, C.IDPurchaseAccount as IDBRAccount"
            End If
            ' The source's store comes first, then the chosen default. Only a single source copies
            ' its delivery date; a multi-source run writes 12/30/1899.
            creasql = creasql & vbCrLf & vbTab & ", isnull(D.IDDRStore," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ") as IDDRStore, LD.IDGRTermDelivery"
            If oneSource Then
                creasql = creasql & ", LD.DeliveryDate"
            Else
                creasql = creasql & ", " & SQLDate(#12/30/1899#, False, True) & " as DeliveryDate"
            End If
        Else
            creasql = creasql & vbCrLf & vbTab & ", isnull(D.IDDRStore," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ") as IDDRStore, D.IDGRCompany, LD.PartnerName, LD.PartnerAddr, LD.CompanyName, LD.CompanyAddr, LD.IDGRTermDelivery"
            If oneSource Then
                creasql = creasql & ", LD.DeliveryDate"
            Else
                creasql = creasql & ", " & SQLDate(#12/30/1899#, False, True) & " as DeliveryDate"
            End If
            If FillBRAccount Then
                creasql = creasql & ", D.IDBRAccount"
            Else
                creasql = creasql & ", NULL as IDBRAccount"
            End If
        End If
        ' Register and virtual user fields are read from D, and memo ones are cast to
        ' nvarchar(4000).
        For i = extrastart To nodoc_maxlen
            If InStr(1, memoFields, docfields(i), vbTextCompare) Then
                creasql = creasql & ", cast(D." & docfields(i) & " as nvarchar(4000)) as " & docfields(i)
            Else
                creasql = creasql & ", D." & docfields(i)
            End If
        Next i
        For i = 0 To i2
            If InStr(1, memoFields, rowfields(i), vbTextCompare) Then
                creasql = creasql & ", cast(LD." & rowfields(i) & " as nvarchar(4000)) as " & rowfields(i)
            Else
                creasql = creasql & ", LD." & rowfields(i)
            End If
        Next
        ' This gives the DDOrder copy loop the source ID that it writes into the header's
        ' Explanation tag.
        If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" Then
            creasql = creasql & ", LD.IDRef AS ID"
        End If
        ' Indexes fieldcount to extrastart-1 are read from D, with these exceptions. IDGRTax is
        ' always skipped here because each branch adds its own tax column. IDPartner is skipped
        ' for PDOrder because C supplies it. A DDOrder gets the base currency. VB binds And
        ' tighter than Or in this test.
        For i = fieldcount To extrastart - 1
            If lTargetDoc = "PDOrder" And docfields(i) = "IDPartner" Or docfields(i) = "DealState" Or docfields(i) = "IDGRTax" Then

            ElseIf docfields(i) = "IDGRCurrency" And lTargetDoc = "DDOrder" Then
                creasql = creasql & ", " & CStr(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0)) & " as IDGRCurrency"
            Else
                creasql = creasql & ", D." & docfields(i)
            End If
        Next i
        ' PrevCreated and PrevTargetID steer the copy loop: they decide whether a new target is
        ' added or an existing one rebuilt, and which supplier or target applies.
        creasql = creasql & vbCrLf & vbTab & ", REL.PrevCreated, REL.PrevTargetID"
        ' Type and series come from Params when positive, else from options; the series tries the
        ' source.target option before the target option. If either is missing, the run stops with
        ' its own message.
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
            message = SAFUI.Translate(lTargetDoc) & " - " & SAFUI.Translate("Err_DocTypeMissing") : GoTo goCreateDoc
        ElseIf DocSeries = 0 Then
            message = SAFUI.Translate(lTargetDoc) & " - " & SAFUI.Translate("Err_DocSeriesMissing") : GoTo goCreateDoc
        End If
        If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
            ' The partner bank account is the supplier's account with IsDefault first, then
            ' ShowInReport. The contact person is left NULL and filled in the copy loop.
            creasql = creasql & vbCrLf & ", (select top 1 X.ID from GRBankAccount X with (nolock) where C.ID=X.IDGRCompany order by X.IsDefault desc, X.ShowInReport desc) as IDPartnerBAcc, D.IDOwnerBAcc" _
                      & vbCrLf & ", NULL as IDGRCompContPerson, D.TaxAmount, D.Description, LD.FileSource, D.IDSAFFile, D.ApproxDifference, D.ApproxDifferenceBase, D.ApproxDifferenceRef"
        ElseIf lTargetDoc = "SDOrder" Then
            creasql = creasql & vbCrLf & ", D.IDPartnerBAcc, D.IDOwnerBAcc, LD.IDGRCompContPerson, D.IDGRTax, D.TaxAmount, D.Description, LD.FileSource, D.IDSAFFile, 0 as ApproxDifference, 0 as ApproxDifferenceBase, 0 as ApproxDifferenceRef"
        Else
            creasql = creasql & vbCrLf & ", D.IDPartnerBAcc, D.IDOwnerBAcc, LD.IDGRCompContPerson, NULL as IDGRTax, D.TaxAmount, D.Description, '' as FileSource, NULL as IDSAFFile, 0 as ApproxDifference, 0 as ApproxDifferenceBase, 0 as ApproxDifferenceRef"
        End If
        ' dateFP becomes the header query's WHERE clause. It filters by the first source and this
        ' session for a single source, and by this session alone otherwise.
        If oneSource Then
            dateFP = "D.ID=" & CStr(ParamsValue(Params, "ID", 1)) & " and REL.SessionID=" & sessionID & dateFP
        Else
            dateFP = "REL.SessionID=" & sessionID & dateFP
        End If
        ' PartialShipment takes only the first header row. Ordering by PrevTargetID keeps the rows
        ' of one supplier or store together. An empty result reports Err_Exists<target> unless a
        ' message is already set.
        creastr = "select " & If(ParamsValue(Params, "PartialShipment"), "top 1 ", "") & "D.ID" & vbCrLf &
        vbTab & ", " & UserID & " as IDSAFUser, " & DocType & " as IDGRDocType, " & DocSeries & " as IDGRDocSeries" & creasql & vbCrLf &
        "from " & dcq & vbCrLf &
        "where " & dateFP & vbCrLf &
        "order by REL.PrevTargetID"
        lsdSourceRow = SAFUI.InitObject(creastr, "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
        If lsdSourceRow.EOF Then
            If message = "" Then message = SAFUI.Translate("Err_Exists" & lTargetDoc)
            GoTo goCreateDoc
        End If
        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then
                handled = True : GoTo goCreateDoc
            End If
            icallback.Notify(1001, 3, "", Nothing)
        End If
        targetObj = Nothing : oldfld = ""
        ' Each header row gives one target: a new record, or the existing target named by
        ' PrevTargetID when PrevCreated is 1. theend2 skips a row in multi-source runs, while the
        ' same failures end a single-source run.
        Do While Not lsdSourceRow.EOF

            If CDate(lsdSourceRow.Field("DocDate")) < #1/1/1900# Then
                message = SAFUI.Translate("Err_CreateDoc") & vbCrLf & SAFUI.Translate("Err_DocDateMissing") : GoTo goCreateDoc
            End If
            ' For a DDOrder, PrevCreated holds the delivery day number, so a DDOrder always gets a
            ' new record.
            If CInt(lsdSourceRow.Field("PrevCreated")) = 0 Or lTargetDoc = "DDOrder" Then
                targetObj = SAFUI.InitObject(lTargetDoc, "", "0=1", "", SAFRecordSetType.safRecordSetTypeTable)
                targetObj.AddNew()
            ElseIf CInt(lsdSourceRow.Field("PrevCreated")) = 1 Then
                ' Rebuilding an existing target needs full access. The message is added only once,
                ' however many rows hit it.
                If disable Then
                    If InStr(1, message, SAFUI.Translate("Err_DisableChange"), vbTextCompare) = 0 Then
                        message = SAFUI.Translate("Mes_ShipmentError") & vbCrLf & SAFUI.Translate("Err_DisableChange")
                    End If
                    GoTo theend2
                End If
                ' The existing target is locked with the run's lockid before it is changed. A
                ' failed lock marks Locked and skips the row.
                adoperation = SAFUI.newISAFParams()  'Lock
                ParamsValue(adoperation, "ID", 1) = lsdSourceRow.Field("PrevTargetID")
                ParamsValue(adoperation, "SAFType") = "GDocument"
                ParamsValue(adoperation, "LockType") = lockid
                If Not CBool(mSAFConnect.Execute("Lock", adoperation)) Then Locked = True : GoTo theend2
                adoperation = Nothing
                targetObj = SAFUI.InitObject(lTargetDoc, "", "ID = " & CStr(lsdSourceRow.Field("PrevTargetID")), "", SAFRecordSetType.safRecordSetTypeTable)
                If CBool(targetObj.Field("ISCertified")) And oneSource Then
                    If Not icallback Is Nothing Then
                        icallback.MsgBox(mSAFConnect.UserID, SAFUI.Translate("Mes_NoRecreate_IsCertified"), SAFMsgBoxStyle.safMsgExlc, "", "", 0)
                        message = "" : handled = True
                    End If
                End If
                ' VB gives And precedence over Or here. A mismatch is therefore either a different
                ' partner, or a different company that is also not the target's partner.
                If CInt(lsdSourceRow.Field("IDPartner")) <> CInt(targetObj.Field("IDPartner")) Or CInt(lsdSourceRow.Field("IDGRCompany")) <> CInt(targetObj.Field("IDGRCompany")) And CInt(lsdSourceRow.Field("IDGRCompany")) <> CInt(targetObj.Field("IDPartner")) Then
                    ' A mismatched target that already appears on a VDBalanceDoc voucher row is
                    ' looked up here; the checks below stop its rebuild.
                    voucherRows = SAFUI.InitObject("select TOP 1 A.ID " & vbCrLf & "from VDVoucherRow A with (nolock) inner join GDocument B with (nolock) on A.IDVDVoucher=B.ID" & vbCrLf &
                    "where B.DocName=N'VDBalanceDoc' and A.IDSourceDoc=" & CStr(targetObj.Field("ID")), "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                    If Not voucherRows.EOF Then
                        If Not icallback Is Nothing Then
                            icallback.MsgBox(mSAFConnect.UserID, SAFUI.Translate("Mes_NoRecreate_UsedOnVDBalanceDoc"), SAFMsgBoxStyle.safMsgExlc, "", "", 0)
                            message = "" : handled = True
                        End If
                    End If
                    If Not voucherRows.EOF Or CBool(targetObj.Field("ISCertified")) Then
                        If Not icallback Is Nothing Then
                            icallback.MsgBox(mSAFConnect.UserID, SAFUI.Translate("Mes_GRCompanyMismatch"), SAFMsgBoxStyle.safMsgExlc, "", "", 0)
                        End If
                    End If
                    ' A target used on a balance voucher is not rebuilt either; it stops as a
                    ' certified one does below.
                    If Not voucherRows.EOF Then
                        voucherRows.Attributes(-93) = True : voucherRows = Nothing
                        If oneSource Then GoTo goCreateDoc Else GoTo theend2
                    End If
                    voucherRows.Attributes(-93) = True : voucherRows = Nothing
                End If
                If targetObj.Field("ISCertified") Then
                    If oneSource Then
                        GoTo goCreateDoc
                    Else
                        GoTo theend2
                    End If
                End If
                ' TargetReverses collects ',id' for each rebuilt target. After the loop, their
                ' committed links and rows are deleted, and on failure the cleanup keeps these
                ' headers.
                TargetReverses = TargetReverses & "," & CStr(lsdSourceRow.Field("PrevTargetID"))
            Else
                If oneSource Then
                    message = SAFUI.Translate("Err_CombinedTarget") : GoTo goCreateDoc
                Else
                    GoTo theend2
                End If
            End If
            ' A header row with IDPartner 0 gets no saved target.
            If CInt(lsdSourceRow.Field("IDPartner")) = 0 Then GoTo theend2
            tmpSAFRowObj = targetObj
            ' Logging stays off while the header is filled. BookState stays DE until the final
            ' pass sets it to empty.
            tmpSAFRowObj.Execute("DisableLogging", Nothing)
            tmpSAFRowObj.let_Field("BookState", "DE")
            For i = 0 To nodoc_maxlen
                ' Skipped here are a DDOrder's store and delivery date, which are set below from
                ' the link, DealState, and the ApproxDifference fields for SDOrder to PDOrder.
                If lTargetDoc = "DDOrder" And (docfields(i) = "IDDRStore" Or docfields(i) = "DeliveryDate") Then

                ElseIf docfields(i) = "DealState" Then

                ElseIf lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" And Left(docfields(i), 16) = "ApproxDifference" Then

                ElseIf docfields(i) = "SourceDocNo" And CStr(lsdSourceRow.Field(docfields(i))) = "" Then

                Else
                    tmpSAFRowObj.let_Field(docfields(i), lsdSourceRow.Field(docfields(i)))
                End If
            Next i
            For i = 0 To i2
                tmpSAFRowObj.let_Field(rowfields(i), lsdSourceRow.Field(rowfields(i)))
            Next
            If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" Then
                tmpSAFRowObj.let_Field("IDSenderStore", lsdSourceRow.Field("RowStoreID"))
                tmpSAFRowObj.let_Field("IDDRStore", lsdSourceRow.Field("IDReceiverStore"))
                ' In SQL Server, cast(datetime as int) counts days from day 0, which is two days
                ' after 12/30/1899; hence the +2. Example: day number 3 gives 12/30/1899 plus 5
                ' days, the same day the link held.
                tmpSAFRowObj.let_Field("DeliveryDate", DateAdd(DateInterval.Day, CInt(lsdSourceRow.Field("RowDeliveryDate")) + 2, #12/30/1899#))
                ' Explanation briefly holds '<session>_<source ID>', so the link update after
                ' saving can find this header's link. The final pass overwrites it.
                tmpSAFRowObj.let_Field("Explanation", sessionID & "_" & CStr(lsdSourceRow.Field("ID")))
            End If
            If lTargetDoc = "SDOrder" Then
                tmpSAFRowObj.let_Field("E_mail", lsdSourceRow.Field("E_mail"))
            End If
            If FillBRAccount Then
                tmpSAFRowObj.let_Field("IDBRAccount", lsdSourceRow.Field("IDBRAccount"))
            End If
            tmpSAFRowObj.let_Field("Description", lsdSourceRow.Field("Description"))
            tmpSAFRowObj.let_Field("FileSource", lsdSourceRow.Field("FileSource"))
            tmpSAFRowObj.let_Field("IDSAFFile", lsdSourceRow.Field("IDSAFFile"))
            If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
                ' The price list is taken from the header's supplier first, then from the
                ' supplier's settlement company, then from defaultPriceListID. The price cut comes
                ' only from the first two.
                priceListID = tmpSAFRowObj.Field("IDGRPriceList") : priceCut = tmpSAFRowObj.Field("PriceCut")
                If priceListID = 0 Then
                    lObjRec = SAFUI.InitObject("select isnull(C2.IDGRPriceListP,CAT.IDGRPriceList) as PriceListID, C2.PriceCutP as PriceCut" _
                        & vbCrLf & "from GRCompany C with (nolock)" _
                        & vbCrLf & vbTab & "inner join GRCompany C2 with (nolock) on C2.ID=C.IDSettlCompany" _
                        & vbCrLf & vbTab & "left join GRCompanyPriceCat CAT with (nolock) on C2.IDGRCompanyPriceCatP=CAT.ID" _
                        & vbCrLf & "where C.ID=" & CStr(tmpSAFRowObj.Field("IDPartner")), "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                    If Not lObjRec.EOF Then
                        priceListID = lObjRec.Field("PriceListID") : priceCut = lObjRec.Field("PriceCut")
                    End If
                    lObjRec.Attributes(-93) = True : lObjRec = Nothing
                End If
                If priceListID = 0 Then
                    priceListID = defaultPriceListID
                End If
                If Not priceListID = 0 Then
                    lObjRec = SAFUI.InitObject("SELECT Code, IDGRCurrency FROM GRPriceList with (nolock) WHERE ID=" & priceListID, "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                    If Not lObjRec.EOF Then
                        tmpSAFRowObj.let_Field("PriceList", lObjRec.Field("Code"))
                        ' A price list without a currency gives the base currency.
                        If CInt(lObjRec.Field("IDGRCurrency")) = 0 Then
                            tmpSAFRowObj.let_Field("IDGRCurrency", CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0)))
                        Else
                            tmpSAFRowObj.let_Field("IDGRCurrency", lObjRec.Field("IDGRCurrency"))
                        End If
                    End If
                    lObjRec.Attributes(-93) = True : lObjRec = Nothing
                    tmpSAFRowObj.let_Field("IDGRPriceList", priceListID)
                    tmpSAFRowObj.let_Field("PriceCut", priceCut)
                End If
                ' Supplier defaults for the new PDOrder: the purchasing agent as worker (DefWorker
                ' as fallback, and none when the worker is copied) and the delivery term
                ' (DeliveryTerm as fallback). For COUNT, the payment term and a prompt date from
                ' the largest PromptTime of its rows are added. Example: term rows with 10 and 30
                ' days give DocDate + 30.
                lObjRec = mSAFConnect.Parent.InitObject("select C.IDPurchasingAgent, C.IDGRTermDeliveryP, C.IDGRTermPaymentP" & vbCrLf &
                vbTab & ", (select max(X.PromptTime) from GRTermPaymentRow X with (nolock) where C.IDGRTermPaymentP=X.IDGRTermPayment) as PromptTime" & vbCrLf &
                vbTab & ", (select max(X.PromptTime) from GRTermPaymentRow X with (nolock) where X.IDGRTermPayment=" & TermPayment & ") as PromptTimeOpt" & vbCrLf &
                vbTab & ", (select top 1 X.ID from GRCompContPerson X with (nolock) where C.ID=X.IDGRCompany order by X.IsDefault desc, X.ShowInReport desc) as IDGRCompContPerson" & vbCrLf &
                "from GRCompany C with (nolock)" & vbCrLf &
                "where C.ID=" & CStr(tmpSAFRowObj.Field("IDPartner")), "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                If Not lObjRec.EOF Then
                    If Not UseWorker = "FROMSOURCEDOC" Then
                        If CInt(lObjRec.Field("IDPurchasingAgent")) <> 0 Then
                            tmpSAFRowObj.let_Field("IDWorker", lObjRec.Field("IDPurchasingAgent"))
                        ElseIf DefWorker <> 0 Then
                            tmpSAFRowObj.let_Field("IDWorker", DefWorker)
                        End If
                    End If
                    If CInt(lObjRec.Field("IDGRTermDeliveryP")) <> 0 Then
                        tmpSAFRowObj.let_Field("IDGRTermDelivery", lObjRec.Field("IDGRTermDeliveryP"))
                    ElseIf DeliveryTerm <> 0 Then
                        tmpSAFRowObj.let_Field("IDGRTermDelivery", DeliveryTerm)
                    End If
                    If wsPromptDateVal = "COUNT" Then
                        If CInt(lObjRec.Field("IDGRTermpaymentP")) <> 0 Then
                            tmpSAFRowObj.let_Field("IDGRTermPayment", lObjRec.Field("IDGRTermpaymentP"))
                            ' A term without days sets PromptDate to 0.
                            If CInt(lObjRec.Field("PromptTime")) = 0 Then
                                tmpSAFRowObj.let_Field("PromptDate", 0)
                            Else
                                tmpSAFRowObj.let_Field("PromptDate", CDate(lsdSourceRow.Field("DocDate")).AddDays(CInt(lObjRec.Field("PromptTime"))))
                            End If
                        ElseIf TermPayment <> 0 Then
                            ' Without a supplier term, the user's default term and its days are
                            ' used. With neither, the empty term from the header query remains.
                            tmpSAFRowObj.let_Field("IDGRTermPayment", TermPayment)
                            If CInt(lObjRec.Field("PromptTimeOpt")) = 0 Then
                                tmpSAFRowObj.let_Field("PromptDate", 0)
                            Else
                                tmpSAFRowObj.let_Field("PromptDate", CDate(lsdSourceRow.Field("DocDate")).AddDays(CInt(lObjRec.Field("PromptTimeOpt"))))
                            End If
                        End If
                    End If
                    If CInt(lObjRec.Field("IDGRCompContPerson")) <> 0 Then
                        tmpSAFRowObj.let_Field("IDGRCompContPerson", lObjRec.Field("IDGRCompContPerson"))
                    End If
                End If
                lObjRec.Attributes(-93) = True : lObjRec = Nothing
                ' The target's tax default is used only when neither the supplier nor the picked
                ' supplier gave a tax.
                If CInt(tmpSAFRowObj.Field("IDGRTax")) = 0 And Not IDGRTax = 0 Then
                    tmpSAFRowObj.let_Field("IDGRTax", IDGRTax)
                End If
            End If
            ' IsValid is checked after Update. A failure ends the run with the validation text.
            tmpSAFRowObj.Update()
            If Not tmpSAFRowObj.IsValid Then
                message = SAFUI.Translate("Err_CreateDoc") & vbCrLf & CStr(tmpSAFRowObj.Attributes(ISAFObjectAttributeEnum.safObjectAttributeValidationMessage))
                tmpSAFRowObj.Execute("EnableLogging", Nothing)
                GoTo goCreateDoc
            End If
            ' TargetId keeps the last saved target. The single-source PDOrder row copy and the
            ' SDSupply link update use it.
            TargetId = tmpSAFRowObj.Field("ID")
            tmpSAFRowObj.Execute("EnableLogging", Nothing)
            tmpSAFRowObj = Nothing
            If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" Then
                ' DDOrder links are matched by store, day and the Explanation tag, because one
                ' source can have several links and several DDOrders.
                mSAFConnect.ExecuteSQL("update REL" & vbCrLf &
                "set IDNextDoc=T.ID" & vbCrLf &
                "from GDocRel REL, DDOrder T" & vbCrLf &
                "where T.ID=" & TargetId & " and REL.SessionID=" & sessionID &
                vbCrLf & vbTab & "and REL.PrevTargetID=T.IDSenderStore and REL.PrevCreated=cast(T.DeliveryDate as int)" &
                vbCrLf & vbTab & "and cast(T.Explanation as nvarchar(4000))=N'" & sessionID & "_' + cast(REL.IDPrevDoc as nvarchar)", SQLExecuteEnum.sqlExecuteTypeCommand)
            Else
                ' Other targets write the saved header into the links' target column. For PDOrder
                ' and DDOrder this applies only to links whose supplier equals the target's
                ' IDPartner. Unless PartialShipment is set, it also applies only to links of this
                ' header row's source; otherwise every matching session link gets this target.
                mSAFConnect.ExecuteSQL("update REL" & vbCrLf &
                "set " & targetIDField & "=T.ID" & vbCrLf &
                "from GDocRel REL" & vbCrLf &
                vbTab & "inner join L_" & lSourceDoc & " LD with (nolock) on LD.IDRef=REL." & sourceIDField & vbCrLf &
                vbTab & "inner join GDocument D with (nolock) on LD.IDRef=D.ID" & vbCrLf &
                vbTab & "inner join L_" & lTargetDoc & " LT with (nolock) on LT.IDRef=" & TargetId & vbCrLf &
                vbTab & "inner join GDocument T with (nolock) on LT.IDRef=T.ID" & vbCrLf &
                "where REL.SessionID=" & sessionID & If(lTargetDoc = "SDOrder", "", " and T.IDPartner=REL.PrevTargetID") & vbCrLf &
                If(ParamsValue(Params, "PartialShipment"), "", " and " & sourceIDField & "=" & CStr(lsdSourceRow.Field("ID"))), SQLExecuteEnum.sqlExecuteTypeCommand)
                ' The target's file comments are replaced by those of all sources linked to it.
                ' Grouping drops duplicates and keeps the lowest SortNo.
                creastr = "delete from GRComment where IDGDocument=" & TargetId & " and IDSAFFile is not null" & vbCrLf &
                vbCrLf &
                "insert into GRComment (SortNo, [Description], CommentDate, [Action], IDGRCommentType, IDGDocument, IDEREmployee, IDSAFFile)" & vbCrLf &
                "select min(C.SortNo), cast(C.[Description] as nvarchar(max)), C.CommentDate, C.[Action], C.IDGRCommentType, REL." & targetIDField & ", C.IDEREmployee, C.IDSAFFile" & vbCrLf &
                "from GDocRel REL with (nolock)" & vbCrLf &
                vbTab & "inner join GRComment C with (nolock) on C.IDGDocument=REL." & sourceIDField & vbCrLf &
                vbTab & "inner join GRCommentType T with (nolock) on T.ID=C.IDGRCommentType" & vbCrLf &
                "where REL.SessionID=" & sessionID & " and REL." & targetIDField & "=" & TargetId & vbCrLf &
                vbTab & "and T.IsFile=1 and C.IDSAFFile is not null" & vbCrLf &
                "group by cast(C.[Description] as nvarchar(max)), C.CommentDate, C.[Action], C.IDGRCommentType, REL." & targetIDField & ", C.IDEREmployee, C.IDSAFFile"
                mSAFConnect.ExecuteSQL(creastr, SQLExecuteEnum.sqlExecuteTypeRecords)
            End If
theend2:
            ' Only multi-source runs release the record here. In a single-source run, targetObj is
            ' cleared by the final pass or the cleanup.
            If Not oneSource And Not targetObj Is Nothing Then
                targetObj.Attributes(-93) = True : targetObj = Nothing
            End If
            lsdSourceRow.NextRec()
        Loop
        lsdSourceRow.Attributes(-93) = True : lsdSourceRow = Nothing

        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then
                handled = True : GoTo goCreateDoc
            End If
            icallback.Notify(1001, 3, "", Nothing)
            icallback.Notify(1001, 3, "", Nothing)
        End If
        ' Rows are copied with set-based INSERT ... SELECT statements, once all headers exist and
        ' each link knows its target.
        SummarizeRows = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "SummarizeRows", 0)
        ' rowsstr lists row columns. Only entries from irow (11) on are copied column by column;
        ' the quantities and amounts before that index are written by the fixed parts of each
        ' insert. Registers from docfields are appended, except fields starting with U_.
        fldslen = 24 : ReDim rowsstr(fldslen)
        rowsstr(0) = rowfield : rowsstr(1) = sname : rowsstr(2) = "IDDoc" : rowsstr(3) = "SourceIDFirst"
        rowsstr(4) = "Quantity" : rowsstr(5) = "BaseQuantity" : rowsstr(6) = "Amount" : rowsstr(7) = "AmountBase"
        rowsstr(8) = "AmountRef" : rowsstr(9) = "AltQuantity" : rowsstr(10) = "AltUnit" : irow = 11
        rowsstr(11) = "IDGRUnit" : rowsstr(12) = "IDGRCompany" : rowsstr(13) = "IDWorker" : rowsstr(14) = "IDGRBarCode" : rowsstr(15) = "Name" : rowsstr(16) = "ArticleType"
        rowsstr(17) = "CompletionType" : rowsstr(18) = "UnitPrice" : rowsstr(19) = "DeliveryDate" : rowsstr(20) = "Country"
        rowsstr(21) = "IDStatCurrency" : rowsstr(22) = "IDGRArticle" : rowsstr(23) = "IDGRTax" : rowsstr(24) = "IDGRArticleCat" : rowsame = 25
        For i = extrastart To nodoc_maxlen
            If Not Left(docfields(i), 2) = "U_" Then
                fldslen = fldslen + 1 : ReDim Preserve rowsstr(fldslen) : rowsstr(fldslen) = docfields(i)
            End If
        Next
        ' Rebuilt targets lose their committed links and all their rows, so the inserts below
        ' refill them from scratch.
        If Not TargetReverses = "" Then
            mSAFConnect.ExecuteSQL("delete from GDocRel where " & targetIDField & " in(" & Mid(TargetReverses, 2) & ") and SessionID=0")
            mSAFConnect.ExecuteSQL("delete from " & sourcerow2 & " where " & sourceid2 & " in(" & Mid(TargetReverses, 2) & ")")
        End If
        ' RowU_Fields adds extra row fields, and only those present on both the source row object
        ' and the receiving row object.
        userFields = mSAFConnect.GetOption(0, lSourceDoc & "." & lTargetDoc, "RowU_Fields", "")
        If userFields <> "" Then
            lsdSourceRow2 = SAFUI.InitObject(rowname, "", "0=1", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            lsdTargetRow2 = SAFUI.InitObject(sourcerow2, "", "0=1", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
            fldlist = Split(userFields, ",")
            For i = 0 To UBound(fldlist)
                If IsReference(lsdSourceRow2.Fields(Trim(fldlist(i)))) And IsReference(lsdTargetRow2.Fields(Trim(fldlist(i)))) Then
                    fldslen = fldslen + 1 : ReDim Preserve rowsstr(fldslen) : rowsstr(fldslen) = Trim(fldlist(i))
                Else
                End If
            Next
            lsdSourceRow2.Attributes(-93) = True : lsdSourceRow2 = Nothing
            lsdTargetRow2.Attributes(-93) = True : lsdTargetRow2 = Nothing
        End If
        insfields = "" : targetidsel = "" : selfields = "" : rowsum = "" : rowjoin = ""
        Completion = mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "Completion", 0)
        CostByStore = mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0)
        ' targetidsel yields two values: the target header in sourceid2, only for rows without
        ' IDFirst, and the target in IDDoc for every row. rowjoin reaches rows through
        ' R.ID<source>, while dcq uses R.IDDoc. For a DDOrder, both also match the link's store
        ' and day, so each row lands only in the DDOrder of its own store and day.
        If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" Or lSourceDoc = "SDSupply" And lTargetDoc = "SDOrder" Then
            targetidsel = "case when R.IDFirst is null then REL." & targetIDField & " else NULL end, REL." & targetIDField
            rowjoin = "GDocRel REL inner join " & rowname & " R with (nolock) on R.ID" & lSourceDoc & "=REL." & sourceIDField
            If lSourceDoc = "SDSupply" And lTargetDoc = "SDOrder" Then
                dcq = "GDocRel REL inner join " & rowname & " R with (nolock) on R.IDDoc=REL." & sourceIDField
            Else
                dcq = "GDocRel REL inner join " & rowname & " R with (nolock) on R.IDDoc=REL." & sourceIDField & " and REL.PrevTargetID=R.IDDRStore and REL.PrevCreated=cast(cast(R.DeliveryDate as float) as int)"
                rowjoin = rowjoin & " and REL.PrevTargetID=R.IDDRStore and REL.PrevCreated=cast(cast(R.DeliveryDate as float) as int)"
            End If
            ' Only links that received a target are used.
            dateFP = "REL.SessionID=" & sessionID & " and REL." & targetIDField & " is not null"
            cntdk = "case when R.IDFirst is null then REL." & targetIDField & " else NULL end, REL." & targetIDField & ", R.IDFirst"
        ElseIf lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
            ' A single-source PDOrder with a saved target reads the rows straight from the source
            ' row table and uses TargetId as a constant.
            If oneSource And Not TargetId = 0 Then
                targetidsel = "case when R.IDFirst is null then " & TargetId & " else NULL end, " & TargetId
                dcq = rowname & " R with (nolock)"
                dateFP = "R.IDDoc=" & CStr(ParamsValue(Params, "ID", 1))
                cntdk = ""
            Else
                targetidsel = "case when R.IDFirst is null then REL." & targetIDField & " else NULL end, REL." & targetIDField
                dcq = "GDocRel REL inner join " & rowname & " R with (nolock) on R.IDDoc=REL." & sourceIDField
                dateFP = "REL.SessionID=" & sessionID & " and REL." & targetIDField & " is not null"
                cntdk = "REL." & targetIDField
            End If
        End If
        If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" Or lSourceDoc = "SDSupply" And lTargetDoc = "SDOrder" Then
            If lSourceDoc = "SDSupply" And lTargetDoc = "SDOrder" Then
                insfields = ", IDSDSupplyRow, Quantity, BaseQuantity, AltQuantity, AltUnit, UnitPrice, Amount"
                ' PartialShipment copies ShippedQuantity and scales base quantity and amount by
                ' ShippedQuantity/Quantity, dividing by 1 when Quantity is 0. Example: Quantity
                ' 10, BaseQuantity 20, Amount 50 and ShippedQuantity 4 give 8 and 20.00. Rows with
                ' zero Quantity or ShippedQuantity are left out.
                If ParamsValue(Params, "PartialShipment") Then
                    If lSourceDoc = "SDSupply" Then
                        selfields = ", R.ID, R.ShippedQuantity, round(R.BaseQuantity*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5), R.ShippedAltQuantity, R.AltUnit, R.UnitPrice, round(R.Amount*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,2)"
                    Else
                        selfields = ", R.ID, R.ShippedQuantity, round(R.BaseQuantity*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5), round(R.AltQuantity*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5), R.AltUnit, R.UnitPrice, round(R.Amount*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,2)"
                    End If
                    dateFP = dateFP & " and R.Quantity<>0 and R.ShippedQuantity<>0"
                Else
                    ' Otherwise the remaining quantity is copied: quantities already on SDOrderRow
                    ' rows for this supply row are subtracted, and the amount is scaled to what
                    ' remains. Example: Quantity 10 with 3 already ordered and Amount 100 gives 7
                    ' and 70.00.
                    selfields = ", R.ID, R.Quantity-isnull(SDR.Q,0), R.BaseQuantity-isnull(SDR.BaseQ,0), R.AltQuantity-isnull(SDR.AltQ,0), R.AltUnit, R.UnitPrice, round(R.Amount*(case when R.Quantity=0 then 1 else R.Quantity end-isnull(SDR.Q,0))/case when R.Quantity=0 then 1 else R.Quantity end,2)"
                    rowjoin = rowjoin & vbCrLf & vbTab & "left join (select IDSDSupplyRow, sum(Quantity) as Q, sum(BaseQuantity) as BaseQ, sum(AltQuantity) as AltQ from SDOrderRow with (nolock) group by IDSDSupplyRow) SDR on R.ID=SDR.IDSDSupplyRow"
                    dcq = dcq & vbCrLf & vbTab & "left join (select IDSDSupplyRow, sum(Quantity) as Q, sum(BaseQuantity) as BaseQ, sum(AltQuantity) as AltQ from SDOrderRow with (nolock) group by IDSDSupplyRow) SDR on R.ID=SDR.IDSDSupplyRow"
                End If
            Else
                ' DDOrder rows get quantities only, with UnitPrice and Amount written as 0.
                insfields = ", Quantity, BaseQuantity, AltQuantity, AltUnit, UnitPrice, Amount"
                selfields = ", R.Quantity, R.BaseQuantity, R.AltQuantity, R.AltUnit, 0, 0"
                rowsum = ", sum(R.Quantity), sum(R.BaseQuantity), sum(R.AltQuantity), R.AltUnit, 0, 0"
            End If
            cntdk = cntdk & ", R.AltUnit"
        Else
            insfields = ", Quantity, BaseQuantity, AltQuantity, AltUnit, UnitPrice"
            ' The price is PR.Price from the supplier's purchase price list, using the highest ID
            ' per list and article. It is converted through GRUnit relations to the article's unit
            ' and rounded to 2 places, and a missing price gives 0. Example: price 12 per box,
            ' where the box's IDFirst is the article unit and its Relation is 12, gives 1.00.
            pricecalc = vbTab & ", round(isnull(case when (U.Relation is null or U.ID=A.IDGRUnit) then" & vbCrLf &
                vbTab & vbTab & vbTab & "PR.Price" & vbCrLf &
                vbTab & vbTab & "else" & vbCrLf &
                vbTab & vbTab & vbTab & "case when U.IDFirst=A.IDGRUnit and U.Relation<>0 then" & vbCrLf &
                vbTab & vbTab & vbTab & vbTab & "PR.Price/U.Relation" & vbCrLf &
                vbTab & vbTab & vbTab & "else" & vbCrLf &
                vbTab & vbTab & vbTab & vbTab & "case when exists (select max(X.Relation) from GRUnit X with (nolock) where X.IDFirst=U.ID and A.IDGRUnit=X.ID) then" & vbCrLf &
                vbTab & vbTab & vbTab & vbTab & vbTab & "PR.Price/U.Relation*(select max(X2.Relation) from GRUnit X with (nolock) inner join GRUnit X2 with (nolock) on X.ID=X2.IDFirst where A.IDGRUnit=X2.ID AND X.ID=U.IDFirst)" & vbCrLf &
                vbTab & vbTab & vbTab & vbTab & "else" & vbCrLf &
                vbTab & vbTab & vbTab & vbTab & vbTab & "PR.Price*(select max(X.Relation) from GRUnit X with (nolock) where X.IDFirst=U.ID and A.IDGRUnit=X.ID)" & vbCrLf &
                vbTab & vbTab & vbTab & vbTab & "end" & vbCrLf &
                vbTab & vbTab & "end end,0),2)"
            selfields = ", R.Quantity, R.BaseQuantity, R.AltQuantity, R.AltUnit" & vbCrLf & pricecalc
            rowsum = ", sum(R.Quantity), sum(R.BaseQuantity), sum(R.AltQuantity), R.AltUnit" & vbCrLf & pricecalc
            dcq = dcq & vbCrLf & vbTab & "inner join GRCompany C with (nolock) on C.ID=REL.PrevTargetID" &
                vbCrLf & vbTab & "inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" &
                vbCrLf & vbTab & "left join (select IDGRPriceList, IDGRArticle, max(ID) as ID from GRPriceListRel with (nolock) group by IDGRPriceList, IDGRArticle) PR1 on PR1.IDGRArticle=A.ID and PR1.IDGRPriceList=C.IDGRPriceListP" &
                vbCrLf & vbTab & "left join GRPriceListRel PR with (nolock) on PR.ID=PR1.ID" &
                vbCrLf & vbTab & "left join GRUnit U with (nolock) on U.ID=PR.IDGRUnit"
            ' Every column used in the price expression joins the GROUP BY list for the case where
            ' rows are summed.
            cntdk = cntdk & If(cntdk = "", "", ", ") & "R.AltUnit, C.IDGRPriceListP, A.IDGRUnit, U.ID, U.IDFirst, U.Relation, PR.Price"
            ' A fixed supplier takes every row. Otherwise a row goes to a link only when the
            ' article's supplier is the link's supplier, or when the article has none and the link
            ' carries SYS_FLAGS 2.
            If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" And PartnerVal And Not IDGRCompany = 0 Then
                dateFP = dateFP & " AND C.ID=" & IDGRCompany
            Else
                dateFP = dateFP & " AND (C.ID=A.IDGRCompany OR (A.IDGRCompany IS NULL AND C.ID=REL.PrevTargetID AND REL.SYS_FLAGS=2))"
            End If
        End If
        ' NetMass, CNQuantity and StatAmount follow the same partial-shipment scaling as the
        ' quantities, and are summed when rows are grouped.
        insfields = insfields & ", NetMass, CNQuantity, StatAmount"
        If ParamsValue(Params, "PartialShipment") Then
            selfields = selfields & vbCrLf & vbTab & ", round(R.NetMass*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5), round(R.CNQuantity*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5), round(R.StatAmount*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5)"
            If rowsum <> "" Then
                rowsum = rowsum & vbCrLf & ", sum(round(R.NetMass*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5)), sum(round(R.CNQuantity*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5)), sum(round(R.StatAmount*R.ShippedQuantity/case when R.Quantity=0 then 1 else R.Quantity end,5))"
            End If
        Else
            selfields = selfields & vbCrLf & ", R.NetMass, R.CNQuantity, R.StatAmount"
            If rowsum <> "" Then
                rowsum = rowsum & vbCrLf & ", sum(R.NetMass), sum(R.CNQuantity), sum(R.StatAmount)"
            End If
        End If
        For i = irow To fldslen
            ' UnitPrice is already in insfields, and DDOrder rows get no IDGRTax. VB binds And
            ' tighter than Or in this test.
            If rowsstr(i) = "UnitPrice" Or lTargetDoc = "DDOrder" And rowsstr(i) = "IDGRTax" Then

            ElseIf rowsstr(i) = "IDGRTax" And lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
                insfields = insfields & ", " & rowsstr(i)
                ' PDOrder rows take the tax of their new target header.
                selfields = selfields & ", (select min(X.IDGRTax) from GDocument X with (nolock) where X.ID=REL." & targetIDField & ")"
                rowsum = rowsum & ", (select min(X.IDGRTax) from GDocument X with (nolock) where X.ID=REL." & targetIDField & ")"
            ElseIf rowsstr(i) = "IDGRCompany" And lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
                insfields = insfields & ", " & rowsstr(i)
                ' PDOrder rows take the link's supplier as IDGRCompany.
                selfields = selfields & ", C.ID"
                rowsum = rowsum & ", C.ID"
                cntdk = cntdk & ", C.ID"
            Else
                insfields = insfields & ", " & rowsstr(i)
                selfields = selfields & ", R." & rowsstr(i)
                rowsum = rowsum & ", R." & rowsstr(i)
                cntdk = cntdk & ", R." & rowsstr(i)
            End If
        Next
        ' SortNo is copied, or the lowest SortNo is kept when rows are summed; the final pass
        ' renumbers it.
        insfields = insfields & ", SortNo"
        selfields = selfields & ", R.SortNo"
        rowsum = rowsum & ", min(R.SortNo)"
        ' SummarizeRows merges rows that are equal in every copied field and store, adding up
        ' quantities and keeping the lowest SortNo. Otherwise, and always for a supply, whose
        ' rows each keep their IDSDSupplyRow, rows are copied one by one.
        If SummarizeRows And lSourceDoc <> "SDSupply" Then
            ' Grouping adds the store (the default store when empty) and the row's explanation
            ' text, so rows merge only within one store and one explanation.
            cntdk = "GROUP BY " & cntdk & ", isnull(R." & sname & "," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & "), cast(R.Explanation as nvarchar(4000))"
        Else
            ' Without summing, the per-row select list is used and no GROUP BY is added.
            rowsum = selfields
            cntdk = ""
        End If
        If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" Or lSourceDoc = "SDSupply" And lTargetDoc = "SDOrder" Then
            If mSAFConnect.GetUserOption(UserID, lSourceDoc & "." & lTargetDoc, "ElementsOnly", 0) Then
                ' ElementsOnly copies only rows with an empty CompletionType into the target's
                ' row table, using the link's target as both header and IDDoc.
                creastr = "insert into " & sourcerow2 & " (" & sourceid2 & ", IDDoc" & If(lTargetDoc = "SDOrder", "", ", IDDRStore") & ", " & sname2 & insfields & ", Explanation)" & vbCrLf &
                "select REL.IDNextDoc, REL.IDNextDoc" & If(lTargetDoc = "SDOrder", "", ", " & IDReceiverStore) & ", isnull(R." & sname & "," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ")" & rowsum & ", cast(R.Explanation as nvarchar(4000))" & vbCrLf &
                "from " & dcq & vbCrLf &
                "where " & dateFP & " and R.CompletionType=N'' and R.ArticleType<>N'S'" & vbCrLf &
                cntdk & vbCrLf &
                "order by " & If(cntdk = "", "R.ID", "max(R.ID)")
                mSAFConnect.ExecuteSQL(creastr, SQLExecuteEnum.sqlExecuteTypeRecords)
            Else
                ' With Completion, SDOrder to DDOrder copies only top-level rows that are not of
                ' type S and not all-zero. The stores come from the new DDOrder header (receiver
                ' in IDDRStore, sender in IDSenderStore), and SourceIDFirst keeps the source row
                ' ID.
                If lSourceDoc = "SDOrder" And lTargetDoc = "DDOrder" And Completion Then
                    creastr = "insert into " & sourcerow2 & " (" & sourceid2 & ", IDDoc, SourceIDFirst, IDDRStore, " & sname2 & vbCrLf & insfields & ", Explanation)" & vbCrLf &
                    "select " & targetidsel & ", R.ID, D.IDDRStore, D.IDSenderStore" & vbCrLf &
                    Replace(selfields, ", R.CompletionType", ", N''") & ", R.Explanation" & vbCrLf &
                    "from " & If(rowjoin = "", dcq, rowjoin) & vbCrLf &
                    "   inner join DDOrder D on D.ID=REL.IDNextDoc" & vbCrLf &
                    "where " & dateFP & " and not(R.Amount=0 and R.BaseQuantity=0)" & vbCrLf &
                    vbTab & "and R.IDFirst is null and R.ArticleType<>N'S'" & vbCrLf &
                    "order by R.ID"
                    mSAFConnect.ExecuteSQL(creastr, SQLExecuteEnum.sqlExecuteTypeRecords)
                Else
                    ' This copy runs in two passes. Rows with a CompletionType are inserted first,
                    ' keeping their source row ID in SourceIDFirst. The second pass needs those
                    ' rows to exist already.
                    creastr = "insert into " & sourcerow2 & " (" & sourceid2 & ", IDDoc, SourceIDFirst, " & sname2 & insfields & ", Explanation)" & vbCrLf &
                    "select " & targetidsel & ", R.ID, R." & sname & selfields & ", R.Explanation" & vbCrLf &
                    "from " & If(rowjoin = "", dcq, rowjoin) & vbCrLf &
                    "where " & dateFP & " and R.CompletionType<>N'' and not(R.Amount=0 and R.BaseQuantity=0)" & vbCrLf &
                    If(lTargetDoc = "SDOrder", "", " and R.ArticleType<>N'S'") & vbCrLf &
                    "order by R.ID"
                    mSAFConnect.ExecuteSQL(creastr, SQLExecuteEnum.sqlExecuteTypeRecords)
                    ' Rows with an empty CompletionType find their new IDFirst through X, the row
                    ' already inserted for the same target whose SourceIDFirst equals their source
                    ' IDFirst. Rows without such a parent get NULL; when grouping, min(X.ID) picks
                    ' one.
                    creastr = "insert into " & sourcerow2 & " (" & sourceid2 & ", IDDoc, IDFirst" & If(lTargetDoc = "SDOrder", "", ", IDDRStore") & ", " & sname2 & insfields & ", Explanation)" & vbCrLf &
                    "select " & targetidsel & If(cntdk = "", ", X.ID", ", min(X.ID)") & If(lTargetDoc = "SDOrder", "", ", " & IDReceiverStore) & ", isnull(R." & sname & "," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ")" & rowsum & ", cast(R.Explanation as nvarchar(4000))" & vbCrLf &
                    "from " & dcq & vbCrLf &
                    vbTab & "left join (select distinct RR.ID, RR.SourceIDFirst, RR.IDDoc from " & sourcerow2 & " RR with (nolock) inner join GDocRel DREL with (nolock) on DREL." & targetIDField & "=RR." & sourceid2 & " where DREL.SessionID=" & sessionID & ") X on X.SourceIDFirst=R.IDFirst and X.IDDoc=REL." & targetIDField & vbCrLf &
                    "where " & dateFP & " and R.CompletionType=N'' and not(R.Amount=0 and R.BaseQuantity=0)" & If(lTargetDoc = "SDOrder", "", " and R.ArticleType<>N'S'") & vbCrLf &
                    cntdk & vbCrLf &
                    "order by " & If(cntdk = "", "R.ID", "max(R.ID)")
                    mSAFConnect.ExecuteSQL(creastr, SQLExecuteEnum.sqlExecuteTypeRecords)
                End If
            End If
        ElseIf lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
            ' Each row goes to its link's PDOrder. All-zero rows, and rows that are the IDFirst of
            ' another row of the order, are left out, the same filter used when the links were
            ' written.
            creastr = "insert into " & sourcerow2 & " (" & sourceid2 & ", IDDoc, " & sname2 & insfields & ", Explanation)" & vbCrLf &
            "select REL." & targetIDField & ", REL." & targetIDField & ", isnull(R." & sname & "," & If(IDDRStore = 0, "NULL", CStr(IDDRStore)) & ")" & rowsum & ", cast(R.Explanation as nvarchar(4000))" & vbCrLf &
            "from " & dcq & vbCrLf &
            "where " & dateFP & " and not(R.Amount=0 and R.BaseQuantity=0)" & vbCrLf &
            vbTab & "and not exists(select * from SDOrderRow X with (nolock) where X.IDDoc=REL." & sourceIDField & " and R.ID=X.IDFirst)" & vbCrLf &
            cntdk & vbCrLf &
            "order by " & If(cntdk = "", "R.ID", "max(R.ID)")
            mSAFConnect.ExecuteSQL(creastr, SQLExecuteEnum.sqlExecuteTypeRecords)
        End If
        If lTargetDoc = "DDOrder" Or lTargetDoc = "SDOrder" Then
            If oneSource Then
                ' The targets made in this run.
                Dim runtargets As String = "(select " & targetIDField & " from GDocRel with (nolock) where SessionID=" & sessionID & ")"
                If lTargetDoc = "DDOrder" Then
                    ' One source can give several DDOrders, one per store and day. When any of their
                    ' rows lacks a sending store, they are all deleted and this is reported.
                    lObjRec = SAFUI.InitObject("select top 1 A.ID from " & sourcerow2 & " A with (nolock)" & vbCrLf &
                    "where A.IDDoc in " & runtargets & " and A." & sname2 & " is null and A.CompletionType=N'' and A.ArticleType<>N'S'", "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                    If Not lObjRec.EOF Then
                        ' Only the GDocument rows are deleted here; their links go in the GDocRel
                        ' delete after this block.
                        mSAFConnect.ExecuteSQL("delete from GDocument where ID in " & runtargets)
                        message = SAFUI.Translate("Mes_ShipmentError") & " - " & SAFUI.Translate("Err_StoreIDMissing")
                        GoTo rowsdeleted
                    End If
                End If
                ' All-zero rows are removed first. Then each header of this run is removed if it has
                ' no rows left.
                mSAFConnect.ExecuteSQL("delete from " & sourcerow2 & " where " & sourceid2 & " in " & runtargets & " and Quantity=0 and BaseQuantity=0 and Amount=0 and AmountBase=0 and AmountRef=0")
                mSAFConnect.ExecuteSQL("delete from " & sourcerow2 & " where IDDoc in " & runtargets & " and " & sourceid2 & " is null and Quantity=0 and BaseQuantity=0 and Amount=0 and AmountBase=0 and AmountRef=0", SQLExecuteEnum.sqlExecuteTypeCommand)
                mSAFConnect.ExecuteSQL("delete A from GDocument A where A.ID in " & runtargets & " and not exists (select * from " & sourcerow2 & " R with (nolock) where A.ID=R.IDDoc)", SQLExecuteEnum.sqlExecuteTypeCommand)
rowsdeleted:
                lObjRec = Nothing
            Else
                If lTargetDoc = "DDOrder" Then
                    ' In a multi-source run, a missing sender store is reported here. Only the
                    ' DDOrders affected are deleted further down.
                    lObjRec = SAFUI.InitObject("select distinct REL." & targetIDField & vbCrLf &
                    "from GDocRel REL with (nolock) inner join " & sourcerow2 & " Y with (nolock) on REL." & targetIDField & "=Y.IDDoc" & vbCrLf &
                    "where REL.SessionID=" & sessionID & " and Y." & sname2 & " is null and Y.CompletionType=N'' and Y.ArticleType<>N'S'", "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                    If Not lObjRec.EOF Then
                        message = SAFUI.Translate("Mes_ShipmentError") & " - " & SAFUI.Translate("Err_StoreIDMissing")
                    End If
                    lObjRec.Attributes(-93) = True : lObjRec = Nothing
                End If
                If lTargetDoc = "DDOrder" Or lSourceDoc = "SDSupply" And lTargetDoc = "SDOrder" Then
                    ' All-zero rows are removed from this session's DDOrder targets and from
                    ' SDOrders made from a supply.
                    mSAFConnect.ExecuteSQL("delete R from " & sourcerow2 & " R" & vbCrLf &
                    "where exists (select * from GDocRel REL with (nolock) where REL.SessionID=" & sessionID & " and REL." & targetIDField & "=R." & sourceid2 & ")" & vbCrLf &
                    vbTab & "and R.Quantity=0 and R.BaseQuantity=0 and R.Amount=0 and R.AmountBase=0 and R.AmountRef=0")
                End If
                If lSourceDoc = "SDSupply" And lTargetDoc = "SDOrder" Then
                    mSAFConnect.ExecuteSQL("delete A from GDocument A" & vbCrLf &
                    "where exists(select * from GDocRel REL with (nolock) where A.ID=REL." & targetIDField & " and REL.SessionID=" & sessionID & ")" & vbCrLf &
                    vbTab & "and not exists (select * from " & sourcerow2 & " R with (nolock) where A.ID=R.IDDoc)", SQLExecuteEnum.sqlExecuteTypeCommand)
                ElseIf lTargetDoc <> "SDOrder" Then
                    ' A DDOrder is deleted when it has no rows or when any element row lacks a
                    ' sending store. SDOrder targets from sources other than a supply are kept
                    ' even when empty.
                    mSAFConnect.ExecuteSQL("delete A from GDocument A" & vbCrLf &
                    "where exists(select * from GDocRel REL with (nolock) where A.ID=REL." & targetIDField & " and REL.SessionID=" & sessionID & ")" & vbCrLf &
                    vbTab & "and (not exists (select * from " & sourcerow2 & " R with (nolock) where A.ID=R.IDDoc) or" & vbCrLf &
                    vbTab & vbTab & "exists (select * from  " & sourcerow2 & " Y with (nolock) where A.ID=Y.IDDoc and Y." & sname2 & " is null and Y.CompletionType=N''))", SQLExecuteEnum.sqlExecuteTypeCommand)
                End If
            End If
            ' The links of targets removed here go too, so that no TargetID or committed link
            ' names them.
            mSAFConnect.ExecuteSQL("delete from GDocRel where SessionID=" & sessionID & " and " & targetIDField & " is not null and not exists (select * from GDocument D with (nolock) where D.ID=GDocRel." & targetIDField & ")", SQLExecuteEnum.sqlExecuteTypeCommand)
        End If
        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then
                handled = True
                GoTo goCreateDoc
            End If
        End If
        'Update DocID in GDocRel
        ExplanationStr = "" : tosqlstr = "" : sqllookup = ""
        ' The final pass visits each distinct target of this session. The GDocument object is used
        ' only to run CalculatePrices and GetExplanation.
        targetrec = SAFUI.InitObject("select distinct " & targetIDField & " as TargetID from GDocRel with (nolock) where SessionID=" & sessionID,
      "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
        lObjRec = SAFUI.NewObject("GDocument")
        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then
                handled = True : GoTo goCreateDoc
            End If
        End If

        ' i now numbers the TargetID entries from 1. Zero target IDs are skipped and use no
        ' number.
        i = 1
        Do While Not targetrec.EOF
            If CInt(targetrec.Field("TargetID")) <> 0 Then
                Dim tmpdocobj As ISAFObject
                targetObj = SAFUI.InitObject(lTargetDoc, "", "ID=" & CStr(targetrec.Field("TargetID")), "", SAFRecordSetType.safRecordSetTypeTable)
                tmpdocobj = targetObj
                If Not tmpdocobj.EOF Then
                    tmpdocobj.Execute("DisableLogging", Nothing)

                    If lSourceDoc = "SDOrder" And lTargetDoc = "PDOrder" Then
                        adoperation = SAFUI.newISAFParams()
                        ParamsValue(adoperation, "ID", 1) = tmpdocobj.Field("ID")
                        ParamsValue(adoperation, "DocName") = "PDOrder"
                        ParamsValue(adoperation, "DocRowName") = "PDOrderRow"
                        ' A PDOrder's prices are calculated once its rows exist.
                        lObjRec.Execute("CalculatePrices", adoperation)
                        adoperation = Nothing
                    End If
                    ' A failure to drop the per-user work table is ignored, and the handler is
                    ' restored right after.
                    On Error Resume Next
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID('tmpSortRows_" & UserID & "') IS NOT NULL DROP TABLE tmpSortRows_" & UserID, SQLExecuteEnum.sqlExecuteTypeCommand)
                    On Error GoTo goCreateDoc
                    ' Rows are renumbered 1, 2, 3 ... in SortNo then ID order through an identity
                    ' column. Example: rows (SortNo 5, ID 31), (5, 30) and (9, 20) become 2, 1 and
                    ' 3.
                    mSAFConnect.ExecuteSQL("create table tmpSortRows_" & UserID & "(SortNo int identity, ID int)")
                    mSAFConnect.ExecuteSQL("insert into tmpSortRows_" & UserID & "(ID) select ID from " & sourcerow2 & " with (nolock) where IDDoc=" & CStr(targetrec.Field("TargetID")) & " order by SortNo, ID")
                    mSAFConnect.ExecuteSQL("update R SET SortNo=T.SortNo from " & sourcerow2 & " R inner join tmpSortRows_" & UserID & " T on R.ID=T.ID")
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpSortRows_" & UserID & "', N'U') IS NOT NULL drop table tmpSortRows_" & UserID, SQLExecuteEnum.sqlExecuteTypeCommand)
                    adoperation = SAFUI.newISAFParams()
                    ' GetExplanation receives the sources linked to this target and the
                    ' source.target option name.
                    ParamsValue(adoperation, "DocObj") = SAFUI.InitObject("select distinct " & sourceIDField & " as ID from GDocRel where " & targetIDField & "=" & CStr(tmpdocobj.Field("ID")) & " and SessionID=" & sessionID, "", "", "", SAFRecordSetType.safRecordSetTypeDynaset)
                    ParamsValue(adoperation, "OptionName") = lSourceDoc & "." & lTargetDoc
                    ExplanationStr = lObjRec.Execute("GetExplanation", adoperation)
                    adoperation = Nothing
                    ' Rates are copied only for FROMSOURCEDOC; any other choice keeps them at 0.
                    If Not ExchangeRate = "FROMSOURCEDOC" Then
                        tmpdocobj.Field("ExchangeRate") = 0
                        tmpdocobj.Field("ExchangeRateRef") = 0
                    End If
                    tmpdocobj.Field("Explanation") = ExplanationStr
                    ' Clearing BookState ends the DE state set while the header was built.
                    tmpdocobj.Field("BookState") = ""
                    tmpdocobj.Update()
                    adoperation = SAFUI.newISAFParams()
                    ParamsValue(adoperation, "IDSAFUser") = UserID
                    ParamsValue(adoperation, "LockType") = lockid
                    ParamsValue(adoperation, "ID", 1) = tmpdocobj.Field("ID")
                    ' Each finished target is unlocked on its own.
                    mSAFConnect.Execute("UnLock", adoperation)
                    adoperation = Nothing
                    tmpdocobj.Execute("EnableLogging", Nothing)
                    adoperation = SAFUI.newISAFParams()
                    ParamsValue(adoperation, "ID", 1) = tmpdocobj.Field("ID")
                    ParamsValue(adoperation, "IsCreated") = True
                    ParamsValue(adoperation, "CreatedBy" & lSourceDoc) = True
                    ' ChangeCurrency runs only when the ShowEEKFrom option is set and DocDate is
                    ' on or after the day that option gives as an OLE Automation date. With
                    ' CurrencyChanged set, a document in the reference currency is converted.
                    ' Without it, a document in the base currency is converted with BaseToRef.
                    If CInt(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0)) <> 0 Then
                        If CDate(tmpdocobj.Field("DocDate")) >= Date.FromOADate(CDbl(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909))) And CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0)) <> 0 And CInt(tmpdocobj.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0)) Then
                            tmpdocobj.Execute("ChangeCurrency", adoperation)
                        ElseIf CDate(tmpdocobj.Field("DocDate")) >= Date.FromOADate(CDbl(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909))) And Not CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0)) <> 0 And CInt(tmpdocobj.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0)) Then
                            ParamsValue(adoperation, "BaseToRef") = True
                            tmpdocobj.Execute("ChangeCurrency", adoperation)
                        End If
                    End If
                    ' AfterUpdate is told that the document was created from this source type.
                    tmpdocobj.Execute("AfterUpdate", adoperation)
                    ' The audit text lists ID, SourceDocNo and DocDate for every source linked to
                    ' the target. It is written only when the target's audit setting returns 8.
                    sqllookup = "" : lObjRec2 = SAFUI.InitObject("select distinct D.ID, D.SourceDocNo, D.DocDate" & vbCrLf &
                    "from GDocRel REL with (nolock) inner join GDocument D with (nolock) on D.ID=REL." & sourceIDField & vbCrLf &
                    "where REL.SessionID=" & sessionID & " and REL." & targetIDField & "=" & CStr(tmpdocobj.Field("ID")), "", "", "", SAFRecordSetType.safRecordSetTypeForwardOnly)
                    Do While Not lObjRec2.EOF
                        sqllookup = sqllookup & vbCrLf & "  ID: " & CStr(lObjRec2.Field("ID")) & "  SourceDocNo: " & CStr(lObjRec2.Field("SourceDocNo")) & "  DocDate: " & CStr(lObjRec2.Field("DocDate"))
                        lObjRec2.NextRec()
                    Loop
                    lObjRec2.Attributes(-93) = True : lObjRec2 = Nothing
                    If mSAFConnect.GetAudit(0, "Document", lTargetDoc, 0, 8) = 8 Then
                        mSAFConnect.WriteLog(8192, lTargetDoc, tmpdocobj.Field("ID"), lTargetDoc & " Created/Updated from " & lSourceDoc & sqllookup, tmpdocobj.Field("SourceDocNo"), CDate(tmpdocobj.Field("DocDate")).ToOADate)
                    End If
                    ' Later targets overwrite TargetID entries from 1 upward, replacing what a
                    ' caller passed in.
                    ParamsValue(Params, "TargetID", i) = tmpdocobj.Field("ID")
                    adoperation = Nothing
                End If
                tmpdocobj = Nothing
                targetObj.Attributes(-93) = True : targetObj = Nothing
                i = i + 1
            End If
            targetrec.NextRec()

        Loop
        targetrec.Attributes(-93) = True : targetrec = Nothing
        If Not icallback Is Nothing Then
            If Not icallback.Notify(1001, 3, "", Nothing) Then
                handled = True : GoTo goCreateDoc
            End If
            icallback.Notify(1001, 3, "", Nothing)
        End If
        ' ReturnID is the first source ID as given.
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", 1)
        ' Links still missing either side are dropped, and the rest are committed with SessionID 0
        ' and SYS_FLAGS 0. The cleanup below therefore finds nothing of this session to delete.
        mSAFConnect.ExecuteSQL("delete from GDocRel where (IDPrevDoc is null or IDNextDoc is null) and SessionID=" & sessionID, SQLExecuteEnum.sqlExecuteTypeCommand)
        mSAFConnect.ExecuteSQL("update GDocRel set SessionID=0, SYS_FLAGS=0 where SessionID=" & sessionID)
        ' Supply targets record their supply. A single source uses TargetId, the last target saved
        ' in the header loop; otherwise each target takes the source of its own link.
        If lSourceDoc = "SDSupply" Then
            If oneSource Then
                mSAFConnect.ExecuteSQL("update L_" & lTargetDoc & " set IDSDSupply=" & CStr(ParamsValue(Params, "ID", 1)) & " where IDRef=" & TargetId, SQLExecuteEnum.sqlExecuteTypeCommand)
            Else
                mSAFConnect.ExecuteSQL("update L" & vbCrLf &
                "set IDSDSupply=REL." & sourceIDField & vbCrLf &
                "from L_" & lTargetDoc & " L inner join GDocRel REL with (nolock) on L.IDRef=REL." & targetIDField & vbCrLf &
                "where REL.SessionID=" & sessionID & " and not (REL." & sourceIDField & " is null or REL." & sourceIDField & "=0)", SQLExecuteEnum.sqlExecuteTypeCommand)
            End If
        End If
        ' Success also falls through into the cleanup, where handled keeps the generic error
        ' message from being shown.
        handled = True
goCreateDoc:
        GoTo goCreateOrder
        Resume
goCreateOrder:
        ' The error position and description are read before the On Error Resume Next below. One
        ' specific error number passes its description through as the message.
        pos = Erl()
        lsErrDescription = Err.Description
        If Err.Number = -2147220883 Then
            message = Err.Description
        End If

        ' The cleanup ignores its own errors. An UnLock without an ID releases whatever is still
        ' held under lockid, such as sources and rebuilt targets.
        On Error Resume Next
        adoperation = SAFUI.newISAFParams()  'Unlock
        ParamsValue(adoperation, "IDSAFUser") = UserID
        ParamsValue(adoperation, "LockType") = lockid
        mSAFConnect.Execute("UnLock", adoperation)
        adoperation = Nothing
        ' Locked sources add Err_DocumentLocked. A multi-source run first notes that creation
        ' finished.
        If Locked Then
            If Not oneSource Then message = SAFUI.Translate("Mes_EndCreatingDoc") & vbCrLf
            message = message & SAFUI.Translate("Err_DocumentLocked")
        End If
        If PreviousCreated Then mSAFConnect.Rollback()
        ' Only an unhandled stop without a message shows the generic error with its position and
        ' description.
        If Not handled And message = "" Then
            message = SAFUI.Translate("Err_CreateDoc") & " (" & pos & ")" & vbCrLf & lsErrDescription
        End If
        If Not Trim(NamePrevRowCalc) = "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & NamePrevRowCalc & "', N'U') IS NOT NULL DROP TABLE " & NamePrevRowCalc, SQLExecuteEnum.sqlExecuteTypeNone)
        If Not Trim(prevcalctable) = "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & prevcalctable & "', N'U') IS NOT NULL DROP TABLE " & prevcalctable, SQLExecuteEnum.sqlExecuteTypeNone)
        ' sessionID is 0 when the run stopped before any link was written, so there is nothing to
        ' delete.
        If sessionID <> 0 Then
            ' After a failure, this session's targets are deleted, except rebuilt ones, which keep
            ' their headers. BBooking rows of every session target are deleted as well.
            If Not TargetReverses = "" Then
                mSAFConnect.ExecuteSQL("delete D from GDocument D" & vbCrLf &
                "where exists(select * from GDocRel X with (nolock) where X." & targetIDField & "=D.ID and X.SessionID=" & sessionID & ")" & vbCrLf &
                vbTab & "and D.ID not in(" & Mid(TargetReverses, 2) & ")")
                mSAFConnect.ExecuteSQL("delete B from BBooking B where exists(select * from GDocRel X with (nolock) where X." & targetIDField & "=B.IDDoc and X.SessionID=" & sessionID & ")")
            Else
                mSAFConnect.ExecuteSQL("delete D from GDocument D where exists(select * from GDocRel X with (nolock) where X." & targetIDField & "=D.ID and X.SessionID=" & sessionID & ")")
            End If
            ' Incomplete or orphaned links of the session are removed and the rest committed.
            mSAFConnect.ExecuteSQL("delete from GDocRel where (IDPrevDoc is null or IDNextDoc is null or not exists (select * from GDocument D with (nolock) where D.ID=GDocRel." & targetIDField & ")) and SessionID=" & sessionID)
            mSAFConnect.ExecuteSQL("update GDocRel set SessionID=0 where SessionID=" & sessionID, SQLExecuteEnum.sqlExecuteTypeCommand)
        End If
        lsdSourceRow = Nothing
        targetObj = Nothing
        SAFDocObj = Nothing
        lsdSourceRow2 = Nothing
        lsdTargetRow2 = Nothing
pmcreated:
        ' The stored-procedure path joins here. Any message is shown through the callback and
        ' stored in FailedMessage(1); without a callback it is neither shown nor stored.
        If Not icallback Is Nothing Then
            icallback.Notify(1001, 3, "", Nothing)
            If Not message = "" Then
                icallback.MsgBox(1001, message, 64, "", "", 0)
                ParamsValue(Params, "FailedMessage", 1) = message
            End If
            icallback.Notify(1001, 0, "", Nothing)
        End If
    End Function

End Class
