Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class GDocument
    Implements ISAFObject, ISAFCallback


    ''' <summary>
    ''' Hands params unchanged to EnterDocuments and returns whatever that call returns.
    ''' </summary>
    Public Function MakeBookings(ByRef params As ISAFParams) As Object
        MakeBookings = EnterDocuments(params)
    End Function

    ''' <summary>
    ''' Post-save processing for the document held in params "DocObj". A per-user option can run a
    ''' stored procedure first, and a matching ID from it skips the row check. The document's row
    ''' table is then counted: with no rows, taxes and bookings are removed and the error path runs.
    ''' Otherwise document, reference and state numbers are filled as needed, the document may be
    ''' entered into bookings, and ReturnID is set.
    ''' </summary>
    Public Function AfterUpdate(ByRef params As ISAFParams) As Object
        Dim SAFDoc As ISAFObject
        Dim ID As String
        Dim RefType As String
        Dim DocName As String
        Dim tmpSAFObj As ISAFObject
        Dim CountObj As ISAFObject
        Dim tmpParams As ISAFParams
        Dim RowName As String
        Dim IDFieldName As String
        Dim SourceDocNo As String
        Dim UserID As Integer
        Dim dtDate As Date
        Dim BaseCurrency As Integer
        Dim RefCurrency As Integer
        Dim SAFParams() As String

        ' Every path returns Nothing; the useful result goes back through params as "ReturnID".
        AfterUpdate = Nothing
        SAFDoc = ParamsValue(params, "DocObj")
        ' Without a document object nothing is done, and ReturnID stays unset.
        If SAFDoc Is Nothing Then
            Exit Function
        End If
        UserID = mSAFConnect.UserID
        BaseCurrency = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
        RefCurrency = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)

        With SAFDoc

            RefType = .Field("RefType")
            DocName = .Field("DocName")

            ReDim SAFParams(0)

            ID = .Field("ID")
            SourceDocNo = .Field("SourceDocNo")

            ' The stored-procedure route is chosen per user through the
            ' StoredProcs/GDocument_AfterUpdate option, which defaults to False.
            If mSAFConnect.GetOption(mSAFConnect.UserID, "StoredProcs", "GDocument_AfterUpdate", False, False) Then

                ' Any error inside this block is cleared and resumes at AfterUpdate_NoSP, so a
                ' failing procedure falls back to the row count below.
                On Error GoTo AfterUpdate_SPErr
                tmpParams = mSAFConnect.Parent.newISAFParams()

                ParamsValue(tmpParams, "Name") = "GDocument_AfterUpdate"
                ParamsValue(tmpParams, "SPParams", "1", "Type") = adInteger
                ParamsValue(tmpParams, "SPParams", "1", "Direction") = adParamInput
                ParamsValue(tmpParams, "SPParams", "1", "Value") = ID
                ParamsValue(tmpParams, "SPParams", "2", "Type") = 16
                ParamsValue(tmpParams, "SPParams", "2", "Direction") = adParamInput
                ' The KeepTS and NoCostUpdate flags from the caller's params are passed to the
                ' procedure as 1 or 0.
                ParamsValue(tmpParams, "SPParams", "2", "Value") = If(CBool(ParamsValue(params, "KeepTS")), 1, 0)
                ParamsValue(tmpParams, "SPParams", "3", "Type") = 16
                ParamsValue(tmpParams, "SPParams", "3", "Direction") = adParamInput
                ParamsValue(tmpParams, "SPParams", "3", "Value") = If(CBool(ParamsValue(params, "NoCostUpdate")), 1, 0)
                ParamsValue(tmpParams, "SPParams", "4", "Type") = adInteger
                ' The fourth parameter is output only; the procedure reports success by returning
                ' this document's own ID.
                ParamsValue(tmpParams, "SPParams", "4", "Direction") = adParamOutput

                mSAFConnect.Execute("ExecuteSP", tmpParams)
                ' A DBNull or a different value falls through to the row count. For example, ID
                ' "125" with output 125 compares equal as text and jumps to AfterUpdate_Done.
                If Not IsDBNull(ParamsValue(tmpParams, "SPParams", "4", "Value")) Then
                    If CStr(ParamsValue(tmpParams, "SPParams", "4", "Value")) = ID Then
                        GoTo AfterUpdate_Done
                    End If
                End If
                GoTo AfterUpdate_NoSP
AfterUpdate_SPErr:
                Err.Clear()
                Resume AfterUpdate_NoSP
            End If
