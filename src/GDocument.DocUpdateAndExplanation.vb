' DocUpdate checks the document object passed in params under "DocObj" and fills its missing
' document type, series, currency and exchange rates from options. On the first failed check it
' stores a translated message in the object's error attribute and returns Nothing; it returns True
' only when every check passes. GetExplanation reads a user-option template of "+"-separated
' parts, walks every record of the passed object and opens a related object per record. It joins
' quoted literals and formatted field values into one text. Both methods use the shared
' mSAFConnect for options, translation and object creation, and Option Compare Text makes their
' plain string comparisons case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class GDocument
    Implements ISAFObject, ISAFCallback

#Region " ISAFCallback Calls "

    '
    Public Function DocUpdate(ByRef params As ISAFParams) As Object

        ' Every early Exit Function below leaves this Nothing, so callers can tell a rejected
        ' document from the True set at the end.
        DocUpdate = Nothing

        ' This switch reverses which side of EURDate gets the base currency in the IDGRCurrency
        ' step below.
        Dim CurSwitch As Boolean = mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged")
        ' The option holds an OLE date number; the default 0 converts to 30 Dec 1899, which fails
        ' the later 30 Sep 2010 test, so the base currency is used.
        Dim EURDate As System.DateTime = System.DateTime.FromOADate(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0))
        Dim BaseCur As Integer = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency")
        Dim RefCur As Integer = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency")
        Dim GRCur As Integer
        Dim DateVal As System.DateTime
        Dim Curr As Double
        Dim objDoc As ISAFObject = SAFServFunctions.ParamsValue(params, "DocObj")
        ' RefType is the raw field here; the module checks below run before DocName may replace
        ' it.
        Dim RefType As String = objDoc.Field("RefType")

        ' Under the code as written, a document of these types is rejected when both server
        ' attributes read False; the other module blocks follow the same pattern.
        If (RefType = "SDOrder" Or RefType = "PDOrder" Or RefType = "SDInvoice" Or RefType = "PDInvoice" Or RefType = "VDVoucher") And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoInvoices)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoVoucher)) Then
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Mes_InvoiceModuleDisabled")
            Exit Function
        End If
        If RefType = "BDBookingO" And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoInvoices)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoAccounting)) Then
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Mes_AccModuleDisabled")
            Exit Function
        End If
        If (RefType = "SDConsignmD" Or RefType = "PDReceiptD" Or RefType = "DDMovement" Or RefType = "DDCostInvD") And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoInvoices)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoStock)) Then
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Mes_StoreModuleDisabled")
            Exit Function
        End If
        If CStr(objDoc.Field("RefType")) = "CADocument" And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoInvoices)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoCashAccounting)) Then
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Mes_CAModuleDisabled")
            Exit Function
        End If
        If CStr(objDoc.Field("RefType")) = "WDocument" And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoInvoices)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.sivSrvMMNoWages)) Then
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Mes_WagesModuleDisabled")
            Exit Function
        End If

        ' A non-blank DocName replaces RefType as the key for the type and series options, for the
        ' translated prefix of their error messages and for the BDBookingRep tests; the DateFixed
        ' lookup still uses the raw RefType field.
        If Trim(objDoc.Field("DocName")) <> "" Then
            RefType = objDoc.Field("DocName")
        End If

        ' A base currency is required before any currency or rate default can be derived.
        If BaseCur = 0 Then
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_BaseCurrencyMissing")
            Exit Function
        End If

        'IDGRDocType
        If CInt(objDoc.Field("IDGRDocType")) = 0 Then
            ' A DealState of "P" selects the option keys ending in "P", so such documents can have
            ' their own default type and series.
            If UCase(CStr(objDoc.Field("DealState"))) = "P" Then
                GRCur = mSAFConnect.GetUserOption(mSAFConnect.UserID, RefType, "GRDocTypeP", 0)
            Else
                GRCur = mSAFConnect.GetUserOption(mSAFConnect.UserID, RefType, "GRDocType", 0)
            End If
            If GRCur = 0 Then
                ' The message is the translated document name joined to the error, so the user
                ' sees which document type lacks a default.
                objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate(RefType) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing")
                Exit Function
            End If
            ' Only a zero field is filled, so a type already on the document is never overwritten.
            objDoc.Field("IDGRDocType") = GRCur
        End If

        'IDGRDocSeries
        If CInt(objDoc.Field("IDGRDocSeries")) = 0 Then
            If UCase(CStr(objDoc.Field("DealState"))) = "P" Then
                GRCur = mSAFConnect.GetUserOption(mSAFConnect.UserID, RefType, "GRDocSeriesP", 0)
            Else
                GRCur = mSAFConnect.GetUserOption(mSAFConnect.UserID, RefType, "GRDocSeries", 0)
            End If
            If GRCur = 0 Then
                objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate(RefType) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing")
                Exit Function
            End If
            objDoc.Field("IDGRDocSeries") = GRCur
        End If

        'DocDate
        If CDate(objDoc.Field("DocDate")) < #1/1/1900# Then
            ' A date before 1900 counts as missing, which covers an unset date.
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_DocDateMissing")
            Exit Function
        End If
        'DealDate
        If CDate(objDoc.Field("DealDate")) < #1/1/1900# Then
            objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_DealDateMissing")
            Exit Function
        End If

        'DateFixed
        DateVal = System.DateTime.FromOADate(mSAFConnect.GetOption(0, "DateFixed", SAFServFunctions.GetSysName(CStr(objDoc.Field("RefType")))))
        ' Example: with the fixed date at day 31 of a month, a DocDate on day 15 of that month is
        ' earlier and is rejected.
        If DateVal > #1/1/1900# And RefType <> "BDBookingRep" Then
            If CDate(objDoc.Field("DocDate")) < DateVal Then
                objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_DocInClosedPeriod")
                Exit Function
            End If
        End If

        'Booking
        DateVal = System.DateTime.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Booking"))
        ' A BDBookingRep must have its DealDate before the booking fixed date, while other
        ' documents must be on or after it, so the two cases test opposite sides.
        If DateVal > #1/1/1900# Then
            If RefType = "BDBookingRep" Then
                If CDate(objDoc.Field("DealDate")) >= DateVal Then
                    objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_DealDateOutOfRange")
                    Exit Function
                End If
            Else
                If CDate(objDoc.Field("DealDate")) < DateVal Then
                    objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_DealDateOutOfRange")
                    Exit Function
                End If
            End If
        End If
        'IDGRCurrency
        GRCur = objDoc.Field("IDGRCurrency")
        ' Zero means no currency chosen, so one is derived from the base and reference currencies.
        If GRCur = 0 Then
            ' Only an EURDate later than 30 Sep 2010 enables the reference currency; otherwise the
            ' base currency is always used.
            If EURDate > #9/30/2010# Then
                ' And binds tighter than Or: the base currency applies when DocDate is before
                ' EURDate with the switch off, when it is on or after EURDate with the switch on,
                ' or when no reference currency exists. Example: switch off, DocDate after EURDate
                ' and RefCur set gives RefCur.
                If CDate(objDoc.Field("DocDate")) < EURDate And Not CurSwitch Or CDate(objDoc.Field("DocDate")) >= EURDate And CurSwitch Or RefCur = 0 Then
                    GRCur = BaseCur
                Else
                    GRCur = RefCur
                End If
            Else
                GRCur = BaseCur
            End If
            objDoc.Field("IDGRCurrency") = GRCur
        End If
        'ExchangeRate
        Curr = objDoc.Field("ExchangeRate")
        ' A zero rate is unset. The base currency gets 1; any other currency gets the rate valid
        ' on DealDate, and a missing rate rejects the document.
        If Curr = 0 Then
            If BaseCur = GRCur Then
                objDoc.Field("ExchangeRate") = 1
            Else
                Curr = SAFServFunctions.CurRate(objDoc.SAFConnect, GRCur, objDoc.Field("DealDate"))
                If Curr = 0 Then
                    objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_CurRateMissing")
                    Exit Function
                Else
                    objDoc.Field("ExchangeRate") = Curr
                End If
            End If
        End If
        'ExchangeRateRef
        Curr = objDoc.Field("ExchangeRateRef")
        ' The reference rate is filled only when a reference currency is configured, using the
        ' DealDate rate as in the ExchangeRate step.
        If Curr = 0 And RefCur <> 0 Then
            Curr = SAFServFunctions.CurRate(objDoc.SAFConnect, RefCur, objDoc.Field("DealDate"))
            If Curr = 0 And RefCur <> 0 Then
                objDoc.Attributes(ISAFObjectAttributeEnum.sivObjHasError) = mSAFConnect.Parent.Translate("Err_CurRateMissing")
                Exit Function
            Else
                objDoc.Field("ExchangeRateRef") = Curr
            End If
        End If

        objDoc = Nothing
        DocUpdate = True

    End Function

    '
    Public Function GetExplanation(ByRef params As ISAFParams) As Object

        Dim i, c, p, p2 As Integer
        Dim FieldName, Expl As String
        Dim objField, objDoc, objAux, objDoc1 As ISAFObject
        Dim ExplAll, ExplBegin, ExplAdd As String
        ' The bound of 20 does not limit the parts, because the array is replaced by the Split
        ' result below.
        Dim objParts(20) As String
        Dim OptionName As String
        Dim ExplValue As Object

        GetExplanation = ""
        ' The result is assigned only after the loop, so a runtime error anywhere before that
        ' returns "".
        On Error GoTo ErrHandler

        ' A missing option name skips straight to cleanup with an empty result.
        If CStr(SAFServFunctions.ParamsValue(params, "OptionName")) = "" Then
            GoTo ErrHandler
        Else
            OptionName = SAFServFunctions.ParamsValue(params, "OptionName")
        End If

        ' PSDInvoiceRow takes its template from PSDInvoice's ArticleName option, not from its own
        ' Explanation.
        If OptionName = "PSDInvoiceRow" Then
            Expl = Trim(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PSDInvoice", "ArticleName", ""))
        Else
            Expl = Trim(mSAFConnect.GetUserOption(mSAFConnect.UserID, OptionName, "Explanation", ""))
        End If
        If Expl = "" Then
            GetExplanation = ""
            GoTo ErrHandler
        End If
        ' Example template: 'No ' + DocNo + Client.Name splits into a literal, a plain field and a
        ' dotted field path.
        objParts = Split(Expl, "+")
        ExplAll = ""
        ExplAdd = ""
        objDoc = SAFServFunctions.ParamsValue(params, "DocObj")
        c = UBound(objParts)
        ' One segment is built per record of DocObj; NextRec at the end of the loop advances it.
        While Not objDoc.EOF
            If OptionName = "PSDInvoice" Then
                objAux = mSAFConnect.Parent.InitObject("SDInvoiceRowPenalty", "", "IDSDInvoiceRow=" & CStr(objDoc.Field("ID")), "", SAFRecordSetType.sivRSTUnidirectional)
            ElseIf OptionName = "APInvoice" Or OptionName = "PSDInvoiceRow" Then
                objAux = mSAFConnect.Parent.InitObject("SDInvoice", "", "ID=" & CStr(objDoc.Field("ID")), "", SAFRecordSetType.sivRSTUnidirectional)
            ElseIf Left(OptionName, 8) = "WDPayout" Then
                objAux = mSAFConnect.Parent.InitObject("WDocumentRow", "", "ID=" & CStr(objDoc.Field("ID")), "", SAFRecordSetType.sivRSTUnidirectional)
            Else
                ' The object name is the text before the first "."; an OptionName with no "."
                ' gives Left a length of -1, which raises an error and returns "" through
                ' ErrHandler.
                objAux = mSAFConnect.Parent.InitObject(Left(OptionName, InStr(1, OptionName, ".") - 1), "", "ID=" & CStr(objDoc.Field("ID")), "", SAFRecordSetType.sivRSTUnidirectional)
            End If
            For i = 0 To c
                objParts(i) = Trim(objParts(i))
                If objParts(i) <> "" Then
                    ' A part containing a quote is a literal; Mid drops its first and last
                    ' characters, so 'No ' yields "No ".
                    If InStr(1, objParts(i), "'", CompareMethod.Binary) > 0 Then
                        ExplAdd = ExplAdd & Mid(objParts(i), 2, Len(objParts(i)) - 2)
                    Else
                        ' "A.B" reads field B of the object linked through field A; "A.B.C"
                        ' follows two links and reads C.
                        p = InStr(1, objParts(i), ".", CompareMethod.Binary)
                        If p > 0 Then
                            FieldName = Mid(objParts(i), p + 1)
                            p2 = InStr(1, FieldName, ".", CompareMethod.Binary)
                            If p2 > 0 Then
                                objDoc1 = objAux.Field(Left(objParts(i), p - 1))
                                objField = objDoc1.Field(Left(FieldName, p2 - 1))
                                FieldName = Mid(FieldName, p2 + 1)
                            Else
                                objField = objAux.Field(Left(objParts(i), p - 1))
                            End If
                        Else
                            ' A part with no dot is a field of the record's own object, uppercased
                            ' so it matches the document-number names tested below.
                            objField = objAux
                            FieldName = UCase(objParts(i))
                        End If
                        ExplValue = objField.Field(FieldName)
                        ' With IsNotCommentDate set, day fields become ddMMyy, so day 5 of month 3
                        ' gives "0503" followed by the last two year digits.
                        If objField.Fields(FieldName).FType = SAFDataType.sivDTDay Then
                            If SAFServFunctions.ParamsValue(params, "IsNotCommentDate") Then
                                ExplAdd = ExplAdd & Format(Day(CDate(ExplValue)), "00") & Format(Month(CDate(ExplValue)), "00") & Right(Year(CDate(ExplValue)), 2)
                            Else
                                ExplAdd = ExplAdd & CStr(ExplValue)
                            End If
                        ElseIf FieldName = "REFERENCENO" Or FieldName = "SOURCEDOCNO" Or FieldName = "DOCNO" Then
                            ExplAdd = ExplAdd & CStr(ExplValue)
                        ElseIf objField.Fields(FieldName).FType = SAFDataType.sivDTDouble Or objField.Fields(FieldName).FType = SAFDataType.sivDTMoney Or objField.Fields(FieldName).FType = SAFDataType.sivDTTimeSpan Or objField.Fields(FieldName).FType = SAFDataType.sivDTCurrencyRate Or objField.Fields(FieldName).FType = SAFDataType.sivDTPercent Or objField.Fields(FieldName).FType = SAFDataType.sivDTInteger Then
                            ExplAdd = ExplAdd & Format(CDec(ExplValue), "0.00")
                        Else
                            ExplAdd = ExplAdd & CStr(ExplValue)
                        End If
                    End If
                End If
            Next i
            ' PSDInvoice puts each record on a new line; WDPayout skips a segment already present,
            ' a case-insensitive match under Option Compare Text; blank segments add nothing.
            If Trim(ExplAdd) <> "" Then
                If OptionName = "PSDInvoice" Then
                    ExplAll = ExplAll & ", " & Chr(13) & Chr(10) & ExplAdd
                ElseIf Left(OptionName, 8) = "WDPayout" Then
                    If InStr(ExplAll, ", " & ExplAdd) = 0 Then
                        ExplAll = ExplAll & ", " & ExplAdd
                    End If
                Else
                    ExplAll = ExplAll & ", " & ExplAdd
                End If
            End If
            ' Cleared so the next record starts its own segment.
            ExplAdd = ""
            objDoc.NextRec()
        End While

        ' The prefix is added once, before all record segments.
        ExplBegin = mSAFConnect.GetUserOption(mSAFConnect.UserID, OptionName, "ExplanationBegin", "")
        If Trim(ExplAll) <> "" Then
            If OptionName = "PSDInvoice" And ExplBegin <> "" Then
                ' Mid from position 5 drops the leading ", " and line break of the first segment.
                GetExplanation = Trim(ExplBegin & Chr(13) & Chr(10) & Mid(ExplAll, 5))
            Else
                ' Mid from position 3 drops the ", " in front of the first segment.
                GetExplanation = Trim(ExplBegin & Mid(ExplAll, 3))
            End If
        End If
        ' Every apostrophe is removed, including any that came from field values.
        GetExplanation = Replace(GetExplanation, "'", "")

ErrHandler:
        ' Cleanup runs on every path, and errors are ignored so releasing the objects cannot raise
        ' again.
        On Error Resume Next
        objAux = Nothing
        objField = Nothing

    End Function

#End Region 'ISAFCallback Calls

End Class
