Option Compare Text

''' <summary>
''' CloneDocument: a copy of each document of params "ID" with its rows, made the way
''' CreateCreditDocument makes its copy but with amounts and signs kept. AfterUpdate runs on each
''' copy; the copies' IDs go back as "TargetID" 1..n and the last one as "ReturnID".
''' </summary>
Module CloneDocFunctions

    Public Function CloneDoc(ByRef params As ISAFParams, ByVal connect As ISAFConnect) As Object
        Dim vDocInfo, vData, vNDoc, vRows, vNRows As ISAFObject
        Dim vDocName, vIDField As String
        Dim vIDDoc, vNewIDDoc, J As Integer
        Dim vIDParam, vUpdateParams As ISAFParams

        CloneDoc = False
        J = 1
        For Each vIDParam In ParamsObject(params, "ID")
            vIDDoc = ParamsValue(vIDParam, "")
            If vIDDoc Then
                vDocInfo = connect.Parent.InitObject("SELECT RefType, DocName FROM GDocument WHERE ID=" & vIDDoc)
                If vDocInfo.EOF Then GoTo NextDoc
                vDocName = If(CStr(vDocInfo.Field("DocName")) <> "", vDocInfo.Field("DocName"), vDocInfo.Field("RefType"))
                If vDocName = "" Then GoTo NextDoc
                vData = connect.Parent.InitObject(vDocName, , "ID=" & vIDDoc)
                If vData.EOF Then GoTo NextDoc

                vNDoc = connect.Parent.InitObject(vDocName, , "0=1", , SAFRecordSetType.safRecordSetTypeTable)
                vNDoc.Execute("DisableLogging")
                vNDoc.AddNew()
                CopyFields(vData, vNDoc, "|ID|IDRef|SYS_FLAGS|DocNo|SourceDocNo|DocGUID|BookState|IsCertified|ReferenceNo|IDSDOrder|IDPDOrder|IDSDInvoice|IDPDInvoice|", "", 0, connect)
                vNDoc.Update()
                vNewIDDoc = vNDoc.Field("ID")

                ' Rows follow their header; rows pointing at another row through IDFirst follow that
                ' row's copy.
                vIDField = GetIDFieldName(vDocName)
                vRows = connect.Parent.InitObject(GetRowName(vDocName), , vIDField & "=" & vIDDoc & " AND (IDFirst IS NULL OR IDFirst=0)")
                vNRows = connect.Parent.InitObject(GetRowName(vDocName), , "0=1", , SAFRecordSetType.safRecordSetTypeTable)
                Do While Not vRows.EOF
                    CopyRow(GetRowName(vDocName), vRows, vNRows, vIDField, vNewIDDoc, 0, connect)
                    vRows.NextRec()
                Loop

                vNDoc.Execute("EnableLogging")
                vUpdateParams = connect.Parent.newISAFParams()
                ParamsValue(vUpdateParams, "ID", "1") = vNewIDDoc
                vNDoc.Execute("AfterUpdate", vUpdateParams)
                If connect.GetAudit(0, "Document", vDocName, 0, 8) = 8 Then
                    connect.WriteLog(LogActionEnum.LogActionUpdate, vDocName, vNewIDDoc, vDocName & " Created/Updated (from: " & vDocName & ")", vNDoc.Field("SourceDocNo"), CInt(CDate(vNDoc.Field("DocDate")).ToOADate()))
                End If
                ParamsValue(params, "TargetID", CStr(J)) = vNewIDDoc : J = J + 1
                ParamsValue(params, "ReturnID") = vNewIDDoc
                CloneDoc = True
            End If
NextDoc:
            vNRows = Nothing
            vRows = Nothing
            vNDoc = Nothing
            vData = Nothing
            vDocInfo = Nothing
        Next
    End Function

    ''' <summary>Copies a row into vNRows under the new document, then the rows whose IDFirst is that row.</summary>
    Private Sub CopyRow(ByVal vRowName As String, ByVal vRows As ISAFObject, ByVal vNRows As ISAFObject, ByVal vIDField As String, ByVal vNewIDDoc As Integer, ByVal vNewIDFirst As Integer, ByVal connect As ISAFConnect)
        Dim vChildRows As ISAFObject
        Dim vNewIDRow As Integer

        vNRows.AddNew()
        CopyFields(vRows, vNRows, "|ID|SYS_FLAGS|", "|" & vIDField & "|IDDoc|", vNewIDDoc, connect)
        If vNewIDFirst Then vNRows.Field("IDFirst") = vNewIDFirst
        vNRows.Update()
        vNewIDRow = vNRows.Field("ID")
        vChildRows = connect.Parent.InitObject(vRowName, , "IDFirst=" & CStr(vRows.Field("ID")))
        Do While Not vChildRows.EOF
            CopyRow(vRowName, vChildRows, vNRows, vIDField, vNewIDDoc, vNewIDRow, connect)
            vChildRows.NextRec()
        Loop
    End Sub

    ''' <summary>Copies the fields of the current record, leaving out link fields (type 1000) and the names in skip; the header dates become today and the user the current one; the names in repoint get vNewID.</summary>
    Private Sub CopyFields(ByVal vFrom As ISAFObject, ByVal vTo As ISAFObject, ByVal skip As String, ByVal repoint As String, ByVal vNewID As Integer, ByVal connect As ISAFConnect)
        Dim vField As ISAFField
        Dim vFldName As String

        For Each vField In vFrom.Fields
            vFldName = vField.Name
            If vField.FType <> 1000 And InStr(skip, "|" & vFldName & "|") = 0 Then
                If InStr(repoint, "|" & vFldName & "|") Then
                    vTo.Field(vFldName) = vNewID
                ElseIf repoint = "" And (vFldName = "DocDate" Or vFldName = "DealDate") Then
                    vTo.Field(vFldName) = Today
                ElseIf repoint = "" And vFldName = "IDSAFUser" Then
                    vTo.Field(vFldName) = connect.UserID
                Else
                    vTo.Field(vFldName) = vFrom.Field(vFldName)
                End If
            End If
        Next
    End Sub

End Module
