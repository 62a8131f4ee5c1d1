Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET.SAFServerAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFLogDescriptionEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFLogActionEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFVarTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType
Imports Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies
Imports Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum
Imports Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle
Imports sa = Mellaria.SAF.ServFunctions.SAFServFunctions
Imports st = Mellaria.SAF.SAFTypeLibNET
Imports sp = Mellaria.SAF.SAFParamsTypeLib

Partial Public Class GDocument
    Implements st.ISAFObject
    Implements st.ISAFCallback

#Region "Booking"
    Public Function EnterDocuments(ByRef params As sp.ISAFParams) As Object
        Dim SingleDoc As Boolean
        Dim Filter As String
        Dim sParse As String
        Dim I As Integer
        Dim Ids(), Fields() As String
        Dim CallBack As st.ISAFCallback
        Dim Tmp As String = ""
        Dim DateFixed As DateTime
        Dim Temp As Integer
        Dim TmpTableName As String = ""
        Dim ErrMsg As String
        Dim RequestCancel As Boolean
        Dim ErrI As String = ""
        Dim IDValue As Integer
        Dim FieldList As String = ""
        Dim FromClaus As String
        Dim WhereClaus As String
        Dim Booked As Boolean
        Dim Oo As st.ISAFObject
        Dim coll As st.ISAFFields
        Dim It As st.ISAFField
        Dim tmpTable As String = ""
        Dim InsertSQL As String
        Dim InsertWhere As String
        Dim N As Integer
        Dim IDCount As Integer
        Dim IDList As String = ""
        Dim vo As sp.ISAFParams
        Dim Parse As sp.ISAFParams
        Dim ByDocType As Boolean
        Dim ModeDialog As Boolean
        CallBack = Nothing
        Fields = New String(-1) {}
        EnterDocuments = Nothing
        ' Every runtime error from here on jumps to ErrLabel. That appends Err.Description to ErrI
        ' and then falls into the same cleanup as a normal exit, so the temporary table is still
        ' dropped.
        On Error GoTo ErrLabel
        ErrMsg = "Err_ErrorEnterDocs"
        ' A CallBack entry puts the method in dialog mode. Only then are progress notifications
        ' and message boxes sent.
        If params.Exists("CallBack") = True Then
            ModeDialog = True
            CallBack = CType(sa.ParamsValue(params, "CallBack"), st.ISAFCallback)
        End If
        If ModeDialog Then
            CallBack.Notify(1000, enuSAFNotifies.SAFNotifyBegin, "", 9)
        End If
        ' Booking is refused when neither booking-center attribute is set. Both early exits return
        ' before ErrLabel and ExitLabel, so BookingError and ReturnID are left untouched.
        If CBool(mSAFConnect.Parent.Attributes(InBookingCenter)) = False And CBool(mSAFConnect.Parent.Attributes(InBookingCenterBCK)) = False Then
            'Error 2187: accounting module not in use
            If Not CallBack Is Nothing Then
                CallBack.MsgBox(1000, mSAFConnect.Parent.Translate("Mes_AccModuleDisabled", SAFLanguageEnum.SAFItalian, 1), SAFMsgBoxStyle.SAFOkOnly_Information, "", "", 0)
            End If
            Exit Function
        ElseIf CInt(mSAFConnect.Parent.Attributes(UserLevelAttrib)) > CInt(mSAFConnect.Parent.Attributes(UserGridLevelAttrib)) Then
            'Error 2179: may not enter the booking
            If Not CallBack Is Nothing Then
                CallBack.MsgBox(1000, mSAFConnect.Parent.Translate("Mes_EnterDocNotAllowed", SAFLanguageEnum.SAFItalian, 1), SAFMsgBoxStyle.SAFOkOnly_Information, "", "", 0)
            End If
            Exit Function
        End If

        ReDim Ids(0)
        ' With IDTable set to GRDocType, the IDs and filter select document types, and all
        ' documents of those types are booked.
        If Trim(sa.ParamsValue(params, "IDTable")) = "GRDocType" Then
            ByDocType = True
        Else
            ByDocType = False
        End If

        DateFixed = DateTime.FromOADate(CDbl(mSAFConnect.GetOption(0, "DateFixed", "Booking", 0, False)))
        ' These are the base eligibility rules. The document state is neither H nor P, the deal
        ' state is empty, the booking state is neither DE nor BE, and the document has no
        ' certified booking.
        sParse = "A.DocState<>'H' AND A.DocState<>'P' AND A.DealState=N'' AND A.BookState<>'DE' AND A.BookState<>'BE'"
        sParse += " AND NOT EXISTS (SELECT * FROM BBooking BB WHERE A.ID=BB.IDDoc AND BB.IsCertified=1)"
        ' When this option reads 1, the eligibility rules become the no-op "1=1". None of the
        ' state conditions are then applied in the SQL built here.
        If CInt(mSAFConnect.GetOption(0, "StoredProcs", "GDocument_EnterDocuments", 1, False)) = 1 Then sParse = "1=1"
        If IsNothing(sa.ParamsValue(params, "Filter")) Then
            If sa.ParamsCount(params, "ID") = 1 Then
                If ByDocType Then
                    ' Val turns the ID parameter into a number, so non-numeric text yields 0 and
                    ' matches no row.
                    Filter = sParse & " AND A.IDGRDocType=" & Val(sa.ParamsValue(params, "ID", "1"))
                    FromClaus = "GDocument A"
                Else
                    SingleDoc = True
                    Filter = sParse & " AND A.ID=" & Val(sa.ParamsValue(params, "ID", "1"))
                    'booking a single document:
                    'check first that it has no certified bookings
                    Oo = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM BBooking WHERE IDDoc=" & Val(sa.ParamsValue(params, "ID", "1")) & " AND IsCertified<>0", "", "", "", st.SAFRecordSetType.Forward_only)

                    ' A document with any certified booking is rejected before anything else is
                    ' tried. The GoTo marks BookingError, and no error is raised.
                    If CInt(Oo.Field("C")) > 0 Then
                        'could be improved, but for now it is only a trial
                        ErrMsg = "Err_HaveCertifiedBookings"
                        ' Each recordset from InitObject is marked safDestroy before its reference
                        ' is dropped, on every branch.
                        Oo.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                        Oo = Nothing
                        GoTo ErrLabel
                    End If
                    Oo.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                    Oo = Nothing

                    ' This checks that the one document passes the eligibility filter. An empty
                    ' result means it cannot be booked.
                    Oo = mSAFConnect.Parent.InitObject("SELECT A.ID FROM GDocument A WHERE " & Filter, "", "", "", st.SAFRecordSetType.Static_cursor)
                    If Oo.EOF Then
                        Oo.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                        Oo = Nothing
                        'check that the document is in the right state: operations already done
                        Oo = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument WHERE ID=" & Val(sa.ParamsValue(params, "ID", "1")) & " AND DealState IN('P','R')", "", "", "", st.SAFRecordSetType.Forward_only)
                        If CInt(Oo.Field("C")) = 1 Then
                            ErrMsg = ""
                        End If
                        Oo.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                        Oo = Nothing
                        GoTo ErrLabel
                    Else
                        Oo.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                        Oo = Nothing
                    End If
                    'with no bookings we go on, otherwise on to the booking's document
                    'if the booked document is a settlement, cancelling it leaves the
                    'booking, which can be cancelled since the settlement was cancelled and 'unprotected'

                    Filter = "A.ID=" & Val(sa.ParamsValue(params, "ID", "1"))
                    FromClaus = "GDocument A"
                End If
            Else
                Randomize()
                ' Rnd is in [0,1), so the suffix ranges from 1 to 100000. For example, Rnd 0.42
                ' gives tmpDIDs_42001.
                tmpTable = "tmpDIDs_" & Int(100000 * Rnd() + 1)
                mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpTable & " (DocID int, DocTypeID int, SAFType nvarchar(20))", SQLExecuteEnum.None)
                If ByDocType Then
                    ' In type mode, document type IDs and their SAFType are collected. The final
                    ' filter then joins GDocument rows to them through IDGRDocType and applies the
                    ' eligibility rules there.
                    InsertSQL = "INSERT INTO " & tmpTable & " (DocTypeID, SAFType) SELECT A.ID, A.SAFType FROM GRDocType A"
                    ' The NOT EXISTS clause keeps an ID that appears in more than one batch from
                    ' being inserted twice.
                    InsertWhere = " AND Not EXISTS (SELECT * FROM " & tmpTable & " T WHERE T.DocTypeID=A.ID)"
                    Filter = sParse & " AND A.IDGRDocType=T.DocTypeID"
                    ' For DBType 2, a unique clustered index with IGNORE_DUP_KEY drops duplicate
                    ' keys instead of failing. Other database types get the WITH PRIMARY index
                    ' form.
                    If mSAFConnect.DBType = 2 Then
                        mSAFConnect.ExecuteSQL("CREATE UNIQUE CLUSTERED INDEX DocID ON " & tmpTable & " (DocTypeID) WITH IGNORE_DUP_KEY", SQLExecuteEnum.ReturnRowsAffected)
                    Else
                        mSAFConnect.ExecuteSQL("CREATE INDEX DocID ON " & tmpTable & " (DocTypeID) WITH PRIMARY", SQLExecuteEnum.None)
                    End If
                Else
                    ' In document mode, the eligibility rules are applied while inserting, so T
                    ' holds only bookable documents. The final filter is then just the join.
                    InsertSQL = "INSERT INTO " & tmpTable & " (docID, DocTypeID, SAFType) SELECT A.ID, A.IDGRDocType, A.RefType FROM GDocument A"
                    InsertWhere = " AND Not EXISTS (SELECT * FROM " & tmpTable & " T WHERE T.DocID=A.ID) AND " & sParse
                    Filter = "A.ID=T.DocID"
                    If mSAFConnect.DBType = 2 Then
                        mSAFConnect.ExecuteSQL("CREATE UNIQUE CLUSTERED INDEX DocID ON " & tmpTable & " (DocID) WITH IGNORE_DUP_KEY", SQLExecuteEnum.ReturnRowsAffected)
                    Else
                        mSAFConnect.ExecuteSQL("CREATE INDEX DocID ON " & tmpTable & " (DocID) WITH PRIMARY", SQLExecuteEnum.None)
                    End If
                End If
                I = 0
                N = 0
                IDCount = sa.ParamsCount(params, "ID")
                'fill in the IDs, keeping ID=0 for generic documents
                For Each vo In sa.ParamsObject(params, "ID")
                    IDValue = CInt(sa.ParamsValue(vo, ""))
                    N = N + 1
                    If Not IDValue = 0 Then
                        IDList = IDList & "," & IDValue
                        I = I + 1
                    End If
                    ' A batch is flushed once it holds 21 IDs, or at the last parameter if the
                    ' batch is not empty. For example, 45 non-zero IDs give inserts of 21, 21 and
                    ' 3.
                    If I > 20 Or (N = IDCount And I > 0) Then
                        ' Mid from position 2 removes the leading comma of IDList.
                        mSAFConnect.ExecuteSQL(InsertSQL & " WHERE ID IN(" & Mid(IDList, 2) & ")" & InsertWhere, SQLExecuteEnum.None)
                        IDList = "" : I = 0
                    End If
                Next
                ' The comma form is a cross join. The join condition lives in Filter.
                FromClaus = "GDocument A, " + tmpTable & " T"
            End If
            'the specific filters are set here, as needed... they must be checked before the insert into the DocIDs table
        Else
            'the filter is built by the host
            Filter = UCase(Trim(sa.ParamsValue(params, "Filter")))
            'fix for critic error 5094
            Filter = Replace(Filter, "REFTYPE = 'VDCASH'", "DOCNAME = 'VDCASH'")
            ' Each Replace must match the exact spacing "REFTYPE = '". A filter written as
            ' "REFTYPE='VDBANK'" is left unchanged.
            Filter = Replace(Filter, "REFTYPE = 'VDBANK'", "DOCNAME = 'VDBANK'")
            Filter = Replace(Filter, "REFTYPE = 'VDBALANCEDOC'", "DOCNAME = 'VDBALANCEDOC'")
            Filter = Replace(Filter, "REFTYPE = 'DDPRODUCTION'", "DOCNAME = 'DDPRODUCTION'")
            Filter = Replace(Filter, "REFTYPE = 'CDAMORTIZING'", "DOCNAME = 'CDAMORTIZING'")
            Filter = Replace(Filter, "REFTYPE = 'CDCONSUMPTION'", "DOCNAME = 'CDCONSUMPTION'")
            Filter = Replace(Filter, "REFTYPE = 'CDMOVEMENT'", "DOCNAME = 'CDMOVEMENT'")
            Filter = Replace(Filter, "REFTYPE = 'CDREBUILDING'", "DOCNAME = 'CDREBUILDING'")
            Filter = Replace(Filter, "REFTYPE = 'CDRECEIPTS'", "DOCNAME = 'CDRECEIPTS'")
            Filter = Replace(Filter, "REFTYPE = 'SDEXPENSED'", "DOCNAME = 'SDEXPENSED'")
            Filter = Replace(Filter, "REFTYPE = 'WDACCOUNT'", "DOCNAME = 'WDACCOUNT'")
            Filter = Replace(Filter, "REFTYPE = 'WDHOLDBACK'", "DOCNAME = 'WDHOLDBACK'")
            Filter = Replace(Filter, "REFTYPE = 'WDPAYOUT'", "DOCNAME = 'WDPAYOUT'")
            'End of fix for critic error 5094
            Filter = Replace(Filter, "REFTYPE = 'BDBookingRep'", "DOCNAME = 'BDBookingRep'")
            I = 0
            ' Both "REFTYPE = '" and "DOCNAME = '" are 11 characters long, so the quoted value
            ' starts at I+11.
            I = InStr(1, Filter, "REFTYPE = '")
            If I = 0 Then I = InStr(1, Filter, "DOCNAME = '")
            If I Then
                Tmp = Mid(Filter, I + 11, InStr(I + 11, Filter, "'") - (I + 11))
                ' Several document names share one link table. Any other name maps to "L_"
                ' followed by the name.
                If Tmp = "VDCASH" Or Tmp = "VDBANK" Or Tmp = "VDBALANCEDOC" Then
                    TmpTableName = "L_VDVoucher"
                ElseIf Tmp = "DDPRODUCTION" Then
                    TmpTableName = "L_DDMovement"
                ElseIf Tmp = "CDAMORTIZING" Or Tmp = "CDCONSUMPTION" Or Tmp = "CDMOVEMENT" Or Tmp = "CDREBUILDING" Or Tmp = "CDRECEIPTS" Then
                    TmpTableName = "L_CADocument"
                ElseIf Tmp = "WDACCOUNT" Or Tmp = "WDHOLDBACK" Or Tmp = "WDPAYOUT" Then
                    TmpTableName = "L_WDocument"
                Else
                    TmpTableName = "L_" & Tmp
                End If
                ' The named object's fields are scanned to find which of them the filter mentions.
                ' This decides whether the query must go through the link table.
                Oo = mSAFConnect.Parent.NewObject(Tmp)
                coll = Oo.Fields

                For Each It In coll
                    ' SQL buffer fields and computed fields are skipped.
                    If Not CBool(It.Attributes(SAFFieldIsSQLBuffer)) And Not CBool(It.Attributes(SAFFieldIsComputed)) Then
                        I = 0
                        ' A leading "ID" is removed before the search, so field IDPartner is found
                        ' by any occurrence of "PARTNER" in the filter. This is a plain substring
                        ' test, so it can also match inside longer names.
                        I = InStr(1, Filter, If(Left(It.Name, 2) = "ID", Right(It.Name, Len(It.Name) - 2), It.Name))
                        If I Then
                            FieldList = FieldList & "," & It.Name
                        End If
                    End If
                Next
                Oo = Nothing
            End If
            If Len(Filter) = 0 Then
                'empty filter: probably all documents are being entered...
                'select from GDocument without checking the other fields, which do not exist in GDocument
                FromClaus = "GDocument A"
                ' With no filter, every eligible document not yet booked is selected, and
                ' BookState OK and NE are excluded as well.
                Filter = sParse & " AND A.BookState<>'OK' AND A.BookState<>'NE'"
            Else
                If ByDocType Then
                    Oo = mSAFConnect.Parent.NewObject("GRDocType")
                    Filter = "<<<10>>>" + Filter
                Else
                    If FieldList = "" Then
                        Oo = mSAFConnect.Parent.NewObject("GDocument")
                    Else
                        Oo = mSAFConnect.Parent.NewObject(Tmp)
                        Fields = Split(FieldList, ",")
                    End If
                End If
                Parse = mSAFConnect.Parent.newISAFParams
                sa.ParamsValue(Parse, "SelectQuery") = Filter
                ' ParseFields returns an extra where clause and leaves the From and Where parts in
                ' Parse.
                WhereClaus = Oo.Execute("ParseFields", Parse, 0)

                FromClaus = sa.ParamsValue(Parse, "From")
                Filter = sa.ParamsValue(Parse, "Where")
                Parse = Nothing
                Oo = Nothing

                If FieldList <> "" Then
                    ' The parsed From names the document object's own type under alias A. It is
                    ' swapped for GDocument A plus its link table as L_D.
                    FromClaus = Replace(FromClaus, Tmp + " A", "GDocument A, " + TmpTableName + " L_D", , , vbTextCompare)
                    'now join the L_ table (GDocument too if wanted, but it is not needed)
                    For I = 1 To UBound(Fields)
                        ' References to matched fields are moved from alias A to L_D, because
                        ' those columns belong to the link table and not to GDocument.
                        WhereClaus = Replace(WhereClaus, "A." & Fields(I), "L_D." & Fields(I), , , vbTextCompare)
                        Filter = Replace(Filter, "A.ID" & Fields(I), "L_D.ID" & Fields(I), , , vbTextCompare)
                    Next
                    ' Each link row is tied to its document through IDRef.
                    Filter = If(Trim(Filter) = "", "A.ID=L_D.IDRef", "A.ID=L_D.IDRef AND " & Filter)
                End If

                If ByDocType Then
                    ' In type mode, GDocument is added in front and each document is joined to its
                    ' type through A10.ID.
                    FromClaus = "GDocument A," & FromClaus
                    If Len(Filter) = 0 Then
                        Filter = "A.IDGRDocType=A10.ID"
                    Else
                        Filter = "A.IDGRDocType=A10.ID AND " & Filter
                    End If
                    If Len(WhereClaus) Then
                        Filter = Filter & " AND " & WhereClaus
                    End If
                Else
                    If Len(WhereClaus) Then
                        If Len(Filter) = 0 Then
                            Filter = WhereClaus
                        Else
                            Filter = Filter + " AND " & WhereClaus
                        End If
                    End If
                End If

                ' The eligibility rules are always ANDed in front of the host's conditions.
                If Len(Filter) = 0 Then
                    Filter = sParse
                Else
                    Filter = sParse & " AND " & Filter
                End If
            End If
        End If
        'filter holds the where clause

        If ModeDialog Then
            CallBack.Notify(1000, enuSAFNotifies.SAFNotifyWorking, "", Nothing)
        End If
        Tmp = "select A.ID from " + FromClaus + " WHERE " + Filter
        ' A single document uses the plain select. All other cases pass through the connection's
        ' parseSQL, which returns the SQL text actually sent.
        If Not SingleDoc Then
            Parse = mSAFConnect.Parent.newISAFParams
            sa.ParamsValue(Parse, "SQL") = Tmp
            Tmp = mSAFConnect.Execute("parseSQL", Parse)
            Parse = Nothing
        End If

        Parse = mSAFConnect.Parent.newISAFParams()
        sa.ParamsValue(Parse, "Name") = "GDocument_EnterDocuments"
        sa.ParamsValue(Parse, "SPParams", "1", "Type") = SAFLongType
        sa.ParamsValue(Parse, "SPParams", "1", "Direction") = SAFDirectionEnum.SAFDirectionInput
        If SingleDoc = True Then
            ' Parameter 1 is the document ID when booking a single document, and 0 otherwise.
            sa.ParamsValue(Parse, "SPParams", "1", "Value") = sa.ParamsValue(params, "ID", "1")
        Else
            sa.ParamsValue(Parse, "SPParams", "1", "Value") = 0
        End If

        sa.ParamsValue(Parse, "SPParams", "2", "Type") = SAFVarCharType
        ' The declared size is the string's length plus 5, so it grows with the select built
        ' above.
        sa.ParamsValue(Parse, "SPParams", "2", "Size") = Len(" and ID in(" & Tmp & ")") + 5
        sa.ParamsValue(Parse, "SPParams", "2", "Direction") = SAFDirectionEnum.SAFDirectionInput
        sa.ParamsValue(Parse, "SPParams", "2", "Value") = " and ID in(" & Tmp & ")"

        sa.ParamsValue(Parse, "SPParams", "3", "Type") = SAFLongType
        sa.ParamsValue(Parse, "SPParams", "3", "Direction") = SAFDirectionEnum.SAFDirectionInput
        sa.ParamsValue(Parse, "SPParams", "3", "Value") = mSAFConnect.UserID

        sa.ParamsValue(Parse, "SPParams", "4", "Type") = SAFLongType
        sa.ParamsValue(Parse, "SPParams", "4", "Direction") = SAFDirectionEnum.SAFDirectionOutPut

        mSAFConnect.Execute("ExecuteSP", Parse)

        ' Output parameter 4 is a result code. Only a value of 0 or below sets Booked.
        If CInt(sa.ParamsValue(Parse, "SPParams", "4", "Value")) > 0 Then
            ErrMsg = mSAFConnect.Parent.Translate("Err_ErrorEnterDocs", SAFLanguageEnum.SAFItalian, 1)
            ' Code 30 means the limit on bookings run at once was reached. Only "..." is appended
            ' instead of the detail.
            If CInt(sa.ParamsValue(Parse, "SPParams", "4", "Value")) = 30 Then
                'the highest number of bookings run at once was reached
                ErrI = "..."
            Else
                ErrI = vbCrLf & sa.ParamsValue(Parse, "SPParams", "4", "Value") & ": " & sa.ParamsValue(Parse, "SPParams", "2", "Value")
            End If
        Else
            Booked = True
        End If

        Parse = Nothing
        ' The success path skips ErrLabel so that ErrI is not overwritten.
        GoTo ExitLabel
