' Changes the currency of a stored document. It reads the document header, refuses certified
' documents and, for existing documents, those linked for invoicing, then works out a target
' currency and rate, asking the user through the callback's input box when allowed. It then
' rewrites the header's currency and rate and rescales the row amounts and prices with SQL
' updates. New documents (IsCreated) skip the dialog and convert amounts directly, while existing
' ones rebuild amounts from their base columns and then run the document's AfterUpdate. It shares
' class fields such as mSAFConnect, mBaseCurrency, mRefCurrency, mReverseRate, dlgCurList and
' mCurIDList, and every path ends at BacktoCaller, which reports any error through the callback.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Partial Public Class GDocument
    Implements ISAFObject, ISAFCallback

#Region "Public Functions"
    ''' <summary>
    ''' Reads CallBack, ID, IsCreated, BaseToRef, NoUI and UserFields from pParams, and for existing
    ''' documents writes TargetID and ReturnID back into it; no return value is assigned, so callers
    ''' get Nothing.
    ''' </summary>
    Public Function ChangeCurrency(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        Dim I As Integer
        Dim iCurID As Integer
        Dim DocDate As System.DateTime
        Dim DocName As String
        Dim sErr As String = ""
        Dim DocID As Integer
        Dim sField As String
        Dim SourceDocNo As String
        Dim IsApproximated As Boolean
        Dim CallBack As ISAFCallback = Nothing
        Dim CurCode As String = ""
        Dim UFieldUnitPrice As String
        Dim UFieldPrice As String
        Dim rs As ISAFObject
        Dim rsFields As ISAFObject
        Dim rsDoc As ISAFObject
        Dim oParams As SAFParamsTypeLib.ISAFParams
        Dim oDocParams As SAFParamsTypeLib.ISAFParams
        Dim bIsNew As Boolean
        Dim bDone As Boolean
        Dim OldRate As Double
        Dim ConversionRate As Decimal
        Dim CurrencyAbbrev2 As String = ""
        Dim CurrencyAbbrev As String = ""
        Dim RefRate As Decimal
        Dim DocTable As String
        Dim RowName As String
        SourceDocNo = ""
        ' Any runtime error jumps to BacktoCaller with bDone still False, so the generic
        ' Err_ChangeCurrency message is shown.
        On Error GoTo BacktoCaller
        If pParams.Exists("CallBack") Then CallBack = CType(ServFunctions.SAFServFunctions.ParamsValue(pParams, "CallBack"), ISAFCallback)
        DocID = ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1")
        ' A zero ID leaves without any change, and because bDone is False the generic error
        ' message follows.
        If DocID = 0 Then GoTo BacktoCaller
        mBaseCurrency = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
        rs = mSAFConnect.Parent.InitObject("SELECT Code FROM GRCurrency WHERE ID=" & mBaseCurrency, "", "", "", SAFRecordSetType.SAFDynamicRecordSet)
        If Not rs.EOF Then
            ' mReverseRate is only ever set to True here; when the base currency code is EUR, the
            ' dialog shows and reads rates as their reciprocal. Option Compare Text makes this
            ' comparison case-insensitive.
            If CStr(rs.Field("Code")) = "EUR" Then mReverseRate = True
        End If
        rs = Nothing
        bIsNew = ServFunctions.SAFServFunctions.ParamsValue(pParams, "IsCreated")
        rs = mSAFConnect.Parent.InitObject("SELECT D.RefType, D.DocName, D.SourceDocNo, D.DocDate, D.IsCertified, D.IsApproximated, " _
            & "D.ExchangeRate, C.Code FROM GDocument D INNER JOIN GRCurrency C on C.ID=D.IDGRCurrency WHERE D.ID=" & DocID, "", "", "", SAFRecordSetType.SAFDynamicRecordSet)
        ' A missing document row ends with the generic error.
        If rs.EOF Then GoTo BacktoCaller
        If rs.Field("ISCertified") Then
            sErr = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault)
            GoTo BacktoCaller
        End If
        DocTable = rs.Field("RefType")
        DocName = rs.Field("DocName")
        ' An empty DocName falls back to RefType; DocName later opens the document object and
        ' names the audit entry.
        DocName = If(DocName = "", DocTable, DocName)
        DocDate = rs.Field("DocDate") : mDocDate = DocDate
        SourceDocNo = rs.Field("Sourcedocno")
        CurrencyAbbrev = rs.Field("Code")
        IsApproximated = rs.Field("IsApproximated")
        ' OldRate holds the document's current rate, by which prices are rescaled below.
        OldRate = rs.Field("ExchangeRate")
        ' Receipt and consignment rows share the DDStoreDRow table, and every other type uses
        ' RefType & "Row"; this name is both the UPDATE target and the object used to check
        ' UserFields.
        If DocTable = "PDReceiptD" Or DocTable = "SDConsignmD" Then RowName = "DDStoreDRow" Else RowName = rs.Field("RefType") & "Row"
        rs = Nothing

        If Not bIsNew Then
            'do not allow for Documents that are used for calculations
            rs = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocRel WHERE IDPrevDoc=" & DocID _
                & " AND ((PrevDocName=N'PDReceiptD' AND 1=" & If(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "CreatePDInvoice", 0, False), "1", "0") _
                & ") OR (PrevDocName=N'SDConsignmD' AND 1=" & If(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CreateSDInvoice", 0, False), "1", "0") & "))", "", "", "", SAFRecordSetType.SAFDynamicRecordSet)
            ' The count can only be nonzero for links from a receipt or consignment whose user
            ' option is on, because each option is spliced in as 1 or 0 and "1=0" switches that
            ' branch off.
            If CInt(rs.Field("C")) > 0 Then
                sErr = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault)
                GoTo BacktoCaller
            End If
            rs = Nothing
        End If
        mBaseCurrency = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
        ' A zero mRefCurrency means no reference currency, and RefRate then stays 0.
        mRefCurrency = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
        ' RefRate is today's reference-currency rate, falling back to FixedRate when today's rate
        ' is zero. It multiplies amounts when a new document goes to base currency.
        If Not mRefCurrency = 0 Then
            rs = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, " _
                & "(SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & ServFunctions.SAFServFunctions.SQLDate(Today, False, False) & ") AS CRate " _
                & "FROM GRCurrency C WHERE C.ID=" & mRefCurrency, "", "", "", SAFRecordSetType.SAFDynamicRecordSet)
            If Not rs.EOF Then
                If CDec(rs.Field("CRate")) = 0 Then
                    RefRate = rs.Field("FixedRate")
                Else
                    RefRate = rs.Field("CRate")
                End If
            End If
            rs = Nothing
        End If
        ' The preset target is the base currency, or the reference currency when BaseToRef is set
        ' and one is configured. For existing documents this only seeds the dialog, since iCurID
        ' is cleared below.
        If CBool(ServFunctions.SAFServFunctions.ParamsValue(pParams, "BaseToRef")) And (Not 0 = mRefCurrency) Then iCurID = mRefCurrency Else iCurID = mBaseCurrency
        If iCurID <> 0 Then
            rs = mSAFConnect.Parent.InitObject("SELECT C.ID, C.FixedRate, C.DivThreshold, " _
                    & "(SELECT MAX(V.ConversionRate) FROM GRCurValue V WHERE V.IDGRCurrency=C.ID AND V.ChangeDate=" & ServFunctions.SAFServFunctions.SQLDate(Today, False, False) & ") AS CRate " _
                    & "FROM GRCurrency C WHERE C.ID=" & iCurID, "", "", "", SAFRecordSetType.SAFDynamicRecordSet)
            If Not rs.EOF Then
                mDivThreshold = rs.Field("DivThresHold")
                ' Today's rate is used only when the currency has a nonzero DivThreshold and a
                ' nonzero rate for today; otherwise FixedRate applies, so a currency with
                ' DivThreshold 0 always uses FixedRate.
                If CDec(rs.Field("DivThresHold")) <> 0 And CDec(rs.Field("CRate")) <> 0 Then
                    ConversionRate = rs.Field("CRate")
                Else
                    ConversionRate = rs.Field("FixedRate")
                End If
            Else
                ' With no matching currency row the rate defaults to 1.
                ConversionRate = 1
            End If
            rs = Nothing
        Else
            ConversionRate = 1
        End If

        ' New documents take no dialog and keep the currency and rate found above.
        If bIsNew = True Then
        Else
            'put the currency list in an array
            rs = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM GRCurrency ORDER BY Code", "", "", "", SAFRecordSetType.SAFDynamicRecordSet)
            ' dlgCurList and mCurIDList are parallel arrays ordered by code, so the same index
            ' holds a currency's code and ID; CurCode gets the code of the preset currency for the
            ' dialog default.
            I = 0
            With rs
                ReDim dlgCurList(.Count - 1)
                ReDim mCurIDList(.Count - 1)
                While Not .EOF
                    dlgCurList(I) = .Field("Code")
                    mCurIDList(I) = .Field("ID")
                    If iCurID = CInt(.Field("ID")) Then CurCode = .Field("Code")
                    I = I + 1
                    .NextRec()
                End While
            End With
            rs = Nothing
            ' Clearing iCurID means only a currency picked in the dialog lets the method go on;
            ' with NoUI or no callback, an existing document stops at the zero check below with
            ' the generic error.
            iCurID = 0

            oParams = mSAFConnect.Parent.newISAFParams
            If (Not CallBack Is Nothing) And Not CBool(ServFunctions.SAFServFunctions.ParamsValue(pParams, "NoUI")) Then
                With oParams
                    ServFunctions.SAFServFunctions.ParamsValue(oParams, "GRCurrency") = dlgCurList
                    ServFunctions.SAFServFunctions.ParamsValue(oParams, "GRCurrency", "DefaultValue") = CurCode
                    ServFunctions.SAFServFunctions.ParamsValue(oParams, "GRCurrency", "MinValue") = CurCode
                    ' With mReverseRate the dialog shows 1/rate rounded to 7 places, e.g. a stored
                    ' rate of 4 appears as 0.25; the format keeps at least one and at most ten
                    ' decimals.
                    If mReverseRate And Not ConversionRate = 0 Then
                        ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate") = Format(ServFunctions.SAFServFunctions.Round(1 / ConversionRate, 7), "0.0#########")
                        ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate", "DefaultValue") = Format(ServFunctions.SAFServFunctions.Round(1 / ConversionRate, 7), "0.0#########")
                    Else
                        ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate") = Format(ConversionRate, "0.0#########")
                        ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate", "DefaultValue") = Format(ConversionRate, "0.0#########")
                    End If
                    ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate", "NumericFormat") = True
                    ' The dialog is given this object as its own callback.
                    ServFunctions.SAFServFunctions.ParamsValue(oParams, "Callback") = Me
                    ' A False answer from InputBox sets bDone before leaving, so a cancel shows no
                    ' error message.
                    If CallBack.InputBox(1001, oParams, SAFMsgBoxStyle.ParamsStyleYNCancel, "") Then
                        ' The chosen code is mapped back to its ID by a linear search of the
                        ' parallel arrays; an empty choice leaves iCurID at 0 and the method stops
                        ' below. CurrencyAbbrev2 feeds the audit text.
                        If Not CStr(ServFunctions.SAFServFunctions.ParamsValue(oParams, "GRCurrency")) = "" Then
                            For I = 0 To UBound(dlgCurList)
                                If dlgCurList(I) = CStr(ServFunctions.SAFServFunctions.ParamsValue(oParams, "GRCurrency")) Then
                                    iCurID = mCurIDList(I)
                                    Exit For
                                End If
                            Next
                            CurrencyAbbrev2 = ServFunctions.SAFServFunctions.ParamsValue(oParams, "GRCurrency")
                        End If
                        ' An entered rate is turned back into stored form, e.g. 0.25 becomes 4. An
                        ' entered 0 is kept as 0 and stops the method below unless the base
                        ' currency was picked.
                        If mReverseRate And Not CDec(ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate")) = 0 Then
                            ConversionRate = 1 / CDec(ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate"))
                        Else
                            ConversionRate = ServFunctions.SAFServFunctions.ParamsValue(oParams, "ConversionRate")
                        End If
                    Else
                        bDone = True
                        GoTo BacktoCaller
                    End If
                End With
            End If
        End If
        ' The base currency always gets rate 1, whatever rate was entered, so a zero rate only
        ' aborts for other currencies.
        If iCurID = mBaseCurrency Then ConversionRate = 1
        If iCurID = 0 Or ConversionRate = 0 Then GoTo BacktoCaller
        UFieldUnitPrice = ""
        UFieldPrice = ""
        Dim UserFields() As String
        ' UserFields is a comma-separated list of row columns. Only columns that exist on the row
        ' object and are updatable, non-system and non-key get into the SQL. One fragment
        ' multiplies by RefRate for the base-currency case; the other divides by the new rate,
        ' for an existing document after multiplying by the old one, as the prices are.
        If pParams.Exists("UserFields") Then       'if UserFields are filled, then we can find the documents Columns
            UserFields = Split(ServFunctions.SAFServFunctions.ParamsValue(pParams, "UserFields"), ",")
            rsFields = mSAFConnect.Parent.NewObject(RowName)
            For I = 0 To UBound(UserFields)
                sField = UserFields(I)
                ' Names missing from the row object are skipped without error.
                If rsFields.Fields.Exists(sField) Then
                    If CBool(rsFields.Fields(sField).Attributes(ISAFFieldAttributeEnum.Updatable)) And _
                        Not CBool(rsFields.Fields(sField).Attributes(ISAFFieldAttributeEnum.System)) And Not CBool(rsFields.Fields(sField).Attributes(ISAFFieldAttributeEnum.Key)) Then
                        ' Each fragment starts with ", " so it appends to the fixed SET list, e.g.
                        ' a field Disc gives ", Disc=round((Disc*RefRate),2)".
                        UFieldUnitPrice = UFieldUnitPrice & ", " & sField & "=round((" & sField & "*" & ServFunctions.SAFServFunctions.SQLDouble(RefRate) & "),2)"
                        UFieldPrice = UFieldPrice & ", " & sField & "=round((" & sField & If(bIsNew, "", "*" & ServFunctions.SAFServFunctions.SQLDouble(OldRate)) & "/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) & "),2)"
                    End If
                End If
            Next
        End If
        ' The header's currency and rate change first, in its own ExecuteSQL call;
        ' ApproxDifference is kept when IsApproximated is 0 and cleared otherwise.
        mSAFConnect.ExecuteSQL("UPDATE GDocument SET IDGRCurrency=" & iCurID & ", ExchangeRate=" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) _
            & ", ApproxDifference=(case when IsApproximated=0 then ApproxDifference else 0 end) WHERE ID=" & DocID, SQLExecuteEnum.sqlExecNormal)
        ' Voucher rows are keyed by IDVDVoucher and get no UserFields. Only new vouchers rescale
        ' their rows, so an existing voucher gets just the header change.
        If DocTable = "VDVoucher" Then
            If bIsNew Then
                If iCurID = mBaseCurrency Then
                    mSAFConnect.ExecuteSQL("UPDATE " & RowName & " SET Amount=round((Amount*" & ServFunctions.SAFServFunctions.SQLDouble(RefRate) _
                            & "),2), DocAmount=round((DocAmount*" & ServFunctions.SAFServFunctions.SQLDouble(RefRate) _
                            & "),2) WHERE IDVDVoucher=" & DocID, SQLExecuteEnum.sqlExecNormal)
                Else
                    mSAFConnect.ExecuteSQL("UPDATE " & RowName & " SET Amount=round((Amount/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) _
                                        & "),2), DocAmount=round((DocAmount/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) _
                                        & "),2) WHERE IDVDVoucher=" & DocID, SQLExecuteEnum.sqlExecNormal)
                End If
            End If
        Else
            If bIsNew Then
                ' For a new document going to base currency, values are multiplied by RefRate, e.g.
                ' Amount 100 with RefRate 1.95583 gives 195.58. Otherwise they are divided by the
                ' rate, e.g. 100 / 2 = 50.00. Amounts round to 2 decimals, prices to 4.
                If iCurID = mBaseCurrency Then
                    ' BDBookingORow rows get no UnitPrice or Price update, and row tables whose
                    ' name starts with P get no Price update; UserFields go with the RefRate
                    ' multiplier.
                    mSAFConnect.ExecuteSQL("UPDATE " & RowName & " SET Amount=round((Amount*" & ServFunctions.SAFServFunctions.SQLDouble(RefRate) _
                            & "),2), TaxAmount=round((TaxAmount*" & ServFunctions.SAFServFunctions.SQLDouble(RefRate) _
                            & "),2)" _
                            & If(RowName = "BDBookingORow", "", ", UnitPrice=round((UnitPrice*" & ServFunctions.SAFServFunctions.SQLDouble(RefRate) & "),4)") _
                            & If(RowName = "BDBookingORow" Or Left(RowName, 1) = "P", "", ", Price=round((Price*" & ServFunctions.SAFServFunctions.SQLDouble(RefRate) & "),4)") _
                            & UFieldUnitPrice & " WHERE IDDoc=" & DocID, SQLExecuteEnum.sqlExecNormal)
                Else
                    ' UFieldPrice was built with bIsNew True here, so it divides by the new rate
                    ' without the old-rate factor.
                    mSAFConnect.ExecuteSQL("UPDATE " & RowName & " SET Amount=round((Amount/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) _
                                            & "),2), TaxAmount=round((TaxAmount/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) _
                                            & "),2)" _
                                            & If(RowName = "BDBookingORow", "", ", UnitPrice=round((UnitPrice/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) & "),4)") _
                                            & If(RowName = "BDBookingORow" Or Left(RowName, 1) = "P", "", ", Price=round((Price/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) & "),4)") _
                                            & UFieldPrice & " WHERE IDDoc=" & DocID, SQLExecuteEnum.sqlExecNormal)
                End If
            Else
                ' Existing documents recompute Amount and TaxAmount from AmountBase and
                ' TaxAmountBase rather than from the previous, already rounded amounts. Prices
                ' move from the old rate to the new one, e.g. UnitPrice 10 with old rate 2 and new
                ' rate 4 gives 5.0000.
                mSAFConnect.ExecuteSQL("UPDATE " & RowName & " SET Amount=round((AmountBase/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) _
                            & "),2), TaxAmount=round((TaxAmountBase/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) _
                            & "),2)" _
                            & If(RowName = "BDBookingORow", "", ", UnitPrice=round((UnitPrice*" & ServFunctions.SAFServFunctions.SQLDouble(OldRate) & "/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) & "),4)") _
                            & If(RowName = "BDBookingORow" Or Left(RowName, 1) = "P", "", ", Price=round((Price*" & ServFunctions.SAFServFunctions.SQLDouble(OldRate) & "/" & ServFunctions.SAFServFunctions.SQLDouble(ConversionRate) & "),4)") _
                            & UFieldPrice & " WHERE IDDoc=" & DocID, SQLExecuteEnum.sqlExecNormal)

            End If
        End If
        ' For existing documents the document object is opened by DocName and ID, and its
        ' AfterUpdate action runs with the same callback.
        If Not bIsNew Then
            rsDoc = mSAFConnect.Parent.InitObject(DocName, "", "ID=" & DocID, "", SAFRecordSetType.SAFStaticRecordSet)
            oDocParams = mSAFConnect.Parent.newISAFParams
            ServFunctions.SAFServFunctions.ParamsValue(oDocParams, "ID", "1") = DocID
            ServFunctions.SAFServFunctions.ParamsValue(oDocParams, "CallBack") = CallBack
            rsDoc.Execute("AfterUpdate", oDocParams, 0)
            ' A log entry is written only when the audit level is 4; it records the old and new
            ' currency codes and passes the document date as a whole OLE date number.
            If mSAFConnect.GetAudit(0, "Document", DocName, 0, 4) = 4 Then
                mSAFConnect.WriteLog(LogActionEnum.actModify, DocName, DocID, "Document currency changed: " & CurrencyAbbrev & " -> " & CurrencyAbbrev2, SourceDocNo, CInt(DocDate.ToOADate))
            End If
            ServFunctions.SAFServFunctions.ParamsValue(pParams, "TargetID", "1") = DocID
            ServFunctions.SAFServFunctions.ParamsValue(pParams, "ReturnID") = DocID
        End If
        ' bDone is reached only after every update above has run.
        bDone = True

BacktoCaller:
        ' Errors are ignored from here on, so a failing callback call cannot raise again.
        On Error Resume Next
        rsDoc = Nothing
        ' The certified and linked-document messages keep their own text; other failures get the
        ' generic message, and a cancel has bDone True and an empty sErr, so it shows nothing.
        If Not bDone And sErr = "" Then
            sErr = mSAFConnect.Parent.Translate("Err_ChangeCurrency", SAFLanguageEnum.langUser, SAFLanguageEnum.langDefault)
        End If
        If Not CallBack Is Nothing Then
            ' Any message is shown between the input-box-on and input-box-off notifications.
            CallBack.Notify(1001, enuSAFNotifies.notInputBoxOn, "", Nothing)
            If Not sErr = "" Then CallBack.MsgBox(1001, sErr, SAFMsgBoxStyle.None, "", "", 0)
            CallBack.Notify(1001, enuSAFNotifies.notInputBoxOff, "", Nothing)
        End If
    End Function

#End Region

End Class
