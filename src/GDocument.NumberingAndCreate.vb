' Builds a voucher's state reference number from a pattern option, sends document creation to a
' helper chosen by target type, runs a guarded data update before the structure update, and
' renumbers documents in every document series. WriteStateReferenceNo splits a "+"-separated
' pattern and joins quoted literals with formatted fields of the voucher's source document. It
' then either returns the result through params or stores it in L_VDVoucher. ChangeDocNumbers
' calls GetFiscalDates for each series to get a default period, picks one of three counters,
' numbers the matching documents one at a time and copies the new numbers to their bookings.
' Option Compare Text makes the Like patterns and the field-name "=" tests case-insensitive.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class GDocument

    ''' <summary>
    ''' An empty pattern option jumps straight to Err, so nothing is written. For the pattern
    ''' 'AB'+DocNo and a source DocNo of 15, the result is AB15.
    ''' </summary>
    Public Function WriteStateReferenceNo(ByRef params As SAFParamsTypeLib.ISAFParams)
        Dim res(20) As String
        On Error GoTo Err
        Dim data As String = Trim(CStr(mSAFConnect.GetOption(0, "ReferenceNo", "StateReferenceNo", "", False)))
        If data = "" Then GoTo Err
        ' Split replaces the 21-slot array, so un is the real piece count minus one.
        res = Split(data, "+")
        Dim newRefNo As String = ""
        Dim idref As Integer = CType(SAFServFunctions.ParamsValue(params, "DocObj"), SAFTypeLibNET.ISAFObject).Field("ID")

        ' A row comes back only while the voucher's StateReferenceNo is still empty. An existing
        ' number is therefore never rebuilt: rs is at EOF, newRefNo stays empty and nothing is
        ' stored.
        Dim rs As SAFTypeLibNET.ISAFObject = mSAFConnect.Parent.InitObject("SELECT TOP 1 IDSourceDoc FROM VDVoucherRow WHERE IDVDVoucher=" & idref & " AND EXISTS(SELECT * FROM L_VDVoucher WHERE IDRef=" & idref & " AND StateReferenceNo=N'')", "", "", "", 4)

        Dim gd As SAFTypeLibNET.ISAFObject
        Dim fieldObj As SAFTypeLibNET.ISAFObject
        Dim pa As Integer
        Dim d As Integer
        Dim i As Integer
        Dim un As Integer
        Dim fieldName As String
        Dim value As Object
        un = UBound(res)
        If Not rs.EOF Then
            gd = mSAFConnect.Parent.InitObject("GDocument", "", "ID=" & CStr(rs.Field("IDSourceDoc")), "", 1)
            For i = 0 To un
                res(i) = Trim(res(i))
                If Not res(i) = "" Then
                    ' Any piece holding an apostrophe counts as a literal, and Mid drops its first
                    ' and last characters.
                    If InStr(1, res(i), "'", CompareMethod.Binary) > 0 Then
                        newRefNo = newRefNo & Mid(res(i), 2, Len(res(i)) - 2)
                    Else
                        If InStr(1, res(i), ".", CompareMethod.Binary) > 0 Then
                            pa = 1
                            ' The loop leaves d at the last dot. For A.B.C, d is 4,
                            ' gd.Field("A.B") supplies the object and C is the field name.
                            Do While InStr(pa, res(i), ".", CompareMethod.Binary) > 0
                                d = InStr(pa, res(i), ".", CompareMethod.Binary)
                                pa = d + 1
                            Loop
                            fieldObj = CType(gd.Field(Mid(res(i), 1, d - 1)), SAFTypeLibNET.ISAFObject)
                            fieldName = UCase(Mid(res(i), pa))
                        Else
                            fieldObj = gd
                            fieldName = UCase(res(i))
                        End If
                        value = fieldObj.Field(fieldName)
                        ' With IsNotCommentDate set, a date becomes two-digit day, two-digit month
                        ' and the last two year digits. Day 5 of month 3 gives 0503 followed by
                        ' those year digits.
                        If fieldObj.Fields(fieldName).FType = SAFDataType.dtDate Then
                            If SAFServFunctions.ParamsValue(params, "IsNotCommentDate") Then newRefNo = newRefNo & Format(Day(CType(value, Date)), "00") & Format(Month(CType(value, Date)), "00") & Right(CStr(Year(CType(value, Date))), 2) Else newRefNo = newRefNo & CStr(value)
                        ElseIf fieldName = "REFERENCENO" Or fieldName = "SOURCEDOCNO" Or fieldName = "DOCNO" Then
                            newRefNo = newRefNo & CStr(value)
                        ElseIf fieldObj.Fields(fieldName).FType = SAFDataType.dtMoney Or fieldObj.Fields(fieldName).FType = SAFDataType.dtAmount Or fieldObj.Fields(fieldName).FType = SAFDataType.dtDecimal Or fieldObj.Fields(fieldName).FType = SAFDataType.dtExchangeRate Or fieldObj.Fields(fieldName).FType = SAFDataType.dtDiscount Or fieldObj.Fields(fieldName).FType = SAFDataType.dtPercentage Then
                            newRefNo = newRefNo & Format(CType(value, Decimal), "0.00")
                        Else
                            newRefNo = newRefNo & CStr(value)
                        End If
                    End If
                End If
            Next
        End If
        If Not newRefNo = "" Then
            ' With NoWrite set, the caller gets the number in params and the table is left
            ' unchanged. Otherwise apostrophes are doubled to keep the SQL string literal intact.
            If SAFServFunctions.ParamsValue(params, "NoWrite") Then
                SAFServFunctions.ParamsValue(params, "StateReferenceNo") = newRefNo
            Else
                mSAFConnect.ExecuteSQL("UPDATE L_VDVoucher SET StateReferenceNo=N'" & Replace(Trim(newRefNo), "'", "''") & "' WHERE IDRef=" & idref, 0)
            End If
        End If
