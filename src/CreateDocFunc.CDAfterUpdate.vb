' Finishes each target document created in one document-creation session. It reads the distinct
' target IDs recorded in GDocRel for SessionID and, for each one, opens the TargetDoc record,
' reworks its DDStoreDRow rows with direct SQL, then sets header fields, saves, unlocks and runs
' the document's AfterUpdate. Row work follows a fixed order: optional price calculation,
' renumbering, optional lot allocation from stock reserves, DealState reset, and a stock balance
' check that can delete the new document or mark it 'P'. User messages build up in the return
' value, while CDParams receives TargetID entries numbered from 1 and a BalanceErrors list. Option
' Compare Text makes every string comparison here, such as document names and DealState = "P",
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class CreateDocFunc
    Implements ISAFCallback

    ''' <summary>
    ''' SourceIDField and TargetIDField are GDocRel column names pasted into SQL text, and LockType
    ''' is passed to UnLock for each target. OneDoc False clears DealState on every row of every
    ''' target. The result is empty when there is nothing to report; otherwise it holds translated
    ''' shortage or status lines joined by vbCrLf.
    ''' </summary>
    Private Function CDAfterUpdate(ByRef CDServer As ISAFServer, ByRef CDParams As Object, SessionID As Integer, OneDoc As Boolean, SourceDoc As String, TargetDoc As String _
            , SourceIDField As String, TargetIDField As String, LockType As String) As String
        ' AddOn is the 1-based index under which each target's ID is written to CDParams
        ' "TargetID". It advances once per nonzero target ID, including targets later deleted, so
        ' deleted ones leave a gap in the numbering.
        Dim AddOn As Integer
        Dim ArticleIDs As String, ArticleFilter As String
        Dim CheckStockReserve As Boolean, CheckProductionBalance As Boolean, UseBookedOrder As Boolean
        CDAfterUpdate = ""
        Dim Mes As String = ""
        ' DocList is cleared for each document, so each audit log entry lists its own source
        ' documents.
        Dim DocList As String
        Dim D1 As ISAFObject, D2 As ISAFObject, D3 As ISAFObject
        Dim S As ISAFParams
        Dim DocObj As ISAFObject, DO1 As ISAFObject, DO2 As ISAFObject, LogDocObj As ISAFObject
        ' These are reused with different meanings. In lot filling, BQ is the quantity still to
        ' cover and Q is the quantity covered. In the detailed balance messages, Q holds the store
        ' balance.
        Dim BQ As Double, Q As Double, ReservedQ As Double
        ' Msg collects per-article shortage lines and is appended when it holds any. It is
        ' cleared after lot filling but not after the balance check. In
        ' the consignment-side message, Reserve = balance + needed - booked and Missing = booked -
        ' balance. For example, balance -2, booked 1 and needed 5 give Reserve 2, Needed 5 and
        ' Missing 3. The receipt-side message shows Missing as -balance and ignores the booked
        ' quantity. Detailed lines are built only when CDParams holds a single "ID", that is, one
        ' selected source.
        Dim Msg As String = ""
        ArticleFilter = ""
        ArticleIDs = ""
        DocList = ""
        ' Read for user 0 with default 1. When true, a reserve's pre-reserved PQuantity also
        ' counts toward the quantity available for lot filling.
        Dim StockReservePreReservation As Boolean = CBool(mSAFConnect.GetUserOption(0, "DRStore", "StockReservePreReservation", 1, False))
        ' Booked quantities are subtracted from stock balances only when the global SDOrder option
        ' is on. For consignment targets they are not subtracted if the user may sell booked
        ' quantities.
        UseBookedOrder = CBool(mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0, False)) And Not (TargetDoc = "SDConsignmD" And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "AllowBookedQuantitySale", 0, False)))
        Dim UserID As Integer = mSAFConnect.UserID
        CheckStockReserve = CBool(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckStockReserve", 0, False))
        CheckProductionBalance = CBool(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckProductionBalance", 0, False))
        ' Both checks on covers every article type except 'S'. Only the stock reserve check means
        ' type 'G' only, and only the production check means type 'P' only. With neither on, the
        ' filter stays empty and the sender-side balance check below is skipped entirely.
        If CheckStockReserve And CheckProductionBalance Then
            ArticleFilter = " AND R.ArticleType<>N'S'"
        ElseIf CheckStockReserve Then
            ArticleFilter = " AND R.ArticleType=N'G'"
        ElseIf CheckProductionBalance Then
            ArticleFilter = " AND R.ArticleType=N'P'"
        End If
        ' A snapshot recordset lists each target once, however many source rows GDocRel links to
        ' it in this session.
        DocObj = CDServer.InitObject("SELECT DISTINCT " + TargetIDField + " AS TargetID FROM GDocRel WHERE SessionID=" + CStr(SessionID), "", "", "", SAFRecordSetType.snapshot)
        ' D2 is a single GDocument object reused for every target, both for CalculatePrices and
        ' for GetExplanation.
        D2 = CDServer.NewObject("GDocument")
        AddOn = 1
        While Not DocObj.EOF
            ' A zero TargetID counts as False and is skipped without advancing AddOn.
            If CInt(DocObj.Field("TargetID")) Then
                LogDocObj = CDServer.InitObject(TargetDoc, "", "ID=" + CStr(DocObj.Field("TargetID")), "", SAFRecordSetType.dynamic)
                With LogDocObj
                    If Not .EOF Then
                        ' Logging stays off while rows and header are changed, and EnableLogging
                        ' runs only after Update and UnLock. Paths that jump to NextDoc do not
                        ' reach that call.
                        .Execute("DisableLogging", Nothing, 0)
                        ' 594460 28.10.2016
                        If SourceDoc = "SDConsignmD" And TargetDoc = "PDReceiptD" Then
                            ' Prices are recalculated on the receipt's DDStoreDRow rows before any
                            ' row is renumbered or changed.
                            S = CDServer.newISAFParams()
                            ParamsValue(S, "ID", "1") = .Field("ID")
                            ParamsValue(S, "DocName") = "PDReceiptD"
                            ParamsValue(S, "DocRowName") = "DDStoreDRow"
                            D2.Execute("CalculatePrices", S, 0)
                            S = Nothing
                        End If

                        ' 384110 28.03.2014
                        On Error Resume Next
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID('tmpSortRows_" + CStr(UserID) + "') IS NOT NULL DROP TABLE tmpSortRows_" + CStr(UserID), SQLExecuteEnum.sqlExecuteNoLog)
                        ' From here on any runtime error is raised to the caller, whose cleanup
                        ' unlocks, deletes this run's unfinished targets and reports it. The drop
                        ' just above runs under Resume Next, so a missing or undroppable
                        ' tmpSortRows_<UserID> table is ignored. Before the first document reaches
                        ' this line no handler is set either, so errors raised while opening the
                        ' GDocRel list propagate too.
                        On Error GoTo 0
                        ' The identity column numbers the target's rows in ID order. For example,
                        ' row IDs 501, 507 and 503 get SortNo 1, 3 and 2. The update then copies
                        ' that SortNo onto each row and stamps every row with the header's
                        ' DocDate. The table name carries UserID, so runs by different users do
                        ' not share it.
                        mSAFConnect.ExecuteSQL("create table tmpSortRows_" + CStr(UserID) + "(SortNo int identity, ID int)", SQLExecuteEnum.sqlExecuteNoLog)
                        mSAFConnect.ExecuteSQL("INSERT INTO tmpSortRows_" + CStr(UserID) + "(ID) SELECT ID FROM DDStoreDRow with (nolock)" + vbCrLf _
                            + "WHERE IDDoc=" + CStr(DocObj.Field("TargetID")) + " ORDER BY ID", SQLExecuteEnum.sqlExecute) 'fix 119163
                        mSAFConnect.ExecuteSQL("update R" + vbCrLf _
                            + "set SortNo=T.SortNo, DocDate=" + SQLDate(LogDocObj.Field("DocDate"), False, False) + vbCrLf _
                            + "from DDStoreDRow R inner join tmpSortRows_" + CStr(UserID) + " T on R.ID=T.ID", SQLExecuteEnum.sqlExecute) 'fix 118219
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpSortRows_" + CStr(UserID) + "', N'U') IS NOT NULL DROP TABLE tmpSortRows_" + CStr(UserID), SQLExecuteEnum.sqlExecuteNoLog)
                        ' Lot filling applies to only four source/target pairs. The user option
                        ' that switches it on is keyed by the pair name, for example
                        ' "SDOrder.SDConsignmD".
                        If ((SourceDoc = "SDOrder" And TargetDoc = "SDConsignmD") _
                            Or (SourceDoc = "SDInvoice" And TargetDoc = "SDConsignmD") _
                            Or (SourceDoc = "DDOrder" And TargetDoc = "DDMovement") _
                            Or (SourceDoc = "SDOrder" And TargetDoc = "DDProduction")) _
                            And CBool(mSAFConnect.GetUserOption(UserID, SourceDoc + "." + TargetDoc, "FillLotRows", 0, False)) Then
                            ' Only rows whose article has QuantityType 'P' are re-filled. Rows of
                            ' other articles keep their quantities and amounts.
                            DO1 = CDServer.InitObject("select R.ID, R.IDGRArticle, R.BaseQuantity, R.OrderedQuantity, R.DocDate, R.IDSenderStore, R.Amount, R.NetMass" _
                                + ", R.CNQuantity, R.StatAmount, A.Code as ArticleCode" + vbCrLf _
                                + "from DDStoreDRow R with (nolock) inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" + vbCrLf _
                                + "where R.IDDoc=" + CStr(.Field("ID")) + " and A.QuantityType=N'P'", "", "", "", SAFRecordSetType.forwardOnly)
                            With DO1
                                While Not .EOF
                                    Q = 0.0#
                                    BQ = CDbl(.Field("BaseQuantity"))
                                    ' Any nonzero BaseQuantity counts as True. A row with zero
                                    ' quantity is left untouched and gets no DealState reset here.
                                    If BQ Then
                                        ' Reserves of the row's article in its sender store with
                                        ' positive Quantity are read in IDDRStockReserve order.
                                        ' Each one offers Quantity + RQuantity, plus PQuantity
                                        ' when pre-reservation counts.
                                        DO2 = CDServer.InitObject("select C.IDDRStockReserve AS StockReserveID" + vbCrLf _
                                            + "   , C.Quantity+C.RQuantity" + If(StockReservePreReservation, "+C.PQuantity", "") + " as SeriesReserve" + vbCrLf _
                                            + "from DCurDRStockReserve C with (nolock)" + vbCrLf _
                                            + vbTab + "left join (select R.IDDRStockReserve, SUM(R.RQ) AS Q" + vbCrLf _
                                            + vbTab + vbTab + vbTab + "from (select S.IDDRStockReserve, SUM(S.Quantity) AS RQ" + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + "from DRStockReserveRel S with (nolock) inner join DDStoreDRow R with (nolock) ON S.IDDDStoreDRow=R.ID" + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + "where R.IDDoc=" + CStr(DocObj.Field("TargetID")) + " and R.IDGRArticle=" + CStr(.Field("IDGRArticle")) + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "and R.IDReceiverStore=" + CStr(.Field("IDSenderStore")) + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + "group by S.IDDRStockReserve" + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + "union all select S.IDDRStockReserve, -SUM(S.Quantity) AS RQ" + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + "from DRStockReserveRel S with (nolock) inner join DDStoreDRow R with (nolock) ON S.IDDDStoreDRow=R.ID" + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + "where R.IDDoc=" + CStr(DocObj.Field("TargetID")) + " and R.IDGRArticle=" + CStr(.Field("IDGRArticle")) + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + vbTab + "and R.IDSenderStore=" + CStr(.Field("IDSenderStore")) + vbCrLf _
                                            + vbTab + vbTab + vbTab + vbTab + vbTab + "group by S.IDDRStockReserve) R" + vbCrLf _
                                            + vbTab + vbTab + vbTab + "group by R.IDDRStockReserve) D ON C.ID=D.IDDRStockReserve" + vbCrLf _
                                            + "where C.Quantity>0 and C.IDGRArticle=" + CStr(.Field("IDGRArticle")) + " and C.IDDRStore=" + CStr(.Field("IDSenderStore")) + vbCrLf _
                                            + "order by C.IDDRStockReserve", "", "", "", SAFRecordSetType.keyset)
                                        ' Reserves are consumed greedily until the row is covered.
                                        ' For example, BQ 10 with reserves of 4 and 8: the first
                                        ' gives 4 (BQ 6, Q 4), the second is capped to 6 (BQ 0, Q
                                        ' 10), and the loop exits. Reserves offering zero or less
                                        ' are passed over without a link row.
                                        While Not DO2.EOF
                                            ReservedQ = CDbl(DO2.Field("SeriesReserve"))
                                            If ReservedQ > BQ Then
                                                ReservedQ = BQ
                                                BQ = 0.0#
                                            ElseIf ReservedQ > 0.0# Then
                                                BQ -= ReservedQ
                                            End If
                                            If ReservedQ > 0.0# Then
                                                ' One DRStockReserveRel row ties this document row
                                                ' to each reserve it draws from, with the quantity
                                                ' taken.
                                                mSAFConnect.ExecuteSQL("INSERT INTO DRStockReserveRel (IDDDStoreDRow, IDDRStockReserve, Quantity)" + vbCrLf _
                                                    + "VALUES (" + CStr(.Field("ID")) + "," + CStr(DO2.Field("StockReserveID")) + "," + SQLDouble(ReservedQ) + ")", SQLExecuteEnum.sqlExecuteNoLog)
                                                Q += ReservedQ
                                            End If
                                            If BQ = 0.0# Then
                                                Exit While
                                            End If
                                            DO2.NextRec()
                                        End While
                                        DO2.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                        DO2 = Nothing
                                        ' Whatever stays in BQ after all reserves is reported as
                                        ' missing. With no reserves at all, the full BaseQuantity
                                        ' is reported and the row is set to 0 below.
                                        If BQ > 0.0# And ParamsCount(CDParams, "ID") < 2 Then
                                            Msg += vbCrLf _
                                                + CDServer.Translate("GRArticle", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr(.Field("ArticleCode")) + "; " _
                                                + CDServer.Translate("DCurDRStockReserve", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) _
                                                + " " + LCase(CDServer.Translate("Missing", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem)) + ": " + CStr(BQ)
                                        End If
                                        ' The row shrinks to the covered quantity Q, and its value
                                        ' fields are scaled by Q / original BaseQuantity only when
                                        ' Q differs. For example, BaseQuantity 10, Q 6 and Amount
                                        ' 50 give Amount 30. Amount, NetMass and CNQuantity are
                                        ' rounded to 10 decimals and StatAmount to 2.
                                        mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow" + vbCrLf _
                                            + "SET DealState=N''" + vbCrLf _
                                            + vbTab + ", Quantity=" + SQLDouble(Q) + vbCrLf _
                                            + vbTab + ", BaseQuantity=" + SQLDouble(Q) + vbCrLf _
                                            + If(CDbl(.Field("BaseQuantity")) <> Q, ", Amount=" + SQLDouble(CDec(Round(CDec(.Field("Amount")) * Q / CDec(.Field("BaseQuantity")), 10))) _
                                            + vbCrLf + vbTab + ", NetMass=" + SQLDouble(CDec(Round(CDec(.Field("NetMass")) * Q / CDec(.Field("BaseQuantity")), 10))) + vbCrLf _
                                            + vbTab + ", CNQuantity=" + SQLDouble(CDec(Round(CDec(.Field("CNQuantity")) * Q / CDec(.Field("BaseQuantity")), 10))) + vbCrLf _
                                            + vbTab + ", StatAmount=" + SQLDouble(CDec(Round(CDec(.Field("StatAmount")) * Q / CDec(.Field("BaseQuantity")), 2))), "") + vbCrLf _
                                            + "WHERE ID=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteNoLog)
                                    End If
                                    .NextRec()
                                End While
                            End With
                            DO1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                            DO1 = Nothing
                            ' Reserve shortages from this target's rows are appended, and Msg is
                            ' cleared so they are not repeated for the next target.
                            If Msg <> "" Then
                                CDAfterUpdate += vbCrLf + Msg
                            End If
                            Msg = ""
                        End If
                        ' Clears DealState on every row of the target, not only the lot-filled
                        ' rows.
                        If Not OneDoc Then
                            mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState=N'' WHERE IDDoc=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecute)
                        End If
                        ' Sender-side stock check. It is skipped when the target is already marked
                        ' 'P', when no article filter is set, or when pre-reservation creation is
                        ' on for the target type.
                        If TargetDoc = "SDConsignmD" Or TargetDoc = "DDMovement" Or TargetDoc = "DDProduction" Then
                            If Not CStr(.Field("DealState")) = "P" And Not ArticleFilter = "" _
                                    And CInt(mSAFConnect.GetUserOption(UserID, TargetDoc, "CreatePreReservation", 0, False)) = 0 Then
                                ' Quantities are totalled per article and sender store over the
                                ' filtered rows. Groups whose total is zero are left out, and BQ
                                ' is the booked quantity in that store or 0.
                                DO1 = CDServer.InitObject("select R.IDGRArticle, R.IDSenderStore as StoreID, sum(R.BaseQuantity) as Q" + vbCrLf _
                                    + "   , " + If(UseBookedOrder, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where R.IDGRArticle=X.IDGRArticle and R.IDSenderStore=X.IDDRStore),0)", "0") + " as BQ" + vbCrLf _
                                    + "from DDStoreDRow R with (nolock)" + vbCrLf _
                                    + "where R.IDDoc=" + CStr(.Field("ID")) + " and R.IDSenderStore is not null" + ArticleFilter + vbCrLf _
                                    + "group by R.IDGRArticle, R.IDSenderStore" + vbCrLf _
                                    + "having sum(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.forwardOnly)
                                While Not DO1.EOF
                                    ' A group fails when the rounded store balance minus the
                                    ' booked quantity is below zero. For example, balance 3 and
                                    ' booked 5 give -2. With booked quantities off, only a
                                    ' negative balance fails. Only the first failing group
                                    ' triggers the action below.
                                    If CDbl(Round(CountStockBalance(mSAFConnect, CInt(DO1.Field("IDGRArticle")), CInt(DO1.Field("StoreID")), 0, False, False, False) - CDec(DO1.Field("BQ")), 10)) < 0 Then
                                        DO1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                        DO1 = Nothing
                                        ' The result is replaced, not appended, so any earlier
                                        ' message text in it is dropped.
                                        CDAfterUpdate = CDServer.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem)
                                        If ParamsCount(CDParams, "ID") < 2 Then
                                            DO1 = CDServer.InitObject("select R.IDGRArticle, A.Code as ArticleCode, R.IDSenderStore as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" + vbCrLf _
                                                + "   , " + If(UseBookedOrder, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where R.IDGRArticle=X.IDGRArticle and R.IDSenderStore=X.IDDRStore),0)", "0") + " as BQ" + vbCrLf _
                                                + "from DDStoreDRow R with (nolock)" + vbCrLf _
                                                + "   inner join GRArticle A with (nolock) on A.Id=R.IDGRArticle" + vbCrLf _
                                                + "   inner join DRStore S with (nolock) on S.ID=R.IDSenderStore" + vbCrLf _
                                                + "where R.IDDoc=" + CStr(.Field("ID")) _
                                                + ArticleFilter + vbCrLf _
                                                + "group by R.IDGRArticle, R.IDSenderStore, A.Code, S.Code" + vbCrLf _
                                                + "having sum(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.forwardOnly)
                                            With DO1
                                                While Not .EOF
                                                    Q = CDbl(Round(CountStockBalance(mSAFConnect, CInt(.Field("IDGRArticle")), CInt(.Field("StoreID")), 0, False, False, False), 10))
                                                    If Q - CDbl(DO1.Field("BQ")) < 0 Then
                                                        Msg += vbCrLf _
                                                            + CDServer.Translate("GRArticle", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr(.Field("ArticleCode")) + "; " _
                                                            + CDServer.Translate("DRStore", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " _
                                                            + CStr(.Field("StoreCode")) + "; " + CDServer.Translate("Reserve", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr(Q + CDbl(DO1.Field("q")) - CDbl(DO1.Field("BQ"))) _
                                                            + " " + CDServer.Translate("Needed", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr(DO1.Field("q")) + " " _
                                                            + CDServer.Translate("Missing", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr((-1.0#) * (Q - CDbl(DO1.Field("BQ"))))
                                                        ' ArticleIDs keeps growing across all targets in the
                                                        ' run, as ",article_store" pairs such as
                                                        ' ",12_3,15_3".
                                                        ArticleIDs += "," + CStr(.Field("IDGRArticle")) + "_" + CStr(.Field("StoreID"))
                                                    End If
                                                    .NextRec()
                                                End While
                                            End With
                                            If CDAfterUpdate <> "" Then
                                                CDAfterUpdate += vbCrLf + Msg
                                            End If
                                        End If
                                        ' Mid from position 3 strips the two-letter prefix, so
                                        ' "SDOrder" and "DDOrder" both match "Order". For order
                                        ' sources the new target is always deleted.
                                        If Mid(SourceDoc, 3) = "Order" Then
                                            mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteNoLog)
                                            GoTo NextDoc
                                        Else
                                            ' For other sources the target survives only if
                                            ' GDocRel already links it as a previous document with
                                            ' PrevCreated set. Otherwise it is deleted.
                                            D1 = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocRel with (nolock)" + vbCrLf _
                                                + "WHERE IDPrevDoc=" + CStr(.Field("ID")) + " AND PrevCreated<>0", "", "", "", SAFRecordSetType.forwardOnly)
                                            If CInt(D1.Field("C")) = 0 Then
                                                mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteNoLog)
                                                D1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                                If Not DO1 Is Nothing Then DO1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                                GoTo NextDoc
                                            Else
                                                ' A kept target gets DealState 'P' on its rows and
                                                ' header. Later runs then skip this check, because
                                                ' of the 'P' test above.
                                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState=N'P' WHERE IDDoc=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecute)
                                                mSAFConnect.ExecuteSQL("UPDATE GDocument SET DealState=N'P' WHERE ID=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteNoLog)
                                                CDAfterUpdate += vbCrLf + CDServer.Translate("Mes_MarkAsReserved", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem)
                                            End If
                                            D1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                            D1 = Nothing
                                        End If
                                        ' The check stops at the first failing group, since the
                                        ' target has already been deleted or marked.
                                        Exit While
                                    End If
                                    DO1.NextRec()
                                End While
                                If Not DO1 Is Nothing Then DO1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                DO1 = Nothing
                            End If
                        ElseIf TargetDoc = "PDReceiptD" Or TargetDoc = "DDMovement" Then
                            ' Receiver-side check for receipts. It groups by receiver store and
                            ' covers only 'G' articles, and it reads the CheckStockReserve option
                            ' directly instead of using ArticleFilter.
                            If Not CStr(.Field("DealState")) = "P" And Not CInt(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckStockReserve", 0, False)) = 0 _
                                    And CInt(mSAFConnect.GetUserOption(UserID, TargetDoc, "CreatePreReservation", 0, False)) = 0 Then
                                DO1 = CDServer.InitObject("select R.IDGRArticle, R.IDReceiverStore as StoreID, sum(R.BaseQuantity) as Q" + vbCrLf _
                                    + "   , " + If(UseBookedOrder, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where R.IDGRArticle=X.IDGRArticle and R.IDReceiverStore=X.IDDRStore),0)", "0") + " as BQ" + vbCrLf _
                                    + "from DDStoreDRow R with (nolock)" + vbCrLf _
                                    + "where R.IDDoc=" + CStr(.Field("ID")) + " and R.IDReceiverStore is not null and R.ArticleType=N'G'" + vbCrLf _
                                    + "group by R.IDGRArticle, R.IDReceiverStore" + vbCrLf _
                                    + "having sum(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.forwardOnly)
                                While Not DO1.EOF
                                    ' The same balance-minus-booked test as the sender side,
                                    ' applied to the receiver store. Only the first failing group
                                    ' acts.
                                    If CDbl(Round(CountStockBalance(mSAFConnect, CInt(DO1.Field("IDGRArticle")), CInt(DO1.Field("StoreID")), 0, False, False, False) - CDbl(DO1.Field("BQ")), 10)) < 0 Then
                                        DO1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                        DO1 = Nothing
                                        CDAfterUpdate = CDServer.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem)
                                        If ParamsCount(CDParams, "ID") = 1 Then
                                            DO1 = CDServer.InitObject("select R.IDGRArticle, A.Code as ArticleCode, R.IDReceiverStore as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" + vbCrLf _
                                                + "   , " + If(UseBookedOrder, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where R.IDGRArticle=X.IDGRArticle and R.IDReceiverStore=X.IDDRStore),0)", "0") + " as BQ" + vbCrLf _
                                                + "from DDStoreDRow R with (nolock)" + vbCrLf _
                                                + "   inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" + vbCrLf _
                                                + "   inner join DRStore S with (nolock) on S.ID=R.IDReceiverStore" + vbCrLf _
                                                + "where R.IDDoc=" + CStr(.Field("ID")) _
                                                + " and R.ArticleType=N'G' and R.IDReceiverStore is not null" + vbCrLf _
                                                + "group by R.IDGRArticle, R.IDReceiverStore, A.Code, S.Code" + vbCrLf _
                                                + "having sum(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.forwardOnly)
                                            With DO1
                                                While Not .EOF
                                                    Q = CDbl(Round(CountStockBalance(mSAFConnect, CInt(.Field("IDGRArticle")), CInt(.Field("StoreID")), 0, False, False, False), 10))
                                                    If Q - CDbl(DO1.Field("BQ")) < 0 Then
                                                        Msg += vbCrLf _
                                                            + CDServer.Translate("GRArticle", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr(.Field("ArticleCode")) + "; " _
                                                            + CDServer.Translate("DRStore", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " _
                                                            + CStr(.Field("StoreCode")) + "; " + CDServer.Translate("Reserve", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr(Q + CDbl(DO1.Field("q")) - CDbl(DO1.Field("BQ"))) _
                                                            + " " + CDServer.Translate("Needed", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr(DO1.Field("q")) + " " _
                                                            + CDServer.Translate("Missing", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem) + ": " + CStr((-1.0#) * Q)
                                                        ArticleIDs += "," + CStr(.Field("IDGRArticle")) + "_" + CStr(.Field("StoreID"))
                                                    End If
                                                    .NextRec()
                                                End While
                                            End With
                                            If CDAfterUpdate <> "" Then
                                                CDAfterUpdate += vbCrLf + Msg
                                            End If
                                        End If
                                        If Mid(SourceDoc, 3) = "Order" Then
                                            mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteNoLog)
                                            GoTo NextDoc
                                        Else
                                            D1 = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocRel with (nolock)" + vbCrLf _
                                                + "WHERE IDPrevDoc=" + CStr(.Field("ID")) + " AND PrevCreated<>0", "", "", "", SAFRecordSetType.forwardOnly)
                                            If CInt(D1.Field("C")) = 0 Then
                                                mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteNoLog)
                                                D1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                                If Not DO1 Is Nothing Then DO1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                                GoTo NextDoc
                                            Else
                                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState=N'P' WHERE IDDoc=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecute)
                                                mSAFConnect.ExecuteSQL("UPDATE GDocument SET DealState=N'P' WHERE ID=" + CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteNoLog)
                                                CDAfterUpdate += vbCrLf + CDServer.Translate("Mes_MarkAsReserved", SAFLanguageEnum.lngUser, SAFLanguageEnum.lngSystem)
                                            End If
                                            D1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                            D1 = Nothing
                                        End If
                                        Exit While
                                    End If
                                    DO1.NextRec()
                                End While
                                If Not DO1 Is Nothing Then DO1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                                DO1 = Nothing
                            End If
                        End If
                        ' GetExplanation receives a recordset of this target's source document IDs
                        ' from the session, plus the "Source.Target" option name. Its result
                        ' becomes the target's Explanation.
                        S = CDServer.newISAFParams()
                        ParamsValue(S, "DocObj") = CDServer.InitObject("SELECT DISTINCT " + SourceIDField + " AS ID FROM GDocRel" + vbCrLf _
                            + " WHERE " + TargetIDField + "=" + CStr(.Field("ID")) + " AND SessionID=" + CStr(SessionID), "", "", "", SAFRecordSetType.forwardOnly)
                        ParamsValue(S, "OptionName") = SourceDoc + "." + TargetDoc
                        Mes = CStr(D2.Execute("GetExplanation", S, 0))
                        S = Nothing
                        .Field("Explanation") = Mes
                        ' Unless the rate is to be taken from the source document, both exchange
                        ' rate fields are reset to 0.
                        If CStr(ParamsValue(CDParams, "CreateDocParams", "ORate")) <> "FROMSOURCEDOC" Then
                            .Field("ExchangeRate") = 0
                            .Field("ExchangeRateRef") = 0
                        End If
                        If CBool(ParamsValue(CDParams, "CreateDocParams", "OptFillBRAccount")) Then
                            ' Accounts come from the partner's GRCompany record and fill only an
                            ' empty (0) account on the target. Consignments take the debt account
                            ' and receipts the purchase account.
                            D3 = mSAFConnect.Parent.InitObject("SELECT IDDebtAccount, IDPurchaseAccount FROM GRCompany with (nolock) WHERE ID=" + CStr(.Field("IDPartner")), "", "", "", SAFRecordSetType.forwardOnly)
                            If Not D3.EOF Then
                                If TargetDoc = "SDConsignmD" Then
                                    If CInt(.Field("IDDebtAccount")) = 0 Then
                                        .Field("IDDebtAccount") = D3.Field("IDDebtAccount")
                                    End If
                                ElseIf TargetDoc = "PDReceiptD" Then
                                    If CInt(.Field("IDPurchaseAccount")) = 0 Then
                                        .Field("IDPurchaseAccount") = D3.Field("IDPurchaseAccount")
                                    End If
                                End If
                            End If
                            D3.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                            D3 = Nothing
                        End If
                        ' BookState is cleared on every target that reaches this point.
                        .Field("BookState") = ""
                        If CBool(ParamsValue(CDParams, "CreateDocParams", "ChangeTax")) _
                                And Not CStr(ParamsValue(CDParams, "CreateDocParams", "ODocDate")) = "FROMSOURCEDOC" _
                                And TargetDoc = "SDConsignmD" Then
                            ' Applies only when the target's DealDate is on or after the tax
                            ' change date D. Rows that came from a source document dated before D
                            ' and carry tax TaxChangeOld get TaxChangeNew, while rows from sources
                            ' dated on or after D keep their tax.
                            If CDate(.Field("DealDate")) >= CDate(ParamsValue(CDParams, "CreateDocParams", "TaxChangeDate")) Then
                                mSAFConnect.ExecuteSQL("update R set IDGRTax=" + CStr(CInt(ParamsValue(CDParams, "CreateDocParams", "TaxChangeNew"))) + vbCrLf _
                                    + "from DDStoreDRow R inner join GDocRel REL with (nolock) on REL.IDNextDoc=R.IDDoc" + vbCrLf _
                                    + vbTab + "inner join GDocument D with (nolock) on D.ID=REL.IDPrevDoc" + vbCrLf _
                                    + "where R.IDDoc=" + CStr(.Field("ID")) + " and REL.SessionID=" + CStr(SessionID) + vbCrLf _
                                    + vbTab + "and D.DealDate<" + SQLDate(CDate(ParamsValue(CDParams, "CreateDocParams", "TaxChangeDate")), False, True) + vbCrLf _
                                    + vbTab + "and R.IDGRTax=" + CStr(CInt(ParamsValue(CDParams, "CreateDocParams", "TaxChangeOld"))), SQLExecuteEnum.sqlExecute)
                            End If
                        End If
                        ' Saves the header fields set above. Row changes were already written by
                        ' direct SQL.
                        .Update()
                        ' The target's lock is released only after the save, using the caller's
                        ' LockType.
                        S = CDServer.newISAFParams()
                        ParamsValue(S, "IDSAFUser") = UserID
                        ParamsValue(S, "LockType") = LockType
                        ParamsValue(S, "ID", "1") = .Field("ID")
                        mSAFConnect.Execute("UnLock", S)
                        S = Nothing
                        .Execute("EnableLogging", Nothing, 0)
                        ' The same parameter set is passed to ChangeCurrency and AfterUpdate. It
                        ' marks the target as created, records the source type as a
                        ' "CreatedBy<SourceDoc>" flag, for example "CreatedBySDOrder", and
                        ' forwards the invoice-creation flags.
                        S = CDServer.newISAFParams()
                        ParamsValue(S, "ID", "1") = .Field("ID")
                        ParamsValue(S, "IsCreated") = True
                        ParamsValue(S, "CreatedBy" + SourceDoc) = True
                        ParamsValue(S, "CreateSDInvoice") = ParamsValue(CDParams, "CreateSDInvoice")
                        ParamsValue(S, "CreatePDInvoice") = ParamsValue(CDParams, "CreatePDInvoice")
                        ' Currency conversion is considered only when the ShowEEKFrom option is
                        ' nonzero and the document date is on or after that option's date. Once
                        ' the currency has changed, documents in the reference currency are
                        ' converted.
                        If CInt(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0, False)) <> 0 Then
                            If CDate(.Field("DocDate")) >= Date.FromOADate(CDbl(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909, False))) _
                                    And CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0 _
                                    And CInt(.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)) Then
                                .Execute("ChangeCurrency", S, 0)
                            ElseIf CDate(.Field("DocDate")) >= Date.FromOADate(CDbl(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909, False))) _
                                    And Not CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0 _
                                    And CInt(.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)) Then
                                ' Before the currency change, documents in the base currency are
                                ' converted with BaseToRef. The flag stays in S, so AfterUpdate
                                ' sees it too.
                                ParamsValue(S, "BaseToRef") = True
                                .Execute("ChangeCurrency", S, 0)
                            End If
                        End If
                        .Execute("AfterUpdate", S, 0)
                        ' Lists each source document linked to this target in the session, one
                        ' line per document with ID, SourceDocNo and DocDate, for the audit text.
                        D1 = mSAFConnect.Parent.InitObject("select distinct D.ID, D.SourceDocNo, D.DocDate" + vbCrLf _
                            + "from GDocRel REL with (nolock) inner join GDocument D with (nolock) on D.ID=REL." + SourceIDField + vbCrLf _
                            + "where REL.SessionID=" + CStr(SessionID) + " and REL." + TargetIDField + "=" + CStr(.Field("ID")) _
                        , "", "", "", SAFRecordSetType.keyset)
                        DocList = ""
                        While Not D1.EOF
                            DocList += vbCrLf + "  ID: " + CStr(D1.Field("ID")) + "  SourceDocNo: " + CStr(D1.Field("SourceDocNo")) + "  DocDate: " + CStr(D1.Field("DocDate"))
                            D1.NextRec()
                        End While
                        D1.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                        D1 = Nothing
                        ' The entry is written only when audit level 8 is enabled for the target
                        ' document type. It carries SourceDocNo and DocDate as a whole OLE date
                        ' number.
                        If mSAFConnect.GetAudit(0, "Document", TargetDoc, 0, 8) = 8 Then
                            mSAFConnect.WriteLog(LogActionEnum.lActUpdate, TargetDoc, CInt(.Field("ID")), TargetDoc + " Created/Updated from " + SourceDoc + DocList _
                                , CStr(.Field("SourceDocNo")), CInt(CDate(.Field("DocDate")).ToOADate()))
                        End If
                        ' Records the surviving target's ID at its run position, for example
                        ' "TargetID" entries "1", "2" and so on.
                        ParamsValue(CDParams, "TargetID", CStr(AddOn)) = .Field("ID")
NextDoc:
                        ' Runs for every opened target, including deleted ones. It rewrites
                        ' BalanceErrors with all pairs gathered so far, without the leading comma,
                        ' for example "12_3,15_3". It is an empty string when there were no
                        ' shortages.
                        ParamsValue(CDParams, "BalanceErrors") = If(ArticleIDs = "", "", Mid(ArticleIDs, 2))
                        S = Nothing
                    End If
                End With
                LogDocObj.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
                LogDocObj = Nothing
                ' AddOn advances even when the target record was not found or was skipped through
                ' NextDoc.
                AddOn += 1
            End If
            DocObj.NextRec()
        End While
        ' The target list is closed only after every target has been processed.
        DocObj.Attributes(ISAFObjectAttributeEnum.oaCloseObject) = True
        DocObj = Nothing
' Normal flow falls through to this label after the loop, and the function returns the current
' value of CDAfterUpdate.
CS_ERR:
    End Function

End Class
