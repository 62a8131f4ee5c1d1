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
End Class