AfterUpdate_NoSP:
            ' From here on, any error goes to AfterUpdate_Err, which rolls back the connection and
            ' marks the document.
            On Error GoTo AfterUpdate_Err

            ' The row table and its linking field both depend on RefType, so the count covers only
            ' this document type's rows.
            RowName = SAFServFunctions.GetRowName(RefType)
            IDFieldName = SAFServFunctions.GetIDFieldName(RefType)
            CountObj = mSAFConnect.Parent.InitObject("select count(*) as C from " & RowName & " where " & IDFieldName & "=" & ID, "", "", "", 1)

            ' A document with no rows loses its taxes and bookings and has its totals zeroed,
            ' except for GUDocument. The GoTo then sends it deliberately through the error path,
            ' so the rollback and BookState update run there as well.
            If CInt(CountObj.Field("C")) = 0 Then
                mSAFConnect.ExecuteSQL("DELETE FROM GDTax WHERE IDGDocument = " & ID, SQLExecuteEnum.SQLDefault)
                mSAFConnect.ExecuteSQL("DELETE FROM BBooking WHERE IDDoc = " & ID, SQLExecuteEnum.SQLDefault)

                If RefType <> "GUDocument" Then
                    ' The SET clause grows with the document kind: CDAmortizing also sets
                    ' BookState 'NE', and VDVoucher clears BookState. A document matching both
                    ' conditions gets both clauses.
                    mSAFConnect.ExecuteSQL("UPDATE GDocument" & vbCrLf &
                        "SET TotalAmount=0, TotalAmountBase=0, TotalAmountRef=0, ApproxDifference=0, ApproxDifferenceBase=0, ApproxDifferenceRef=0 " & vbCrLf &
                         If(DocName = "CDAmortizing", ", BookState='NE'" & vbCrLf, "") &
                         If(RefType = "VDVoucher", ", BookState='' " & vbCrLf, "") &
                        "WHERE ID=" & ID, SQLExecuteEnum.SQLClientUpdate)
                End If

                CountObj = Nothing

                GoTo AfterUpdate_Err
            End If
            CountObj = Nothing

AfterUpdate_Done:

            ' Each numbering step sets attribute 49 and requeries DocObj before writing, so the
            ' writer works from freshly read field values.
            If SourceDocNo = "" And CStr(.Field("GRDocSeries.Formula")) <> "" Then
                CType(ParamsValue(params, "DocObj"), ISAFObject).Attributes(49) = True
                CType(ParamsValue(params, "DocObj"), ISAFObject).Requery(True, False, False)
                WriteSourceDocNo(params)
            End If

            ' Option Compare Text makes "VDVOUCHER" match a RefType of "VDVoucher". Vouchers
            ' therefore skip ReferenceNo and use the state-number branch below.
            If CStr(.Field("ReferenceNo")) = "" And (CStr(.Field("RefType")) <> "VDVOUCHER") Then
                CType(ParamsValue(params, "DocObj"), ISAFObject).Attributes(49) = True
                CType(ParamsValue(params, "DocObj"), ISAFObject).Requery(True, False, False)
                WriteReferenceNo(params)
            End If

            If CStr(.Field("RefType")) = "VDVOUCHER" Then
                'VFF State ReferenceNo in Voucher
                If CStr(.Field("StateReferenceNo")) = "" And CStr(.Field("DocName")) = "VDBank" Then
                    CType(ParamsValue(params, "DocObj"), ISAFObject).Attributes(49) = True
                    CType(ParamsValue(params, "DocObj"), ISAFObject).Requery(True, False, False)
                    WriteStateReferenceNo(params)
                End If
            End If


            'Automatic Enter Document
            If mSAFConnect.GetAccess(UserID, "DOCUMENT", If(DocName = "", RefType, DocName), 0, 1024, "") <> 0 Then
                ' Automatic entry needs the access check above to pass. It then needs either the
                ' user's EnterDocument option or DocName BDBookingRep; failing both,
                ' ReEnterDocument re-enters only documents that already have bookings.
                If CInt(mSAFConnect.GetUserOption(UserID, "GDocument", "EnterDocument", 0, False)) <> 0 Or (CStr(.Field("DocName")) = "BDBookingRep") Then
                    tmpParams = mSAFConnect.Parent.newISAFParams()
                    ' EnterDocuments gets this single ID under "ID"/"1". The caller's Filter is
                    ' copied across only when one was supplied.
                    ParamsValue(tmpParams, "ID", "1") = CInt(ID)
                    If Not IsNothing(ParamsValue(params, "Filter")) Then
                        ParamsValue(tmpParams, "Filter") = ParamsValue(params, "Filter")
                    End If

                    dtDate = Now
                    EnterDocuments(tmpParams)
                    tmpParams = Nothing
                ElseIf CInt(mSAFConnect.GetUserOption(UserID, "GDocument", "ReEnterDocument", 0, False)) <> 0 Then
                    ' The UNION checks both booking tables; a count above zero means the document
                    ' has been entered before.
                    tmpSAFObj = mSAFConnect.Parent.InitObject("SELECT ID FROM BBooking WHERE IDDoc=" & ID & " UNION SELECT ID FROM BTBooking WHERE IDDoc=" & ID, "", "", "", 1)
                    If tmpSAFObj.Count > 0 Then
                        tmpParams = mSAFConnect.Parent.newISAFParams()
                        ParamsValue(tmpParams, "ID", "1") = CInt(ID)
                        If Not IsNothing(ParamsValue(params, "Filter")) Then
                            ParamsValue(tmpParams, "Filter") = ParamsValue(params, "Filter")
                        End If
                        dtDate = Now
                        EnterDocuments(tmpParams)
                        tmpParams = Nothing
                    End If
                    tmpSAFObj = Nothing
                End If
            End If

            ' This is reached only on the success path; the error path leaves ReturnID unset.
            ParamsValue(params, "ReturnID") = CInt(ID)

        End With
        Exit Function
