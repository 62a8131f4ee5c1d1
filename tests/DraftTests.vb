' Issue 7: GDDraft (CreateDocument, AfterUpdate, saving, dialog Notify), GDDraftRow, GDocRel's
' upgrade backfill and GDPromptDate, driven as the host drives them.
Public Class DraftTests
    Private Const RowTable As String = "CREATE TABLE SDInvoiceRow (ID INTEGER PRIMARY KEY, IDSDInvoice INTEGER, IDDoc INTEGER, SourceIDFirst INTEGER, IDFirst INTEGER, SortNo INTEGER, Name TEXT, Quantity REAL, BaseQuantity REAL, Amount REAL, AmountBase REAL, AmountRef REAL, TaxAmount REAL, TaxAmountBase REAL, TaxAmountRef REAL, UnitPrice REAL, SourceDocNo TEXT, DocDate TEXT, Explanation TEXT, ArticleType TEXT, CompletionType TEXT, DeliveryDate TEXT, NetMass REAL, CNQuantity REAL, StatAmount REAL, Country TEXT, AltQuantity REAL, AltUnit TEXT, TSDCode TEXT, IDGRArticle INTEGER, IDGRUnit INTEGER, IDBRAccount INTEGER, IDDRStore INTEGER, IDGRTax INTEGER, IDGRArticleCat INTEGER, IDWorker INTEGER, IDGRBarCode INTEGER, IDGRCompany INTEGER);"
    ' Two accepted drafts with rows and a file comment, the options the jobs read, and the target
    ' document of the other module (L_SDInvoice beside GDOCUMENT, SDInvoiceRow).
    Private Const Input As String =
        "INSERT INTO SAFOption VALUES (0,'GRCurrency','BaseCurrency',1), (0,'SDInvoice','GRDocType',3), (0,'SDInvoice','GRDocSeries',4);" &
        "INSERT INTO SAFUser VALUES (1,'me',77);" &
        "CREATE TABLE L_SDInvoice (IDREF INTEGER PRIMARY KEY, PartnerName TEXT, CompanyName TEXT);" &
        RowTable &
        "INSERT INTO GDOCUMENT (ID, RefType, DocState, DocDate, DealDate, SourceDocNo, ExternalID, IDPartner, IDGRCompany, IDGRDocType, IDGRDocSeries, IDGRCurrency, ExchangeRate, TaxAmount, IDGRTax) VALUES" &
        " (10,'GDDraft','A','2026-03-01 00:00:00','2026-03-01 00:00:00','D-10','E10',5,5,1,2,1,1,20,2), (11,'GDDraft','A','2026-03-02 00:00:00','2026-03-02 00:00:00','D-11','E11',6,6,1,2,1,1,0,NULL);" &
        "INSERT INTO L_GDDRAFT (IDREF, PartnerName, PartnerAddr, CompanyName, CompanyAddr, Country, DeliveryLocation, PriceList) VALUES" &
        " (10,'Alpha','Main 1','Alpha Ltd','Main 1','EE','Tallinn','Base'), (11,'Beta','Side 2','Beta Ltd','Side 2','EE','Tartu','Base');" &
        "INSERT INTO GDDRAFTROW (ID, IDGDDraft, IDDoc, SortNo, Name, Quantity, Amount, IDGRArticle) VALUES (100,10,10,1,'bolt',4,40,7), (101,10,10,2,'nut',8,16,8), (102,11,11,1,'screw',3,9,7);" &
        "INSERT INTO GRCOMMENTTYPE (ID, Code, IsFile, Name) VALUES (1,'FILE',1,'File');" &
        "INSERT INTO GRCOMMENT (ID, SortNo, Description, CommentDate, IDGRCommentType, IDGDocument, IDSAFFile) VALUES (50,1,'scan.pdf','2026-03-01 00:00:00',1,10,900);"

    ''' <summary>
    ''' Each test gets a new TestHost seeded with Input, so inserts and deletes in one test never
    ''' reach another.
    ''' </summary>
    Private Shared Function Drafts() As TestHost
        Dim h As New TestHost()
        h.Sql(Input)
        Return h
    End Function

    ''' <summary>
    ''' Fills in the usual conversion, GDDraft to SDInvoice with no dialog and the scripted
    ''' callback, then appends the caller's pairs. Tests that pass TargetDoc, NoUI or SourceDoc
    ''' again in more expect that later value to take effect. The params are returned because
    ''' CreateDocument writes TargetID/n and ReturnID back into them.
    ''' </summary>
    Private Shared Function Create(ByVal h As TestHost, ByVal cb As ScriptedCallback, ParamArray more() As Object) As ISAFParams
        Dim p = h.Params(New Object() {"SourceDoc", "GDDraft", "TargetDoc", "SDInvoice", "NoUI", True, "CallBack", cb}.Concat(more).ToArray())
        h.Server.NewObject("GDDraft").Execute("CreateDocument", p)
        Return p
    End Function

    ''' <summary>
    ''' Filter is set before Init, so the object opens on that one draft row.
    ''' </summary>
    Private Shared Function Draft(ByVal h As TestHost, ByVal id As Integer) As ISAFObject
        Dim d = h.Server.NewObject("GDDraft")
        d.Filter = "ID=" & id
        d.Init()
        Return d
    End Function

    <Fact>
    Public Sub CreateDocumentMakesOneTargetPerAcceptedDraft()
        Dim h = Drafts()
        ' User fields that the draft or the invoice lacks are left out.
        h.Sql("INSERT INTO SAFOption VALUES (0,'GDDraft.SDInvoice','HeaderU_Fields','ExternalID, Nope'), (0,'GDDraft.SDInvoice','RowU_Fields','Nope')")
        Dim cb As New ScriptedCallback()
        ' Both drafts are in state 'A'. With ODocDate and ODocNo set to FromSourceDoc, each target
        ' takes its draft's own DocDate and SourceDocNo, so the first target gets 2026-03-01 and
        ' D-10.
        Dim p = Create(h, cb, "ID/1", 10, "ID/2", 11, "ODocDate", "FromSourceDoc", "ODocNo", "FromSourceDoc")
        Dim t1 = CInt(ParamsValue(p, "TargetID", "1")), t2 = CInt(ParamsValue(p, "TargetID", "2"))
        Assert.Empty(cb.Messages)
        Assert.NotEqual(t1, t2)
        ' ReturnID matches the second target, the one created last.
        Assert.Equal(t2, CInt(ParamsValue(p, "ReturnID")))
        ' 3 and 4 come from the SDInvoice GRDocType and GRDocSeries options, 77 from the SAFUser
        ' row of user 1, and Alpha from L_GDDRAFT copied into L_SDInvoice.
        Assert.Equal("D-10|2026-03-01 00:00:00|3|4|77|Alpha", CStr(h.Scalar("SELECT SourceDocNo||'|'||DocDate||'|'||IDGRDocType||'|'||IDGRDocSeries||'|'||IDEREmployee||'|'||PartnerName FROM GDOCUMENT JOIN L_SDInvoice ON IDREF=ID WHERE ID=" & t1)))
        ' ExternalID is copied because HeaderU_Fields names it. The unknown Nope is dropped with
        ' no message, as the empty Messages check above shows.
        Assert.Equal("D-11|E11", CStr(h.Scalar("SELECT SourceDocNo||'|'||ExternalID FROM GDOCUMENT WHERE ID=" & t2)))
        ' Draft rows 100 and 101 have SortNo 1 and 2, so the target rows come out as bolt,nut.
        ' Both IDSDInvoice and IDDoc point at the new invoice.
        Assert.Equal("bolt,nut", CStr(h.Scalar("SELECT group_concat(Name) FROM (SELECT Name FROM SDInvoiceRow WHERE IDSDInvoice=" & t1 & " AND IDDoc=" & t1 & " ORDER BY SortNo)")))
        Assert.Equal("screw", CStr(h.Scalar("SELECT group_concat(Name) FROM SDInvoiceRow WHERE IDSDInvoice=" & t2)))
        ' One GDocRel row per draft and target pair, named by module on both sides.
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM GDocRel WHERE PrevDocName='GDDraft' AND NextDocName='SDInvoice' AND ((IDPrevDoc=10 AND IDNextDoc=" & t1 & ") OR (IDPrevDoc=11 AND IDNextDoc=" & t2 & "))"))
        ' For an SDInvoice target the new ID goes in IDCreatedDoc2. The PDOrder test below finds
        ' it in IDCreatedDoc1 instead.
        Assert.Equal(CLng(t1), h.Scalar("SELECT IDCreatedDoc2 FROM L_GDDRAFT WHERE IDREF=10"))
        Assert.Equal(CLng(t2), h.Scalar("SELECT IDCreatedDoc2 FROM L_GDDRAFT WHERE IDREF=11"))
        ' Comment 50 is of the file type, and the target gets a comment carrying the same
        ' IDSAFFile 900.
        Assert.Equal(900L, h.Scalar("SELECT IDSAFFile FROM GRComment WHERE IDGDocument=" & t1))
        ' No locks and no tmpDraftDoc work tables may survive a successful run.
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SAFLock"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpDraftDoc%'"))
    End Sub

    <Fact>
    Public Sub CreateDocumentIntoAnOrderRecordsIDCreatedDoc1()
        Dim h = Drafts()
        ' The PDOrder target needs its own type and series options, its L_ table and a row table
        ' whose parent column is IDPDOrder.
        h.Sql("INSERT INTO SAFOption VALUES (0,'PDOrder','GRDocType',3), (0,'PDOrder','GRDocSeries',4); CREATE TABLE L_PDOrder (IDREF INTEGER PRIMARY KEY); " & RowTable.Replace("SDInvoiceRow (ID INTEGER PRIMARY KEY, IDSDInvoice", "PDOrderRow (ID INTEGER PRIMARY KEY, IDPDOrder"))
        Dim p = Create(h, New ScriptedCallback(), "ID/1", 11, "TargetDoc", "PDOrder")
        Assert.Equal(CLng(ParamsValue(p, "TargetID", "1")), h.Scalar("SELECT IDCreatedDoc1 FROM L_GDDRAFT WHERE IDREF=11"))
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM PDOrderRow WHERE IDPDOrder=" & CInt(ParamsValue(p, "TargetID", "1"))))
    End Sub

    ''' <summary>
    ''' Each case refuses the batch in a different way. Afterwards there must be no extra GDOCUMENT,
    ''' no new relation, no lock held by user 1, no work table and no TargetID.
    ''' </summary>
    <Theory>
    <InlineData("type", "SDInvoice - Err_DocTypeMissing")>
    <InlineData("series", "SDInvoice - Err_DocSeriesMissing")>
    <InlineData("exists", "Err_ExistsSDInvoice")>
    <InlineData("locked", "Err_DocumentLocked")>
    <InlineData("notaccepted", "Err_CreateNotAccept")>
    <InlineData("cancel", Nothing)>
    Public Sub CreateDocumentRefusalsLeaveNothingHalfMade(ByVal failure As String, ByVal message As String)
        Dim h = Drafts()
        Dim cb As New ScriptedCallback()
        Select Case failure
            ' Key='GRDocType' matches the option of every module, not only SDInvoice.
            Case "type" : h.Sql("DELETE FROM SAFOption WHERE Key='GRDocType'")
            Case "series" : h.Sql("DELETE FROM SAFOption WHERE Key='GRDocSeries'")
            ' A relation from draft 11 to some document 99 already exists. Draft 10 has no such
            ' link, yet the row-count checks below expect no target for it either.
            Case "exists" : h.Sql("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES ('GDDraft','SDInvoice',11,99)")
            ' The lock belongs to user 2, so it is still there after the run. Only locks by user 1
            ' are counted below.
            Case "locked" : h.Sql("INSERT INTO SAFLock (SAFType, RecordID, UserID) VALUES ('GDocument',11,2)")
            Case "notaccepted" : h.Sql("UPDATE GDOCUMENT SET DocState='N' WHERE ID=11")
            ' Only this case sets NoUI to False, so the callback's InputOK = False plays a
            ' cancelled dialog, and no message is expected.
            Case "cancel" : cb.InputOK = False
        End Select
        Dim ids = If(failure = "notaccepted", New Object() {"ID/1", 11}, New Object() {"ID/1", 10, "ID/2", 11})
        Dim p = Create(h, cb, ids.Concat(New Object() {"NoUI", failure <> "cancel"}).ToArray())
        ' Distinct folds a message that is reported more than once into a single entry.
        Assert.Equal(If(message Is Nothing, "", message), String.Join("|", cb.Messages.Distinct()))
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM GDOCUMENT"))
        ' Only the relation planted by the exists case may remain.
        Assert.Equal(If(failure = "exists", 1L, 0L), h.Scalar("SELECT COUNT(*) FROM GDocRel"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SAFLock WHERE UserID=1"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpDraftDoc%'"))
        Assert.Null(ParamsValue(p, "TargetID", "1"))
    End Sub

    <Fact>
    Public Sub CreateDocumentRefusesAnAnalogousInvoiceInTheNewestYear()
        Dim h = Drafts()
        ' AskDoc turns the analogous-document check on. There are two accounting years, starting
        ' 2025 and 2026. Invoice 20 is dated 2026-02-01 and shares SourceDocNo D-11 and company 6
        ' with draft 11. Draft 10 is moved into 2025.
        h.Sql("INSERT INTO SAFOption VALUES (0,'SDInvoice','AskDoc',1); UPDATE GDOCUMENT SET DocDate='2025-06-01 00:00:00' WHERE ID=10;" &
              "CREATE TABLE BRAccountingYear (ID INTEGER PRIMARY KEY, AccYearBegin DATETIME); INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2025-01-01 00:00:00'), ('2026-01-01 00:00:00');" &
              "CREATE VIEW SDInvoice AS SELECT D.* FROM L_SDInvoice L JOIN GDOCUMENT D ON L.IDREF = D.ID; INSERT INTO GDOCUMENT (ID, RefType, DocDate, SourceDocNo, IDGRCompany) VALUES (20,'SDInvoice','2026-02-01 00:00:00','D-11',6); INSERT INTO L_SDInvoice (IDREF) VALUES (20)")
        Dim cb As New ScriptedCallback()
        Create(h, cb, "ID/1", 10, "ID/2", 11, "ODocDate", "FromSourceDoc", "ODocNo", "FromSourceDoc")
        ' Exactly one message is expected, and draft 11 gets no relation.
        Assert.Equal({"AnalogousDocDisabled"}, cb.Messages.ToArray())
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM GDocRel WHERE IDPrevDoc=11"))
    End Sub

    <Fact>
    Public Sub CreateDocumentSkipsADraftNotAcceptedAmongSeveral()
        Dim h = Drafts()
        h.Sql("UPDATE GDOCUMENT SET DocState='N' WHERE ID=10")
        Dim cb As New ScriptedCallback()
        ' Draft 10 is not accepted and is reported, while draft 11 is still converted.
        Dim p = Create(h, cb, "ID/1", 10, "ID/2", 11)
        Assert.Equal({"Err_CreateNotAccept"}, cb.Messages.ToArray())
        ' TargetID/1 holds draft 11's target, so numbering follows the documents created, not the
        ' ID/n slot of each draft.
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM GDocRel WHERE IDPrevDoc=11 AND IDNextDoc=" & CInt(ParamsValue(p, "TargetID", "1"))))
        Assert.Null(ParamsValue(p, "TargetID", "2"))
    End Sub

    <Fact>
    Public Sub CreateDocumentFromReceiptsCallsTheProcedure()
        Dim h = Drafts()
        ' The stored procedure body returns three columns: 0, an empty error text and the ID list
        ' '40,41'. PromptDate NET30 is an option for user 1 and maps to GRTERMPAYMENT row 8.
        h.Sql("INSERT INTO SAFOption VALUES (0,'GDDPurchase','GRDocType',5), (0,'GDDPurchase','GRDocSeries',6), (1,'PDReceiptD.GDDPurchase','PromptDate','NET30'); INSERT INTO GRTERMPAYMENT (ID, Code) VALUES (8,'NET30');" &
              "INSERT INTO SAFProcedure VALUES ('PDReceiptD_CreateGDDPurchase', 'SELECT 0, '''', ''40,41''')")
        ' ODocDate is DocDateValue, so the target date is taken from ODocDateValue, 4 May 2026.
        Dim args = New Object() {"SourceDoc", "PDReceiptD", "TargetDoc", "GDDPurchase", "ID/1", 31, "ID/2", 32, "ODocDateValue", #5/4/2026#, "ODocDate", "DocDateValue", "IDGRTax", 3}
        Dim cb As New ScriptedCallback()
        Dim p = Create(h, cb, args)
        Dim call1 = CStr(h.Scalar("SELECT Params FROM SAFSPCall WHERE Name='PDReceiptD_CreateGDDPurchase'"))
        ' SAFSPCall records the parameter string the procedure got. The IDs are joined as 31,32,
        ' NET30 is resolved to TermPayment 8, and the date is written as 2026-05-04 00:00:00.
        Assert.Contains("IDs:31,32; SourceDocNo:CURRENT; ReferenceNo:FROMSOURCEDOC; ExchangeRate:FROMSOURCEDOC; ODocDate:; DocDate:2026-05-04 00:00:00; TermPayment:8;", call1)
        Assert.Contains("IDGRTax:3", call1)
        ' The procedure creates nothing here, so only the two seeded documents exist.
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM GDOCUMENT"))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpDraftDoc%'"))
        ' The returned list '40,41' is split into TargetID/1 and TargetID/2.
        Assert.Equal("40|41", CStr(ParamsValue(p, "TargetID", "1")) & "|" & CStr(ParamsValue(p, "TargetID", "2")))
        Assert.Empty(cb.Messages)
        ' The procedure's error text is shown, and no document is handed back.
        h.Sql("UPDATE SAFProcedure SET Body='SELECT 0, ''Err_NoReceipt'', NULL'")
        p = Create(h, cb, args)
        Assert.Equal({"Err_NoReceipt"}, cb.Messages.ToArray())
        Assert.False(p.Exists("TargetID"))
    End Sub

    <Fact>
    Public Sub AfterUpdateRunsGDocumentsAfterUpdateOnTheDraft()
        Dim h = Drafts()
        ' Draft 11 loses its rows but keeps TotalAmount 50 and a tax row. BBooking is created for
        ' the update to work against.
        h.Sql("DELETE FROM GDDRAFTROW WHERE IDGDDraft=11; UPDATE GDOCUMENT SET TotalAmount=50 WHERE ID=11; CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER); INSERT INTO GDTax (IDGDocument, Amount) VALUES (11, 9)")
        Dim p = h.Params("ID/1", 11)
        h.Server.NewObject("GDDraft").Execute("AfterUpdate", p)
        ' After AfterUpdate the tax rows are gone and the total drops from 50 to 0, since there
        ' are no rows.
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM GDTax WHERE IDGDocument=11"))
        Assert.Equal(0.0, h.Scalar("SELECT TotalAmount FROM GDOCUMENT WHERE ID=11"))
        ' The second call passes a loaded draft as DocObj instead of an ID list, and ReturnID
        ' reports that draft's ID.
        p = h.Params("DocObj", Draft(h, 10))
        h.Server.NewObject("GDDraft").Execute("AfterUpdate", p)
        Assert.Equal(10, ParamsValue(p, "ReturnID"))
    End Sub

    ''' <summary>
    ''' Each text field is set to the first three letters of its own name, so PartnerName becomes
    ''' "Par". Dates, type, series and partner are set so IsValid passes.
    ''' </summary>
    Private Shared Sub Fill(ByVal d As ISAFObject)
        For Each f In {"PartnerName", "PartnerAddr", "CompanyName", "CompanyAddr", "Country", "DeliveryLocation", "PriceList", "ExternalID", "SourceDocNo"}
            d.Field(f) = f.Substring(0, 3)
        Next
        d.Field("DocDate") = #4/1/2026#
        d.Field("DealDate") = #4/1/2026#
        d.Field("IDGRDocType") = 1
        d.Field("IDGRDocSeries") = 2
        d.Field("IDPartner") = 5
    End Sub

    <Fact>
    Public Sub SavingADraftWritesGDocumentAndReadsBackThroughTheView()
        Dim h = Drafts()
        Dim d = h.Server.NewObject("GDDraft")
        d.Init()
        d.AddNew()
        Fill(d)
        Assert.True(d.IsValid)
        Assert.True(d.Update())
        Dim id = CInt(d.Field("ID"))
        ' The header goes to GDOCUMENT and the partner fields to L_GDDRAFT. RefType, IDGRCurrency
        ' 1 and ExchangeRate 1.0 are filled in on save even though Fill never sets them.
        Assert.Equal("GDDraft|1|1.0|Par", CStr(h.Scalar("SELECT RefType||'|'||IDGRCurrency||'|'||ExchangeRate||'|'||PartnerName FROM GDOCUMENT JOIN L_GDDRAFT ON IDREF=ID WHERE ID=" & id)))
        Dim back = Draft(h, id)
        Assert.Equal(#4/1/2026#, back.Field("DocDate"))
        Assert.Equal("Par", CStr(back.Field("PartnerName")))
        ' A DocGUID is generated on save and is non-empty when read back.
        Assert.NotEqual("", CStr(back.Field("DocGUID")))
        ' With the BaseCurrency option gone, the next save is expected to fail and leave the
        ' stored Description empty.
        h.Sql("DELETE FROM SAFOption WHERE Key='BaseCurrency'")
        back.Field("Description") = "changed"
        Assert.False(back.Update())
        Assert.Equal(CObj(""), h.Scalar("SELECT Description FROM GDOCUMENT WHERE ID=" & id))
    End Sub

    <Fact>
    Public Sub IsValidRefusesCertifiedPartnerlessAndUntaxedDrafts()
        Dim h = Drafts()
        h.Sql("UPDATE GDOCUMENT SET IsCertified=1 WHERE ID=10")
        Dim d = Draft(h, 10)
        d.Field("Description") = "changed"
        Assert.False(d.Update())
        ' Attribute 37 is where these tests read the refusal text after a failed save or
        ' validation.
        Assert.Equal("Err_ChangeCertifiedDoc", CStr(d.Attributes(CType(37, ISAFObjectAttributeEnum))))
        Assert.Equal(CObj(""), h.Scalar("SELECT Description FROM GDOCUMENT WHERE ID=10"))
        d = h.Server.NewObject("GDDraft")
        d.Init()
        d.AddNew()
        Fill(d)
        d.Field("IDPartner") = Nothing
        Assert.False(d.IsValid)
        Assert.Equal("Err_PartnerIDNeeded", CStr(d.Attributes(CType(37, ISAFObjectAttributeEnum))))
        d.Field("IDPartner") = 5
        ' A tax amount with no IDGRTax is refused even with a partner set.
        d.Field("TaxAmount") = 0.4
        Assert.False(d.IsValid)
        Assert.Equal("Err_TaxAmountWithoutTaxID", CStr(d.Attributes(CType(37, ISAFObjectAttributeEnum))))
    End Sub

    <Fact>
    Public Sub DeleteRefusesCertifiedDraftsAndRemovesLooseNotes()
        Dim h = Drafts()
        ' Rows 1 and 3 are notes with no IDSAFNote, for drafts 11 and 10. Row 2 for draft 11 has
        ' note 5.
        h.Sql("UPDATE GDOCUMENT SET IsCertified=1 WHERE ID=10; CREATE TABLE SAFNoteRow (ID INTEGER PRIMARY KEY, IDGDocument INTEGER, IDSAFNote INTEGER); INSERT INTO SAFNoteRow VALUES (1,11,NULL), (2,11,5), (3,10,NULL)")
        ' Deleting a certified draft throws, with the refusal text as the message.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Draft(h, 10).Delete())
        Assert.Equal("Err_DeleteCertifiedDoc", CStr(ex.Message))
        Dim d = h.Server.NewObject("GDDraft")
        d.Init()
        d.Find("ID=11")
        Assert.True(d.Delete())
        Assert.Equal("10", CStr(h.Scalar("SELECT group_concat(ID) FROM GDOCUMENT")))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM L_GDDRAFT WHERE IDREF=11"))
        ' Only row 1 is removed. Row 2 has a note and row 3 belongs to draft 10, which is not
        ' deleted.
        Assert.Equal("2,3", CStr(h.Scalar("SELECT group_concat(ID) FROM SAFNoteRow")))
    End Sub

    <Fact>
    Public Sub DialogDateAndNumberFieldsClearEachOther()
        ' No seeded data is needed, since Notify only reads and writes the params.
        Dim h As New TestHost()
        Dim cb = CType(h.Server.NewObject("GDDraft"), ISAFCallback)
        Dim p = h.Params("DocDate", "FromSourceDoc", "DocDateValue", #5/4/2026#, "SourceDocNo", "Current", "DocNoValue", "N-5")
        ' Picking a DocDate source clears the typed date.
        Assert.True(cb.Notify(0, 0, "DocDate", p))
        Assert.Equal("", CStr(ParamsValue(p, "DocDateValue")))
        ' A value that is not a date leaves the DocDate choice alone, while a real date clears it.
        ParamsValue(p, "DocDateValue") = "abc"
        cb.Notify(0, 0, "DocDateValue", p)
        Assert.Equal("FromSourceDoc", CStr(ParamsValue(p, "DocDate")))
        ParamsValue(p, "DocDateValue") = #5/4/2026#
        cb.Notify(0, 0, "DocDateValue", p)
        Assert.Equal("", CStr(ParamsValue(p, "DocDate")))
        ' DocNoValue still holds N-5, so notifying it clears SourceDocNo, and the reverse clears
        ' DocNoValue.
        cb.Notify(0, 0, "DocNoValue", p)
        Assert.Equal("", CStr(ParamsValue(p, "SourceDocNo")))
        ParamsValue(p, "SourceDocNo") = "Current"
        cb.Notify(0, 0, "SourceDocNo", p)
        Assert.Equal("", CStr(ParamsValue(p, "DocNoValue")))
        ' A field Notify does not handle returns False.
        Assert.False(cb.Notify(0, 0, "Worker", p))
    End Sub

    Private Shared Function Rows(ByVal h As TestHost, ByVal draftID As Integer) As ISAFObject
        Dim r = h.Server.NewObject("GDDraftRow")
        r.Filter = "IDGDDraft=" & draftID
        r.Init()
        Return r
    End Function

    Private Shared Sub FillRow(ByVal r As ISAFObject)
        For Each f In {"Name", "TSDCode", "SourceDocNo", "Country", "AltUnit"}
            r.Field(f) = "x"
        Next
    End Sub

    <Fact>
    Public Sub DraftRowsAreOrderedAndNumberedOnePastTheLast()
        Dim h = Drafts()
        ' Row 100 moves to SortNo 5, so with order SortNo, ID row 101 (SortNo 2) comes first. A
        ' new row gets 5 + 1 = 6.
        h.Sql("UPDATE GDDRAFTROW SET SortNo=5 WHERE ID=100")
        Dim r = Rows(h, 10)
        Assert.Equal("SortNo, ID", CStr(r.Order))
        Assert.Equal(101, r.Field("ID"))
        r.AddNew()
        Assert.Equal(6, r.Field("SortNo"))
        r.CancelUpdate()
        Assert.True(r.Find("ID=100"))
        ' MoveRow with direction code 107 on row 100 leaves the order as 100, then 101.
        Assert.Equal(True, r.Execute("MoveRow", h.Params("OB", r, "Direction", 107)))
        Assert.Equal("100 101", CStr(h.Server.Connect.Scalar("SELECT group_concat(ID, ' ') FROM (SELECT ID FROM GDDRAFTROW WHERE IDGDDraft=10 ORDER BY SortNo, ID)")))
        ' Draft 12 has no rows, so numbering starts at 1.
        r = Rows(h, 12)
        r.AddNew()
        Assert.Equal(1, r.Field("SortNo"))
    End Sub

    <Fact>
    Public Sub DraftRowNeedsAnArticleAndTakesItsType()
        Dim h = Drafts()
        h.Sql("CREATE TABLE GRArticle (ID INTEGER PRIMARY KEY, ArticleType TEXT); INSERT INTO GRArticle VALUES (9,'S')")
        Dim r = Rows(h, 10)
        r.AddNew()
        FillRow(r)
        r.Field("IDGDDraft") = 10
        ' Without IDGRArticle both Update and IsValid fail.
        Assert.False(r.Update())
        Assert.False(r.IsValid)
        Assert.Equal("Err_ArticleIDNeeded", CStr(r.Attributes(CType(37, ISAFObjectAttributeEnum))))
        r.Field("IDGRArticle") = 9
        Assert.True(r.Update())
        ' ArticleType 'S' is taken from article 9. SortNo 3 is one past the draft's existing 1 and
        ' 2.
        Assert.Equal("S|3", CStr(h.Scalar("SELECT ArticleType||'|'||SortNo FROM GDDRAFTROW WHERE IDGRArticle=9")))
    End Sub

    ''' <summary>
    ''' Old-style relations have no names. Row 1 links order 1 to invoice 2. Row 2 points to a
    ''' missing document 999. Row 3 is already named and links 6 to 7. L_CADocument links document 3
    ''' to PDInvoice 2 and document 4 to SDInvoice 5.
    ''' </summary>
    Private Const OldLinks As String =
        "INSERT INTO GDOCUMENT (ID, RefType) VALUES (1,'PDOrder'), (2,'PDInvoice'), (3,'CADocument'), (4,'CADocument'), (5,'SDInvoice'), (6,'CADocument'), (7,'PDInvoice');" &
        "DROP TABLE GDocRel; CREATE TABLE GDocRel (ID INTEGER PRIMARY KEY, SessionID INTEGER, PrevDocName TEXT, NextDocName TEXT, IDPrevDoc INTEGER, IDNextDoc INTEGER);" &
        "INSERT INTO GDocRel VALUES (1,NULL,NULL,NULL,1,2), (2,NULL,NULL,NULL,1,999), (3,0,'CDReceipts','PDInvoice',6,7);" &
        "CREATE TABLE L_CADocument (IDRef INTEGER PRIMARY KEY, IDPDInvoice INTEGER, IDSDInvoice INTEGER); CREATE TABLE L_PDInvoice (IDRef INTEGER PRIMARY KEY); CREATE TABLE L_SDInvoice (IDRef INTEGER PRIMARY KEY);" &
        "INSERT INTO L_CADocument VALUES (3,2,NULL), (4,NULL,5), (6,NULL,NULL); INSERT INTO L_PDInvoice VALUES (2), (7); INSERT INTO L_SDInvoice VALUES (5);"

    ''' <summary>
    ''' The LastStrucChange option tells UpdateTableStruc which upgrade steps this database still
    ''' needs.
    ''' </summary>
    Private Shared Function Upgrade(ByVal lastChange As Integer) As TestHost
        Dim h As New TestHost()
        h.Sql(OldLinks & "INSERT INTO SAFOption VALUES (0,'Database','LastStrucChange'," & lastChange & ")")
        h.Server.NewObject("GDocRel").Execute("UpdateTableStruc", h.Params("Action", "Update_View"))
        Return h
    End Function

    <Fact>
    Public Sub GDocRelUpgradeBackfillsNamesAndInvoiceLinks()
        ' At 37000 relation 1 gets its names from each document's RefType, and row 2 stays NULL
        ' because 999 has no document. CADocument 3 and 4 become new relations named CDReceipts
        ' and CDConsumption, and an OPPDIRECTION column is added.
        Dim h = Upgrade(37000)
        Assert.Equal("PDOrder>PDInvoice", CStr(h.Scalar("SELECT PrevDocName||'>'||NextDocName FROM GDocRel WHERE ID=1")))
        Assert.Equal(DBNull.Value, h.Scalar("SELECT PrevDocName FROM GDocRel WHERE ID=2"))
        Assert.Equal("CDReceipts>PDInvoice:3>2,CDConsumption>SDInvoice:4>5", CStr(h.Scalar("SELECT group_concat(PrevDocName||'>'||NextDocName||':'||IDPrevDoc||'>'||IDNextDoc) FROM GDocRel WHERE ID>3")))
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM pragma_table_info('GDocRel') WHERE name='OPPDIRECTION'"))
    End Sub

    <Fact>
    Public Sub GDocRelUpgradeRunsOnlyTheStepsOlderThanTheDatabase()
        ' At 38000 the name backfill is skipped, but two new relations are still made, and
        ' document 6 gets IDPDInvoice 7 from relation 3.
        Dim h = Upgrade(38000)
        Assert.Equal(DBNull.Value, h.Scalar("SELECT PrevDocName FROM GDocRel WHERE ID=1"))
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM GDocRel WHERE ID>3"))
        Assert.Equal(7L, h.Scalar("SELECT IDPDInvoice FROM L_CADocument WHERE IDRef=6"))
        ' At 0 none of these backfills run: the three relations stay as they were and document 6
        ' keeps NULL.
        h = Upgrade(0)
        Assert.Equal(3L, h.Scalar("SELECT COUNT(*) FROM GDocRel"))
        Assert.Equal(DBNull.Value, h.Scalar("SELECT IDPDInvoice FROM L_CADocument WHERE IDRef=6"))
    End Sub

    <Fact>
    Public Sub PromptDatesAreWrittenAndReadWithTheirDocuments()
        Dim h = Drafts()
        h.Sql("INSERT INTO GDOCUMENT (ID, RefType, SourceDocNo) VALUES (20,'SDInvoice','S-20'); INSERT INTO L_SDInvoice (IDREF, PartnerName) VALUES (20,'Gamma')")
        Dim pd = h.Server.NewObject("GDPromptDate")
        pd.Init()
        pd.AddNew()
        ' A prompt date belongs to either a draft through IDGDDraft or an invoice through
        ' IDSDInvoice.
        pd.Field("IDGDDraft") = 10
        pd.Field("PromptDate") = #6/1/2026#
        pd.Field("PaidPercent") = 50
        Assert.True(pd.IsValid)
        Assert.True(pd.Update())
        pd.AddNew()
        pd.Field("IDSDInvoice") = 20
        pd.Field("PromptDate") = #7/1/2026#
        Assert.True(pd.Update())
        Dim back = h.Server.NewObject("GDPromptDate")
        back.Order = "PromptDate"
        back.Init()
        ' Ordered by PromptDate, the June row comes first and exposes draft 10's fields under the
        ' GDDRAFT prefix. The July row comes next under SDINVOICE.
        Assert.Equal("D-10", CStr(back.Field("GDDRAFT.SourceDocNo")))
        Assert.Equal("Alpha", CStr(back.Field("GDDRAFT.PartnerName")))
        back.NextRec()
        Assert.Equal("S-20|Gamma", CStr(back.Field("SDINVOICE.SourceDocNo") & "|" & back.Field("SDINVOICE.PartnerName")))
        ' Read through the draft, GDPROMPTDATE holds only draft 10's single row, with its 50
        ' percent.
        Dim dates = CType(Draft(h, 10).Field("GDPROMPTDATE"), ISAFObject)
        Assert.Equal(1, dates.Count)
        Assert.Equal(50.0, dates.Field("PaidPercent"))
    End Sub
End Class
