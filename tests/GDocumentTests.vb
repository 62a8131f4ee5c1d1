' Issue 5: GDocument's record hooks and its numbering, state, reference, certification, check and
' explanation jobs, driven as the host drives them (NewObject, then the record members or Execute).
Imports System.Runtime.InteropServices

''' <summary>
''' Every test builds a fresh TestHost, seeds rows with raw SQL, drives GDocument the way the host
''' does (NewObject, then Execute or the record members), and then reads the database back with
''' scalar queries to check what the job wrote.
''' </summary>
Public Class GDocumentTests
    ''' <summary>A document row with the columns the jobs read set (the database gives them defaults); more = "Col=value, ...".</summary>
    Private Shared Sub AddDoc(ByVal h As TestHost, ByVal id As Integer, ByVal refType As String, Optional ByVal more As String = "")
        ' Both date columns get the same day, which lies inside the period that Series gives a
        ' series. Documents therefore count as current-period documents unless a test moves
        ' DocDate or DealDate.
        h.Sql("INSERT INTO GDocument (ID, RefType, DocName, DocNo, DocDate, DealDate, IDGRDocSeries, IDPartner, IDPartnerBAcc, SourceDocNo, ReferenceNo, DocState, DealState, BookState, IsCertified) " &
              "VALUES (" & id & ", '" & refType & "', '', 0, '2025-03-14 00:00:00', '2025-03-14 00:00:00', 0, 0, 0, '', '', '', '', '', 0)")
        ' The extra columns go in as a second UPDATE. `more` must be a valid SET list such as
        ' "DocNo=1, DealState='P'". An empty string skips the update and leaves the inserted
        ' values.
        If more <> "" Then h.Sql("UPDATE GDocument SET " & more & " WHERE ID=" & id)
    End Sub

    ''' <summary>The object standing on that record, as the host hands it over in DocObj.</summary>
    Private Shared Function Rec(ByVal h As TestHost, ByVal name As String, ByVal id As Integer) As ISAFObject
        Dim o = h.Server.NewObject(name)
        ' The filter is set before Init, so the object opens already positioned on that one row,
        ' the way a record hook or a DocObj parameter receives it.
        o.Filter = "ID=" & id
        o.Init()
        Return o
    End Function

    Private Shared Function Col(ByVal h As TestHost, ByVal column As String, ByVal id As Integer) As String
        ' Every column comes back as text through Str. A numeric DocNo is compared as "21" and a
        ' NULL as "", so one assertion style serves all columns.
        Return Str(h.Scalar("SELECT " & column & " FROM GDocument WHERE ID=" & id))
    End Function

    Private Shared Function Str(ByVal v As Object) As String
        ' Nothing (no row) and DBNull (NULL column) both become "". A missing scalar and an empty
        ' column therefore look the same to the assertions.
        Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
    End Function

    Private Shared Sub Series(ByVal h As TestHost, ByVal id As Integer, ByVal more As String)
        ' The series period covers the whole year of AddDoc's default dates, and every counter and
        ' BeginNum start at 0. Code is "S" plus the id unless the test overrides it.
        h.Sql("INSERT INTO GRDocSeries (ID, Code, Formula, BeginPeriod, EndPeriod, BeginNum, DLastNoNow, DLastNoPrev, DLastNoNext) VALUES (" & id & ", 'S" & id & "', '', '2025-01-01 00:00:00', '2025-12-31 00:00:00', 0, 0, 0, 0)")
        ' Unlike AddDoc, this update always runs, so each caller must pass a non-empty SET list.
        h.Sql("UPDATE GRDocSeries SET " & more & " WHERE ID=" & id)
    End Sub

    <Fact>
    Public Sub RecordHooksTakeTheParentsTypeAndKeepCertifiedDocuments()
        Dim h As New TestHost()
        Dim d = h.Server.NewObject("GDocument")
        ' The parent is attached before Init and RefType is never set on the new row. The later
        ' assertion shows the save takes the type from the parent object's name, "SDInvoice".
        d.Parent = h.Server.NewObject("SDInvoice")
        d.Init()
        d.AddNew()
        d.Field("DocNo") = 7
        Assert.True(d.Update())
        Assert.Equal("SDInvoice", Str(h.Scalar("SELECT RefType FROM GDocument WHERE DocNo=7")))

        AddDoc(h, 5, "SDInvoice", "IsCertified=1")
        AddDoc(h, 6, "SDInvoice")
        ' Document 5 is certified, so Delete must throw with the message key, while uncertified 6
        ' deletes normally. The count of 1 afterwards proves the refused row stayed.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Rec(h, "GDocument", 5).Delete())
        Assert.Contains("Err_DeleteCertifiedDoc", ex.Message)
        Assert.True(Rec(h, "GDocument", 6).Delete())
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM GDocument WHERE ID IN (5, 6)"))
    End Sub

    <Fact>
    Public Sub AssigningNothingToDocumentClearsTheLink()
        Dim h As New TestHost()
        AddDoc(h, 5, "SDInvoice")
        Dim d = Rec(h, "GDocument", 5)
        ' Setting DOCUMENT to Nothing must still let Update succeed. RefType keeps its stored
        ' value, so clearing the link does not wipe the type.
        d.Field("DOCUMENT") = Nothing
        Assert.True(d.Update())
        Assert.Equal("SDInvoice", Col(h, "RefType", 5))
    End Sub

    <Fact>
    Public Sub SetStateWritesTheFirstLetterSkipsDraftsAndLogsAudited()
        Dim h As New TestHost()
        ' The two empty-state order rows of document 5 show whether the new state reaches a
        ' document's rows. The Audit option for Document/SDOrder is what makes a state change of
        ' that type produce a log row.
        h.Sql("CREATE TABLE SDOrderRow (ID INTEGER PRIMARY KEY, IDDoc INTEGER, DocState TEXT); INSERT INTO SDOrderRow (IDDoc, DocState) VALUES (5, ''), (5, '');" &
              "INSERT INTO SAFOption VALUES (0, 'Audit', 'Document/SDOrder', 4)")
        AddDoc(h, 5, "SDOrder", "SourceDocNo='SO-5'")
        AddDoc(h, 6, "GDDraft")
        AddDoc(h, 7, "PDOrder")
        ' Several documents go in as numbered ID/n keys, and the state is given as a word.
        ' Lower-case "finished" must be stored as its upper-case first letter "F".
        Dim p = h.Params("ID/1", 5, "ID/2", 6, "ID/3", 7, "State", "finished")
        Assert.Equal(True, h.Server.NewObject("GDocument").Execute("SetState", p))
        Assert.Equal("F", Col(h, "DocState", 5))
        ' Document 6 is a GDDraft, and SetState skips it, so its state stays empty.
        Assert.Equal("", Col(h, "DocState", 6))
        Assert.Equal("F", Col(h, "DocState", 7))
        ' Both rows of document 5 got "F", so the state was copied to the order's rows as well as
        ' to its GDocument row.
        Assert.Equal(2L, h.Scalar("SELECT COUNT(*) FROM SDOrderRow WHERE DocState='F'"))
        ' ReturnID holds 5, the first ID passed, not the last one processed.
        Assert.Equal(5, ParamsValue(p, "ReturnID"))
        ' Exactly one log row exists, for the audited SDOrder. It carries the old state "" and the
        ' new "F" in the description and SourceDocNo SO-5 as the name. PDOrder 7 changed too but
        ' left no log row.
        Assert.Equal("SDOrder|5|Document state changed: """" -> ""F""|SO-5", Str(h.Scalar("SELECT group_concat(ObjectType || '|' || RecordID || '|' || Description || '|' || Name) FROM SAFLog")))

        ' SetStateToEmpty takes no State parameter. It clears document 5 and also clears the "F"
        ' on its rows.
        h.Server.NewObject("GDocument").Execute("SetStateToEmpty", h.Params("ID/1", 5))
        Assert.Equal("", Col(h, "DocState", 5))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM SDOrderRow WHERE DocState='F'"))
        AddDoc(h, 8, "PDOrder")
        ' SetStateToFinished also needs only the IDs and writes "F".
        h.Server.NewObject("GDocument").Execute("SetStateToFinished", h.Params("ID/1", 8))
        Assert.Equal("F", Col(h, "DocState", 8))
    End Sub

    <Fact>
    Public Sub SetStateLeavesAFailureInTheErrorDescription()
        Dim h As New TestHost()
        ' The voucher module's tables are missing, so reading the voucher fails.
        AddDoc(h, 5, "VDVoucher")
        Dim g = h.Server.NewObject("GDocument")
        ' A failure does not throw out of Execute. Execute returns Nothing, and attribute 37 of
        ' the same object carries a text that names the document type it failed on.
        Assert.Null(g.Execute("SetState", h.Params("ID/1", 5, "State", "F")))
        Assert.Contains("VDVoucher", CStr(g.Attributes(CType(37, ISAFObjectAttributeEnum))))
    End Sub

    <Fact>
    Public Sub SetStateOfAVoucherFinishesTheSettledSourceInvoices()
        Dim h As New TestHost()
        ' The sales module's GetBalance says an invoice with TotalAmount 0 is settled.
        h.Sql("INSERT INTO SAFProcedure VALUES ('SDInvoice.GetBalance', 'SELECT TotalAmount = 0 FROM GDocument WHERE ID = $1');" &
              "CREATE TABLE L_VDVoucher (IDRef INTEGER PRIMARY KEY, IsOutgo INTEGER, StateReferenceNo TEXT);" &
              "CREATE VIEW VDVoucher AS SELECT * FROM L_VDVoucher INNER JOIN GDocument ON L_VDVoucher.IDRef = GDocument.ID;" &
              "CREATE TABLE VDVoucherRow (ID INTEGER PRIMARY KEY, IDVDVoucher INTEGER, IDSourceDoc INTEGER);" &
              "INSERT INTO L_VDVoucher VALUES (10, 0, ''); INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc) VALUES (10, 11), (10, 12), (10, 13), (10, 10)")
        AddDoc(h, 10, "VDVoucher", "DocState='H'")
        AddDoc(h, 11, "SDInvoice", "TotalAmount=0")
        AddDoc(h, 12, "SDInvoice", "TotalAmount=50")
        AddDoc(h, 13, "SDInvoice", "TotalAmount=50, DocState='F'")
        ' Finishing the voucher walks its source documents. Settled invoice 11 (total 0) becomes
        ' "F". Open invoice 12 (total 50) stays "". Invoice 13 was already "F". The
        ' self-referencing row does not stop the run.
        h.Server.NewObject("GDocument").Execute("SetState", h.Params("ID/1", 10, "State", "F"))
        Assert.Equal("F", Col(h, "DocState", 10))
        Assert.Equal("F", Col(h, "DocState", 11))
        Assert.Equal("", Col(h, "DocState", 12))
        Assert.Equal("F", Col(h, "DocState", 13))
    End Sub

    <Fact>
    Public Sub WriteDocNoTakesTheCounterOfTheDocumentsPeriod()
        Dim h As New TestHost()
        ' Series 1 starts numbering at 100 and has counter 7 for the previous period. Its current
        ' and next counters are 0.
        Series(h, 1, "BeginNum=100, DLastNoPrev=7")
        AddDoc(h, 5, "SDInvoice", "IDGRDocSeries=1")
        AddDoc(h, 6, "SDInvoice", "IDGRDocSeries=1")
        AddDoc(h, 7, "SDInvoice", "IDGRDocSeries=1, DocDate='2024-06-01 00:00:00'")
        AddDoc(h, 8, "SDInvoice", "IDGRDocSeries=1, DocDate='2026-02-01 00:00:00'")
        Dim g = h.Server.NewObject("GDocument")
        ' Each document is handed over as DocObj, the way the host passes a record. Every call
        ' must return True.
        For Each id In {5, 6, 7, 8}
            Assert.Equal(True, g.Execute("WriteDocNo", h.Params("DocObj", Rec(h, "GDocument", id))))
        Next
        ' Documents 5 and 6 fall in the period: the current counter is 0, so numbering starts at
        ' BeginNum and gives 100, then 101. Document 7 lies before the period and takes the
        ' previous counter 7+1=8. Document 8 lies after it, and the next counter 0 starts again at
        ' 100.
        Assert.Equal("100,101,8,100", Str(h.Scalar("SELECT group_concat(DocNo) FROM (SELECT DocNo FROM GDocument ORDER BY ID)")))
        ' Each counter ends at the last number it handed out: current 101, previous 8, next 100.
        Assert.Equal("101|8|100", Str(h.Scalar("SELECT DLastNoNow || '|' || DLastNoPrev || '|' || DLastNoNext FROM GRDocSeries")))
    End Sub

    <Fact>
    Public Sub WriteDocNoWithoutSeriesPeriodUsesTheFiscalYears()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE BRAccountingYear (ID INTEGER PRIMARY KEY, AccYearBegin DATETIME); INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2024-01-01 00:00:00'), ('2025-01-01 00:00:00')")
        ' Both period bounds sit on the zero date, so the series has no period of its own. DocNo's
        ' counter is then chosen by the accounting years in BRAccountingYear.
        Series(h, 1, "BeginPeriod='1899-12-30 00:00:00', EndPeriod='1899-12-30 00:00:00', DLastNoNow=20, DLastNoPrev=30")
        AddDoc(h, 5, "SDInvoice", "IDGRDocSeries=1, DocDate='2025-01-01 00:00:00'")
        AddDoc(h, 6, "SDInvoice", "IDGRDocSeries=1, DocDate='2023-06-01 00:00:00'")
        Dim g = h.Server.NewObject("GDocument")
        g.Execute("WriteDocNo", h.Params("DocObj", Rec(h, "GDocument", 5)))
        g.Execute("WriteDocNo", h.Params("DocObj", Rec(h, "GDocument", 6)))
        ' Document 5 falls in the latest accounting year, so it uses the current counter: 20+1=21.
        Assert.Equal("21", Col(h, "DocNo", 5))
        ' Document 6 lies before both accounting years, so it uses the previous counter: 30+1=31.
        Assert.Equal("31", Col(h, "DocNo", 6))
    End Sub

    <Fact>
    Public Sub WriteSourceDocNoRunsTheSeriesFormula()
        Dim h As New TestHost()
        ' The formula is a VB expression over DocOB and reaches the series through
        ' DocOB!GRDocSeries. With code INV, DocNo 42 formatted "0000" and the default DocDate's
        ' year, it must yield "INV-INV/0042/2025".
        Series(h, 1, "Code='INV', Formula='""INV-"" & DocOB!GRDocSeries!Code & ""/"" & Format(DocOB!DocNo, ""0000"") & ""/"" & Year(DocOB!DocDate)'")
        AddDoc(h, 5, "SDInvoice", "IDGRDocSeries=1, DocNo=42")
        Dim g = h.Server.NewObject("GDocument")
        g.Execute("WriteSourceDocNo", h.Params("DocObj", Rec(h, "GDocument", 5)))
        Assert.Equal("INV-INV/0042/2025", Col(h, "SourceDocNo", 5))

        h.Sql("UPDATE GDocument SET DocNo=43")
        ' With NoWrite the freshly computed number (now with DocNo 43) comes back in the
        ' SourceDocNo parameter. The stored value stays at the 0042 text.
        Dim p = h.Params("DocObj", Rec(h, "GDocument", 5), "NoWrite", True)
        g.Execute("WriteSourceDocNo", p)
        Assert.Equal("INV-INV/0043/2025", Str(ParamsValue(p, "SourceDocNo")))
        Assert.Equal("INV-INV/0042/2025", Col(h, "SourceDocNo", 5))

        ' A formula that cannot be evaluated neither throws out of Execute nor overwrites the
        ' stored SourceDocNo.
        h.Sql("UPDATE GRDocSeries SET Formula='""X"" &'")
        g.Execute("WriteSourceDocNo", h.Params("DocObj", Rec(h, "GDocument", 5)))
        Assert.Equal("INV-INV/0042/2025", Col(h, "SourceDocNo", 5))
    End Sub
    <Fact>
    Public Sub WriteReferenceNoTakesThePartnersOrTheBankAccountsNumber()
        Dim h As New TestHost()
        ' Company 1 has its own two reference numbers and no bank accounts. Company 2 has none of
        ' its own and three accounts: plain, default, and shown in reports.
        h.Sql("CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, ReferenceNo TEXT, ReferenceNoS TEXT);" &
              "CREATE TABLE GRBankAccount (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, ReferenceNo TEXT, IsDefault INTEGER, ShowInReport INTEGER);" &
              "INSERT INTO GRCompany VALUES (1, 'A', 'A', 'RP-1', 'RS-1'), (2, 'B', 'B', '', '');" &
              "INSERT INTO GRBankAccount VALUES (3, 2, 'B-3', 0, 0), (4, 2, 'B-4', 1, 0), (5, 2, 'B-5', 0, 1)")
        AddDoc(h, 5, "SDInvoice", "IDPartner=1")
        AddDoc(h, 6, "PDInvoice", "IDPartner=1")
        AddDoc(h, 7, "PDOrder", "IDPartner=2")
        AddDoc(h, 8, "SDOrder", "IDPartner=2, IDPartnerBAcc=3")
        Dim g = h.Server.NewObject("GDocument")
        For Each id In {5, 6, 7, 8}
            g.Execute("WriteReferenceNo", h.Params("DocObj", Rec(h, "GDocument", id)))
        Next
        ' Sales invoice 5 takes ReferenceNoS and purchase invoice 6 takes ReferenceNo. Order 7 of
        ' company 2 falls back to the default account B-4 rather than the report one. Order 8
        ' names account 3 directly and gets B-3.
        Assert.Equal("RS-1,RP-1,B-4,B-3", Str(h.Scalar("SELECT group_concat(ReferenceNo) FROM (SELECT ReferenceNo FROM GDocument ORDER BY ID)")))
    End Sub

    <Fact>
    Public Sub WriteReferenceNoRunsTheOptionScriptAndAddsTheCheckDigit()
        Dim h As New TestHost()
        ' For BDBookingO the reference number comes from a script option that is evaluated over
        ' DocOB. Here the script is just DocNo.
        h.Sql("INSERT INTO SAFOption VALUES (0, 'ReferenceNo', 'BDBookingO', 'DocOB!DocNo')")
        AddDoc(h, 5, "BDBookingO", "DocNo=123")
        AddDoc(h, 6, "GUDocument", "DocNo=77, ReferenceNo='OLD'")
        Dim g = h.Server.NewObject("GDocument")
        g.Execute("WriteReferenceNo", h.Params("DocObj", Rec(h, "GDocument", 5)))
        ' The expected check digits fit weights 7, 3, 1 taken from the right. For 123:
        ' 3·7+2·3+1·1=28, and up to 30 gives 2. For 4205: 5·7+0·3+2·1+4·7=65, and up to 70 gives
        ' 5.
        Assert.Equal("1232", Col(h, "ReferenceNo", 5))
        h.Sql("UPDATE GDocument SET DocNo=4205 WHERE ID=5")
        Dim p = h.Params("DocObj", Rec(h, "GDocument", 5), "NoWrite", True)
        g.Execute("WriteReferenceNo", p)
        Assert.Equal("42055", Str(ParamsValue(p, "ReferenceNo")))
        Assert.Equal("1232", Col(h, "ReferenceNo", 5))
        ' GUDocument has no partner and no script option, so its stored "OLD" reference survives
        ' the call.
        g.Execute("WriteReferenceNo", h.Params("DocObj", Rec(h, "GDocument", 6)))
        Assert.Equal("OLD", Col(h, "ReferenceNo", 6))
    End Sub

    <Fact>
    Public Sub WriteStateReferenceNoBuildsTheNumberFromTheTemplate()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT);  INSERT INTO GRCompany VALUES (1, 'ACME', 'Acme');" &
              "CREATE TABLE L_VDVoucher (IDRef INTEGER PRIMARY KEY, IsOutgo INTEGER, StateReferenceNo TEXT); INSERT INTO L_VDVoucher VALUES (10, 0, ''), (20, 0, 'KEEP');" &
              "CREATE TABLE VDVoucherRow (ID INTEGER PRIMARY KEY, IDVDVoucher INTEGER, IDSourceDoc INTEGER); INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc) VALUES (10, 5), (20, 5);" &
              "INSERT INTO SAFOption VALUES (0, 'ReferenceNo', 'StateReferenceNo', ' ''RF-'' + SourceDocNo + PARTNER.Code + DocDate + TotalAmount ')")
        AddDoc(h, 5, "SDInvoice", "SourceDocNo='INV7/', IDPartner=1, TotalAmount=12.5")
        AddDoc(h, 10, "VDVoucher")
        AddDoc(h, 20, "VDVoucher")
        Dim g = h.Server.NewObject("GDocument")
        ' The number is built from the voucher's source document, invoice 5, found through its
        ' voucher row.
        g.Execute("WriteStateReferenceNo", h.Params("DocObj", Rec(h, "GDocument", 10), "IsNotCommentDate", True))
        g.Execute("WriteStateReferenceNo", h.Params("DocObj", Rec(h, "GDocument", 20), "IsNotCommentDate", True))
        ' Voucher 10 gets "RF-", then SourceDocNo "INV7/", the partner code, DocDate as DDMMYY and
        ' TotalAmount with two decimals (12.5 shown as 12.50). Voucher 20 already had "KEEP" and
        ' is left alone.
        Assert.Equal("RF-INV7/ACME14032512.50|KEEP", Str(h.Scalar("SELECT group_concat(StateReferenceNo, '|') FROM L_VDVoucher")))
        Dim p = h.Params("DocObj", Rec(h, "GDocument", 10), "NoWrite", True, "IsNotCommentDate", True)
        ' The stored value is cleared before the NoWrite call, so the empty result below proves
        ' nothing was written.
        h.Sql("UPDATE L_VDVoucher SET StateReferenceNo='' WHERE IDRef=10")
        g.Execute("WriteStateReferenceNo", p)
        Assert.Equal("RF-INV7/ACME14032512.50", Str(ParamsValue(p, "StateReferenceNo")))
        Assert.Equal("", Str(h.Scalar("SELECT StateReferenceNo FROM L_VDVoucher WHERE IDRef=10")))
    End Sub

    <Fact>
    Public Sub ChangeDocNumbersRenumbersEachSeriesInThePeriod()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE BRAccountingYear (ID INTEGER PRIMARY KEY, AccYearBegin DATETIME);" &
              "CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER, DocNo INTEGER); INSERT INTO BBooking (IDDoc, DocNo) VALUES (5, 0), (8, 0), (9, 0)")
        Series(h, 1, "BeginNum=100")
        Series(h, 2, "DLastNoNow=57")
        AddDoc(h, 5, "SDInvoice", "IDGRDocSeries=1, DocNo=9")
        AddDoc(h, 6, "SDInvoice", "IDGRDocSeries=1, DocNo=3, DealDate='2025-05-01 00:00:00'")
        AddDoc(h, 7, "SDInvoice", "IDGRDocSeries=1, DocNo=4, DealDate='2026-05-01 00:00:00'")
        AddDoc(h, 8, "PDInvoice", "IDGRDocSeries=2, DocNo=1")
        AddDoc(h, 9, "PDInvoice", "IDGRDocSeries=2, DocNo=2, DealDate='2024-05-01 00:00:00'")
        Dim cb As New ScriptedCallback()
        Dim g = h.Server.NewObject("GDocument")
        ' With no BeginDate the job changes nothing: all five numbers stay as stored.
        g.Execute("ChangeDocNumbers", h.Params("EndDate", #2025-12-31#, "CallBack", cb))
        Assert.Equal("9,3,4,1,2", Str(h.Scalar("SELECT group_concat(DocNo) FROM (SELECT DocNo FROM GDocument ORDER BY ID)")))
        g.Execute("ChangeDocNumbers", h.Params("BeginDate", #2025-01-01#, "EndDate", #2025-12-31#, "CallBack", cb))
        ' Series 1 renumbers its in-year documents from BeginNum in DealDate order: 5 becomes 100
        ' and 6 becomes 101, while next-year 7 keeps 4. Series 2 continues after its counter 57:
        ' in-year 8 becomes 58 and prior-year 9 keeps 2.
        Assert.Equal("100,101,4,58,2", Str(h.Scalar("SELECT group_concat(DocNo) FROM (SELECT DocNo FROM GDocument ORDER BY ID)")))
        ' Bookings take their document's new number (5→100, 8→58). Document 9 was not renumbered,
        ' so its booking stays 0.
        Assert.Equal("100,58,0", Str(h.Scalar("SELECT group_concat(DocNo) FROM (SELECT DocNo FROM BBooking ORDER BY ID)")))
        ' Each series' current counter ends at its last assigned number, 101 and 58.
        Assert.Equal("101|58", Str(h.Scalar("SELECT group_concat(DLastNoNow, '|') FROM GRDocSeries")))
        g.Execute("ChangeDocNumbers", h.Params("BeginDate", #2025-03-14#))
        ' With only a BeginDate and no callback, renumbering runs on past the year end. Documents
        ' 6 and 7 continue after counter 101 as 102 and 103, while 5 keeps 100 and series 2 is
        ' untouched.
        Assert.Equal("100,102,103,58,2", Str(h.Scalar("SELECT group_concat(DocNo) FROM (SELECT DocNo FROM GDocument ORDER BY ID)")))
    End Sub

    <Fact>
    Public Sub ChangeDocNumbersNumbersByDealDateAndTellsAFailure()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE BRAccountingYear (ID INTEGER PRIMARY KEY, AccYearBegin DATETIME);" &
              "CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER, DocNo INTEGER)")
        Series(h, 1, "BeginNum=1")
        AddDoc(h, 5, "SDInvoice", "IDGRDocSeries=1, DocNo=1, DealDate='2025-06-01 00:00:00'")
        AddDoc(h, 6, "SDInvoice", "IDGRDocSeries=1, DocNo=2, DealDate='2025-02-01 00:00:00'")
        Dim cb As New ScriptedCallback()
        Dim g = h.Server.NewObject("GDocument")
        g.Execute("ChangeDocNumbers", h.Params("BeginDate", #2025-01-01#, "EndDate", #2025-12-31#, "CallBack", cb))
        ' Numbers follow DealDate, not the old DocNo or the ID. Document 6 has the earlier deal
        ' date and becomes 1, document 5 becomes 2.
        Assert.Equal("2,1", Str(h.Scalar("SELECT group_concat(DocNo) FROM (SELECT DocNo FROM GDocument ORDER BY ID)")))
        Assert.Empty(cb.Messages)
        ' Without the bookings table the renumbering stops after the documents, and the caller is told.
        h.Sql("DROP TABLE BBooking")
        ' The error from the missing bookings table is not swallowed: it reaches the caller with
        ' the table name in its message.
        Assert.Contains("BBooking", Assert.ThrowsAny(Of Exception)(Function() g.Execute("ChangeDocNumbers", h.Params("BeginDate", #2025-01-01#, "EndDate", #2025-12-31#, "CallBack", cb))).Message)
    End Sub

    <Fact>
    Public Sub CheckDeleteNamesTheLinkedDocuments()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE L_SDConsignmD (IDRef INTEGER PRIMARY KEY, IDSDOrder INTEGER, IDSDInvoice INTEGER);" &
              "CREATE VIEW SDConsignmD AS SELECT * FROM L_SDConsignmD INNER JOIN GDocument ON L_SDConsignmD.IDRef = GDocument.ID;" &
              "CREATE TABLE L_PDReceiptD (IDRef INTEGER PRIMARY KEY, IDPDOrder INTEGER, IDPDInvoice INTEGER);" &
              "CREATE VIEW PDReceiptD AS SELECT * FROM L_PDReceiptD INNER JOIN GDocument ON L_PDReceiptD.IDRef = GDocument.ID;" &
              "INSERT INTO L_SDConsignmD VALUES (6, 5, 7); INSERT INTO L_PDReceiptD VALUES (9, 8, 0)")
        AddDoc(h, 5, "SDOrder") : AddDoc(h, 6, "SDConsignmD") : AddDoc(h, 7, "SDInvoice")
        AddDoc(h, 8, "PDOrder") : AddDoc(h, 9, "PDReceiptD") : AddDoc(h, 10, "PDInvoice") : AddDoc(h, 11, "VDVoucher")
        Dim g = h.Server.NewObject("GDocument")
        Dim said = Function(id As Integer) Str(g.Execute("CheckDelete", h.Params("ID/1", id)))
        ' Each document names the types of the documents linked to it on the other side. An id of
        ' 0 adds nothing, so invoice 10 and voucher 11, which have no links, return "".
        Assert.Equal("Err_ExistsLinkedDoc: SDConsignmD", said(5))
        Assert.Equal("Err_ExistsLinkedDoc: SDOrder, SDInvoice", said(6))
        Assert.Equal("Err_ExistsLinkedDoc: SDConsignmD", said(7))
        Assert.Equal("Err_ExistsLinkedDoc: PDReceiptD", said(8))
        Assert.Equal("Err_ExistsLinkedDoc: PDOrder", said(9))
        Assert.Equal("", said(10))
        Assert.Equal("", said(11))
    End Sub

    <Fact>
    Public Sub CertifyDocCertifiesNumberedDocumentsOfAllowedTypes()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER, DocNo INTEGER);" &
              "INSERT INTO SAFOption VALUES (0, 'Access', 'DOCUMENT/PDInvoice', 0), (0, 'Audit', 'Document/SDInvoice', 4)")
        AddDoc(h, 5, "SDInvoice", "DocNo=1, SourceDocNo='S1'")
        AddDoc(h, 6, "SDInvoice", "DocNo=0")
        AddDoc(h, 7, "PDInvoice", "DocNo=2")
        AddDoc(h, 8, "SDInvoice", "DocNo=3, BookState='BE'")
        ' Document 5 is numbered with every state empty. 6 has no number, 7 is of the refused
        ' type, and 8 and 9 have a BookState or a DealState set.
        AddDoc(h, 9, "SDInvoice", "DocNo=4, DealState='P'")
        ' A document made through AddNew starts with its text fields empty, so it is certified too.
        Dim d = h.Server.NewObject("GDocument")
        ' The filter 0=1 opens an empty set, so AddNew starts a fresh row. The record hook, not
        ' this code, supplies the other columns.
        d.Filter = "0=1" : d.Init() : d.AddNew()
        d.Field("RefType") = "SDInvoice" : d.Field("DocNo") = 6 : d.Field("DocDate") = #3/14/2025#
        Assert.True(d.Update())
        Dim cb As New ScriptedCallback With {.Answer = SAFMsgBoxResult.Cancel}
        Dim g = h.Server.NewObject("GDocument")
        ' When the callback answers Cancel to the confirmation, the job certifies nothing.
        g.Execute("CertifyDoc", h.Params("ID/1", 5, "CallBack", cb))
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM GDocument WHERE IsCertified=1"))
        cb.Answer = SAFMsgBoxResult.OK
        Dim p = h.Params("ID/1", 5, "ID/2", 6, "ID/3", 7, "ID/4", 8, "ID/5", 9, "ID/6", d.Field("ID"), "CallBack", cb)
        g.Execute("CertifyDoc", p)
        ' Only numbered document 5 and the new row are certified. The unnumbered document, the
        ' refused type and the documents with BookState or DealState set all stay uncertified.
        Assert.Equal("5," & CStr(d.Field("ID")), Str(h.Scalar("SELECT group_concat(ID) FROM GDocument WHERE IsCertified=1")))
        ' The refusal for the PDInvoice type reaches the user as the type name joined to the
        ' message key.
        Assert.Equal("PDInvoiceErr_CanNotCertify", cb.Messages.Last())
        ' The log row records type, record, description, SourceDocNo as the name, and user 1.
        Assert.Equal("SDInvoice|5|Document certified|S1|1", Str(h.Scalar("SELECT group_concat(SAFType || '|' || RecID || '|' || Description || '|' || Name || '|' || IDSAFUser) FROM SAFLog WHERE RecID=5")))
        Assert.Equal(5, ParamsValue(p, "ReturnID"))
        ' The temporary ID tables the job uses are gone afterwards.
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpDIDs%'"))
    End Sub

    <Fact>
    Public Sub CertifyDocLogsADocumentOnceAndTellsAFailure()
        Dim h As New TestHost()
        ' Document 5 has two bookings, so a naive join would log it twice.
        h.Sql("CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER, DocNo INTEGER); INSERT INTO BBooking (IDDoc) VALUES (5), (5);" &
              "INSERT INTO SAFOption VALUES (0, 'Audit', 'Document/SDInvoice', 4)")
        AddDoc(h, 5, "SDInvoice", "DocNo=1")
        AddDoc(h, 6, "SDInvoice", "DocNo=2")
        Dim cb As New ScriptedCallback With {.Answer = SAFMsgBoxResult.OK}
        Dim g = h.Server.NewObject("GDocument")
        g.Execute("CertifyDoc", h.Params("ID/1", 5, "CallBack", cb))
        ' One log row for document 5 despite its two bookings.
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM SAFLog WHERE RecID=5"))
        ' Without the bookings table nothing is certified, and the user is told why.
        h.Sql("DROP TABLE BBooking")
        g.Execute("CertifyDoc", h.Params("ID/1", 6, "CallBack", cb))
        ' A failure inside the job rolls nothing forward: document 6 stays uncertified.
        Assert.Equal("0", Col(h, "IsCertified", 6))
        Assert.Contains("BBooking", cb.Messages.Last())
    End Sub

    ''' <summary>A sales invoice as its own module keeps it (L_SDInvoice beside GDocument), standing on record id.</summary>
    Private Shared Function Invoice(ByVal h As TestHost, ByVal id As Integer, ByVal more As String) As ISAFObject
        ' IF NOT EXISTS lets one test call Invoice several times, and each call adds that id's row
        ' beside its GDocument row.
        h.Sql("CREATE TABLE IF NOT EXISTS L_SDInvoice (IDRef INTEGER PRIMARY KEY, Note TEXT); INSERT INTO L_SDInvoice VALUES (" & id & ", '')")
        AddDoc(h, id, "SDInvoice", more)
        ' The record is opened as an SDInvoice object, not a GDocument, so DocUpdate sees the
        ' module's own object as the host would pass it.
        Return Rec(h, "SDInvoice", id)
    End Function

    <Fact>
    Public Sub DocUpdateGivesAGoodDocumentItsDefaults()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE GRCurValue (ID INTEGER PRIMARY KEY, IDGRCurrency INTEGER, ChangeDate DATETIME, ConversionRate REAL);" &
              "INSERT INTO GRCurValue (IDGRCurrency, ChangeDate, ConversionRate) VALUES (2, '2025-01-01 00:00:00', 1.25);" &
              "INSERT INTO SAFOption VALUES (0, 'GRCurrency', 'BaseCurrency', 1), (0, 'GRCurrency', 'RefCurrency', 2), (1, 'SDInvoice', 'GRDocType', 4), (0, 'SDInvoice', 'GRDocSeries', 9), (0, 'SDInvoice', 'GRDocSeriesP', 8)")
        Dim doc = Invoice(h, 5, "IDGRDocType=0, IDGRCurrency=0, ExchangeRate=0, ExchangeRateRef=0")
        Assert.Equal(True, h.Server.NewObject("GDocument").Execute("DocUpdate", h.Params("DocObj", doc)))
        ' The zeros are filled: type 4 and series 9 from the options, the base currency 1 with
        ' exchange rate 1, and the reference rate 1.25 looked up for currency 2.
        Assert.Equal("4|9|1|1|1.25", String.Join("|", {"IDGRDocType", "IDGRDocSeries", "IDGRCurrency", "ExchangeRate", "ExchangeRateRef"}.Select(Function(f) CStr(doc.Field(f)))))
        doc = Invoice(h, 6, "IDGRDocType=3, IDGRCurrency=2, ExchangeRate=0, ExchangeRateRef=0, DealState='p'")
        Assert.Equal(True, h.Server.NewObject("GDocument").Execute("DocUpdate", h.Params("DocObj", doc)))
        ' DealState 'p' makes the series come from GRDocSeriesP (8). Currency 2, which is not the
        ' base currency, takes exchange rate 1.25. The given type 3 is kept.
        Assert.Equal("3|8|2|1.25", String.Join("|", {"IDGRDocType", "IDGRDocSeries", "IDGRCurrency", "ExchangeRate"}.Select(Function(f) CStr(doc.Field(f)))))
    End Sub

    <Fact>
    Public Sub DocUpdateRefusesEachBadDocumentWithItsMessage()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE GRCurValue (ID INTEGER PRIMARY KEY, IDGRCurrency INTEGER, ChangeDate DATETIME, ConversionRate REAL)")
        Dim g = h.Server.NewObject("GDocument")
        ' Each refusal must return Nothing and leave its message in attribute 37 of the document
        ' object itself.
        Dim refused = Function(doc As ISAFObject) As String
                          Assert.Null(g.Execute("DocUpdate", h.Params("DocObj", doc)))
                          Return CStr(doc.Attributes(CType(37, ISAFObjectAttributeEnum)))
                      End Function
        ' The checks run in order, and each later invoice satisfies every earlier check. The base
        ' currency option is checked before anything on the document.
        Assert.Equal("Err_BaseCurrencyMissing", refused(Invoice(h, 5, "IDGRDocType=1, IDGRDocSeries=1")))
        h.Sql("INSERT INTO SAFOption VALUES (0, 'GRCurrency', 'BaseCurrency', 1)")
        Assert.Equal("SDInvoice - Err_DocTypeMissing", refused(Invoice(h, 6, "IDGRDocType=0")))
        Assert.Equal("SDInvoice - Err_DocSeriesMissing", refused(Invoice(h, 7, "IDGRDocType=1")))
        ' DocDate at the zero date counts as missing.
        Assert.Equal("Err_DocDateMissing", refused(Invoice(h, 8, "IDGRDocType=1, IDGRDocSeries=1, DocDate='1899-12-30 00:00:00'")))
        Assert.Equal("Err_DealDateMissing", refused(Invoice(h, 9, "IDGRDocType=1, IDGRDocSeries=1, DealDate='1850-01-01 00:00:00'")))
        ' Fixed dates are stored as whole OADate numbers, one for the invoice module and one for
        ' bookings.
        h.Sql("INSERT INTO SAFOption VALUES (0, 'DateFixed', 'SDInvoice', " & CInt(#2025-04-01#.ToOADate()) & "), (0, 'DateFixed', 'Booking', " & CInt(#2025-02-01#.ToOADate()) & ")")
        ' The default DocDate lies before the SDInvoice fixed date, so the document is in a closed
        ' period.
        Assert.Equal("Err_DocInClosedPeriod", refused(Invoice(h, 10, "IDGRDocType=1, IDGRDocSeries=1")))
        ' DocDate is now after the invoice fixed date, but DealDate lies before the booking fixed
        ' date, which is refused separately.
        Assert.Equal("Err_DealDateOutOfRange", refused(Invoice(h, 11, "IDGRDocType=1, IDGRDocSeries=1, DocDate='2025-05-01 00:00:00', DealDate='2025-01-15 00:00:00'")))
        ' Currency 3 has no GRCurValue rate, so exchange rate 0 cannot be filled.
        Assert.Equal("Err_CurRateMissing", refused(Invoice(h, 12, "IDGRDocType=1, IDGRDocSeries=1, DocDate='2025-05-01 00:00:00', IDGRCurrency=3, ExchangeRate=0")))
        ' Setting Server options 1 and 2 to 0 is what this test expects to switch the invoice
        ' module off.
        h.Sql("INSERT INTO SAFOption VALUES (0, 'Server', '1', 0), (0, 'Server', '2', 0)")
        Assert.Equal("Mes_InvoiceModuleDisabled", refused(Invoice(h, 13, "IDGRDocType=1, IDGRDocSeries=1, DocDate='2025-05-01 00:00:00'")))
    End Sub

    <Fact>
    Public Sub GetExplanationBuildsTheTextFromTheTemplate()
        Dim h As New TestHost()
        ' The template joins literal text and field names with +. ExplanationBegin is put once in
        ' front of the whole text.
        h.Sql("INSERT INTO SAFOption VALUES (0, 'SDInvoice.VDVoucher', 'Explanation', ' ''Inv '' + SourceDocNo + '' of '' + DocDate + '' '' + TotalAmount'), (0, 'SDInvoice.VDVoucher', 'ExplanationBegin', 'Paid: ')")
        ' The stored SourceDocNo is S'1 (the SQL doubles the quote), yet the expected text shows
        ' S1.
        Invoice(h, 5, "SourceDocNo='S''1', TotalAmount=12.5")
        Invoice(h, 6, "SourceDocNo='S2', TotalAmount=3, DocDate='2025-04-02 00:00:00'")
        Dim docs = h.Server.InitObject("SELECT ID FROM GDocument ORDER BY ID")
        Dim g = h.Server.NewObject("GDocument")
        ' Each document's piece is DocDate as DDMMYY and TotalAmount with two decimals (12.5 →
        ' 12.50, 3 → 3.00). The pieces are joined with ", " after "Paid: ".
        Assert.Equal("Paid: Inv S1 of 140325 12.50, Inv S2 of 020425 3.00", Str(g.Execute("GetExplanation", h.Params("OptionName", "SDInvoice.VDVoucher", "DocObj", docs, "IsNotCommentDate", True))))
        ' An option name that has no template gives an empty string.
        Assert.Equal("", Str(g.Execute("GetExplanation", h.Params("OptionName", "PDInvoice.VDVoucher", "DocObj", docs))))
        h.Sql("CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Name TEXT); INSERT INTO GRCompany VALUES (1, 'Acme'); UPDATE GDocument SET IDPartner=1 WHERE ID=6;" &
              "INSERT INTO SAFOption VALUES (0, 'GDocument.VDVoucher', 'Explanation', 'PARTNER.Name + DocNo')")
        docs = h.Server.InitObject("SELECT ID FROM GDocument WHERE ID=6")
        ' PARTNER.Name reads the partner company's name, and DocNo 0 is appended as text. No begin
        ' option means nothing is put in front.
        Assert.Equal("Acme0", Str(g.Execute("GetExplanation", h.Params("OptionName", "GDocument.VDVoucher", "DocObj", docs))))
    End Sub

    <Fact>
    Public Sub GetExplanationOfPenaltiesPutsEachOnItsOwnLineAfterTheBeginText()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE SDInvoiceRowPenalty (ID INTEGER PRIMARY KEY, IDSDInvoiceRow INTEGER, Code TEXT); INSERT INTO SDInvoiceRowPenalty VALUES (1, 1, 'A'), (2, 2, 'B');" &
              "INSERT INTO SAFOption VALUES (0, 'PSDInvoice', 'Explanation', ' ''Pen '' + Code'), (0, 'PSDInvoice', 'ExplanationBegin', 'Penalties:')")
        Dim rows = h.Server.InitObject("SELECT 1 AS ID UNION SELECT 2")
        Dim g = h.Server.NewObject("GDocument")
        ' For the penalty option each piece is put on a new line after the begin text. The
        ' separator ", " comes before the line break.
        Assert.Equal("Penalties:" & vbCrLf & "Pen A, " & vbCrLf & "Pen B", Str(g.Execute("GetExplanation", h.Params("OptionName", "PSDInvoice", "DocObj", rows))))
    End Sub

    <Fact>
    Public Sub UpdateTableStrucRepairsTheOldExchangeRateRefThenUpdatesTheTable()
        Dim h As New TestHost()
        h.Sql("DROP TABLE GDocument")
        Dim g = h.Server.NewObject("GDocument")
        ' The GDocument table was dropped, and Update_Table must recreate it before AddDoc can
        ' insert.
        g.Execute("UpdateTableStruc", h.Params("Action", "Update_Table"))
        AddDoc(h, 5, "SDInvoice", "ExchangeRateRef=0.0639116")
        g.Execute("UpdateTableStruc", h.Params("Action", "Update_View"))
        ' Without a LastStrucChange option, Update_View leaves the stored reference rate as it is.
        Assert.Equal("0.0639116", Col(h, "ExchangeRateRef", 5))
        h.Sql("INSERT INTO SAFOption VALUES (0, 'Database', 'LastStrucChange', " & CInt(#2010-06-01#.ToOADate()) & ")")
        g.Execute("UpdateTableStruc", h.Params("Action", "Update_Table"))
        ' The repair does not run on Update_Table, even with the option set.
        Assert.Equal("0.0639116", Col(h, "ExchangeRateRef", 5))
        g.Execute("UpdateTableStruc", h.Params("Action", "Update_View"))
        ' With LastStrucChange at the earlier date, Update_View rewrites 0.0639116 as
        ' 0.0639116485.
        Assert.Equal("0.0639116485", Col(h, "ExchangeRateRef", 5))
    End Sub
End Class