AfterUpdate_Err:
        ' Resume Next lets the rollback and the BookState update each run even if the other fails.
        On Error Resume Next

        mSAFConnect.Rollback()
        ' Every document except CDAmortizing is marked BookState 'DE' after a failure or an empty
        ' row set.
        If DocName <> "CDAmortizing" Then
            mSAFConnect.ExecuteSQL("UPDATE GDocument SET BookState = 'DE' WHERE ID = " & ID, SQLExecuteEnum.SQLClientUpdate)
        End If

    End Function

    ''' <summary>
    ''' Gives the document the next number from its series, using the counter that matches DocDate.
    ''' Returns True after both updates run; on any failure the return value is left unset.
    ''' </summary>
    Public Function WriteDocNo(ByRef params As ISAFParams)
        Dim tmpObj As ISAFObject
        Dim SAFDoc As ISAFObject
        Dim FieldName As String
        Dim SQL1 As String
        Dim SQL2 As String
        Dim dBeginPeriod As Date
        Dim dEndPeriod As Date

        On Error GoTo WriteDocNo_Err

        SAFDoc = ParamsValue(params, "DocObj")
        ' A document with no series (ID 0) gets no number.
        If CInt(SAFDoc.Field("IDGRDocSeries")) = 0 Then
            GoTo WriteDocNo_Err
        End If

        tmpObj = mSAFConnect.Parent.InitObject("SELECT BeginPeriod, EndPeriod, DLastNoNow, DLastNoPrev, DLastNoNext, BeginNum FROM GRDocSeries WHERE ID=" & CStr(SAFDoc.Field("IDGRDocSeries")), "", "", "", 4)

        With tmpObj
            If .EOF Then
                GoTo WriteDocNo_Err
            End If

            ' A period date before 1900 counts as unset, and the fiscal period from GetFiscalDates
            ' is used in its place.
            If CDate(.Field("BeginPeriod")) < #1/1/1900# Or CDate(.Field("EndPeriod")) < #1/1/1900# Then
                GetFiscalDates(dBeginPeriod, dEndPeriod)
            Else
                dBeginPeriod = CDate(.Field("BeginPeriod"))
                dEndPeriod = CDate(.Field("EndPeriod"))

            End If
        End With

        With SAFDoc
            'Document Number
            If CDate(.Field("DocDate")) < #1/1/1900# Or (CDate(.Field("DocDate")) >= dBeginPeriod And CDate(.Field("DocDate")) <= dEndPeriod) Then
                FieldName = "DLastNoNow"
            ElseIf CDate(.Field("DocDate")) < dBeginPeriod Then
                FieldName = "DLastNoPrev"
            Else
                FieldName = "DLastNoNext"
            End If
            ' A counter of 0 means no number has been issued yet. With BeginNum 100, DocNo and the
            ' counter both become 100; BeginNum 0 gives 1. The next call then takes counter plus
            ' one, 101.
            If CInt(tmpObj.Field(FieldName)) = 0 Then
                SQL1 = "DocNo=" & (If(CInt(tmpObj.Field("BeginNum")) = 0, 1, CInt(tmpObj.Field("BeginNum"))))
                SQL2 = FieldName & "=" & (If(CInt(tmpObj.Field("BeginNum")) = 0, 1, CInt(tmpObj.Field("BeginNum"))))
            Else
                SQL1 = "DocNo=B." & FieldName & "+1"
                SQL2 = FieldName & "=B." & FieldName & "+1"
            End If
            ' The document update must run before the counter update. It reads the old counter
            ' plus one, whereas reversing the order would give the document counter plus two and
            ' skip a number.
            mSAFConnect.ExecuteSQL("UPDATE A SET " & SQL1 &
                                    " FROM GDocument A, GRDocSeries B" &
                                    " WHERE B.ID=A.IDGRDocSeries AND A.ID=" & CStr(.Field("ID")), SQLExecuteEnum.SQLDefault)

            mSAFConnect.ExecuteSQL("UPDATE B SET " & SQL2 &
                                    " FROM GDocument A, GRDocSeries B" &
                                    " WHERE B.ID=A.IDGRDocSeries AND A.ID=" & CStr(.Field("ID")), SQLExecuteEnum.SQLDefault)
        End With
        ' WriteDocNo_Err is also reached by falling through, so the cleanup below runs on success
        ' too.
        WriteDocNo = True

