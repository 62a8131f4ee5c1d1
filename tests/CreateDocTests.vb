' Issue 4: the document-creation jobs of CreateDocFunc, reached as the host does through
' GDocument's CreateDocument. Documents of other modules are test data: L_<Doc> beside GDOCUMENT
' with a view <Doc>, row tables <Doc>Row and DDStoreDRow, and a delete cascade like the ERP's.
Public Class CreateDocTests
    ''' <summary>
    ''' These are the header columns of every other-module document. Each kind stores them in
    ''' L_&lt;Doc&gt;, and its view shows them beside the GDOCUMENT columns.
    ''' </summary>
    Private Const HdrCols As String = "DeliveryDate DATETIME, IDGRTermPayment INTEGER, IDGRTermDelivery INTEGER, PartnerName TEXT, PartnerAddr TEXT, CompanyName TEXT, CompanyAddr TEXT, IDGRPriceList INTEGER, PriceList TEXT, PriceCut REAL, E_mail TEXT, IDGRCompContPerson INTEGER, FileSource TEXT, IDDRIntrTermDelivery INTEGER, IDDRIntrTransport INTEGER, IDDRIntrCustomsProc INTEGER, DeliveryLocation TEXT, Country TEXT, InRegionFlow TEXT, IDSDSupply INTEGER, IDReceiverStore INTEGER, IDSenderStore INTEGER, IDSourceDoc INTEGER"
    ''' <summary>
    ''' These are the row columns shared by every generated row table. Only the key column in front
    ''' of them differs from table to table.
    ''' </summary>
    Private Const RowCols As String = "IDDoc INTEGER, IDFirst INTEGER, SourceIDFirst INTEGER, IDDRStore INTEGER, IDSenderStore INTEGER, IDReceiverStore INTEGER, IDGRArticle INTEGER, ArticleType TEXT, CompletionType TEXT, Name TEXT, IDGRUnit INTEGER, IDGRCompany INTEGER, IDWorker INTEGER, IDGRBarCode INTEGER, UnitPrice REAL, DeliveryDate DATETIME, Country TEXT, IDStatCurrency INTEGER, IDGRTax INTEGER, IDGRArticleCat INTEGER, Quantity REAL, BaseQuantity REAL, AltQuantity REAL, AltUnit TEXT, Amount REAL, AmountBase REAL, AmountRef REAL, NetMass REAL, CNQuantity REAL, StatAmount REAL, SortNo INTEGER, Explanation TEXT, DealState TEXT, DocDate DATETIME, IDBRAccount INTEGER, IDGRProject INTEGER, IDGRDepartment INTEGER, IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER, IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER, IDSDSupplyRow INTEGER, ShippedQuantity REAL, ShippedAltQuantity REAL"

    ''' <summary>A fresh database with the other modules' tables, two stores, two companies, two articles and the sales order 1 (rows: 5 BOLT, 8 NUT from store 2, SortNo 5 and 9).</summary>
    Private Shared Function NewHost() As TestHost
        Dim h As New TestHost()
        Dim sb As New Text.StringBuilder
        ' This turns each "Name TYPE" part into "L.Name". For example, "DeliveryDate DATETIME,
        ' IDGRTermPayment INTEGER" becomes "L.DeliveryDate, L.IDGRTermPayment". Each view then
        ' lists the header columns from L_<Doc> after D.*.
        Dim lcols = String.Join(", ", HdrCols.Split(","c).Select(Function(c) "L." & c.Trim().Split(" "c)(0)))
        ' This collects the DELETE statements for the GDOCUMENT delete trigger. Deleting a
        ' document then also removes its header row and its rows, which the "leaves nothing
        ' behind" tests depend on.
        Dim cascade = ""
        For Each d In "SDOrder PDOrder DDOrder SDSupply SDInvoice PDInvoice SDConsignmD PDReceiptD BDBookingO".Split(" "c)
            ' A document of this kind is visible through its view only when L_<Doc>.IDRef matches
            ' a GDOCUMENT.ID. That is why DocSql always writes both rows.
            sb.Append($"CREATE TABLE L_{d} (IDRef INTEGER PRIMARY KEY, {HdrCols}); CREATE VIEW {d} AS SELECT D.*, {lcols} FROM L_{d} L JOIN GDOCUMENT D ON L.IDRef = D.ID;")
            cascade &= $" DELETE FROM L_{d} WHERE IDRef = OLD.ID;"
        Next
        For Each t In "SDOrderRow PDOrderRow SDSupplyRow SDInvoiceRow PDInvoiceRow DDStoreDRow".Split(" "c)
            ' The key column name is derived from the table name by case-sensitive replaces.
            ' SDOrderRow loses "Row" and gives IDSDOrder. DDStoreDRow has "DRow" turned into "D"
            ' and gives IDDDStoreD.
            sb.Append($"CREATE TABLE {t} (ID INTEGER PRIMARY KEY, ID{t.Replace("DRow", "D").Replace("Row", "")} INTEGER, IDGDocument INTEGER, {RowCols});")
            ' The cascade deletes rows by IDDoc. Every row the tests insert must therefore carry
            ' its document's ID in IDDoc, which RowsSql does.
            cascade &= $" DELETE FROM {t} WHERE IDDoc = OLD.ID;"
        Next
        ' BDBookingORow does not use RowCols. Its columns come as debit/credit pairs (IDD_/IDC_).
        ' The trigger deletes its rows by IDBDBookingO instead of IDDoc.
        sb.Append("CREATE TABLE BDBookingORow (ID INTEGER PRIMARY KEY, IDBDBookingO INTEGER, Amount REAL, IDD_Account INTEGER, IDC_Account INTEGER, IDD_GRCompany INTEGER, IDC_GRCompany INTEGER, IDD_GRProject INTEGER, IDC_GRProject INTEGER, IDD_GRDepartment INTEGER, IDC_GRDepartment INTEGER, IDD_DRStore INTEGER, IDC_DRStore INTEGER, IDWorker INTEGER, IDGRArticle INTEGER")
        ' This adds five register groups. Each group has a debit and a credit register column plus
        ' an IDGBRegister column, so for i = 1 it adds IDD_GARegister1, IDC_GARegister1 and
        ' IDGBRegister1.
        For i = 1 To 5
            sb.Append($", IDD_GARegister{i} INTEGER, IDC_GARegister{i} INTEGER, IDGBRegister{i} INTEGER")
        Next
        ' This creates the remaining lookup tables and the cascade trigger. It then seeds stores 1
        ' (MAIN) and 2 (WH2), partner 10 and supplier 11, and articles 100 (BOLT) and 101 (NUT),
        ' both supplied by company 11. Last comes sales order 1 for partner 10, whose L_SDOrder
        ' row supplies the DeliveryDate.
        sb.Append(");
CREATE TABLE GRArticle (ID INTEGER PRIMARY KEY, Code TEXT, IDGRCompany INTEGER, IDGRUnit INTEGER, QuantityType TEXT);
CREATE TABLE DRStore (ID INTEGER PRIMARY KEY, Code TEXT, RECORD_STATE TEXT);
CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, ReferenceNoS TEXT, LocationAddr TEXT, IDGRTax INTEGER, IDPurchaseAccount INTEGER, IDDebtAccount INTEGER, IDGRPriceListP INTEGER, IDGRCompanyPriceCatP INTEGER, PriceCutP REAL, IDSettlCompany INTEGER, IDPurchasingAgent INTEGER, IDGRTermDeliveryP INTEGER, IDGRTermPaymentP INTEGER, RECORD_STATE TEXT);
CREATE TABLE GRCompanyPriceCat (ID INTEGER PRIMARY KEY, IDGRPriceList INTEGER);
CREATE TABLE GRBankAccount (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, ReferenceNo TEXT, IsDefault INTEGER, ShowInReport INTEGER);
CREATE TABLE GRCompContPerson (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, IsDefault INTEGER, ShowInReport INTEGER);
CREATE TABLE GRPriceList (ID INTEGER PRIMARY KEY, Code TEXT, IDGRCurrency INTEGER, IDFirst INTEGER, WithoutPriceCut INTEGER, BeginDate DATETIME, EndDate DATETIME);
CREATE TABLE GRPriceListRel (ID INTEGER PRIMARY KEY, IDGRPriceList INTEGER, IDGRArticle INTEGER, IDGRUnit INTEGER, Price REAL, BeginDate DATETIME, EndDate DATETIME);
CREATE TABLE GRPriceLQuantity (ID INTEGER PRIMARY KEY, IDGRPriceListRel INTEGER, Quantity REAL, Price REAL, QuantityPercent REAL);
CREATE TABLE GRUnit (ID INTEGER PRIMARY KEY, IDFirst INTEGER, Relation REAL);
CREATE TABLE GRTermPaymentRow (ID INTEGER PRIMARY KEY, IDGRTermPayment INTEGER, PromptTime INTEGER);
CREATE TABLE VDVoucherRow (ID INTEGER PRIMARY KEY, IDVDVoucher INTEGER, IDSourceDoc INTEGER);
CREATE TABLE BRAccount (ID INTEGER PRIMARY KEY, Code TEXT, RECORD_STATE TEXT);
CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER);
CREATE TABLE DCurBalanceStore (ID INTEGER PRIMARY KEY, IDGRArticle INTEGER, IDDRStore INTEGER, BQuantity REAL);
CREATE TABLE GRCurValue (ID INTEGER PRIMARY KEY, IDGRCurrency INTEGER, ChangeDate DATETIME, ConversionRate REAL);
CREATE TRIGGER GDocumentCascade AFTER DELETE ON GDOCUMENT BEGIN" & cascade & " DELETE FROM BDBookingORow WHERE IDBDBookingO = OLD.ID; END;
INSERT INTO DRStore VALUES (1, 'MAIN', ''), (2, 'WH2', '');
INSERT INTO GRCompany (ID, Code, Name, LocationAddr) VALUES (10, 'ACME', 'Acme Ltd', 'Main St 1'), (11, 'SUPP', 'Supplier Ltd', 'Dock 2');
INSERT INTO GRArticle VALUES (100, 'BOLT', 11, 1, 'P'), (101, 'NUT', 11, 1, 'P');
INSERT INTO GDOCUMENT (ID, DocDate, DealDate, IDPartner, IDGRCompany, IDGRCurrency, SourceDocNo, DealState) VALUES (1, '2026-03-02 00:00:00', '2026-03-02 00:00:00', 10, 10, 1, 'SO-1', '');
INSERT INTO L_SDOrder (IDRef, DeliveryDate, PartnerName) VALUES (1, '2026-03-10 00:00:00', 'Acme Ltd');")
        ' These are the rows of order 1. Row 1 is 5 BOLT, amount 50, SortNo 5. Row 2 is 8 NUT,
        ' amount 16, SortNo 9. Both are in store 2, the source of the sender-store expectations
        ' below.
        sb.Append(RowsSql("SDOrderRow", "IDSDOrder", 1, "IDDRStore", "(1, 100, 5, 50, 5), (2, 101, 8, 16, 9)"))
        ' Each target kind gets document type 3 and series 4. The "Err_DocTypeMissing" and
        ' "Err_DocSeriesMissing" cases delete exactly these option rows.
        For Each d In "DDOrder PDOrder SDOrder SDInvoice SDConsignmD PDReceiptD BDBookingO".Split(" "c)
            sb.Append($"INSERT INTO SAFOption VALUES (0, '{d}', 'GRDocType', 3), (0, '{d}', 'GRDocSeries', 4);")
        Next
        h.Sql(sb.ToString())
        Return h
    End Function

    ''' <summary>Rows (ID, article, quantity, amount, SortNo) of document doc in store 2, as goods (ArticleType G).</summary>
    Private Shared Function RowsSql(ByVal table As String, ByVal key As String, ByVal doc As Integer, ByVal store As String, ByVal rows As String) As String
        ' The rows are staged in a temporary table r, then inserted with both the key column and
        ' IDDoc set to doc and the store column fixed at 2. BaseQuantity copies the quantity and
        ' AmountBase copies the amount. Dropping r lets several calls be joined into one batch.
        Return $"CREATE TEMP TABLE r (ID, A, Q, M, S); INSERT INTO r VALUES {rows};