ErrLabel:
        ErrI = vbCrLf & Err.Description
        ' Errors during cleanup are ignored, so the notifications, flags and table drop below all
        ' still run.
        On Error Resume Next
ExitLabel:
        If Not Booked Then
            If ModeDialog Then
                CallBack.Notify(1000, enuSAFNotifies.SAFNotifyWorking, "", Nothing)
                CallBack.Notify(1000, enuSAFNotifies.SAFNotifyEnd, "", Nothing)
                ' A message is shown only when both the detail text and the message key are
                ' non-blank.
                If Not Trim(ErrI) = "" And Not Trim(ErrMsg) = "" Then
                    CallBack.MsgBox(1000, mSAFConnect.Parent.Translate(ErrMsg, SAFLanguageEnum.SAFItalian, 1) & ErrI, SAFCriticalMessage, "", "", 0)
                End If
            End If
            ' BookingError is set on failure even without a dialog.
            sa.ParamsValue(params, "BookingError") = True
        Else
            If CInt(mSAFConnect.GetOption(0, "StoredProcs", "GDocument_EnterDocuments", 1, False)) <> 1 Then
                ' Temp keeps its default of 0 in this method, so booking rows with SessionID 0 are
                ' counted.
                Oo = mSAFConnect.Parent.InitObject("SELECT Count(*) AS C FROM BTBooking WHERE SessionID=" & Temp, "", "", "", st.SAFRecordSetType.Forward_only)
                ' Failed entries are written to SAFLog with the document's type, number and date.
                ' Errors in that insert are ignored.
                If CInt(Oo.Field("C")) > 0 And CBool(mSAFConnect.GetOption(0, "General", "EnterDocLog", 0, False)) Then
                    mSAFConnect.ExecuteSQL("insert into SAFLog (TS,Action, Description, SAFType, RecID, Name, DocDate, IDSAFUser)" & vbCrLf &
                      "select " & sa.SQLDate(DateTime.FromOADate(Today.ToOADate() + TimeOfDay.ToOADate()), True, True) & ", 2, N'Account entry error', D.RefType, D.ID, D.SourceDocNo, D.DealDate, " & mSAFConnect.UserID & vbCrLf &
                      "from BTBooking B with (nolock) inner join GDocument D with (nolock) on D.ID=B.IDDoc" & vbCrLf &
                      "where B.SessionID=" & Temp, SQLExecuteEnum.IgnoreErrors Or SQLExecuteEnum.ReturnRowsAffected)
                End If
            Else
                Oo = mSAFConnect.Parent.InitObject("select 0 as c", "", "", "", st.SAFRecordSetType.Forward_Only_readonly_Recordset)
            End If
            If ModeDialog Then
                CallBack.Notify(1000, enuSAFNotifies.SAFNotifyWorking, "", Nothing)
                CallBack.Notify(1000, enuSAFNotifies.SAFNotifyEnd, "", Nothing)
                ' Check whether there were errors and show their message:
                If CInt(Oo.Field("C")) > 0 Then
                    CallBack.MsgBox(1000, mSAFConnect.Parent.Translate("Err_ErrorEnterDocs", SAFLanguageEnum.SAFItalian, 1), SAFMsgBoxStyle.SAFOkOnly_Critical, "", "", 0)
                    sa.ParamsValue(params, "BookingError") = True
                Else
                    If RequestCancel Then
                        CallBack.MsgBox(1000, mSAFConnect.Parent.Translate("Mes_EnterDocLocked", SAFLanguageEnum.SAFItalian, 1), st.SAFMsgBoxStyle.SAFOkOnly_Information, "", "", 0)
                    Else
                        CallBack.MsgBox(1000, mSAFConnect.Parent.Translate("Mes_EndEnterDocs", SAFLanguageEnum.SAFItalian, 1), st.SAFMsgBoxStyle.SAFOkOnly_Information, "", "", 0)
                    End If
                End If
            End If
            ' Oo can still be Nothing here, depending on which path reached the exit.
            If Not Oo Is Nothing Then
                Oo.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
                Oo = Nothing
            End If
        End If
        If Not Trim(tmpTable) = "" Then
            ' The drop only runs if the table still exists, and errors are ignored, so a failure
            ' during creation does not break cleanup.
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" + tmpTable + "', N'U') IS NOT NULL DROP TABLE " + tmpTable, SQLExecuteEnum.IgnoreErrors)
        End If
        ' ReturnID is set to the first ID whether or not booking succeeded.
        sa.ParamsValue(params, "ReturnID") = sa.ParamsValue(params, "ID", "1")
        Return EnterDocuments
    End Function
#End Region

End Class
