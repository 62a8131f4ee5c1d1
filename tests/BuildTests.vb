' Issue 2: the objects connect, create their tables, and take the record path as the host drives it.
Public Class BuildTests
    ''' <summary>
    ''' Each named table must show up exactly once in sqlite_master. COLLATE NOCASE matches the name
    ''' whatever case the creating code used. GDDRAFT is checked separately because it must exist as
    ''' a view, not as a table.
    ''' </summary>
    <Fact>
    Public Sub UpdateTableStrucCreatesTablesAndViews()
        Dim h As New TestHost()
        For Each t In New String() {"GRCURRENCY", "GRDOCSERIES", "GRDOCTYPE", "GRCOMMENT", "GRCOMMENTTYPE", "GRREPORT", "GRTERMDELIVERY", "GRTERMPAYMENT", "GDTAX", "GDOCREL", "GDPROMPTDATE", "GDDRAFTROW", "L_GDDRAFT"}
            Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name='" & t & "' COLLATE NOCASE"))
        Next
        Assert.Equal(1L, h.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type='view' AND name='GDDRAFT' COLLATE NOCASE"))
        ' Two tax amounts for document 5 must come back from C_GDTax as a single row holding their
        ' sum, 100 + 50 = 150.
        h.Sql("INSERT INTO GDTax (IDGDocument, Amount) VALUES (5, 100), (5, 50)")
        Assert.Equal(150.0, h.Scalar("SELECT Amount FROM C_GDTax WHERE IDGDocument = 5"))
    End Sub

    <Fact>
    Public Sub RecordPathWritesReadsAndDeletes()
        Dim h As New TestHost()
        ' The full record path through the host's object: add and validate a prompt date, update
        ' it, read it back by filtering on its new ID, delete it, and find the table empty.
        Dim obj = h.Server.NewObject("GDPromptDate")
        obj.Init()
        obj.AddNew()
        obj.Field("PromptDate") = #2026-12-15#
        obj.Field("PaidPercent") = 40
        Assert.True(obj.IsValid)
        Assert.True(obj.Update())
        Dim id = obj.Field("ID")
        Dim back = h.Server.NewObject("GDPromptDate")
        back.Filter = "ID=" & id
        back.Init()
        Assert.Equal(#2026-12-15#, back.Field("PromptDate"))
        Assert.Equal(40.0, back.Field("PaidPercent"))
        Assert.True(back.Delete())
        Assert.Equal(0L, h.Scalar("SELECT COUNT(*) FROM GDPromptDate"))
    End Sub
End Class
