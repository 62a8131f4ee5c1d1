' Issue 3: the register objects (GRComment, GRCommentType, GRCurrency, GRDocSeries, GRDocType,
' GRReport, GRTermDelivery, GRTermPayment) as the host drives them.
Public Class RegisterTests
    ''' <summary>
    ''' These five registers share the DXCode, stamp and duplicate-code behaviour checked below.
    ''' GRComment, GRCommentType and GRReport are tested separately.
    ''' </summary>
    Private Shared ReadOnly Registers As String() = {"GRCurrency", "GRDocSeries", "GRDocType", "GRTermDelivery", "GRTermPayment"}

    ''' <summary>A new record of the object with the fields given, not yet saved.</summary>
    Private Shared Function AddRecord(ByVal h As TestHost, ByVal name As String, ParamArray pairs() As Object) As ISAFObject
        Dim obj = h.Server.NewObject(name)
        obj.Init()
        obj.AddNew()
        ' Pairs are read as name, value. An odd trailing item has no partner and is ignored.
        For i As Integer = 0 To pairs.Length - 2 Step 2
            obj.Field(CStr(pairs(i))) = pairs(i + 1)
        Next
        Return obj
    End Function

    Private Shared Function Opened(ByVal h As TestHost, ByVal name As String, ByVal id As Integer) As ISAFObject
        Dim obj = h.Server.NewObject(name)
        obj.Filter = "ID=" & id
        obj.Init()
        Return obj
    End Function

    Private Shared Function ErrText(ByVal obj As ISAFObject) As String
        ' Attribute 37 is where these tests expect an object's refusal text.
        Return CStr(obj.Attributes(CType(37, ISAFObjectAttributeEnum)))
    End Function

    Private Shared Function Text(ByVal h As TestHost, ByVal sql As String) As String
        Return CStr(h.Scalar(sql))
    End Function

    Private Shared Function Num(ByVal h As TestHost, ByVal sql As String) As Long
        ' CLng throws on NULL, so Num suits queries that always return a number, such as COUNT or
        ' a filled column.
        Return CLng(h.Scalar(sql))
    End Function

    <Fact>
    Public Sub IsValidRefusesAnEmptyCodeWithTheTranslatedText()
        Dim h As New TestHost()
        ' The message must be built from the translated field name followed by the translated
        ' text.
        h.Sql("INSERT INTO SAFTranslation VALUES ('Code', 'Kood'), ('Err_MustHaveAValue', ' peab olema täidetud')")
        For Each name In New String() {"GRCommentType", "GRCurrency", "GRDocSeries", "GRDocType", "GRReport", "GRTermDelivery", "GRTermPayment"}
            Dim obj = AddRecord(h, name, "Name", "x")
            ' A record with a Name but no Code must be refused; once Code is filled, the same
            ' record passes.
            Assert.False(obj.IsValid, name)
            Assert.Equal("Kood peab olema täidetud", ErrText(obj))
            obj.Field("Code") = "C1"
            Assert.True(obj.IsValid, name)
        Next
    End Sub

    <Fact>
    Public Sub DocTypeSystemRecordIsChangedOrDeletedOnlyWhenTheServerAllows()
        Dim h As New TestHost()
        ' Document type 1 carries a SAFIndex, and Server option 7 is 0. Under these settings both
        ' changing and deleting the record must be refused.
        h.Sql("INSERT INTO GRDocType (ID, Code, SAFIndex) VALUES (1, 'INV', ' SAFInvoice'); INSERT INTO SAFOption VALUES (0, 'Server', '7', 0)")
        Dim obj = Opened(h, "GRDocType", 1)
        obj.Field("Name") = "changed"
        Assert.False(obj.IsValid)
        Assert.Equal("Err_SysRecordChange", ErrText(obj))
        ' CancelUpdate drops the refused edit, so the delete below runs on an unchanged record.
        obj.CancelUpdate()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() obj.Delete())
        Assert.Equal("Err_SysRecordDelete", ex.Message)
        ' The failed delete leaves the row in place.
        Assert.Equal(1L, Num(h, "SELECT COUNT(*) FROM GRDocType"))
        ' With the option at -1, the same edit and the delete both go through.
        h.Sql("UPDATE SAFOption SET Value = -1")
        obj = Opened(h, "GRDocType", 1)
        obj.Field("Name") = "changed"
        Assert.True(obj.IsValid)
        Assert.True(obj.Delete())
        Assert.Equal(0L, Num(h, "SELECT COUNT(*) FROM GRDocType"))
    End Sub

    <Fact>
    Public Sub SavingARegisterRecordFillsDXCodeStampsAndRefusesADuplicate()
        Dim h As New TestHost()
        For Each name In Registers
            ' SYS_FLAGS is given as 257 and must be stored as 1.
            Dim obj = AddRecord(h, name, "Code", "K1", "SYS_FLAGS", 257)
            Assert.True(obj.IsValid, name)
            Assert.True(obj.Update(), name)
            Assert.Equal("K1", Text(h, "SELECT DXCode FROM " & name))
            Assert.Equal(1L, Num(h, "SELECT SYS_FLAGS FROM " & name))
            ' TS is stamped by the save itself, within the last minute.
            Assert.True(CDate(h.Scalar("SELECT TS FROM " & name)) > Now.AddMinutes(-1), name)
            Dim twin = AddRecord(h, name, "Code", "k1")
            Assert.True(twin.IsValid, name)
            ' "k1" differs from "K1" only in case. It passes IsValid but Update refuses it, so the
            ' uniqueness check ignores case and runs at save time.
            Assert.False(twin.Update(), name)
            Assert.Equal("CODEErr_MustBeUnique", ErrText(twin))
            Assert.Equal(1L, Num(h, "SELECT COUNT(*) FROM " & name))
        Next
    End Sub

    <Fact>
    Public Sub SavingKeepsOrReplacesDXCodeAndFillsTheObjectsOwnFields()
        Dim h As New TestHost()
        For Each name In Registers
            h.Sql("INSERT INTO " & name & " (ID, Code, DXCode) VALUES (1, 'A', 'DX-A')")
            Dim obj = Opened(h, name, 1)
            obj.Field("Code") = "B"
            Assert.True(obj.Update(), name)
            ' An existing DXCode is kept when Code changes, as long as the UpdateRegisterXML
            ' option is absent.
            Assert.Equal("DX-A", Text(h, "SELECT DXCode FROM " & name))
        Next
        ' Once UpdateRegisterXML is set, each save replaces DXCode with the new Code.
        h.Sql("INSERT INTO SAFOption VALUES (0, 'GDocument', 'UpdateRegisterXML', 1)")
        For Each name In Registers
            Dim obj = Opened(h, name, 1)
            obj.Field("Code") = "C"
            Assert.True(obj.Update(), name)
            Assert.Equal("C", Text(h, "SELECT DXCode FROM " & name))
        Next
        ' GRDocSeries gets EndNum 99999 filled in on save.
        Assert.Equal(99999L, Num(h, "SELECT EndNum FROM GRDocSeries"))
        ' GRTermPayment's ExportCode holds "B", the Code from the first save, and is not replaced
        ' when the Code becomes "C".
        Assert.Equal("B", Text(h, "SELECT ExportCode FROM GRTermPayment"))
    End Sub

    <Fact>
    Public Sub AggregateRecordsMergesIntoTheTargetAndLogs()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, IDGRCURRENCY, IDGRTERMDELIVERY, IDGRTERMPAYMENT)")
        For Each name In Registers
            ' Document registers are referenced from GDOCUMENT, and the others from GRCompany,
            ' through a column named ID plus the register name.
            Dim table = If(name.StartsWith("GRDoc"), "GDOCUMENT", "GRCompany"), col = "ID" & name.ToUpperInvariant()
            h.Sql("DELETE FROM GDOCUMENT; DELETE FROM GRCompany; INSERT INTO " & name & " (ID, Code) VALUES (1, 'T'), (2, 'D2'), (3, 'D3');" &
                  "INSERT INTO " & table & " (ID, " & col & ") VALUES (1, 2), (2, 3), (3, 1);" &
                  "INSERT INTO SAFOption VALUES (0, 'Audit', 'REGISTER/" & name & "', 4)")
            Dim result = h.Server.NewObject(name).Execute("AggregateRecords", h.Params("ID/1", 2, "ID/2", 3, "TargetID", 1))
            Assert.Equal(True, result)
            ' Records 2 and 3 are merged into target 1, so all three referencing rows now point at
            ' 1.
            Assert.Equal(3L, Num(h, "SELECT COUNT(*) FROM " & table & " WHERE " & col & " = 1"))
            ' The merged records are deleted, leaving only the target "T".
            Assert.Equal("T", Text(h, "SELECT group_concat(Code) FROM " & name))
            ' One log row names the target's code and its id, for the whole merge.
            Assert.Equal(name & " Aggregated/Updated T 1 2", Text(h, "SELECT Description || ' ' || Name || ' ' || RecordID || ' ' || Action FROM SAFLog WHERE ObjectType = '" & name & "'"))
        Next
    End Sub

    <Fact>
    Public Sub AggregateRecordsWithAMissingRecordMergesTheRestButGivesNoTrueAndNoLog()
        Dim h As New TestHost()
        h.Sql("INSERT INTO GRDocType (ID, Code) VALUES (1, 'T'), (2, 'D2'); INSERT INTO GDOCUMENT (ID, IDGRDOCTYPE) VALUES (1, 2);" &
              "INSERT INTO SAFOption VALUES (0, 'Audit', 'REGISTER/GRDocType', 4)")
        Dim result = h.Server.NewObject("GRDocType").Execute("AggregateRecords", h.Params("ID/1", 9, "ID/2", 2, "TargetID", 1))
        ' Record 9 does not exist, so the result is Nothing. Record 2 is still merged: its
        ' reference moves to 1. No log row is written.
        Assert.Null(result)
        Assert.Equal(1L, Num(h, "SELECT IDGRDOCTYPE FROM GDOCUMENT"))
        Assert.Equal(0L, Num(h, "SELECT COUNT(*) FROM SAFLog"))
    End Sub

    <Fact>
    Public Sub CommentsKeepTheirOrderAndMoveOnePlace()
        Dim h As New TestHost()
        h.Sql("INSERT INTO GRComment (ID, SortNo, Action) VALUES (1, 30, 'a'), (2, 10, 'b'), (3, 20, 'c'), (4, 40, 'd')")
        Dim obj = h.Server.NewObject("GRComment")
        Assert.True(obj.Init())
        ' The object opens ordered by SortNo, not ID, so the first record is ID 2 with SortNo 10.
        Assert.Equal(2, obj.Field("ID"))
        Assert.True(obj.AddNew())
        ' AddNew proposes one above the highest SortNo: 40+1=41.
        Assert.Equal(41, obj.Field("SortNo"))
        obj.Field("Action") = "e"
        Assert.True(obj.Update())
        Assert.Equal(41L, Num(h, "SELECT SortNo FROM GRComment WHERE Action = 'e'"))
        obj.Requery()
        Assert.True(obj.Find("ID=3"))
        ' Moving ID 3 (SortNo 20) with direction 107 swaps its SortNo with ID 2 (SortNo 10). The
        ' object stays on ID 3.
        Assert.Equal(True, obj.Execute("MoveRow", h.Params("OB", obj, "Direction", 107)))
        Assert.Equal("30 20 10 40 41", Text(h, "SELECT group_concat(SortNo, ' ') FROM (SELECT SortNo FROM GRComment ORDER BY ID)"))
        Assert.Equal(3, obj.Field("ID"))
        Assert.Equal(True, obj.Attributes(CType(109, ISAFObjectAttributeEnum)))
        ' After reading attribute 109, the SortNo values of IDs 2 and 3 are back as before.
        Assert.Equal("30 10 20 40 41", Text(h, "SELECT group_concat(SortNo, ' ') FROM (SELECT SortNo FROM GRComment ORDER BY ID)"))
        obj.FirstRec()
        ' At the first record, attribute 107 reads False.
        Assert.Equal(False, obj.Attributes(CType(107, ISAFObjectAttributeEnum)))
    End Sub

    <Fact>
    Public Sub AFileCommentWithNoFileAndNoLinkIsDeletedInsteadOfSaved()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE SAFFile (ID INTEGER PRIMARY KEY, Name TEXT); INSERT INTO SAFFile VALUES (1, 'a.pdf'), (2, '');" &
              "INSERT INTO GRCommentType (ID, Code, IsFile) VALUES (1, 'F', 1), (2, 'N', 0);" &
              "INSERT INTO GRComment (ID, IDGRCommentType, IDSAFFile, Filelink) VALUES (1, 1, 1, ''), (2, 1, 2, ''), (3, 1, 7, ''), (4, 1, 0, 'http://x'), (5, 2, 0, ''), (6, 1, 2, 'http://x')")
        For id As Integer = 1 To 6
            Dim obj = Opened(h, "GRComment", id)
            obj.Field("Action") = "edited"
            ' Update reports success even for the rows it deletes instead of saving.
            Assert.True(obj.Update(), CStr(id))
        Next
        Dim fresh = AddRecord(h, "GRComment", "IDGRCommentType", 1, "Action", "new")
        Assert.True(fresh.Update())
        Assert.Equal("1 4 5 6", Text(h, "SELECT group_concat(ID, ' ') FROM (SELECT ID FROM GRComment WHERE Action = 'edited' ORDER BY ID)"))
        ' Comments 2 (empty file name) and 3 (missing file) are deleted. The fresh comment with
        ' neither file nor link is never kept, so 6−2=4 rows remain.
        Assert.Equal(4L, Num(h, "SELECT COUNT(*) FROM GRComment"))
    End Sub

    <Fact>
    Public Sub ReportMemosAreHeldUntilUpdateAndDroppedByCancel()
        Dim h As New TestHost()
        Dim obj = AddRecord(h, "GRReport", "Code", "R1", "SCRIPT", "Function ScriptVal", "REPDESCRIPTION", "Sales")
        Assert.True(obj.Update())
        ' The memo fields reach the table only on Update, and DXCode is filled from Code as for
        ' the other registers.
        Assert.Equal("Function ScriptVal|Sales|R1", Text(h, "SELECT Script || '|' || RepDescription || '|' || DXCode FROM GRReport"))
        Assert.True(CDate(h.Scalar("SELECT SaveDate FROM GRReport")) > Now.AddMinutes(-1))
        ' The memo value stays readable on the object after the save.
        Assert.Equal("Sales", CStr(obj.Field("REPDESCRIPTION")))
        h.Sql("UPDATE GRReport SET SaveDate = '2001-01-01 00:00:00'")
        obj = Opened(h, "GRReport", 1)
        obj.Field("SCRIPT") = "changed"
        Assert.True(obj.CancelUpdate())
        obj.Field("Name") = "Sales report"
        Assert.True(obj.Update())
        ' The cancelled script change is gone. The later save that changes only Name leaves
        ' SaveDate at the value set by SQL.
        Assert.Equal("Function ScriptVal|2001-01-01 00:00:00|Sales report", Text(h, "SELECT Script || '|' || SaveDate || '|' || Name FROM GRReport"))
    End Sub

    <Fact>
    Public Sub DeletingAReportClearsItsReferencesFirst()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE SAFShortcut (ID, IDGRReport); CREATE TABLE SAFUDefault (ID, IDGRReport); CREATE TABLE BQStatement (ID, IDDefaultReport); CREATE TABLE WQStatement (ID, IDDefaultReport);" &
              "INSERT INTO GRReport (ID, Code) VALUES (1, 'R1'), (2, 'R2'); INSERT INTO SAFShortcut VALUES (1, 1), (2, 2); INSERT INTO SAFUDefault VALUES (1, 1);" &
              "INSERT INTO BQStatement VALUES (1, 1); INSERT INTO WQStatement VALUES (1, 1), (2, 2)")
        Assert.True(Opened(h, "GRReport", 1).Delete())
        Assert.Equal("2", Text(h, "SELECT group_concat(ID) FROM GRReport"))
        ' References to report 1 are gone from SAFShortcut and WQStatement, while those to report
        ' 2 remain.
        Assert.Equal("2 2", Text(h, "SELECT (SELECT group_concat(IDGRReport) FROM SAFShortcut) || ' ' || (SELECT group_concat(IDDefaultReport) FROM WQStatement)"))
        ' Neither SAFUDefault nor BQStatement keeps a reference to report 1.
        Assert.Equal(0L, Num(h, "SELECT COUNT(IDGRReport) FROM SAFUDefault") + Num(h, "SELECT COUNT(IDDefaultReport) FROM BQStatement"))
    End Sub

    ''' <summary>
    ''' The query returns the six counters of each series (D previous, current, next, then the SD
    ''' set) with the series in ID order.
    ''' </summary>
    Private Const Counters As String = "SELECT group_concat(DLastNoPrev || ',' || DLastNoNow || ',' || DLastNoNext || ',' || SDLastNoPrev || ',' || SDLastNoNow || ',' || SDLastNoNext, ' ') FROM (SELECT * FROM GRDocSeries ORDER BY ID)"

    Private Shared Sub TwoSeries(ByVal h As TestHost)
        ' Series 1 has no period, and series 2 has a BeginPeriod; only series without a period are
        ' shifted.
        h.Sql("INSERT INTO GRDocSeries (ID, Code, DLastNoPrev, DLastNoNow, DLastNoNext, SDLastNoPrev, SDLastNoNow, SDLastNoNext) VALUES (1, 'S1', 10, 25, 3, 1, 2, 3);" &
              "INSERT INTO GRDocSeries (ID, Code, BeginPeriod, DLastNoPrev, DLastNoNow, DLastNoNext, SDLastNoPrev, SDLastNoNow, SDLastNoNext) VALUES (2, 'S2', '2025-01-01 00:00:00', 5, 6, 7, 5, 6, 7)")
    End Sub

    <Fact>
    Public Sub ChangeFiscalYearShiftsTheCountersOfSeriesWithoutAPeriod()
        Dim h As New TestHost()
        TwoSeries(h)
        h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear")
        ' Without dates the job changes no counter.
        Assert.Equal("10,25,3,1,2,3 5,6,7,5,6,7", Text(h, Counters))
        ' An error on the way reaches the caller.
        Assert.ThrowsAny(Of InvalidCastException)(Function() h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear", h.Params("EndDate", "year end")))
        ' The documents of the new year are renumbered through GDocument's ChangeDocNumbers.
        h.Sql("CREATE TABLE BRAccountingYear (ID INTEGER PRIMARY KEY, AccYearBegin DATETIME); CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER, DocNo INTEGER);" &
              "INSERT INTO GDOCUMENT (IDGRDocSeries, DealDate, DocNo) VALUES (1, '2025-06-01 00:00:00', 40), (1, '2026-01-05 00:00:00', 77)")
        h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear", h.Params("BeginDate", #1/1/2025#, "EndDate", #12/31/2025#))
        ' Series 1 shifts one step: previous takes current 25, current takes next 3, and next
        ' becomes 0. The SD counters move the same way to 2, 3, 0. Series 2 is unchanged.
        Assert.Equal("25,3,1,2,3,0 5,6,7,5,6,7", Text(h, Counters))
        ' The in-year document keeps 40, and the document dated after EndDate is renumbered from
        ' the start, to 1.
        Assert.Equal("40 1", Text(h, "SELECT group_concat(DocNo, ' ') FROM GDOCUMENT"))
        ' A failed renumbering reaches the caller too.
        h.Sql("DROP TABLE BBooking")
        ' Without BBooking the renumbering fails, and the failure reaches the caller.
        Assert.ThrowsAny(Of Exception)(Function() h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear", h.Params("BeginDate", #1/1/2026#, "EndDate", #12/31/2026#)))
    End Sub

    <Fact>
    Public Sub ChangeFiscalYearWithNoEnumerateTakesTheHighestDocNoOfThePeriod()
        Dim h As New TestHost()
        TwoSeries(h)
        h.Sql("INSERT INTO GDOCUMENT (IDGRDocSeries, DealDate, DocNo) VALUES (1, '2025-03-01 00:00:00', 40), (1, '2025-12-31 00:00:00', 41), (1, '2026-01-02 00:00:00', 99), (2, '2025-05-01 00:00:00', 77)")
        h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear", h.Params("BeginDate", #1/1/2025#, "EndDate", #12/31/2025#, "NoEnumerate", True))
        ' With NoEnumerate, series 1's current counter becomes 41, the highest DocNo dated inside
        ' the period. The 99 after EndDate is ignored, previous becomes 25, and next stays 3.
        ' Series 2 is left as it was.
        Assert.Equal("25,41,3,2,3,3 5,6,7,5,6,7", Text(h, Counters))
        ' No document is renumbered.
        Assert.Equal("40 41 99 77", Text(h, "SELECT group_concat(DocNo, ' ') FROM GDOCUMENT"))
    End Sub

    <Fact>
    Public Sub DocTypeEnterDocumentsGoesToGDocumentForTheDocumentType()
        Dim h As New TestHost()
        Dim cb As New ScriptedCallback()
        Dim p = h.Params("ID/1", 5, "CallBack", cb)
        h.Server.NewObject("GRDocType").Execute("EnterDocuments", p)
        ' The job marks the call as coming from GRDocType in IDTable.
        Assert.Equal("GRDocType", CStr(ParamsValue(p, "IDTable")))
        ' GDocument_EnterDocuments gets a filter on the document type id 5.
        Assert.Contains("A.IDGRDocType=5)", Text(h, "SELECT Params FROM SAFSPCall WHERE Name = 'GDocument_EnterDocuments'"))
        ' The callback receives only the end message.
        Assert.Equal({"Mes_EndEnterDocs"}, cb.Messages)
    End Sub

    <Fact>
    Public Sub DocTypeAfterUpdateParsesTheBookingQueriesOfItsRows()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE BRAccInf (ID INTEGER PRIMARY KEY, IDGRDocType); INSERT INTO BRAccInf VALUES (1, 5), (2, 6), (3, 5)")
        ' AfterUpdate is called with record id 5 as its extra argument.
        h.Server.NewObject("GRDocType").Execute("AfterUpdate", Nothing, 5)
        ' Only BRAccInf rows 1 and 3 belong to type 5. Each row gets its own ParseBookingQueries
        ' call, with its ID and the condition "1 = id".
        Assert.Equal("ID|  1 = 1|ID|  1 = 3|", Text(h, "SELECT group_concat(replace(Params, char(10), '|'), '') FROM SAFSPCall WHERE Name = 'BRAccInf.ParseBookingQueries'").Replace(vbCr, ""))
    End Sub
    Private Shared Function Struc(ByVal h As TestHost, ByVal name As String, ByVal action As String) As Object
        Return h.Server.NewObject(name).Execute("UpdateTableStruc", h.Params("Action", action))
    End Function

    <Fact>
    Public Sub CurrencyViewUpdateOfAnOldDatabaseFillsTheReciprocalRates()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE GRCurValue (ID INTEGER PRIMARY KEY, ConversionRate, RConversionRate); INSERT INTO GRCurValue VALUES (1, 4, 0), (2, 0, 7);" &
              "INSERT INTO GRCurrency (ID, Code, FixedRate) VALUES (1, 'USD', 8);" &
              "INSERT INTO SAFOption VALUES (0, 'Database', 'LastStrucChange', 40330)")
        Assert.Equal(True, Struc(h, "GRCurrency", "Update_View"))
        ' The reciprocals are filled: FixedRate 8 gives 0.125 and rate 4 gives 0.25. The row with
        ' rate 0 keeps its RConversionRate of 7, so nothing is divided by 0.
        Assert.Equal("0.125 0.25 7", Text(h, "SELECT (SELECT RFixedRate FROM GRCurrency) || ' ' || group_concat(RConversionRate, ' ') FROM GRCurValue"))
        h.Sql("UPDATE SAFOption SET Value = 40600; UPDATE GRCurrency SET FixedRate = 2; UPDATE GRCurValue SET ConversionRate = 5")
        Struc(h, "GRCurrency", "Update_View")
        ' With LastStrucChange moved up, the changed rates are not reprocessed, and the earlier
        ' reciprocals stand.
        Assert.Equal("0.125 0.25 7", Text(h, "SELECT (SELECT RFixedRate FROM GRCurrency) || ' ' || group_concat(RConversionRate, ' ') FROM GRCurValue"))
        h.Sql("DROP TABLE GRCurrency")
        Struc(h, "GRCurrency", "Update_View")
        ' With its table dropped, Update_View creates GRCURRENCY with its 14 columns.
        Assert.Equal(14L, Num(h, "SELECT COUNT(*) FROM pragma_table_info('GRCURRENCY')"))
    End Sub

    ''' <summary>The other modules' tables that the currency repair reads, and one sales order (document 1) of the base currency with a booking that is not certified and one that is.</summary>
    Private Shared Sub CurrencyRepairData(ByVal h As TestHost, ByVal options As String)
        Dim amounts = "Amount, AmountBase, AmountRef, TaxAmount, TaxAmountBase, TaxAmountRef, IDGRTax"
        For Each t In New String() {"SDOrder", "PDOrder", "SDInvoice", "PDInvoice"}
            ' Each order and invoice module gets a row table with both a generic IDDoc and its own
            ' ID<module> link.
            h.Sql("CREATE TABLE " & t & "Row (ID INTEGER PRIMARY KEY, IDDoc, ID" & t & ", " & amounts & ")")
        Next
        h.Sql("CREATE TABLE DDStoreDRow (ID INTEGER PRIMARY KEY, IDDoc, IDGDocument, " & amounts & ");" &
              "CREATE TABLE VDVoucherRow (ID INTEGER PRIMARY KEY, IDVDVoucher, IDSourceDoc, IsOutgo, Amount, AmountBase, AmountRef, PAmount, PAmountBase, ApproxDifferenceBase, ApproxDifferenceRef, RateDiffProfit, RateDiffLoss, RateDiffProfitRef, RateDiffLossRef);" &
              "CREATE TABLE GRCurValue (ID INTEGER PRIMARY KEY, ConversionRate, RConversionRate); CREATE TABLE BDBookingORow (ID INTEGER PRIMARY KEY, IDBDBookingO, Amount, AmountBase); CREATE TABLE BBooking (ID INTEGER PRIMARY KEY, IDDoc, IsCertified, DealDate);" &
              "INSERT INTO GDOCUMENT (ID, RefType, IDGRCurrency, ExchangeRate, TotalAmount, TaxAmount, ApproxDifferenceBase, BookState) VALUES (1, 'SDOrder', 1, 1.0000025565, 120, 20, 0.5, 'OK');" &
              "INSERT INTO SDOrderRow (IDDoc, IDSDOrder, IDGRTax, Amount, AmountBase, AmountRef, TaxAmount, TaxAmountBase, TaxAmountRef) VALUES (1, 1, 1, 100, 90, 50, 20, 18, 10);" &
              "INSERT INTO GDTax (IDGDocument, IDGRTax, Amount, AmountBase, AmountRef, TaxAmount, TaxAmountBase, TaxAmountRef) VALUES (1, 1, 100, 90, 0, 20, 18, 0);" &
              "INSERT INTO BBooking VALUES (1, 1, 0, '2010-05-01 00:00:00'), (2, 1, 1, '2010-05-01 00:00:00');" &
              "INSERT INTO SAFOption VALUES (0, 'Database', 'LastStrucChange', 40330), (0, 'GRCurrency', 'RefCurrency', 2), (0, 'GRCurrency', 'BaseCurrency', 1)" & options)
    End Sub

    <Fact>
    Public Sub CurrencyViewUpdateRepairsTheReferenceAmounts()
        Dim h As New TestHost()
        CurrencyRepairData(h, "")
        Struc(h, "GRCurrency", "Update_View")
        ' Reference amounts are taken from the document row (50 and 10), the document's
        ' TotalAmountRef is their sum 60, and BookState becomes N.
        Assert.Equal("50.0 10.0 60.0 N", Text(h, "SELECT X.AmountRef || ' ' || X.TaxAmountRef || ' ' || D.TotalAmountRef || ' ' || D.BookState FROM GDTax X, GDOCUMENT D"))
        ' The uncertified booking 1 is removed, and certified booking 2 stays.
        Assert.Equal("2", Text(h, "SELECT group_concat(ID) FROM BBooking"))
        ' The temporary tables the repair uses are dropped afterwards.
        Assert.Equal(0L, Num(h, "SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmp%'"))
    End Sub

    <Fact>
    Public Sub CurrencyViewUpdateAfterACurrencyChangeRepairsTheBaseAmounts()
        Dim h As New TestHost()
        CurrencyRepairData(h, ", (0, 'GRCurrency', 'CurrencyChanged', 1)")
        Struc(h, "GRCurrency", "Update_View")
        ' After a currency change, base amounts equal the amounts (100 and 20) on both the row and
        ' GDTax. TotalAmountBase is 120 plus the 0.5 difference, the exchange rate becomes 1.0,
        ' and BookState becomes N.
        Assert.Equal("100 20 100.0 20.0 120.5 1.0 N", Text(h, "SELECT R.AmountBase || ' ' || R.TaxAmountBase || ' ' || X.AmountBase || ' ' || X.TaxAmountBase || ' ' || D.TotalAmountBase || ' ' || D.ExchangeRate || ' ' || D.BookState FROM SDOrderRow R, GDTax X, GDOCUMENT D"))
        Assert.Equal("2", Text(h, "SELECT group_concat(ID) FROM BBooking"))
    End Sub

    <Fact>
    Public Sub DocSeriesTableUpdateOfAVeryOldDatabaseCopiesCodeToDocNoBegin()
        Dim h As New TestHost()
        h.Sql("INSERT INTO GRDocSeries (ID, Code, DocNoBegin) VALUES (1, 'AB', 'x'); INSERT INTO SAFOption VALUES (0, 'Database', 'LastStrucChange', 36552)")
        Assert.Equal(True, Struc(h, "GRDocSeries", "Update_Table"))
        ' At this LastStrucChange value, Update_Table does not copy Code.
        Assert.Equal("x", Text(h, "SELECT DocNoBegin FROM GRDocSeries"))
        h.Sql("UPDATE SAFOption SET Value = 36551")
        Struc(h, "GRDocSeries", "Update_View")
        ' One lower, Update_View still leaves DocNoBegin alone.
        Assert.Equal("x", Text(h, "SELECT DocNoBegin FROM GRDocSeries"))
        Struc(h, "GRDocSeries", "Update_Table")
        ' At the lower value, Update_Table copies Code "AB" into DocNoBegin.
        Assert.Equal("AB", Text(h, "SELECT DocNoBegin FROM GRDocSeries"))
    End Sub

    <Fact>
    Public Sub DocTypeTableUpdateCreatesItsTable()
        Dim h As New TestHost()
        h.Sql("DROP TABLE GRDocType")
        Assert.Equal(True, Struc(h, "GRDocType", "Update_View"))
        ' Update_View alone recreates the dropped table with its 16 columns.
        Assert.Equal(16L, Num(h, "SELECT COUNT(*) FROM pragma_table_info('GRDOCTYPE')"))
    End Sub

    <Fact>
    Public Sub ReportViewUpdateCreatesTheReportViews()
        Dim h As New TestHost()
        h.Sql("INSERT INTO GRReport (ID, Code, SAFIndex) VALUES (1, 'A', 'Puhkusesaldo aastate lõikes'), (2, 'B', 'Other'); INSERT INTO SAFOption VALUES (0, 'Database', 'LastStrucChange', 39366);" &
              "DROP VIEW C_LastCARow; CREATE TABLE CADocRow (ID INTEGER PRIMARY KEY, IDCRCapitalAssets, DocDate, DocName, DepreciationRate, IDReceiverWorker, IDReceiverDepartment, IDBRAccount, IDReceiverArticle);" &
              "INSERT INTO CADocRow (ID, IDCRCapitalAssets, DocDate, DocName) VALUES (1, 7, '2020-01-01', 'CDReceipts'), (2, 7, '2021-01-01', 'CDMovement'), (3, 7, '2022-01-01', 'CDConsumption'), (4, 8, '2020-05-05', 'CDReceipts')")
        Assert.Equal(True, Struc(h, "GRReport", "Update_View"))
        ' The report whose SAFIndex holds that exact text is deleted, and the other report stays.
        Assert.Equal("2", Text(h, "SELECT group_concat(ID) FROM GRReport"))
        ' Twenty C_ views exist besides C_GDTax after the update.
        Assert.Equal(20L, Num(h, "SELECT COUNT(*) FROM sqlite_master WHERE type = 'view' AND name LIKE 'C\_%' ESCAPE '\' AND name <> 'C_GDTax'"))
        ' The recreated C_LastCARow keeps the latest row of each asset: row 3 for asset 7 and row
        ' 4 for asset 8.
        Assert.Equal("2 4", Text(h, "SELECT group_concat(ID, ' ') FROM (SELECT ID FROM C_LastCARow ORDER BY ID)"))
    End Sub
End Class