WriteDocNo_Err:
        On Error Resume Next
        SAFDoc = Nothing
        tmpObj = Nothing
    End Function

    ''' <summary>
    ''' Builds SourceDocNo by evaluating the series Formula as a WinWrap Basic expression, with the
    ''' document exposed to the script.
    ''' </summary>
    Public Function WriteSourceDocNo(ByRef params As ISAFParams)
        Dim f As String
        Dim NewDoc As ISAFObject
        Dim formula As String
        Dim NoRequery As Boolean
        Dim SAFDoc As ISAFObject
        Dim VBCode As WinWrap.Basic.BasicNoUIObj = Nothing
        Dim PostFunc As String = ""

        SAFDoc = ParamsValue(params, "DocObj")
        formula = Trim(SAFDoc.Field("GRDocSeries.Formula"))
        If formula = "" Then
            GoTo WriteSourceDocNo_Err
        End If

        ' On SQL Server, a formula matching the docob!...! pattern triggers a deep requery with
        ' attribute 33 set to True. The previous value of that attribute is restored afterwards.
        If formula Like "*docob!*!*" And mSAFConnect.DBType = DBTypeEnum.DBSQLServer Then
            NoRequery = SAFDoc.Attributes(33)
            SAFDoc.Attributes(33) = True
            SAFDoc.Requery(True, True, False)
            SAFDoc.Attributes(33) = NoRequery
        End If


        VBCode = New WinWrap.Basic.BasicNoUIObj()
        VBCode.Secret = New Guid(SAXKey)
        VBCode.Initialize()
        VBCode.EventMode = True

        VBCode.AddExtension("$Feature IgnoreOnErrorIntoWithError On", Nothing)
        NewDoc = mSAFConnect.Parent.NewObject("ISAFObject")
        ' NewDoc holds SAFDoc in attribute 19 and is handed to the script engine as the DocOB
        ' extension, so the formula can reach the document.
        NewDoc.Attributes(19) = SAFDoc
        VBCode.AddExtension("-DocOB.", NewDoc)

        ' The formula is placed after "ScriptVal=", so it must be a single expression.
        f = "Option Explicit" & vbCrLf &
                "Public Function ScriptVal" & vbCrLf &
                vbTab & "ScriptVal=" & formula & vbCrLf &
                "End Function"

        VBCode.Code = f & vbCrLf &
                    "Sub Main" & vbCrLf &
                    "End Sub" & vbCrLf

        ' If the syntax check fails, PostFunc stays empty and nothing is written.
        If VBCode.SyntaxCheck Then
            VBCode.Run = True
            PostFunc = VBCode.Evaluate("ScriptVal")
            ' Every double quote is stripped from the evaluated result.
            PostFunc = Replace(PostFunc, """", "")
        End If

        If PostFunc <> "" Then
            ' With NoWrite set, the result goes back in params as "Sourcedocno" and the database
            ' is not touched. Otherwise single quotes are doubled for the N'' literal, so A'1 is
            ' stored as 'A''1'.
            If ParamsValue(params, "NoWrite") Then
                ParamsValue(params, "Sourcedocno") = PostFunc
            Else
                mSAFConnect.ExecuteSQL("UPDATE GDocument SET SourceDocNo=N'" & Replace(PostFunc, "'", "''") & "' WHERE ID=" & CStr(SAFDoc.Field("ID")), SQLExecuteEnum.SQLDefault)
            End If
        End If

' Both the early exit and the success path end here. The engine is shut down only if it was
' created, because an empty formula exits before creation.
WriteSourceDocNo_Err:
        On Error Resume Next
        SAFDoc = Nothing
        NewDoc = Nothing
        If VBCode IsNot Nothing Then
            VBCode.Shutdown()
            VBCode.Disconnect()
            VBCode = Nothing
        End If
    End Function

End Class
