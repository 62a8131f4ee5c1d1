' Issue 6: GDocument's currency, price, rounding, saving, booking and copying jobs, driven as the
' host drives them. The sales invoice of another module is L_SDInvoice beside GDOCUMENT with a
' view SDInvoice and its rows in SDInvoiceRow.
Public Class GDocumentMoneyTests

    ''' <summary>Base EUR (1, unit 0.05), USD (2: fixed 0.5, day rate 0.8 on 2026-05-04), reference CZK (3: fixed 25, unit 1); invoice 5 in EUR of 2026-05-04 to partner 10 with rows 1 (2 x 10) and 2 (1 x 30).</summary>
    Private Shared Function NewHost() As TestHost
        ' Each test builds its own host, so no state carries between tests. The script inserts
        ' into GRCURRENCY, SAFOption and GDOCUMENT without creating them, so the host already
        ' supplies those tables. It adds only the invoice's own tables and lookups. Row amounts
        ' total 20 + 30 = 50 and taxes 4 + 6 = 10, which matches the document's TotalAmount of 60.
        Dim h As New TestHost()
        ' The SDInvoice view joins L_SDInvoice to GDOCUMENT on IDRef, so one row shows both
        ' GDocument's columns and the invoice's IDGRPriceList. Each row carries document 5 in both
        ' IDSDInvoice and IDDoc.
        h.Sql("CREATE TABLE L_SDInvoice (IDRef INTEGER PRIMARY KEY, IDGRPriceList INTEGER);
CREATE VIEW SDInvoice AS SELECT D.*, L.IDGRPriceList FROM L_SDInvoice L JOIN GDOCUMENT D ON L.IDRef = D.ID;
CREATE TABLE SDInvoiceRow (ID INTEGER PRIMARY KEY, IDSDInvoice INTEGER, IDDoc INTEGER, IDFirst INTEGER, IDGRArticle INTEGER, IDGRUnit INTEGER, CompletionType TEXT, Quantity REAL, BaseQuantity REAL, UnitPrice REAL, Price REAL, Amount REAL, AmountBase REAL, TaxAmount REAL, TaxAmountBase REAL);
CREATE TABLE GRCurValue (ID INTEGER PRIMARY KEY, IDGRCurrency INTEGER, ChangeDate DATETIME, ConversionRate REAL);
CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, ReferenceNoS TEXT, IDGRCompanyPriceCat INTEGER);
CREATE TABLE GRBankAccount (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, ReferenceNo TEXT, IsDefault INTEGER, ShowInReport INTEGER);
CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER, IsCertified INTEGER);
INSERT INTO GRCURRENCY (ID, Code, FixedRate, DivThreshold, MinValue) VALUES (1, 'EUR', 1, 0, 0.05), (2, 'USD', 0.5, 1, 0.01), (3, 'CZK', 25, 0, 1);
INSERT INTO GRCurValue (IDGRCurrency, ChangeDate, ConversionRate) VALUES (2, '2026-05-04 00:00:00', 0.8);
INSERT INTO GRCompany (ID, ReferenceNoS) VALUES (10, 'P-10');
INSERT INTO SAFOption VALUES (0, 'GRCurrency', 'BaseCurrency', 1), (0, 'GRCurrency', 'RefCurrency', 3);
INSERT INTO GDOCUMENT (ID, RefType, DocName, DocDate, DealDate, IDGRCurrency, ExchangeRate, IDPartner, SourceDocNo, ReferenceNo, DocState, DealState, BookState, IsCertified, TotalAmount) VALUES (5, 'SDInvoice', '', '2026-05-04 00:00:00', '2026-05-04 00:00:00', 1, 1, 10, 'INV-5', 'R5', '', '', '', 0, 60);
INSERT INTO L_SDInvoice (IDRef) VALUES (5);
INSERT INTO SDInvoiceRow (ID, IDSDInvoice, IDDoc, IDGRArticle, CompletionType, Quantity, BaseQuantity, UnitPrice, Price, Amount, AmountBase, TaxAmount, TaxAmountBase) VALUES (1, 5, 5, 100, '', 2, 2, 10, 10, 20, 20, 4, 4), (2, 5, 5, 101, '', 1, 1, 30, 30, 30, 30, 6, 6);")
        Return h
    End Function

    ''' <summary>
    ''' Builds the parameter set from alternating name and value arguments and runs the command on a
    ''' fresh GDocument object. It returns that same set so a test can read what the command wrote
    ''' back, such as TargetID, ReturnID, BookingError or CancelReport.
    ''' </summary>
    Private Shared Function Run(ByVal h As TestHost, ByVal command As String, ParamArray pairs() As Object) As ISAFParams
        Dim p = h.Params(pairs)
        h.Server.NewObject("GDocument").Execute(command, p)
        Return p
    End Function

    ''' <summary>
    ''' Every figure is divided by the USD rate found for the document's date. On the rate's own day
    ''' it is 0.8, so 20 gives 25, 4 gives 5 and 10 gives 12.5. On the next day no GRCurValue row
    ''' matches and the fixed 0.5 applies, so 20 gives 40. The third case moves the base to CZK and
    ''' still gets the same numbers as the first.
    ''' </summary>
    <Theory>
    <InlineData("2026-05-04", 1, "2|0.8|25.0:5.0:12.5:5.0 37.5:7.5:37.5:5.0")>
    <InlineData("2026-05-05", 1, "2|0.5|40.0:8.0:20.0:8.0 60.0:12.0:60.0:8.0")>
    <InlineData("2026-05-04", 3, "2|0.8|25.0:5.0:12.5:5.0 37.5:7.5:37.5:5.0")>
    Public Sub ChangeCurrencyRewritesTheDocumentAtTheRateTheDialogShowsForItsDate(ByVal docDate As String, ByVal baseCurrency As Integer, ByVal expected As String)
        ' The Audit option for Document/SDInvoice goes in with the other setup, and the log
        ' assertion below counts on it. The added Discount column holds 4 in every row, so its
        ' result shows directly whether it was scaled.
        Dim h = NewHost()
        ' A base currency other than EUR shows the rate as it is, not inverted.
        h.Sql("UPDATE GDOCUMENT SET DocDate='" & docDate & " 00:00:00'; INSERT INTO SAFOption VALUES (0, 'Audit', 'Document/SDInvoice', 4); UPDATE SAFOption SET Value=" & baseCurrency & " WHERE Key='BaseCurrency';" &
              "ALTER TABLE SDInvoiceRow ADD COLUMN Discount REAL; UPDATE SDInvoiceRow SET Discount=4")
        ' The callback answers the dialog's GRCurrency field with the code USD, which is currency
        ' 2 in the fixture.
        Dim cb As New DialogCallback
        cb.Values("GRCurrency") = "USD"
        ' The row's user field is converted with the amounts; its key is not.
        Dim p = Run(h, "ChangeCurrency", "ID/1", 5, "CallBack", cb, "UserFields", "Discount,ID")
        ' h.Rows joins rows with a space. Each row reads Amount:TaxAmount:UnitPrice:Discount,
        ' after the document's currency and rate.
        Assert.Equal(expected, h.Rows("SELECT IDGRCurrency || '|' || ExchangeRate AS x FROM GDOCUMENT WHERE ID=5") & "|" &
                     h.Rows("SELECT Amount || ':' || TaxAmount || ':' || UnitPrice || ':' || Discount AS x FROM SDInvoiceRow ORDER BY ID"))
        ' The IDs come back unchanged, so rows are rewritten in place, and the ID listed in
        ' UserFields is not scaled.
        Assert.Equal("1 2", h.Rows("SELECT ID AS x FROM SDInvoiceRow ORDER BY ID"))
        ' TargetID/1 hands back the changed document's own ID.
        Assert.Equal(5, CInt(ParamsValue(p, "TargetID", "1")))
        ' The log text names the old and the new currency code, and exactly one such entry is
        ' written.
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM SAFLog WHERE Description='Document currency changed: EUR -> USD'"))
        Assert.Empty(cb.Messages)
    End Sub

    <Fact>
    Public Sub ChangeCurrencyScalesTheUserFieldsOfAnExistingDocumentAsItsPrices()
        Dim h = NewHost()
        ' The document already sits in USD at 0.5, so the conversion starts from a rate other than
        ' 1. CZK has no day rate, so its fixed 25 is used. Row 2's unit price 30 gives 30 x 0.5 /
        ' 25 = 0.6.
        h.Sql("UPDATE GDOCUMENT SET IDGRCurrency=2, ExchangeRate=0.5; ALTER TABLE SDInvoiceRow ADD COLUMN Discount REAL; UPDATE SDInvoiceRow SET Discount=4")
        Dim cb As New DialogCallback
        cb.Values("GRCurrency") = "CZK"
        Run(h, "ChangeCurrency", "ID/1", 5, "CallBack", cb, "UserFields", "Discount")
        ' Old rate 0.5 over new rate 25: 10 gives 0.2 and 4 gives 0.08.
        Assert.Equal("3|25.0|0.2:0.08 0.6:0.08", h.Rows("SELECT IDGRCurrency || '|' || ExchangeRate AS x FROM GDOCUMENT WHERE ID=5") & "|" &
                     h.Rows("SELECT UnitPrice || ':' || Discount AS x FROM SDInvoiceRow ORDER BY ID"))
    End Sub

    ''' <summary>
    ''' A new document is converted between the base and the reference currency with fixed rate 25.
    ''' With BaseToRef False it stays in currency 1 and every figure is multiplied by 25, so 20
    ''' becomes 500. With True it moves to currency 3 and every figure is divided by 25, so 20
    ''' becomes 0.8, 4 becomes 0.16 and 10 becomes 0.4.
    ''' </summary>
    <Theory>
    <InlineData(False, "1|500.0:100.0:250.0")>
    <InlineData(True, "3|0.8:0.16:0.4")>
    Public Sub ChangeCurrencyConvertsANewDocumentWithoutADialog(ByVal baseToRef As Boolean, ByVal expected As String)
        Dim h = NewHost()
        ' InputOK is False, yet the conversion still happens and no message appears.
        Dim cb As New DialogCallback With {.InputOK = False}
        Run(h, "ChangeCurrency", "ID/1", 5, "IsCreated", True, "BaseToRef", baseToRef, "CallBack", cb)
        Assert.Equal(expected, h.Rows("SELECT IDGRCurrency AS x FROM GDOCUMENT WHERE ID=5") & "|" &
                     h.Rows("SELECT Amount || ':' || TaxAmount || ':' || Price AS x FROM SDInvoiceRow WHERE ID=1"))
        Assert.Empty(cb.Messages)
    End Sub

    ''' <summary>
    ''' Three refusals. The first is a certified document. The second is a GDocRel row with document
    ''' 5 as the previous document, plus the CreatePDInvoice option for PDReceiptD. The third is the
    ''' NoUI flag. Each refusal yields exactly its one message.
    ''' </summary>
    <Theory>
    <InlineData("UPDATE GDOCUMENT SET IsCertified=1", "Err_ChangeCertifiedDoc")>
    <InlineData("INSERT INTO GDocRel (PrevDocName, IDPrevDoc, IDNextDoc) VALUES ('PDReceiptD', 5, 9); INSERT INTO SAFOption VALUES (1, 'PDReceiptD', 'CreatePDInvoice', 1)", "Err_ExistsLinkedDoc")>
    <InlineData("NoUI", "Err_ChangeCurrency")>
    Public Sub ChangeCurrencyRefusesCertifiedAndLinkedDocumentsAndACallWithoutDialog(ByVal setup As String, ByVal message As String)
        Dim h = NewHost()
        ' "NoUI" is a marker, not SQL: it only switches the NoUI parameter below.
        If setup <> "NoUI" Then h.Sql(setup)
        Dim cb As New DialogCallback
        cb.Values("GRCurrency") = "USD"
        Run(h, "ChangeCurrency", "ID/1", 5, "CallBack", cb, "NoUI", setup = "NoUI")
        Assert.Equal({message}, cb.Messages)
        ' The currency is still 1 and row 1's amount is still 20, so a refusal changes nothing.
        Assert.Equal("1|20.0", h.Rows("SELECT D.IDGRCurrency || '|' || R.Amount AS x FROM GDOCUMENT D, SDInvoiceRow R WHERE R.ID=1"))
    End Sub

    <Fact>
    Public Sub CalculatePricesTakesThePriceListChainTheCategoryCutAndTheRate()
        Dim h = NewHost()
        ' List 7 names list 8 in IDFirst, which is the chain followed when list 7 has no price.
        ' The invoice takes list 7 through L_SDInvoice, and the partner gets company category 4.
        ' The only category rule gives a cut of -10 for category pair 4 and 6. Article 101 starts
        ' in category 0, so at first it gets no cut.
        h.Sql("CREATE TABLE GRPriceList (ID INTEGER PRIMARY KEY, IDFirst INTEGER, WithoutPriceCut INTEGER, IDGRCurrency INTEGER, BeginDate DATETIME, EndDate DATETIME);
CREATE TABLE GRPriceListRel (ID INTEGER PRIMARY KEY, IDGRPriceList INTEGER, IDGRArticle INTEGER, Price REAL, BeginDate DATETIME, EndDate DATETIME);
CREATE TABLE GRPriceLQuantity (ID INTEGER PRIMARY KEY, IDGRPriceListRel INTEGER, Quantity REAL, Price REAL, QuantityPercent REAL);
CREATE TABLE GRPriceCatRel (ID INTEGER PRIMARY KEY, IDGRPriceList INTEGER, IDGRCompanyPriceCat INTEGER, IDGRArticlePriceCat INTEGER, PriceCut REAL);
CREATE TABLE GRCompanyPriceCat (ID INTEGER PRIMARY KEY); CREATE TABLE GRArticlePriceCat (ID INTEGER PRIMARY KEY);
CREATE TABLE GRArticle (ID INTEGER PRIMARY KEY, IDGRArticlePriceCat INTEGER);
INSERT INTO GRPriceList VALUES (7, 8, 0, 1, '2026-01-01 00:00:00', '1899-12-30 00:00:00'), (8, 0, 0, 1, '2026-01-01 00:00:00', '2026-12-31 00:00:00');
INSERT INTO GRPriceListRel VALUES (1, 7, 100, 12, '2026-01-01 00:00:00', '1899-12-30 00:00:00'), (2, 8, 101, 40, '2026-01-01 00:00:00', '1899-12-30 00:00:00'), (3, 7, 101, 99, '2026-06-01 00:00:00', '1899-12-30 00:00:00');
INSERT INTO GRCompanyPriceCat VALUES (4); INSERT INTO GRArticlePriceCat VALUES (6); INSERT INTO GRArticle VALUES (100, 6), (101, 0);
INSERT INTO GRPriceCatRel VALUES (1, 7, 4, 6, -10);
UPDATE GRCompany SET IDGRCompanyPriceCat=4; UPDATE L_SDInvoice SET IDGRPriceList=7; UPDATE GDOCUMENT SET IDGRCurrency=2;")
        ' DocName and DocRowName tell the command which document view and which row table to
        ' price.
        Run(h, "CalculatePrices", "ID/1", 5, "DocName", "SDInvoice", "DocRowName", "SDInvoiceRow")
        ' Row 1: 12 from list 7, in USD 12 / 0.8 = 15, cut 10 % for the partner's category: 13.5 x 2.
        ' Row 2: list 7 has no price on the date, list 8 after it gives 40: 50 x 1.
        Assert.Equal("12.0:27.0 40.0:50.0", h.Rows("SELECT UnitPrice || ':' || Amount AS x FROM SDInvoiceRow ORDER BY ID"))
        ' Quantity breaks and the category cut come from the document's own list 7, even for row 2
        ' whose price came from list 8: row 1 over 1 piece costs 11 (13.75 in USD, cut 10 %: 12.375 x 2),
        ' row 2 from 0 pieces 50 % more (60, 75 in USD, cut 10 %: 67.5 x 1).
        h.Sql("UPDATE GRArticle SET IDGRArticlePriceCat=6 WHERE ID=101; INSERT INTO GRPriceLQuantity VALUES (1, 1, 1, 11, 0), (2, 3, 0, 0, 50)")
        Run(h, "CalculatePrices", "ID/1", 5, "DocName", "SDInvoice", "DocRowName", "SDInvoiceRow")
        ' UnitPrice keeps the list price, 12 and 40, in both runs. Only Amount takes the quantity
        ' break, the rate and the cut: 11 / 0.8 = 13.75, less 10 % is 12.375, times 2 is 24.75.
        Assert.Equal("12.0:24.75 40.0:67.5", h.Rows("SELECT UnitPrice || ':' || Amount AS x FROM SDInvoiceRow ORDER BY ID"))
    End Sub

    ''' <summary>
    ''' Amount plus tax is rounded to the currency's smallest unit, and the difference is stored.
    ''' 100 + 23.47 = 123.47 goes to 123.45, giving -0.02, while 123.48 goes to 123.50, giving
    ''' +0.02. The negative case keeps its sign and gives -123.50, so the difference is -0.02. The
    ''' reference total of 2500.4 in CZK, unit 1, goes to 2500, giving -0.4.
    ''' </summary>
    <Theory>
    <InlineData(100, 23.47, -0.02)>
    <InlineData(100, 23.48, 0.02)>
    <InlineData(-100, -23.48, -0.02)>
    Public Sub ApproximateRoundsTheTotalsToEachCurrencysSmallestUnit(ByVal amount As Double, ByVal tax As Double, ByVal difference As Double)
        Dim h = NewHost()
        ' SQLDouble writes the numbers in SQL form. Base amounts repeat the document's amounts
        ' because the document is already in the base currency.
        h.Sql("INSERT INTO GDTAX (IDGDocument, Amount, TaxAmount, AmountBase, TaxAmountBase, AmountRef, TaxAmountRef) VALUES (5, " & SQLDouble(amount) & ", " & SQLDouble(tax) & ", " & SQLDouble(amount) & ", " & SQLDouble(tax) & ", 2500.4, 0)")
        ' Approximate takes a loaded GDocument object in DocObj instead of an ID list.
        Run(h, "Approximate", "DocObj", h.Server.InitObject("GDocument", , "ID=5"))
        ' Rounding to two places removes floating-point noise before the string compare.
        Assert.Equal(difference & "|" & difference & "|-0.4", h.Rows("SELECT round(ApproxDifference, 2) || '|' || round(ApproxDifferenceBase, 2) || '|' || round(ApproxDifferenceRef, 2) AS x FROM GDOCUMENT WHERE ID=5"))
    End Sub

    ''' <summary>
    ''' With no rows left, AfterUpdate sets TotalAmount to 0 and deletes the document's GDTAX and
    ''' BBooking rows.
    ''' </summary>
    <Fact>
    Public Sub AfterUpdateClearsADocumentWithoutRowsUnlessTheProcedureAnswers()
        Dim h = NewHost()
        h.Sql("DELETE FROM SDInvoiceRow; INSERT INTO GDTAX (IDGDocument, Amount) VALUES (5, 60); INSERT INTO BBooking (IDDoc) VALUES (5)")
        ' The command runs on an SDInvoice object loaded for ID 5, and the same object is reused
        ' for the second call.
        Dim doc = h.Server.InitObject("SDInvoice", , "ID=5")
        doc.Execute("AfterUpdate", h.Params("ID/1", 5))
        Assert.Equal("0.0|0|0", h.Rows("SELECT TotalAmount || '|' || (SELECT COUNT(*) FROM GDTAX) || '|' || (SELECT COUNT(*) FROM BBooking) AS x FROM GDOCUMENT"))

        ' Enabling the GDocument_AfterUpdate stored procedure, whose body selects its first
        ' argument, changes the outcome.
        h.Sql("UPDATE GDOCUMENT SET TotalAmount=60; INSERT INTO GDTAX (IDGDocument, Amount) VALUES (5, 60);
INSERT INTO SAFOption VALUES (0, 'StoredProcs', 'GDocument_AfterUpdate', 1); INSERT INTO SAFProcedure VALUES ('GDocument_AfterUpdate', 'SELECT $1')")
        Dim p = h.Params("ID/1", 5)
        doc.Execute("AfterUpdate", p)
        ' Now the total and the GDTAX row stay, and ReturnID comes back as 5, the document's ID.
        Assert.Equal("60.0|1", h.Rows("SELECT TotalAmount || '|' || (SELECT COUNT(*) FROM GDTAX) AS x FROM GDOCUMENT"))
        Assert.Equal(5, CInt(ParamsValue(p, "ReturnID")))
    End Sub

    <Fact>
    Public Sub AfterUpdateWritesTheReferenceNumberAndBooksWhenTheOptionSaysSo()
        Dim h = NewHost()
        ' An empty ReferenceNo is filled from the partner's ReferenceNoS. The EnterDocument option
        ' in scope 1 makes AfterUpdate call the booking procedure for this document.
        h.Sql("UPDATE GDOCUMENT SET ReferenceNo=''; INSERT INTO SAFOption VALUES (1, 'GDocument', 'EnterDocument', 1)")
        h.Server.InitObject("SDInvoice", , "ID=5").Execute("AfterUpdate", h.Params("ID/1", 5))
        Assert.Equal("P-10", h.Rows("SELECT ReferenceNo AS x FROM GDOCUMENT"))
        Assert.Contains("A.ID=5", h.Rows("SELECT Params AS x FROM SAFSPCall WHERE Name='GDocument_EnterDocuments'"))
    End Sub

    ''' <summary>
    ''' Plain entry and MakeBookings both end with Mes_EndEnterDocs and a procedure call that joins
    ''' documents to the ID table. If the procedure returns 7, the message starts with
    ''' Err_ErrorEnterDocs and that code. The two sets of Server options stop the run before any
    ''' call, each with its own message.
    ''' </summary>
    <Theory>
    <InlineData("EnterDocuments", "", "Mes_EndEnterDocs", "A.ID=T.DocID")>
    <InlineData("MakeBookings", "", "Mes_EndEnterDocs", "A.ID=T.DocID")>
    <InlineData("EnterDocuments", "INSERT INTO SAFProcedure VALUES ('GDocument_EnterDocuments', 'SELECT 7')", "Err_ErrorEnterDocs" & vbCrLf & "7:  and ID in(", "A.ID=T.DocID")>
    <InlineData("EnterDocuments", "INSERT INTO SAFOption VALUES (0, 'Server', '1', 0), (0, 'Server', '3', 0)", "Mes_AccModuleDisabled", "")>
    <InlineData("EnterDocuments", "INSERT INTO SAFOption VALUES (0, 'Server', '8', 3), (0, 'Server', '9', 2)", "Mes_EnterDocNotAllowed", "")>
    Public Sub EnterDocumentsHandsTheSetToTheProcedureWhenBookingIsAllowed(ByVal command As String, ByVal setup As String, ByVal message As String, ByVal query As String)
        Dim h = NewHost()
        If setup <> "" Then h.Sql(setup)
        Dim cb As New DialogCallback
        ' Document 6 does not exist, so the ID set holds more IDs than documents.
        Dim p = Run(h, command, "ID/1", 5, "ID/2", 6, "CallBack", cb)
        Assert.StartsWith(message, cb.Messages.Single())
        ' The procedure call appears exactly when a query is expected, that is, when booking is
        ' not refused.
        Assert.Equal(query <> "", h.Rows("SELECT Params AS x FROM SAFSPCall WHERE Name='GDocument_EnterDocuments'").Contains(query & ")"))
        ' BookingError is written only on the Err_ paths.
        Assert.Equal(message.StartsWith("Err_"), p.Exists("BookingError"))
    End Sub

    <Fact>
    Public Sub EnterDocumentsPutsTheGivenDocumentsInItsSetWhenTheLastIDIsZero()
        Dim h = NewHost()
        Dim cb As New IDTableCallback(h)
        ' With a zero as the second ID, the table read at the closing message holds only document
        ' 5.
        Run(h, "EnterDocuments", "ID/1", 5, "ID/2", 0, "CallBack", cb)
        Assert.Equal("5", cb.DocIDs)
    End Sub

    <Fact>
    Public Sub EnterDocumentsWithoutAScreenFlagsTheError()
        Dim h = NewHost()
        ' A certified booking already exists for document 5. Without a CallBack there is no screen
        ' to report on, so the error shows only in BookingError.
        h.Sql("INSERT INTO BBooking (IDDoc, IsCertified) VALUES (5, 1)")
        Dim p = Run(h, "EnterDocuments", "ID/1", 5)
        Assert.True(CBool(ParamsValue(p, "BookingError")))
    End Sub

    ''' <summary>The host's screen that, at the booking's closing message, reads the document IDs in the booking's temporary table.</summary>
    Private Class IDTableCallback
        Inherits ScriptedCallback
        Private ReadOnly Host As TestHost
        ''' <summary>
        ''' Collects the IDs found, joined by a space as h.Rows joins them.
        ''' </summary>
        Public DocIDs As String = ""

        Public Sub New(ByVal h As TestHost)
            Host = h
        End Sub
        ''' <summary>
        ''' The closing message is shown while the temporary ID table still exists, so this override
        ''' reads it there. It answers OK so the command goes on.
        ''' </summary>
        Public Overrides Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.OKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult
            ' The table's name is found in sqlite_master by its tmpDIDs prefix.
            DocIDs = Host.Rows("SELECT DocID AS x FROM " & CStr(Host.Scalar("SELECT name FROM sqlite_master WHERE name LIKE 'tmpDIDs%'")))
            Return SAFMsgBoxResult.OK
        End Function
    End Class

    <Fact>
    Public Sub EnterDocumentsTakesOneDocumentOrTheHostsFilter()
        Dim h = NewHost()
        ' EnterOneDoc receives two IDs, yet the recorded call uses 5 only, as the first procedure
        ' parameter and in WHERE A.ID=5.
        Run(h, "EnterOneDoc", "ID/1", 5, "ID/2", 6)
        Run(h, "EnterDocuments", "Filter", "RefType = 'SDInvoice' AND IDGRPriceList = 3")
        ' Newlines become | and carriage returns are dropped, so the parameter lines can be
        ' matched as one string.
        Dim calls = h.Rows("SELECT replace(Params, char(10), '|') AS x FROM SAFSPCall ORDER BY ID").Replace(vbCr, "")
        Assert.Contains("SPParams|  1 = 5|", calls)
        Assert.Contains("WHERE A.ID=5)", calls)
        ' The invoice's own field is read from its L_ table, GDocument's from GDocument.
        Assert.Contains("L_SDINVOICE L_D WHERE 1=1 AND A.ID=L_D.IDRef AND A.REFTYPE = 'SDINVOICE' AND L_D.IDGRPriceList = 3)", calls)
    End Sub

    <Fact>
    Public Sub UpdateDocFillsBaseQuantitiesDropsLooseRowsAndSkipsCertifiedDocuments()
        Dim h = NewHost()
        ' Unit 3 has relation 12, so row 1's zero BaseQuantity should become 2 x 12 = 24. Row 3
        ' has no document, and row 4 hangs on row 2 through IDFirst. GDocRel holds session 77.
        ' Document 6 is certified, and 7 and 8 carry RefType XDGone.
        h.Sql("CREATE TABLE GRUnit (ID INTEGER PRIMARY KEY, Relation REAL); INSERT INTO GRUnit VALUES (3, 12);
UPDATE SDInvoiceRow SET BaseQuantity=0, IDGRUnit=3 WHERE ID=1;
INSERT INTO SDInvoiceRow (ID, IDSDInvoice, IDDoc, IDFirst, CompletionType, Quantity, BaseQuantity) VALUES (3, NULL, 5, NULL, '', 1, 1), (4, 5, 5, 2, '', 1, 1);
INSERT INTO GDocRel (IDPrevDoc, IDNextDoc, SessionID) VALUES (5, 8, 77);
INSERT INTO GDOCUMENT (ID, RefType, DocName, IsCertified) VALUES (6, 'SDInvoice', '', 1), (7, 'XDGone', '', 0), (8, 'XDGone', '', 0);
INSERT INTO SAFOption VALUES (0, 'Audit', 'Document/SDInvoice', 4)")
        ' The IDs come in as 7, 8, 5, 6, and ReturnID takes the first of them, 7.
        Dim p = Run(h, "UpdateDoc", "ID/1", 7, "ID/2", 8, "ID/3", 5, "ID/4", 6)
        ' Row 3 belongs to no document and row 4 hangs on row 2, whose CompletionType is empty.
        Assert.Equal("1:24.0 2:1.0", h.Rows("SELECT ID || ':' || BaseQuantity AS x FROM SDInvoiceRow ORDER BY ID"))
        ' The session mark on document 5's link is cleared to 0.
        Assert.Equal(0L, h.Scalar("SELECT SessionID FROM GDocRel"))
        ' Only document 5 is logged, so the certified 6 and the XDGone documents get no update
        ' entry.
        Assert.Equal("SDInvoice 5 Document updated", h.Rows("SELECT SAFType || ' ' || RecID || ' ' || Description AS x FROM SAFLog"))
        Assert.Equal(7, CInt(ParamsValue(p, "ReturnID")))
    End Sub

    <Theory>
    <InlineData(SAFMsgBoxResult.Yes, True, False)>
    <InlineData(SAFMsgBoxResult.No, False, False)>
    <InlineData(SAFMsgBoxResult.Cancel, False, True)>
    Public Sub CheckUnBookedDocCountsThePeriodAndBooksOrCancelsOnTheAnswer(ByVal answer As SAFMsgBoxResult, ByVal booked As Boolean, ByVal cancelled As Boolean)
        Dim h = NewHost()
        ' Document 6 falls in the period but is already booked, and document 7 lies before the
        ' period. Only document 5 is counted.
        h.Sql("INSERT INTO GDOCUMENT (ID, RefType, DealDate, BookState) VALUES (6, 'SDInvoice', '2026-05-10 00:00:00', 'OK'), (7, 'SDInvoice', '2026-04-30 00:00:00', '')")
        Dim cb As New DialogCallback With {.Answer = answer}
        ' The period spans the month of document 5's deal date. Yes books through a call filtered
        ' on DEALDATE, No only counts, and Cancel sets CancelReport.
        Dim p = Run(h, "CheckUnBookedDoc", "BeginPeriod", #5/1/2026#, "EndPeriod", #5/31/2026#, "CallBack", cb)
        Assert.Equal(1, CInt(ParamsValue(p, "UnBookedCount")))
        Assert.Equal(booked, h.Rows("SELECT Params AS x FROM SAFSPCall WHERE Name='GDocument_EnterDocuments'").Contains("DEALDATE>="))
        Assert.Equal(cancelled, p.Exists("CancelReport"))
    End Sub

    <Fact>
    Public Sub CheckUnBookedDocCancelsTheReportWhenTheCountFails()
        Dim h As New TestHost()
        ' A bare host whose GDOCUMENT table is dropped, so the count query fails.
        h.Sql("DROP TABLE GDOCUMENT")
        Dim p = Run(h, "CheckUnBookedDoc", "CallBack", New ScriptedCallback())
        Assert.True(CBool(ParamsValue(p, "CancelReport")))
    End Sub

    <Fact>
    Public Sub CreateCreditDocumentMakesANegatedCopyOfTodayLinkedToItsSource()
        Dim h = NewHost()
        ' The credit copy gets today's date, negated quantities and amounts, the partner's
        ' reference, and a GDocRel link from 5 to the copy.
        Run(h, "CreateCreditDocument", "ID/1", 5)
        ' The highest ID is the credit document just created.
        Dim credit = CInt(h.Scalar("SELECT MAX(ID) FROM GDOCUMENT"))
        Assert.Equal("-60.0|" & Today.ToString("yyyy-MM-dd") & "|P-10", h.Rows("SELECT TotalAmount || '|' || substr(DocDate, 1, 10) || '|' || ReferenceNo AS x FROM SDInvoice WHERE ID=" & credit))
        Assert.Equal("-2.0:-20.0 -1.0:-30.0", h.Rows("SELECT Quantity || ':' || Amount AS x FROM SDInvoiceRow WHERE IDSDInvoice=" & credit & " ORDER BY ID"))
        Assert.Equal("5>" & credit, h.Rows("SELECT IDPrevDoc || '>' || IDNextDoc AS x FROM GDocRel"))
    End Sub

    <Fact>
    Public Sub CreateCreditDocumentCopiesASubRowOnceUnderItsParentsCopy()
        Dim h = NewHost()
        ' Row 3 hangs on row 2 through IDFirst.
        h.Sql("INSERT INTO SDInvoiceRow (ID, IDSDInvoice, IDDoc, IDFirst, Quantity, Amount) VALUES (3, 5, 5, 2, 1, 5)")
        Run(h, "CreateCreditDocument", "ID/1", 5)
        Dim credit = CInt(h.Scalar("SELECT MAX(ID) FROM GDOCUMENT"))
        ' Rows 4 and 5 copy rows 1 and 2; row 3 hangs on row 2, so its copy hangs on row 5.
        Assert.Equal(String.Format("{0}:0:-20.0 {0}:0:-30.0 {0}:5:-5.0", credit), h.Rows("SELECT IDSDInvoice || ':' || IFNULL(IDFirst, 0) || ':' || Amount AS x FROM SDInvoiceRow WHERE ID>3 ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub CloneDocumentCopiesDocumentsWithTheirRowsAndHandsBackTheirIDs()
        Dim h = NewHost()
        h.Sql("INSERT INTO SDInvoiceRow (ID, IDSDInvoice, IDDoc, IDFirst, Quantity, Amount) VALUES (3, 5, 5, 2, 1, 5)")
        ' A plain clone keeps signs and amounts and stays an SDInvoice, so the copy also shows in
        ' the SDInvoice view.
        Dim p = Run(h, "CloneDocument", "ID/1", 5)
        Dim copy = CInt(ParamsValue(p, "TargetID", "1"))
        ' TargetID/1 and ReturnID both carry the new document's ID.
        Assert.Equal(copy, CInt(ParamsValue(p, "ReturnID")))
        Assert.Equal("60.0|SDInvoice|P-10", h.Rows("SELECT TotalAmount || '|' || RefType || '|' || ReferenceNo AS x FROM SDInvoice WHERE ID=" & copy))
        ' A row's parent is given as its offset from the copy's first row. The third copy points
        ' at offset 1, the copy of row 2, and top rows show nothing.
        Assert.Equal("2.0:20.0: 1.0:30.0: 1.0:5.0:1", h.Rows("SELECT R.Quantity || ':' || R.Amount || ':' || IFNULL(F.ID - (SELECT MIN(ID) FROM SDInvoiceRow WHERE IDDoc=" & copy & ") , '') AS x FROM SDInvoiceRow R LEFT JOIN SDInvoiceRow F ON F.ID=R.IDFirst WHERE R.IDDoc=" & copy & " ORDER BY R.ID"))
    End Sub
End Class
