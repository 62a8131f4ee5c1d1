' Issue 3: the register objects (GRComment, GRCommentType, GRCurrency, GRDocSeries, GRDocType,
' GRReport, GRTermDelivery, GRTermPayment) as the host drives them.
Public Class RegisterTests
    Private Shared ReadOnly Registers As String() = {"GRCurrency", "GRDocSeries", "GRDocType", "GRTermDelivery", "GRTermPayment"}

    ''' <summary>A new record of the object with the fields given, saved through IsValid and Update as the host does.</summary>
    Private Shared Function AddRecord(ByVal h As TestHost, ByVal name As String, ParamArray pairs() As Object) As ISAFObject
        Dim obj = h.Server.NewObject(name)
        obj.Init()
        obj.AddNew()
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
        Return CStr(obj.Attributes(CType(37, ISAFObjectAttributeEnum)))
    End Function

    Private Shared Function Text(ByVal h As TestHost, ByVal sql As String) As String
        Return CStr(h.Scalar(sql))
    End Function

    Private Shared Function Num(ByVal h As TestHost, ByVal sql As String) As Long
        Return CLng(h.Scalar(sql))
    End Function

    <Fact>
    Public Sub IsValidRefusesAnEmptyCodeWithTheTranslatedText()
        Dim h As New TestHost()
        h.Sql("INSERT INTO SAFTranslation VALUES ('Code', 'Kood'), ('Err_MustHaveAValue', ' peab olema täidetud')")
        For Each name In New String() {"GRCommentType", "GRCurrency", "GRDocSeries", "GRDocType", "GRReport", "GRTermDelivery", "GRTermPayment"}
            Dim obj = AddRecord(h, name, "Name", "x")
            Assert.False(obj.IsValid, name)
            Assert.Equal("Kood peab olema täidetud", ErrText(obj))
            obj.Field("Code") = "C1"
            Assert.True(obj.IsValid, name)
        Next
    End Sub

    <Fact>
    Public Sub DocTypeSystemRecordIsChangedOrDeletedOnlyWhenTheServerAllows()
        Dim h As New TestHost()
        h.Sql("INSERT INTO GRDocType (ID, Code, SAFIndex) VALUES (1, 'INV', ' SAFInvoice'); INSERT INTO SAFOption VALUES (0, 'Server', '7', 0)")
        Dim obj = Opened(h, "GRDocType", 1)
        obj.Field("Name") = "changed"
        Assert.False(obj.IsValid)
        Assert.Equal("Err_SysRecordChange", ErrText(obj))
        obj.CancelUpdate()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() obj.Delete())
        Assert.Equal("Err_SysRecordDelete", ex.Message)
        Assert.Equal(1L, Num(h, "SELECT COUNT(*) FROM GRDocType"))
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
            Dim obj = AddRecord(h, name, "Code", "K1", "SYS_FLAGS", 257)
            Assert.True(obj.IsValid, name)
            Assert.True(obj.Update(), name)
            Assert.Equal("K1", Text(h, "SELECT DXCode FROM " & name))
            Assert.Equal(1L, Num(h, "SELECT SYS_FLAGS FROM " & name))
            Assert.True(CDate(h.Scalar("SELECT TS FROM " & name)) > Now.AddMinutes(-1), name)
            Dim twin = AddRecord(h, name, "Code", "k1")
            Assert.True(twin.IsValid, name)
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
            Assert.Equal("DX-A", Text(h, "SELECT DXCode FROM " & name))
        Next
        h.Sql("INSERT INTO SAFOption VALUES (0, 'GDocument', 'UpdateRegisterXML', 1)")
        For Each name In Registers
            Dim obj = Opened(h, name, 1)
            obj.Field("Code") = "C"
            Assert.True(obj.Update(), name)
            Assert.Equal("C", Text(h, "SELECT DXCode FROM " & name))
        Next
        Assert.Equal(99999L, Num(h, "SELECT EndNum FROM GRDocSeries"))
        Assert.Equal("B", Text(h, "SELECT ExportCode FROM GRTermPayment"))
    End Sub

    <Fact>
    Public Sub AggregateRecordsMergesIntoTheTargetAndLogs()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, IDGRCURRENCY, IDGRTERMDELIVERY, IDGRTERMPAYMENT)")
        For Each name In Registers
            Dim table = If(name.StartsWith("GRDoc"), "GDOCUMENT", "GRCompany"), col = "ID" & name.ToUpperInvariant()
            h.Sql("DELETE FROM GDOCUMENT; DELETE FROM GRCompany; INSERT INTO " & name & " (ID, Code) VALUES (1, 'T'), (2, 'D2'), (3, 'D3');" &
                  "INSERT INTO " & table & " (ID, " & col & ") VALUES (1, 2), (2, 3), (3, 1);" &
                  "INSERT INTO SAFOption VALUES (0, 'Audit', 'REGISTER/" & name & "', 4)")
            Dim result = h.Server.NewObject(name).Execute("AggregateRecords", h.Params("ID/1", 2, "ID/2", 3, "TargetID", 1))
            Assert.Equal(True, result)
            Assert.Equal(3L, Num(h, "SELECT COUNT(*) FROM " & table & " WHERE " & col & " = 1"))
            Assert.Equal("T", Text(h, "SELECT group_concat(Code) FROM " & name))
            Assert.Equal(name & " Aggregated/Updated T 1 2", Text(h, "SELECT Description || ' ' || Name || ' ' || RecordID || ' ' || Action FROM SAFLog WHERE ObjectType = '" & name & "'"))
        Next
    End Sub

    <Fact>
    Public Sub AggregateRecordsWithAMissingRecordMergesTheRestButGivesNoTrueAndNoLog()
        Dim h As New TestHost()
        h.Sql("INSERT INTO GRDocType (ID, Code) VALUES (1, 'T'), (2, 'D2'); INSERT INTO GDOCUMENT (ID, IDGRDOCTYPE) VALUES (1, 2);" &
              "INSERT INTO SAFOption VALUES (0, 'Audit', 'REGISTER/GRDocType', 4)")
        Dim result = h.Server.NewObject("GRDocType").Execute("AggregateRecords", h.Params("ID/1", 9, "ID/2", 2, "TargetID", 1))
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
        Assert.Equal(2, obj.Field("ID"))
        Assert.True(obj.AddNew())
        Assert.Equal(41, obj.Field("SortNo"))
        obj.Field("Action") = "e"
        Assert.True(obj.Update())
        Assert.Equal(41L, Num(h, "SELECT SortNo FROM GRComment WHERE Action = 'e'"))
        obj.Requery()
        Assert.True(obj.Find("ID=3"))
        Assert.Equal(True, obj.Execute("MoveRow", h.Params("OB", obj, "Direction", 107)))
        Assert.Equal("30 20 10 40 41", Text(h, "SELECT group_concat(SortNo, ' ') FROM (SELECT SortNo FROM GRComment ORDER BY ID)"))
        Assert.Equal(3, obj.Field("ID"))
        Assert.Equal(True, obj.Attributes(CType(109, ISAFObjectAttributeEnum)))
        Assert.Equal("30 10 20 40 41", Text(h, "SELECT group_concat(SortNo, ' ') FROM (SELECT SortNo FROM GRComment ORDER BY ID)"))
        obj.FirstRec()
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
            Assert.True(obj.Update(), CStr(id))
        Next
        Dim fresh = AddRecord(h, "GRComment", "IDGRCommentType", 1, "Action", "new")
        Assert.True(fresh.Update())
        Assert.Equal("1 4 5 6", Text(h, "SELECT group_concat(ID, ' ') FROM (SELECT ID FROM GRComment WHERE Action = 'edited' ORDER BY ID)"))
        Assert.Equal(4L, Num(h, "SELECT COUNT(*) FROM GRComment"))
    End Sub

    <Fact>
    Public Sub ReportMemosAreHeldUntilUpdateAndDroppedByCancel()
        Dim h As New TestHost()
        Dim obj = AddRecord(h, "GRReport", "Code", "R1", "SCRIPT", "Function ScriptVal", "REPDESCRIPTION", "Sales")
        Assert.True(obj.Update())
        Assert.Equal("Function ScriptVal|Sales|R1", Text(h, "SELECT Script || '|' || RepDescription || '|' || DXCode FROM GRReport"))
        Assert.True(CDate(h.Scalar("SELECT SaveDate FROM GRReport")) > Now.AddMinutes(-1))
        Assert.Equal("Sales", CStr(obj.Field("REPDESCRIPTION")))
        h.Sql("UPDATE GRReport SET SaveDate = '2001-01-01 00:00:00'")
        obj = Opened(h, "GRReport", 1)
        obj.Field("SCRIPT") = "changed"
        Assert.True(obj.CancelUpdate())
        obj.Field("Name") = "Sales report"
        Assert.True(obj.Update())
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
        Assert.Equal("2 2", Text(h, "SELECT (SELECT group_concat(IDGRReport) FROM SAFShortcut) || ' ' || (SELECT group_concat(IDDefaultReport) FROM WQStatement)"))
        Assert.Equal(0L, Num(h, "SELECT COUNT(IDGRReport) FROM SAFUDefault") + Num(h, "SELECT COUNT(IDDefaultReport) FROM BQStatement"))
    End Sub

    Private Const Counters As String = "SELECT group_concat(DLastNoPrev || ',' || DLastNoNow || ',' || DLastNoNext || ',' || SDLastNoPrev || ',' || SDLastNoNow || ',' || SDLastNoNext, ' ') FROM (SELECT * FROM GRDocSeries ORDER BY ID)"

    Private Shared Sub TwoSeries(ByVal h As TestHost)
        h.Sql("INSERT INTO GRDocSeries (ID, Code, DLastNoPrev, DLastNoNow, DLastNoNext, SDLastNoPrev, SDLastNoNow, SDLastNoNext) VALUES (1, 'S1', 10, 25, 3, 1, 2, 3);" &
              "INSERT INTO GRDocSeries (ID, Code, BeginPeriod, DLastNoPrev, DLastNoNow, DLastNoNext, SDLastNoPrev, SDLastNoNow, SDLastNoNext) VALUES (2, 'S2', '2025-01-01 00:00:00', 5, 6, 7, 5, 6, 7)")
    End Sub

    <Fact>
    Public Sub ChangeFiscalYearShiftsTheCountersOfSeriesWithoutAPeriod()
        Dim h As New TestHost()
        TwoSeries(h)
        h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear")
        Assert.Equal("10,25,3,1,2,3 5,6,7,5,6,7", Text(h, Counters))
        h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear", h.Params("BeginDate", #1/1/2025#, "EndDate", #12/31/2025#))
        Assert.Equal("25,3,0,2,3,0 5,6,7,5,6,7", Text(h, Counters))
    End Sub

    <Fact>
    Public Sub ChangeFiscalYearWithNoEnumerateTakesTheHighestDocNoOfThePeriod()
        Dim h As New TestHost()
        TwoSeries(h)
        h.Sql("INSERT INTO GDOCUMENT (IDGRDocSeries, DealDate, DocNo) VALUES (1, '2025-03-01 00:00:00', 40), (1, '2025-12-31 00:00:00', 41), (1, '2026-01-02 00:00:00', 99), (2, '2025-05-01 00:00:00', 77)")
        h.Server.NewObject("GRDocSeries").Execute("ChangeFiscalYear", h.Params("BeginDate", #1/1/2025#, "EndDate", #12/31/2025#, "NoEnumerate", True))
        Assert.Equal("25,41,3,2,3,3 5,6,7,5,6,7", Text(h, Counters))
        Assert.Equal("40 41 99 77", Text(h, "SELECT group_concat(DocNo, ' ') FROM GDOCUMENT"))
    End Sub

    <Fact>
    Public Sub DocTypeEnterDocumentsGoesToGDocumentForTheDocumentType()
        Dim h As New TestHost()
        Dim cb As New ScriptedCallback()
        Dim p = h.Params("ID/1", 5, "CallBack", cb)
        h.Server.NewObject("GRDocType").Execute("EnterDocuments", p)
        Assert.Equal("GRDocType", CStr(ParamsValue(p, "IDTable")))
        Assert.Contains("A.IDGRDocType=5)", Text(h, "SELECT Params FROM SAFSPCall WHERE Name = 'GDocument_EnterDocuments'"))
        Assert.Equal({"Mes_EndEnterDocs"}, cb.Messages)
    End Sub

    <Fact>
    Public Sub DocTypeAfterUpdateParsesTheBookingQueriesOfItsRows()
        Dim h As New TestHost()
        h.Sql("CREATE TABLE BRAccInf (ID INTEGER PRIMARY KEY, IDGRDocType); INSERT INTO BRAccInf VALUES (1, 5), (2, 6), (3, 5)")
        h.Server.NewObject("GRDocType").Execute("AfterUpdate", Nothing, 5)
        Assert.Equal("ID|  1 = 1|ID|  1 = 3|", Text(h, "SELECT group_concat(replace(Params, char(10), '|'), '') FROM SAFSPCall WHERE Name = 'BRAccInf.ParseBookingQueries'").Replace(vbCr, ""))
    End Sub
End Class