' Both normal completion and any error arrive here. Resume Next keeps the cleanup from raising, so
' errors never reach the caller.
Err:
        On Error Resume Next
        rs = Nothing
        gd = Nothing
        fieldObj = Nothing
    End Function

    ''' <summary>
    ''' pEnd is the latest AccYearBegin, and pBegin is the day after the second latest. Each stays
    ''' at the zero date when there are too few accounting years.
    ''' </summary>
    Private Sub GetFiscalDates(ByRef pBegin As Date, ByRef pEnd As Date)
        pBegin = #12/30/1899#
        pEnd = #12/30/1899#
        Dim rs As SAFTypeLibNET.ISAFObject = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", 4)
        With rs
            If Not .EOF Then
                pEnd = .Field("AccYearBegin")
                .NextRec()
                If Not .EOF Then pBegin = CType(.Field("AccYearBegin"), Date).AddDays(1)
            End If
        End With
        rs = Nothing
    End Sub

    Public Function UpdateTableStruc(ByRef params As SAFParamsTypeLib.ISAFParams)
        UpdateTableStruc = Nothing
        ' LastStrucChange is stored as a number and read as an OLE Automation date, with 0 as the
        ' default.
        Dim d As Date = Date.FromOADate(CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)))
        ' The update runs only on SQL Server, only when the last structure change falls inside
        ' this window, and only for the Update_View action. mData.Execute is called in every case.
        If mSAFConnect.DBType = SAFTypeLibNET.DBTypeEnum.dbtSQLServer AndAlso (d > #1/1/1900# And d < #1/7/2011#) Then
            If CStr(SAFServFunctions.ParamsValue(params, "Action")) = "Update_View" Then
                mSAFConnect.ExecuteSQL("update GDocument set ExchangeRateRef=0.0639116485 where ExchangeRateRef=0.0639116", 4)
            End If
        End If
        mData.Execute("UpdateTableStruc", params, 0)
    End Function


    ''' <summary>
    ''' Returns Nothing after the helper runs.
    ''' </summary>
    Public Function CreateDocument(ByRef params As SAFParamsTypeLib.ISAFParams)
        CreateDocument = Nothing
        Dim SourceDoc As String = SAFServFunctions.ParamsValue(params, "SourceDoc")
        Dim TargetDoc As String = SAFServFunctions.ParamsValue(params, "TargetDoc")
        Dim f As New CreateDocFunc
        ' The Order pattern is tested before Invoice. "??Order" needs exactly two characters
        ' before Order, so BDBookingO falls to its own branch. Any other value, including an empty
        ' one, goes to CreateStoreDocument.
        If TargetDoc Like "??Order" Then
            f.CreateOrder(params, mSAFConnect)
        ElseIf TargetDoc Like "??Invoice" Then
            f.CreateInvoice(params, mSAFConnect)
        ElseIf TargetDoc = "BDBookingO" Then
            f.CreateBookingOrder(params, mSAFConnect)
        Else
            f.CreateStoreDocument(params, mSAFConnect)
        End If
        f = Nothing
    End Function

    Public Function ChangeDocNumbers(ByRef params As SAFParamsTypeLib.ISAFParams)
        Dim d As Date
        Dim d2 As Date
        Dim tmpRS As SAFTypeLibNET.ISAFObject
        Dim CallBack As SAFTypeLibNET.ISAFCallback = Nothing
        On Error GoTo err
        Dim rs As SAFTypeLibNET.ISAFObject
        Dim counterCol As String
        ' A missing BeginDate jumps to err with no error set, so the function returns quietly.
        If CDate(SAFServFunctions.ParamsValue(params, "BeginDate")) <= #12/30/1899# Then GoTo err
        rs = mSAFConnect.Parent.InitObject("SELECT ID, BeginPeriod, EndPeriod, BeginNum, EndNum FROM GRDocSeries", "", "", "", 1)

        With rs
            If params.Exists("CallBack") Then
                CallBack = CType(SAFServFunctions.ParamsValue(params, "CallBack"), SAFTypeLibNET.ISAFCallback)
                ' Progress total is the number of series, and one step is reported after each
                ' series.
                CallBack.Notify(2000, enuSAFNotifies.nDisplayProgress, "", .Count)
            End If
            Do While Not .EOF
                GetFiscalDates(d, d2)
                ' A series period set after the cutoff overrides the fiscal default one end at a
                ' time.
                If CType(.Field("BeginPeriod"), Date) > #1/1/1900# Then d = CType(.Field("BeginPeriod"), Date)
                If CType(.Field("EndPeriod"), Date) > #1/1/1900# Then d2 = CType(.Field("EndPeriod"), Date)
                ' A BeginDate at or after the period end advances DLastNoNext, one before the
                ' period start advances DLastNoPrev, and anything else advances DLastNoNow.
                If CDate(SAFServFunctions.ParamsValue(params, "BeginDate")) >= d2 Then
                    counterCol = "DLastNoNext"
                ElseIf CDate(SAFServFunctions.ParamsValue(params, "BeginDate")) < d Then
                    counterCol = "DLastNoPrev"
                Else
                    counterCol = "DLastNoNow"
                End If
                ' Without an EndDate, the comparison is a strict DealDate > BeginDate, so
                ' documents dated exactly BeginDate are skipped. BETWEEN includes both ends. The
                ' documents are numbered in order of deal date, then of their previous number.
                If CDate(SAFServFunctions.ParamsValue(params, "EndDate")) <= #12/30/1899# Then
                    tmpRS = mSAFConnect.Parent.InitObject("SELECT ID FROM GDocument WHERE IDGRDocSeries=" & CStr(rs.Field("ID")) & " AND DealDate>" & SAFServFunctions.SQLDate(SAFServFunctions.ParamsValue(params, "BeginDate"), False, False) & " ORDER BY DealDate, DocNo, ID", "", "", "", 4)
                Else
                    tmpRS = mSAFConnect.Parent.InitObject("SELECT ID FROM GDocument WHERE IDGRDocSeries=" & CStr(rs.Field("ID")) & " AND (DealDate BETWEEN " & SAFServFunctions.SQLDate(SAFServFunctions.ParamsValue(params, "BeginDate"), False, False) & " AND " & SAFServFunctions.SQLDate(SAFServFunctions.ParamsValue(params, "EndDate"), False, False) & ") ORDER BY DealDate, DocNo, ID", "", "", "", 4)
                End If
                Do While Not tmpRS.EOF
                    ' A zero counter starts at BeginNum, or at 1 when BeginNum is 0; otherwise it
                    ' goes up by one. With BeginNum 100, the documents get 100, 101, 102. The
                    ' counter is never reset, so numbering continues from its stored value.
                    mSAFConnect.ExecuteSQL("UPDATE GRDocSeries SET " & counterCol & "=(case when " & counterCol & "=0 then (case when BeginNum=0 then 1 else BeginNum end) else " & counterCol & "+1 end) WHERE ID=" & CStr(.Field("ID")), 0)
                    ' Each document reads the counter just written, so the two statements must
                    ' stay in this order, one pair per document.
                    mSAFConnect.ExecuteSQL("UPDATE D SET DocNo=S." & counterCol & " FROM GDocument D, GRDocSeries S WHERE S.ID=D.IDGRDocSeries AND D.ID=" & CStr(tmpRS.Field("ID")), 0)
                    tmpRS.NextRec()
                Loop
                ' Bookings take the new DocNo with the same date filter as the renumbered
                ' documents, so both stay in step.
                If CDate(SAFServFunctions.ParamsValue(params, "EndDate")) <= #12/30/1899# Then
                    mSAFConnect.ExecuteSQL("UPDATE B SET DocNo=D.DocNo FROM BBooking B, GDocument D WHERE D.ID=B.IDDoc AND D.IDGRDocSeries=" & CStr(rs.Field("ID")) & " AND D.DealDate>" & SAFServFunctions.SQLDate(SAFServFunctions.ParamsValue(params, "BeginDate"), False, False), 4)
                Else
                    mSAFConnect.ExecuteSQL("UPDATE B SET DocNo=D.DocNo FROM BBooking B, GDocument D WHERE D.ID=B.IDDoc AND D.IDGRDocSeries=" & CStr(rs.Field("ID")) & " AND (D.DealDate BETWEEN " & SAFServFunctions.SQLDate(SAFServFunctions.ParamsValue(params, "BeginDate"), False, False) & " AND " & SAFServFunctions.SQLDate(SAFServFunctions.ParamsValue(params, "EndDate"), False, False) & ")", 4)
                End If
                If Not (CallBack Is Nothing) Then CallBack.Notify(2000, enuSAFNotifies.nProgressStep, "", Nothing)
                .NextRec()
            Loop
        End With
' Reached on success too, with Err.Number 0, and then nothing is raised.
Err:
        tmpRS = Nothing
        rs = Nothing
        CallBack = Nothing
        ' A failure reaches the caller.
        If Err.Number <> 0 Then Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function
End Class