INSERT INTO {table} (ID, {key}, IDDoc, {store}, IDGRArticle, ArticleType, CompletionType, Name, Quantity, BaseQuantity, AltQuantity, Amount, AmountBase, AmountRef, NetMass, CNQuantity, StatAmount, DeliveryDate, SortNo)
 SELECT ID, {doc}, {doc}, 2, A, 'G', '', 'Item', Q, Q, 0, M, M, 0, 0, 0, 0, '2026-03-10 00:00:00', S FROM r; DROP TABLE r;"
    End Function

    ''' <summary>A document doc of the kind named, with the partner, date and number given.</summary>
    Private Shared Function DocSql(ByVal doc As Integer, ByVal name As String, ByVal day As String, ByVal number As String) As String
        ' Partner and company are both 10 and the currency is 1. RefType holds the kind's name.
        ' The L_<Doc> row gets only IDRef, so every header column of the new document starts as
        ' NULL.
        Return $"INSERT INTO GDOCUMENT (ID, DocDate, DealDate, IDPartner, IDGRCompany, IDGRCurrency, SourceDocNo, DealState, RefType) VALUES ({doc}, '{day} 00:00:00', '{day} 00:00:00', 10, 10, 1, '{number}', '', '{name}'); INSERT INTO L_{name} (IDRef) VALUES ({doc});"
    End Function

    ''' <summary>GDocument's CreateDocument as the host calls it; the params come back with the results.</summary>
    Private Shared Function Create(ByVal h As TestHost, ByVal source As String, ByVal target As String, ByVal cb As ISAFCallback, ParamArray ids() As Integer) As ISAFParams
        ' The source IDs go under ID/1, ID/2 and so on, in the order given, matching the "ID/1"
        ' path written out directly in the partial-shipment test.
        Dim p = h.Params("SourceDoc", source, "TargetDoc", target)
        For i = 0 To ids.Length - 1
            ParamsValue(p, "ID", CStr(i + 1)) = ids(i)
        Next
        ' Without a callback, NoUI is set and creation runs with no dialog or questions. With a
        ' callback, the dialog and any question go to cb.
        If cb Is Nothing Then ParamsValue(p, "NoUI") = True Else ParamsValue(p, "CallBack") = cb
        h.Server.NewObject("GDocument").Execute("CreateDocument", p)
        Return p
    End Function

    <Fact>
    Public Sub CreateOrderBuildsTransferOrderFromSalesOrder()
        ' Sales order 1 becomes a transfer order whose header takes the source's DocDate, type 3
        ' and series 4. Its partner is 10, its sender store is 2 (from the rows) and its
        ' DeliveryDate comes from L_SDOrder. Its rows are renumbered 1 and 2 with receiver store 1
        ' (MAIN).
        Dim h = NewHost()
        h.Sql("INSERT INTO SAFOption VALUES (0, 'SDOrder.DDOrder', 'ReceiverStore', 'MAIN'), (0, 'SDOrder.DDOrder', 'DocDate', 'FromSourceDoc')")
        Dim p = Create(h, "SDOrder", "DDOrder", Nothing, 1)
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        ' ReturnID holds the ID of the source, order 1, not the ID of the new document.
        Assert.Equal(1, CInt(ParamsValue(p, "ReturnID")))
        Assert.Equal("2026-03-02 00:00:00|3|4|10|2|2026-03-10 00:00:00", h.Rows("SELECT DocDate || '|' || IDGRDocType || '|' || IDGRDocSeries || '|' || IDPartner || '|' || IDSenderStore || '|' || DeliveryDate AS x FROM DDOrder WHERE ID=" & target))
        Assert.Equal("100:5.0:1:2:1 101:8.0:1:2:2", h.Rows("SELECT IDGRArticle || ':' || Quantity || ':' || IDDRStore || ':' || IDSenderStore || ':' || SortNo AS x FROM PDOrderRow WHERE IDPDOrder=" & target & " ORDER BY SortNo"))
        ' The only link left, with SessionID 0, runs from source 1 to the new target.
        Assert.Equal("1>" & target, h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc AS x FROM GDocRel WHERE SessionID=0"))
        ' No lock may remain once creation has finished.
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SAFLock"))
    End Sub

    <Fact>
    Public Sub CreateOrderGivesEachStoreItsOwnTransferOrder()
        ' With Completion on and row 2 moved to store 3, each sender store gets its own transfer
        ' order: store 2 carries article 100 and store 3 carries article 101.
        Dim h = NewHost()
        h.Sql("INSERT INTO SAFOption VALUES (0, 'SDOrder.DDOrder', 'ReceiverStore', 'MAIN'), (0, 'SDOrder.DDOrder', 'Completion', 1); UPDATE SDOrderRow SET IDDRStore=3 WHERE ID=2")
        Create(h, "SDOrder", "DDOrder", Nothing, 1)
        Assert.Equal("2:100 3:101", h.Rows("SELECT D.IDSenderStore || ':' || R.IDGRArticle AS x FROM PDOrderRow R JOIN DDOrder D ON D.ID=R.IDPDOrder ORDER BY R.IDGRArticle"))
        ' Order 40's store-2 row is all zero: only the store-3 order is kept, and only it is named.
        h.Sql(DocSql(40, "SDOrder", "2026-03-04", "SO-40") & RowsSql("SDOrderRow", "IDSDOrder", 40, "IDDRStore", "(3, 100, 0, 0, 1), (4, 101, 4, 8, 2)") & "UPDATE SDOrderRow SET IDDRStore=3 WHERE ID=4")
        Dim p = Create(h, "SDOrder", "DDOrder", Nothing, 40)
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        Assert.Equal(1, ParamsCount(p, "TargetID"))
        ' The LEFT JOIN with IFNULL would show "-" for a link to an order that no longer exists.
        ' The single expected entry ending in ":3" rules that out.
        Assert.Equal("40>" & target & ":3", h.Rows("SELECT REL.IDPrevDoc || '>' || REL.IDNextDoc || ':' || IFNULL(D.IDSenderStore, '-') AS x FROM GDocRel REL LEFT JOIN DDOrder D ON D.ID=REL.IDNextDoc WHERE REL.IDPrevDoc=40"))
        ' Three transfer orders exist: two from order 1 and one from order 40. The all-zero
        ' store-2 order of order 40 is not kept.
        Assert.Equal(3L, h.Scalar("SELECT COUNT(*) FROM DDOrder"))
    End Sub

    <Fact>
    Public Sub CreateOrderShipsPartOfASalesOrder()
        ' Row 1 has shipped 2 of its 5 with NetMass 10, so the target gets 10 * 2 / 5 = 4. Row 2
        ' has quantity 0, so its NetMass of 0 stays 0 instead of dividing by zero.
        Dim h = NewHost()
        h.Sql("INSERT INTO SAFOption VALUES (0, 'SDOrder.DDOrder', 'ReceiverStore', 'MAIN'); UPDATE SDOrderRow SET ShippedQuantity=2, NetMass=10 WHERE ID=1; UPDATE SDOrderRow SET Quantity=0, BaseQuantity=0, ShippedQuantity=0 WHERE ID=2")
        ' The params are built directly here, not through Create, so that PartialShipment can be
        ' passed along with NoUI.
        Dim p = h.Params("SourceDoc", "SDOrder", "TargetDoc", "DDOrder", "ID/1", 1, "NoUI", True, "PartialShipment", True)
        h.Server.NewObject("GDocument").Execute("CreateDocument", p)
        ' NetMass follows the shipped share; a row of quantity 0 is divided as 1.
        Assert.Equal("100:4.0 101:0.0", h.Rows("SELECT IDGRArticle || ':' || IFNULL(NetMass, '-') AS x FROM PDOrderRow WHERE IDPDOrder=" & CInt(ParamsValue(p, "TargetID", "1")) & " ORDER BY IDGRArticle"))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("ElementsOnly")>
    <InlineData("SummarizeRows")>
    Public Sub CreateOrderFromSupplyTakesOnlyTheOpenQuantity(ByVal optionOn As String)
        ' Supply 3 has row 7: 10 BOLT, amount 100. Order row 50 already draws 6 from it. The new
        ' order should take only the open 4, with amount 100 * 4 / 10 = 40, whether ElementsOnly,
        ' SummarizeRows or neither option is on.
        Dim h = NewHost()
        h.Sql(DocSql(3, "SDSupply", "2026-02-20", "SUP-3") & RowsSql("SDSupplyRow", "IDSDSupply", 3, "IDDRStore", "(7, 100, 10, 100, 1)") &
              "INSERT INTO SDOrderRow (ID, IDSDOrder, IDDoc, IDSDSupplyRow, Quantity, BaseQuantity, AltQuantity) VALUES (50, 99, 99, 7, 6, 6, 0)")
        If optionOn <> "" Then h.Sql("INSERT INTO SAFOption VALUES (1, 'SDSupply.SDOrder', '" & optionOn & "', 1)")
        Dim p = Create(h, "SDSupply", "SDOrder", Nothing, 3)
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        Assert.Equal("4.0:40.0:7", h.Rows("SELECT Quantity || ':' || Amount || ':' || IDSDSupplyRow AS x FROM SDOrderRow WHERE IDDoc=" & target))
        ' The new order's header points back to supply 3 through IDSDSupply.
        Assert.Equal(3L, h.Scalar("SELECT IDSDSupply FROM L_SDOrder WHERE IDRef=" & target))
        Assert.Equal("3>" & target, h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc AS x FROM GDocRel"))
    End Sub

    <Fact>
    Public Sub CreateOrderStoppedByAMissingDateLeavesNoLink()
        ' Supply 8 has no DocDate while the date is taken from the source. The whole job stops, so
        ' supply 3 gets no order and no link either. The messages come in order: Err_CreateDoc,
        ' then Err_DocDateMissing.
        Dim h = NewHost()
        h.Sql(DocSql(3, "SDSupply", "2026-02-20", "SUP-3") & RowsSql("SDSupplyRow", "IDSDSupply", 3, "IDDRStore", "(7, 100, 10, 100, 1)") &
              DocSql(8, "SDSupply", "2026-02-21", "SUP-8") & RowsSql("SDSupplyRow", "IDSDSupply", 8, "IDDRStore", "(8, 101, 2, 20, 1)") &
              "UPDATE GDOCUMENT SET DocDate=NULL WHERE ID=8; INSERT INTO SAFOption VALUES (0, 'SDSupply.SDOrder', 'DocDate', 'FromSourceDoc')")
        Dim p = Create(h, "SDSupply", "SDOrder", New DialogCallback, 3, 8)
        Assert.Equal("Err_CreateDoc" & vbCrLf & "Err_DocDateMissing", CStr(ParamsValue(p, "FailedMessage", "1")))
        ' Only sales order 1 from NewHost may remain among the SDOrder documents.
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SDOrder WHERE ID<>1"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM GDocRel"))
    End Sub

    <Fact>
    Public Sub CreateOrderRefillsAnOrderOnlyWhenItMay()
        Dim h = NewHost()
        ' Order 20 was made from supply 3 for another partner and is on balance voucher 21. The
        ' database marks a source's link as a re-fill of its order (PrevCreated 1, the order in
        ' PrevTargetID); a trigger does that here.
        h.Sql(DocSql(3, "SDSupply", "2026-02-20", "SUP-3") & RowsSql("SDSupplyRow", "IDSDSupply", 3, "IDDRStore", "(7, 100, 10, 100, 1)") &
              DocSql(8, "SDSupply", "2026-02-21", "SUP-8") & RowsSql("SDSupplyRow", "IDSDSupply", 8, "IDDRStore", "(8, 101, 2, 20, 1)") &
              DocSql(20, "SDOrder", "2026-02-22", "SO-20") & RowsSql("SDOrderRow", "IDSDOrder", 20, "IDDRStore", "(30, 101, 1, 9, 1)") & "UPDATE GDOCUMENT SET IDPartner=11 WHERE ID=20;
INSERT INTO GDOCUMENT (ID, DocDate, DocName) VALUES (21, '2026-02-25 00:00:00', 'VDBalanceDoc'); INSERT INTO VDVoucherRow VALUES (1, 21, 20);
INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc, PrevDocName, NextDocName) VALUES (0, 3, 20, 'SDSupply', 'SDOrder');
CREATE TRIGGER Refill AFTER INSERT ON GDocRel WHEN NEW.SessionID<>0 AND NEW.IDPrevDoc=3 BEGIN UPDATE GDocRel SET PrevCreated=1, PrevTargetID=20 WHERE ID=NEW.ID; END;")
        ' First run: order 20 is on balance voucher 21 (VDVoucherRow.IDSourceDoc = 20). The
        ' re-fill is refused with a message, no target is reported, and order 20 keeps its single
        ' row of 1 NUT.
        Dim cb As New DialogCallback
        Dim p = Create(h, "SDSupply", "SDOrder", cb, 3)
        Assert.Equal("Mes_NoRecreate_UsedOnVDBalanceDoc", cb.Messages.First())
        Assert.False(p.Exists("TargetID"))
        Assert.Equal("30:101:1.0", h.Rows("SELECT ID || ':' || IDGRArticle || ':' || Quantity AS x FROM SDOrderRow WHERE IDDoc=20"))
        ' Locked by another user, order 20 is skipped; supply 8 still gets its order.
        h.Sql("DELETE FROM VDVoucherRow; INSERT INTO SAFLock VALUES ('GDocument', 20, 2, 'other')")
        ' Second run: the voucher row is gone and order 20 is locked. Supply 3 is skipped with
        ' Err_DocumentLocked after Mes_EndCreatingDoc, while supply 8 gets a new order of 2 NUT.
        ' The old link 3>20 stays.
        p = Create(h, "SDSupply", "SDOrder", cb, 3, 8)
        Assert.Equal("Mes_EndCreatingDoc" & vbCrLf & "Err_DocumentLocked", CStr(ParamsValue(p, "FailedMessage", "1")))
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        Assert.Equal("101:2.0", h.Rows("SELECT IDGRArticle || ':' || Quantity AS x FROM SDOrderRow WHERE IDDoc=" & target))
        Assert.Equal("3>20 8>" & target, h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc AS x FROM GDocRel ORDER BY IDPrevDoc"))
    End Sub

    <Fact>
    Public Sub CreateOrderBuildsPurchaseOrderPerSupplierOrHandsItToTheProcedure()
        ' Both articles are supplied by company 11, so with the stored procedure switched off the
        ' purchase order goes to partner 11 with its name. Its rows carry IDGRCompany 11, and the
        ' link's PrevTargetID is 11.
        Dim h = NewHost()
        Dim p = Create(h, "SDOrder", "PDOrder", Nothing, 1)
        ' The procedure option defaults to on: the source goes to SDOrder_CreatePDOrder.
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM SAFSPCall WHERE Name='SDOrder_CreatePDOrder' AND Params LIKE '%ID:1; IgnoreSupplier:0%'"))
        ' While the procedure option is on, the only change is the recorded SAFSPCall. GDOCUMENT
        ' still holds only order 1.
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM GDOCUMENT"))
        h.Sql("INSERT INTO SAFOption VALUES (0, 'StoredProcs', 'SDOrder_CreatePDOrder', 0)")
        p = Create(h, "SDOrder", "PDOrder", Nothing, 1)
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        Assert.Equal("11|Supplier Ltd", h.Rows("SELECT IDPartner || '|' || PartnerName AS x FROM PDOrder WHERE ID=" & target))
        Assert.Equal("100:5.0:11 101:8.0:11", h.Rows("SELECT IDGRArticle || ':' || Quantity || ':' || IDGRCompany AS x FROM PDOrderRow WHERE IDDoc=" & target & " ORDER BY SortNo"))
        Assert.Equal(11L, h.Scalar("SELECT PrevTargetID FROM GDocRel WHERE IDNextDoc=" & target))
    End Sub

    <Theory>
    <InlineData("DDOrder", "DELETE FROM SAFOption WHERE Section='DDOrder' AND Key='GRDocType'", "DDOrder - Err_DocTypeMissing")>
    <InlineData("DDOrder", "DELETE FROM SAFOption WHERE Section='DDOrder' AND Key='GRDocSeries'", "DDOrder - Err_DocSeriesMissing")>
    <InlineData("DDOrder", "DELETE FROM SDOrderRow", "Err_ExistsDDOrder")>
    <InlineData("DDOrder", "INSERT INTO SAFLock VALUES ('GDocument', 1, 2, 'other')", "Err_DocumentLocked")>
    <InlineData("DDOrder", "cancel", "")>
    <InlineData("SDInvoice", "DELETE FROM SAFOption WHERE Section='SDInvoice' AND Key='GRDocType'", "SDInvoice - Err_DocTypeMissing")>
    <InlineData("SDInvoice", "DELETE FROM SDOrderRow", "Err_ExistsSDInvoice")>
    <InlineData("SDInvoice", "INSERT INTO SAFLock VALUES ('GDocument', 1, 2, 'other')", "Err_DocumentLocked")>
    <InlineData("SDInvoice", "cancel", "")>
    Public Sub CreationStopsWithItsMessageAndLeavesNothingBehind(ByVal target As String, ByVal setup As String, ByVal message As String)
        ' Each case breaks one precondition, or cancels the dialog, before creating from order 1.
        ' Whichever stop is hit, no target is reported, order 1 remains the only document, no link
        ' exists and no lock is held with UserID 1.
        Dim h = NewHost()
        h.Sql("INSERT INTO SAFOption VALUES (0, 'SDOrder.DDOrder', 'ReceiverStore', 'MAIN')")
        ' "cancel" is not SQL. It only makes the dialog return False, which stops creation without
        ' a FailedMessage.
        Dim cb As New DialogCallback With {.InputOK = setup <> "cancel"}
        If setup <> "cancel" Then h.Sql(setup)
        Dim p = Create(h, "SDOrder", target, cb, 1)
        ' FailedMessage is absent after a cancel. CStr then gives Nothing, which If turns into ""
        ' so it can match the empty expected message.
        Assert.Equal(message, If(CStr(ParamsValue(p, "FailedMessage", "1")), ""))
        Assert.False(p.Exists("TargetID"))
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM GDOCUMENT"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM GDocRel"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SAFLock WHERE UserID=1"))
    End Sub

    ''' <summary>Two invoices (5: rows of project 7 and 8, 6: one row), accounts 1200 and 4000, booking orders of type 3.</summary>
    Private Shared Function BookingHost() As TestHost
        ' Invoice 5 has rows 100 and 20 for project 7 and 30 for project 8. Invoice 6 has 70 for
        ' project 7. Accounts 1 and 2 have codes 1200 and 4000. UseRegister makes the project a
        ' dimension the sums are grouped by.
        Dim h = NewHost()
        h.Sql(DocSql(5, "SDInvoice", "2026-04-01", "INV-5") & DocSql(6, "SDInvoice", "2026-04-03", "INV-6") & "
INSERT INTO BRAccount VALUES (1, '1200', ''), (2, '4000', '');
INSERT INTO SDInvoiceRow (ID, IDSDInvoice, IDDoc, IDBRAccount, IDGRProject, IDGRArticle, Amount) VALUES (1, 5, 5, 1, 7, 100, 100), (2, 5, 5, 1, 7, 100, 20), (3, 5, 5, 1, 8, 101, 30), (4, 6, 6, 1, 7, 100, 70);
INSERT INTO SAFOption VALUES (0, 'UseRegister', 'GRProject', 1);")
        Return h
    End Function

    <Fact>
    Public Sub CreateBookingOrderSumsRowsPerDimensionsOneOrderPerSource()
        Dim h = BookingHost()
        Dim cb As New DialogCallback
        ' The dialog gets account codes, and the rows are expected to hold the matching IDs: debit
        ' 1 and credit 2.
        cb.Values("D_Account") = "1200" : cb.Values("C_Account") = "4000"
        ' Each source gets its own booking order. Invoice 5 sums to 100 + 20 = 120 for project 7
        ' and 30 for project 8. Invoice 6 gives a single row of 70. The header takes invoice 5's
        ' date, type 3 and series 4.
        Dim p = Create(h, "SDInvoice", "BDBookingO", cb, 5, 6)
        Dim first = CInt(ParamsValue(p, "TargetID", "1")), second = CInt(ParamsValue(p, "TargetID", "2"))
        Assert.Equal(5, CInt(ParamsValue(p, "ReturnID")))
        Assert.Equal("5 6", h.Rows("SELECT IDSourceDoc AS x FROM L_BDBookingO WHERE IDRef IN (" & first & "," & second & ") ORDER BY IDRef"))
        Assert.Equal("120.0:7:1:2 30.0:8:1:2", h.Rows("SELECT Amount || ':' || IDD_GRProject || ':' || IDD_Account || ':' || IDC_Account AS x FROM BDBookingORow WHERE IDBDBookingO=" & first & " ORDER BY IDD_GRProject"))
        Assert.Equal("70.0", h.Rows("SELECT Amount AS x FROM BDBookingORow WHERE IDBDBookingO=" & second))
        Assert.Equal("2026-04-01 00:00:00|3|4", h.Rows("SELECT DocDate || '|' || IDGRDocType || '|' || IDGRDocSeries AS x FROM BDBookingO WHERE ID=" & first))
    End Sub

    <Fact>
    Public Sub CreateBookingOrderOffersTheAccountsAfterABlankChoice()
        Dim h = BookingHost()
        ' The callback records the D_Account list at the moment the dialog opens, before any value
        ' is filled in.
        Dim cb As New AccountListCallback
        cb.Values("D_Account") = "1200" : cb.Values("C_Account") = "4000"
        Create(h, "SDInvoice", "BDBookingO", cb, 5)
        ' The debit account list starts with a blank choice, followed by the account codes in
        ' order.
        Assert.Equal(New String() {"", "1200", "4000"}, cb.Accounts)
    End Sub

    <Fact>
    Public Sub CreateBookingOrderRefillsAnExistingOrderOnlyAfterYes()
        Dim h = BookingHost()
        Dim cb As New DialogCallback
        cb.Values("D_Account") = "1200" : cb.Values("C_Account") = "4000"
        Dim first = Create(h, "SDInvoice", "BDBookingO", cb, 5, 6)
        Dim target = CInt(ParamsValue(first, "TargetID", "1")), second = CInt(ParamsValue(first, "TargetID", "2"))
        ' After the first run the total is 120 + 30 + 70 = 220. Row 1 is then raised from 100 to
        ' 200 to show whether a later run re-fills.
        h.Sql("UPDATE SDInvoiceRow SET Amount=200 WHERE ID=1")
        ' Answering No to the existing-order question leaves the total at 220.
        cb.Answer = SAFMsgBoxResult.No
        Create(h, "SDInvoice", "BDBookingO", cb, 5)
        Assert.Equal("Mes_ExistsBDBookingO", cb.Messages.Last())
        Assert.Equal(220.0, h.Scalar("SELECT SUM(Amount) FROM BDBookingORow"))
        cb.Answer = SAFMsgBoxResult.Yes
        ' After Yes, both existing orders are re-filled in place: target keeps its ID and now sums
        ' 200 + 20 + 30 = 250, the second stays at 70. L_BDBookingO still has only two orders, and
        ' both links are marked PrevCreated 1.
        Dim p = Create(h, "SDInvoice", "BDBookingO", cb, 5, 6)
        Assert.Equal(target, CInt(ParamsValue(p, "TargetID", "1")))
        ' Each re-filled order keeps its own newly summed rows.
        Assert.Equal("250.0 70.0", h.Rows("SELECT SUM(Amount) AS x FROM BDBookingORow WHERE IDBDBookingO IN (" & target & "," & second & ") GROUP BY IDBDBookingO ORDER BY IDBDBookingO"))
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM L_BDBookingO"))
        Assert.Equal("5>" & target & ":1 6>" & second & ":1", h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc || ':' || PrevCreated AS x FROM GDocRel ORDER BY IDPrevDoc"))
        ' A certified order is not re-filled.
        h.Sql("UPDATE GDOCUMENT SET IsCertified=1 WHERE ID=" & target & "; UPDATE SDInvoiceRow SET Amount=300 WHERE ID=1")
        Create(h, "SDInvoice", "BDBookingO", cb, 5)
        Assert.Equal("Mes_NoRecreate_IsCertified", cb.Messages.Last())
        Assert.Equal(250.0, h.Scalar("SELECT SUM(Amount) FROM BDBookingORow WHERE IDBDBookingO=" & target))
    End Sub

    <Fact>
    Public Sub CreateBookingOrderAmongSeveralSourcesLeavesACertifiedOrder()
        Dim h = BookingHost()
        Dim cb As New DialogCallback
        cb.Values("D_Account") = "1200" : cb.Values("C_Account") = "4000"
        Dim first = Create(h, "SDInvoice", "BDBookingO", cb, 5, 6)
        Dim target = CInt(ParamsValue(first, "TargetID", "1")), second = CInt(ParamsValue(first, "TargetID", "2"))
        ' After certifying the first order, every invoice row goes up by 100. Invoice 5 would sum
        ' to 450, but its certified order keeps 150. Invoice 6's order is re-filled to 70 + 100 =
        ' 170.
        h.Sql("UPDATE GDOCUMENT SET IsCertified=1 WHERE ID=" & target & "; UPDATE SDInvoiceRow SET Amount=Amount+100")
        Dim p = Create(h, "SDInvoice", "BDBookingO", cb, 5, 6)
        Assert.Equal("Mes_NoRecreate_IsCertified", CStr(ParamsValue(p, "FailedMessage", "1")))
        Assert.Equal("150.0 170.0", h.Rows("SELECT SUM(Amount) AS x FROM BDBookingORow WHERE IDBDBookingO IN (" & target & "," & second & ") GROUP BY IDBDBookingO ORDER BY IDBDBookingO"))
    End Sub

    <Fact>
    Public Sub CreateBookingOrderHandsSeveralPeriodsToTheProcedure()
        Dim h = BookingHost()
        Dim cb As New DialogCallback
        ' Only a credit account is given, together with PeriodCount 3. The periods are handed to
        ' BDBookingO_CreatePeriods rather than built here.
        cb.Values("C_Account") = "4000" : cb.Values("PeriodCount") = "3"
        Dim target = CInt(ParamsValue(Create(h, "SDInvoice", "BDBookingO", cb, 5), "TargetID", "1"))
        ' Carriage returns are removed so that the recorded params text can be matched line by
        ' line on LF: parameter 1 is the new order's ID, parameter 2 is the period count 3.
        Dim call1 = CStr(h.Scalar("SELECT Params FROM SAFSPCall WHERE Name='BDBookingO_CreatePeriods'")).Replace(vbCr, "")
        Assert.Contains("SPParams" & vbLf & "  1 = " & target & vbLf, call1)
        Assert.Contains(vbLf & "  2 = 3" & vbLf, call1)
    End Sub

    <Fact>
    Public Sub CreateInvoiceBuildsInvoiceFromOrder()
        Dim h = NewHost()
        ' The typed number clears the number choice through the dialog's Notify.
        Dim cb As New DialogCallback
        ' The typed number ends up as the invoice's SourceDocNo because, once Notify has cleared
        ' the number choice, nothing else remains to set it.
        cb.Values("DocNoValue") = "INV-77"
        h.Sql("UPDATE GRCompany SET ReferenceNoS='ACME-REF' WHERE ID=10")
        Dim p = Create(h, "SDOrder", "SDInvoice", cb, 1)
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        Assert.Equal(1, CInt(ParamsValue(p, "ReturnID")))
        ' The invoice's header copies type 3, series 4, partner and company 10 and currency 1 from
        ' order 1.
        Assert.Equal("3|4|10|10|1|INV-77", h.Rows("SELECT IDGRDocType || '|' || IDGRDocSeries || '|' || IDPartner || '|' || IDGRCompany || '|' || IDGRCurrency || '|' || SourceDocNo AS x FROM SDInvoice WHERE ID=" & target))
        ' Unlike the store documents, the invoice rows keep the source's SortNo values 5 and 9,
        ' its amounts and store 2.
        Assert.Equal("100:5.0:50.0:2:5 101:8.0:16.0:2:9", h.Rows("SELECT IDGRArticle || ':' || Quantity || ':' || Amount || ':' || IDDRStore || ':' || SortNo AS x FROM SDInvoiceRow WHERE IDSDInvoice=" & target & " ORDER BY SortNo"))
        Assert.Equal("1>" & target, h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc AS x FROM GDocRel"))
        ' The invoice's AfterUpdate ran on GDocument: it took the partner's reference number.
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM GDOCUMENT WHERE BookState='' AND ReferenceNo='ACME-REF' AND ID=" & target))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SAFLock"))
    End Sub

    <Fact>
    Public Sub CreateInvoiceSkipsASourceLockedByAnotherUser()
        Dim h = NewHost()
        ' Orders 2 and 7 are added beside order 1, and another user holds a lock on order 2.
        h.Sql(DocSql(2, "SDOrder", "2026-03-04", "SO-2") & RowsSql("SDOrderRow", "IDSDOrder", 2, "IDDRStore", "(3, 100, 1, 10, 1)") & DocSql(7, "SDOrder", "2026-03-05", "SO-7") & RowsSql("SDOrderRow", "IDSDOrder", 7, "IDDRStore", "(4, 101, 2, 4, 1)") &
              "INSERT INTO SAFLock VALUES ('GDocument', 2, 2, 'other')")
        Dim cb As New DialogCallback
        ' Order 2 is skipped with Err_DocumentLocked after Mes_EndCreatingDoc. Orders 1 and 7 each
        ' still get an invoice: two targets, linked in source order, the second holding order 7's
        ' 2 NUT.
        Dim p = Create(h, "SDOrder", "SDInvoice", cb, 1, 2, 7)
        Assert.Equal("Mes_EndCreatingDoc" & vbCrLf & "Err_DocumentLocked", CStr(ParamsValue(p, "FailedMessage", "1")))
        Assert.Equal(2, ParamsCount(p, "TargetID"))
        Dim first = CInt(ParamsValue(p, "TargetID", "1")), second = CInt(ParamsValue(p, "TargetID", "2"))
        Assert.Equal("1>" & first & " 7>" & second, h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc AS x FROM GDocRel ORDER BY IDPrevDoc"))
        Assert.Equal("101:2.0", h.Rows("SELECT IDGRArticle || ':' || Quantity AS x FROM SDInvoiceRow WHERE IDDoc=" & second))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SAFLock WHERE UserID=1"))
    End Sub

    ''' <summary>A receipt of 10 BOLT and the given NUT quantity into store 2, and the stock check on.</summary>
    Private Shared Function StoreHost(ByVal nuts As Integer) As TestHost
        Dim h = NewHost()
        ' Receipt 20 brings 10 BOLT and the given number of NUT into store 2, through the
        ' receiver-store column that RowsSql fills with 2. The stock check is switched on for
        ' consignments.
        h.Sql(DocSql(20, "PDReceiptD", "2026-01-05", "REC-20") & RowsSql("DDStoreDRow", "IDGDocument", 20, "IDReceiverStore", "(1, 100, 10, 80, 1), (2, 101, " & nuts & ", 6, 2)") &
              "INSERT INTO SAFOption VALUES (0, 'SDConsignmD', 'CheckStockReserve', 1);")
        Return h
    End Function

    <Fact>
    Public Sub CreateStoreDocumentBuildsConsignmentWhenStockSuffices()
        ' With 8 NUT in stock, order 1's 5 BOLT and 8 NUT are both covered. The consignment is
        ' kept with no FailedMessage and an empty BalanceErrors.
        Dim h = StoreHost(8)
        h.Sql("UPDATE GRCompany SET ReferenceNoS='ACME-REF' WHERE ID=10")
        Dim p = Create(h, "SDOrder", "SDConsignmD", Nothing, 1)
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        Assert.False(p.Exists("FailedMessage"))
        Assert.Equal("", CStr(ParamsValue(p, "BalanceErrors")))
        Assert.Equal("3|4|10", h.Rows("SELECT IDGRDocType || '|' || IDGRDocSeries || '|' || IDPartner AS x FROM SDConsignmD WHERE ID=" & target))
        ' Rows are renumbered from 1 and take the header's date.
        Assert.Equal("100:5.0:2:1 101:8.0:2:2", h.Rows("SELECT IDGRArticle || ':' || Quantity || ':' || IDSenderStore || ':' || SortNo AS x FROM DDStoreDRow WHERE IDDoc=" & target & " ORDER BY SortNo"))
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM DDStoreDRow R JOIN GDOCUMENT D ON D.ID=R.IDDoc WHERE R.DocDate=D.DocDate AND D.ID=" & target))
        Assert.Equal("1>" & target, h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc AS x FROM GDocRel"))
        ' GDocument's AfterUpdate found the rows in DDStoreDRow: the partner's reference number, no booking error.
        Assert.Equal("|ACME-REF", h.Rows("SELECT BookState || '|' || ReferenceNo AS x FROM GDOCUMENT WHERE ID=" & target))
    End Sub

    <Fact>
    Public Sub StockShortageDeletesConsignmentMadeFromAnOrder()
        ' Only 3 NUT are in stock against the 8 needed. The message names the article, the store
        ' and the reserve 3, the needed 8 and the missing 5. BalanceErrors lists the failure as
        ' article_store, 101_2.
        Dim h = StoreHost(3)
        Dim cb As New DialogCallback
        Dim p = Create(h, "SDOrder", "SDConsignmD", cb, 1)
        Assert.StartsWith("Mes_PassiveInStockBalance" & vbCrLf & vbCrLf & "GRArticle: NUT; DRStore: WH2; Reserve: 3 Needed: 8 Missing: 5", CStr(ParamsValue(p, "FailedMessage", "1")))
        Assert.Equal("101_2", CStr(ParamsValue(p, "BalanceErrors")))
        Assert.False(p.Exists("TargetID"))
        ' The consignment has no successor, so it is deleted again. Only order 1 and receipt 20
        ' remain, with no link and no target.
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM GDOCUMENT"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM GDocRel"))
    End Sub

    <Fact>
    Public Sub StockShortageMarksRefilledConsignmentPassive()
        Dim h = StoreHost(3)
        ' Consignment 30 was made from invoice 5 and has invoice 31 made from it.
        h.Sql(DocSql(5, "SDInvoice", "2026-04-01", "INV-5") & DocSql(30, "SDConsignmD", "2026-04-02", "CON-30") & DocSql(31, "SDInvoice", "2026-04-05", "INV-31") &
              RowsSql("SDInvoiceRow", "IDSDInvoice", 5, "IDDRStore", "(1, 101, 8, 16, 1)") & RowsSql("DDStoreDRow", "IDGDocument", 30, "IDSenderStore", "(10, 101, 2, 4, 1)") &
              "INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc, PrevDocName, NextDocName, PrevCreated) VALUES (0, 5, 30, 'SDInvoice', 'SDConsignmD', 0), (0, 30, 31, 'SDConsignmD', 'SDInvoice', 1)")
        Dim cb As New DialogCallback
        Dim p = Create(h, "SDInvoice", "SDConsignmD", cb, 5)
        Assert.Equal("Mes_ExistsSDConsignmD", cb.Messages.First())
        Assert.StartsWith("Mes_PassiveInStockBalance", CStr(ParamsValue(p, "FailedMessage", "1")))
        Assert.EndsWith("Mes_MarkAsReserved", CStr(ParamsValue(p, "FailedMessage", "1")))
        Assert.Equal(30, CInt(ParamsValue(p, "TargetID", "1")))
        ' Passive shows as DealState P on the header and on the re-filled row. The link 5>30
        ' becomes PrevCreated 1, like the existing link to invoice 31.
        Assert.Equal("P", CStr(h.Scalar("SELECT DealState FROM GDOCUMENT WHERE ID=30")))
        Assert.Equal("8.0|P", h.Rows("SELECT Quantity || '|' || DealState AS x FROM DDStoreDRow WHERE IDDoc=30"))
        Assert.Equal("5>30:1 30>31:1", h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc || ':' || PrevCreated AS x FROM GDocRel ORDER BY IDPrevDoc"))
    End Sub

    <Fact>
    Public Sub StockShortageMarksRefilledConsignmentPassiveAmongSeveralSources()
        Dim h = StoreHost(3)
        ' As above, with invoice 6 (4 BOLT, in stock) selected too.
        h.Sql(DocSql(5, "SDInvoice", "2026-04-01", "INV-5") & DocSql(6, "SDInvoice", "2026-04-03", "INV-6") & DocSql(30, "SDConsignmD", "2026-04-02", "CON-30") & DocSql(31, "SDInvoice", "2026-04-05", "INV-31") &
              RowsSql("SDInvoiceRow", "IDSDInvoice", 5, "IDDRStore", "(1, 101, 8, 16, 1)") & RowsSql("SDInvoiceRow", "IDSDInvoice", 6, "IDDRStore", "(2, 100, 4, 40, 1)") & RowsSql("DDStoreDRow", "IDGDocument", 30, "IDSenderStore", "(10, 101, 2, 4, 1)") &
              "INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc, PrevDocName, NextDocName, PrevCreated) VALUES (0, 5, 30, 'SDInvoice', 'SDConsignmD', 0), (0, 30, 31, 'SDConsignmD', 'SDInvoice', 1)")
        ' Consignment 30 is re-filled and marked P with an empty BookState. Invoice 6's 4 BOLT are
        ' in stock, so it gets a new consignment whose link keeps PrevCreated 0.
        Dim p = Create(h, "SDInvoice", "SDConsignmD", New DialogCallback, 5, 6)
        Assert.Equal(30, CInt(ParamsValue(p, "TargetID", "1")))
        Dim second = CInt(ParamsValue(p, "TargetID", "2"))
        ' h.Rows joins the results with a space: first consignment 30's DealState and BookState,
        ' then invoice 6's link.
        Assert.Equal("P| 6>" & second & ":0", h.Rows("SELECT DealState || '|' || BookState AS x FROM GDOCUMENT WHERE ID=30 UNION ALL SELECT IDPrevDoc || '>' || IDNextDoc || ':' || PrevCreated FROM GDocRel WHERE IDPrevDoc=6"))
    End Sub

    <Fact>
    Public Sub StockShortageMarksRefilledReceiptPassiveAmongSeveralSources()
        Dim h = NewHost()
        ' Store 2 sent out 10 BOLT; receipt 40 was made from purchase invoice 41 and has invoice 42 made from it; invoice 43 is selected too.
        h.Sql(DocSql(20, "SDConsignmD", "2026-01-05", "CON-20") & RowsSql("DDStoreDRow", "IDGDocument", 20, "IDSenderStore", "(1, 100, 10, 80, 1)") &
              DocSql(41, "PDInvoice", "2026-04-01", "PI-41") & DocSql(43, "PDInvoice", "2026-04-03", "PI-43") & DocSql(40, "PDReceiptD", "2026-04-02", "REC-40") & DocSql(42, "PDInvoice", "2026-04-05", "PI-42") &
              RowsSql("PDInvoiceRow", "IDPDInvoice", 41, "IDDRStore", "(1, 100, 4, 40, 1)") & RowsSql("PDInvoiceRow", "IDPDInvoice", 43, "IDDRStore", "(2, 100, 2, 20, 1)") & RowsSql("DDStoreDRow", "IDGDocument", 40, "IDReceiverStore", "(10, 100, 1, 10, 1)") &
              "INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc, PrevDocName, NextDocName, PrevCreated) VALUES (0, 41, 40, 'PDInvoice', 'PDReceiptD', 0), (0, 40, 42, 'PDReceiptD', 'PDInvoice', 1);" &
              "INSERT INTO SAFOption VALUES (0, 'SDConsignmD', 'CheckStockReserve', 1)")
        ' Receipt 40 has a successor, so it is kept as the first target and marked P. The only
        ' PDReceiptD left is receipt 40.
        Dim p = Create(h, "PDInvoice", "PDReceiptD", New DialogCallback, 41, 43)
        Assert.Equal(40, CInt(ParamsValue(p, "TargetID", "1")))
        ' The new receipt from invoice 43 is short too and goes.
        Assert.Equal("40:P", h.Rows("SELECT ID || ':' || DealState AS x FROM PDReceiptD"))
    End Sub

    ''' <summary>Lot filling from order 1 with reserves of 3 BOLT and 8 NUT in store 2 (without tables: the reserve query fails).</summary>
    Private Shared Function LotHost(ByVal reserves As Boolean) As TestHost
        Dim h = NewHost()
        ' OrderedQuantity is added to DDStoreDRow and FillLotRows is switched on. With reserves,
        ' reserve 1 holds 3 BOLT and reserve 2 holds 8 NUT in store 2. Without them the reserve
        ' tables do not exist.
        h.Sql("ALTER TABLE DDStoreDRow ADD OrderedQuantity REAL; INSERT INTO SAFOption VALUES (0, 'SDOrder.SDConsignmD', 'FillLotRows', 1);" &
              If(reserves, "CREATE TABLE DCurDRStockReserve (ID INTEGER PRIMARY KEY, IDDRStockReserve INTEGER, IDGRArticle INTEGER, IDDRStore INTEGER, Quantity REAL, RQuantity REAL, PQuantity REAL);
CREATE TABLE DRStockReserveRel (ID INTEGER PRIMARY KEY, IDDDStoreDRow INTEGER, IDDRStockReserve INTEGER, Quantity REAL);
INSERT INTO DCurDRStockReserve VALUES (1, 1, 100, 2, 3, 0, 0), (2, 2, 101, 2, 8, 0, 0);", ""))
        Return h
    End Function

    <Fact>
    Public Sub LotFillingReportsTheMissingReserve()
        Dim h = LotHost(True)
        ' BOLT is cut to its reserve of 3 with amount 50 * 3 / 5 = 30. NUT keeps 8 and 16. The
        ' message ends with the missing 5 - 3 = 2.
        Dim p = Create(h, "SDOrder", "SDConsignmD", New DialogCallback, 1)
        Dim target = CInt(ParamsValue(p, "TargetID", "1"))
        Assert.Equal("100:3.0:30.0 101:8.0:16.0", h.Rows("SELECT IDGRArticle || ':' || Quantity || ':' || Amount AS x FROM DDStoreDRow WHERE IDDoc=" & target & " ORDER BY SortNo"))
        Assert.EndsWith("GRArticle: BOLT; DCurDRStockReserve missing: 2", CStr(ParamsValue(p, "FailedMessage", "1")))
    End Sub

    <Fact>
    Public Sub FinishingErrorIsReportedAndLeavesNothingBehind()
        ' The failing reserve query surfaces as Err_CreateDoc. The consignment, its target entry
        ' and every lock are gone again.
        Dim h = LotHost(False)
        Dim p = Create(h, "SDOrder", "SDConsignmD", New DialogCallback, 1)
        Assert.StartsWith("Err_CreateDoc", CStr(ParamsValue(p, "FailedMessage", "1")))
        Assert.False(p.Exists("TargetID"))
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM GDOCUMENT"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SAFLock"))
    End Sub

    <Fact>
    Public Sub AuditLogOfEachTargetListsItsOwnSource()
        Dim h = NewHost()
        ' Auditing is switched on for SDConsignmD with orders 1 and 2 selected.
        h.Sql(DocSql(2, "SDOrder", "2026-03-04", "SO-2") & RowsSql("SDOrderRow", "IDSDOrder", 2, "IDDRStore", "(3, 100, 1, 10, 1)") & "INSERT INTO SAFOption VALUES (0, 'Audit', 'Document/SDConsignmD', 8)")
        Dim p = Create(h, "SDOrder", "SDConsignmD", Nothing, 1, 2)
        ' The log of the second target (from order 2) must name only its own source's number,
        ' SO-2, and nothing of SO-1.
        Dim log = h.Rows("SELECT Description AS x FROM SAFLog WHERE ObjectType='SDConsignmD' AND RecordID=" & CInt(ParamsValue(p, "TargetID", "2")))
        Assert.Contains("SourceDocNo: SO-2", log)
        Assert.DoesNotContain("SO-1", log)
    End Sub

    <Fact>
    Public Sub DialogNotifyClearsTheOtherFieldOfAPair()
        ' Notify is called directly on a new CreateDocFunc with dialog ID 1001, with no creation
        ' running.
        Dim f As ISAFCallback = New Mellaria.SAF.SAFDocument.CreateDocFunc
        Dim p As New SAFParams
        ' Two pairs are set up. DocDate and DocDateValue are a choice and a typed date;
        ' SourceDocNo and DocNoValue are a choice and a typed number. The mixed case of
        ' "Sourcedocno" shows that field names match without regard to case.
        ParamsValue(p, "DocDate") = "FromSourceDoc" : ParamsValue(p, "DocDateValue") = #2026-03-02#
        ParamsValue(p, "Sourcedocno") = "Current" : ParamsValue(p, "DocNoValue") = "A-1"
        ' Notifying either field of a pair clears the other one, and Notify returns True.
        Assert.True(f.Notify(1001, 0, "DocDate", p))
        Assert.Equal("", CStr(ParamsValue(p, "DocDateValue")))
        ParamsValue(p, "DocDateValue") = #2026-03-02#
        Assert.True(f.Notify(1001, 0, "DocDateValue", p))
        Assert.Equal("", CStr(ParamsValue(p, "DocDate")))
        Assert.True(f.Notify(1001, 0, "SourceDocNo", p))
        Assert.Equal("", CStr(ParamsValue(p, "DocNoValue")))
        ParamsValue(p, "DocNoValue") = "A-2"
        Assert.True(f.Notify(1001, 0, "DocNoValue", p))
        Assert.Equal("", CStr(ParamsValue(p, "Sourcedocno")))
        ' A field outside the two pairs leaves the params untouched and makes Notify return False.
        Assert.False(f.Notify(1001, 0, "Worker", p))
    End Sub
End Class

''' <summary>The creation dialog that keeps the account choices it offered.</summary>
Public Class AccountListCallback
    Inherits DialogCallback
    ''' <summary>
    ''' These are the D_Account choices as the dialog received them: Nothing until InputBox has run,
    ''' then a string array.
    ''' </summary>
    Public Accounts As String()

    Public Overrides Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean
        ' This is read before the base class copies defaults and Values, so it records the list as
        ' offered, not as chosen.
        Accounts = CType(ParamsValue(Params, "D_Account"), String())
        Return MyBase.InputBox(callerID, Params, Buttons, Title)
    End Function
End Class

''' <summary>The host's creation dialog in a test: OK keeps each field's default, Values fill fields as the user would (the dialog's callback is told of each), questions get Answer.</summary>
Public Class DialogCallback
    Inherits ScriptedCallback
    ''' <summary>
    ''' These fields are filled in insertion order after the defaults, so they override any default.
    ''' Each one is followed by its own Notify.
    ''' </summary>
    Public ReadOnly Values As New Dictionary(Of String, Object)

    Public Overrides Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKCancel, Optional ByVal Title As String = "") As Boolean
        ' InputOK False acts like Cancel: nothing is filled in and creation receives False.
        If Not InputOK Then Return False
        For Each name In CType(Params, SAFParams).Keys
            ' Only names whose child holds a DefaultValue are touched, and each gets that default
            ' copied into its own value.
            If CType(Params, SAFParams).Child(name, False).Exists("DefaultValue") Then ParamsValue(Params, name) = ParamsValue(Params, name, "DefaultValue")
        Next
        For Each kv In Values
            ParamsValue(Params, kv.Key) = kv.Value
            ' The ISAFCallback stored under Callback in the params is told of each change, as a
            ' user's edit would be. Its pair clearing then runs between fills, so a later value
            ' can clear an earlier one.
            CType(ParamsValue(Params, "Callback"), ISAFCallback).Notify(callerID, 0, kv.Key, Params)
        Next
        Return True
    End Function
End Class
