' Computes row prices for a document and certifies chosen documents, both by building SQL against
' the connection in mSAFConnect. CalculatePrices reads every row of one document together with its
' header and price list, finds a unit price by following a chain of price lists, then applies a
' quantity tier, a partner and article price cut and a currency conversion before writing
' UnitPrice and Amount back to each row. CertifyDoc copies the requested document IDs and their
' types into a uniquely named work table, checks the user's right once per type, flags qualifying
' documents as certified, optionally logs them, and reports refused types through a callback. Both
' methods pass caller-supplied table names through SqlIdentifier before putting them into SQL.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class GDocument
	Implements ISAFObject,ISAFCallback
#Region "Public Methods"
    ''' <summary>
    ''' Needs DocName (the header table), DocRowName (the row table) and ID (the header's ID). It
    ''' updates rows one at a time, and any error jumps to errProc, which simply ends the function,
    ''' so rows updated before the failure keep their new values and no error is reported.
    ''' </summary>
    Public Function CalculatePrices(ByRef params As ISAFParams) As Object
        On Error GoTo errProc
        Dim lngID As Integer = SAFServFunctions.ParamsValue(params, "ID", "1")
        Dim strDocName As String = SAFServFunctions.ParamsValue(params, "DocName")
        Dim strDocRowName As String = SAFServFunctions.ParamsValue(params, "DocRowName")
        Dim lngPartnerID As Integer
        Dim lngArticleID As Integer
        Dim lngPriceListID As Integer
        Dim curPrice As Decimal
        Dim lngCurID As Integer
        Dim lngBaseCurrency As Integer
        Dim lngRefCurrency As Integer
        Dim dtmDocDate As Date
        Dim dblRateFromRef As Double
        Dim dblRateToRef As Double
        Dim lngPriceListCurrency As Integer
        Dim dblRwNetPrice As Double
        Dim decRwUPrice As Decimal
        Dim decRwTransPrice As Decimal
        Dim decPriceCut As Decimal
        Dim curAmount As Decimal
        Dim rsOP As ISAFObject
        Dim rsG As ISAFObject
        Dim lngRefID As Integer
        Dim dblPriceCut As Double
        Dim decCurrentPriceCut As Decimal
        Dim bolWPriceCut As Boolean
        Dim tempPriceListID As Integer
        Dim tempWPriceCut As Boolean
        Dim tempPriceListCurrency As Integer
        If strDocName = "" Or strDocRowName = "" Or lngID = 0 Then
            Exit Function
        End If
        ' The base currency is the one whose rate counts as 1, so row and price-list currencies
        ' equal to it skip the rate lookup.
        lngBaseCurrency = CInt(Me.mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0))
        lngRefCurrency = CInt(Me.mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0))
        ' Returns one record per row of the document. The row table links to its header through a
        ' column named "ID" plus the header table name, except DDStoreDRow rows, which use
        ' IDGDocument. The LEFT JOIN keeps rows whose document has no price list.
        rsG = mSAFConnect.Parent.InitObject("SELECT R.ID, R.IDGRArticle, R.BaseQuantity, D.IDPartner, D.IDGRPriceList, D.IDGRCurrency, D.DealDate, L.WithoutPriceCut, L.IDGRCurrency AS PriceListCurrency FROM (" _
            & SqlIdentifier(strDocRowName) & " R INNER JOIN " _
            & SqlIdentifier(strDocName) & " D ON D.ID=R." _
            & SqlIdentifier("ID" & If(strDocRowName = "DDStoreDRow", "GDocument", strDocName)) _
            & ") LEFT JOIN GRPriceList L ON L.ID=D.IDGRPriceList WHERE D.ID=" _
            & CStr(lngID), "", "", "", SAFRecordSetType.SAFFRStatic)
        With rsG
            Do While Not .EOF
                lngRefID = .Field("ID")
                lngPartnerID = .Field("IDPartner")
                lngPriceListID = .Field("IDGRPriceList")
                lngArticleID = .Field("IDGRArticle")
                bolWPriceCut = .Field("WithoutPriceCut")
                ' Per-row values are reset here so nothing found for the previous row carries
                ' over.
                dblRwNetPrice = 0
                decRwUPrice = 0
                curPrice = 0
                decRwTransPrice = 0
                decPriceCut = 0
                decCurrentPriceCut = 0
                dtmDocDate = .Field("DealDate")
                lngCurID = .Field("IDGRCurrency")
                lngPriceListCurrency = .Field("PriceListCurrency")
                ' Without a price list no lookup happens, so curPrice and the unit price stay 0.
                If lngPriceListID <> 0 Then
                    ' The loop below overwrites the list ID, flag and currency while it follows
                    ' the chain. They are restored afterwards, so tiers and price cuts use the
                    ' document's own list, not the list where the price was found.
                    tempPriceListID = lngPriceListID
                    tempWPriceCut = bolWPriceCut
                    tempPriceListCurrency = lngPriceListCurrency
                    ' Follows IDFirst from list to list until a nonzero price turns up or the
                    ' chain ends. Example: list 5 has no price for the article and its IDFirst is
                    ' 3, and list 3 prices it at 120, so curPrice becomes 120.
                    Do While curPrice = 0 And lngPriceListID <> 0
                        ' Both the list and the article price must be valid on DealDate. An
                        ' EndDate that casts to an integer below 2 counts as open-ended. The LEFT
                        ' JOIN still returns a valid list with Price 0 when the article is missing
                        ' from it, which lets the loop move on to IDFirst.
                        rsOP = Me.mSAFConnect.Parent.InitObject("SELECT ISNULL(REL.Price,0) AS Price, L.IDFirst, L.WithoutPriceCut, L.IDGRCurrency AS PriceListCurrency FROM GRPriceList L LEFT JOIN (SELECT IDGRPriceList, Price FROM GRPriceListRel WHERE IDGRArticle=" _
                            & CStr(lngArticleID) _
                        & " and BeginDate<=" _
                            & SAFServFunctions.SQLDate(dtmDocDate) _
                            & " and (EndDate>=" _
                            & SAFServFunctions.SQLDate(dtmDocDate) _
                            & " or cast(EndDate as int)<2)) REL ON L.ID=REL.IDGRPriceList WHERE L.ID=" _
                            & CStr(lngPriceListID) _
                        & " and L.BeginDate<=" _
                            & SAFServFunctions.SQLDate(dtmDocDate) _
                            & " and (L.EndDate>=" _
                            & SAFServFunctions.SQLDate(dtmDocDate) _
                            & " or cast(L.EndDate as int)<2)", "", "", "", SAFRecordSetType.SAFFRStatic)
                        If Not rsOP.EOF Then
                            curPrice = rsOP("Price")
                            lngPriceListID = rsOP("IDFirst")
                            bolWPriceCut = rsOP("WithoutPriceCut")
                            lngPriceListCurrency = rsOP("PriceListCurrency")
                        Else
                            ' No list valid on that date, so the chain stops and curPrice stays 0.
                            lngPriceListID = 0
                        End If
                        rsOP = Nothing
                    Loop
                    lngPriceListID = tempPriceListID
                    bolWPriceCut = tempWPriceCut
                    lngPriceListCurrency = tempPriceListCurrency
                    decRwUPrice = curPrice
                End If
                curAmount = 0
                dblPriceCut = 0
                ' Picks the largest quantity tier strictly below the row's BaseQuantity. With
                ' tiers at 10 and 50 and a BaseQuantity of 50, the tier at 10 applies.
                rsOP = Me.mSAFConnect.Parent.InitObject("SELECT TOP 1 ISNULL(PQ.Price,0) AS QPrice, ISNULL(PQ.QuantityPercent,0) AS QPercent FROM (" _
                    & SqlIdentifier(strDocRowName) _
                    & " R INNER JOIN GRPriceListRel REL ON R.IDGRArticle=REL.IDGRArticle) INNER JOIN GRPriceLQuantity PQ ON REL.ID=PQ.IDGRPriceListRel WHERE R.ID=" _
                    & CStr(lngRefID) _
                    & " AND REL.IDGRPriceList=" _
                    & CStr(lngPriceListID) _
                    & " AND PQ.Quantity<R.BaseQuantity" _
                    & " ORDER BY PQ.Quantity DESC", "", "", "", SAFRecordSetType.SAFFRStatic)
                If Not rsOP.EOF Then
                    curAmount = rsOP("QPrice")
                    dblPriceCut = rsOP("QPercent")
                    ' A fixed tier price replaces the unit price. Otherwise a tier percent adjusts
                    ' the list price: a curPrice of 200 with QPercent -5 gives 200 + (-5*200/100)
                    ' = 190.
                    If curAmount <> 0 Then
                        decRwUPrice = rsOP("QPrice")
                    Else
                        If dblPriceCut <> 0 Then
                            decRwUPrice = curPrice + (CDec(rsOP("QPercent")) * curPrice / 100)
                        End If
                    End If
                End If
                rsOP = Nothing
                ' The category price cut is looked up only when a price was found. It is skipped
                ' when a tier applied and the list is marked WithoutPriceCut. The cut comes from
                ' the link between the partner company's price category and the article's price
                ' category for this list.
                If curPrice <> 0 And lngPriceListID <> 0 And decPriceCut = 0 And Not ((curAmount <> 0 Or dblPriceCut <> 0) And bolWPriceCut <> 0) Then
                    rsOP = Me.mSAFConnect.Parent.InitObject("SELECT ISNULL(REL.PriceCut,0) AS CPriceCut FROM (((GRPriceCatRel REL INNER JOIN GRCompanyPriceCat CC ON CC.ID=REL.IDGRCompanyPriceCat) INNER JOIN GRCompany C ON CC.ID=C.IDGRCompanyPriceCat) INNER JOIN GRArticlePriceCat AC ON AC.ID=REL.IDGRArticlePriceCat) INNER JOIN GRArticle A ON AC.ID=A.IDGRArticlePriceCat WHERE C.ID=" _
                        & CStr(lngPartnerID) _
                        & " and REL.IDGRPriceList=" _
                        & CStr(lngPriceListID) _
                        & " AND A.ID=" _
                        & CStr(lngArticleID), "", "", "", SAFRecordSetType.SAFFRStatic)
                    If Not rsOP.EOF Then
                        decCurrentPriceCut = rsOP("CPriceCut")
                    End If
                    rsOP = Nothing
                End If
                ' Converts from the price-list currency to the document currency at DealDate
                ' rates: price * fromRate / toRate. Example: a list rate of 2.5, a base-currency
                ' document and a price of 10 give 25. If either rate is 0, the price is left
                ' unconverted.
                If lngCurID = lngBaseCurrency Then
                    dblRateToRef = 1
                Else
                    dblRateToRef = SAFServFunctions.CurRate(Me.mSAFConnect, lngCurID, dtmDocDate)
                End If
                If lngPriceListCurrency = lngBaseCurrency Then
                    dblRateFromRef = 1
                Else
                    dblRateFromRef = SAFServFunctions.CurRate(Me.mSAFConnect, lngPriceListCurrency, dtmDocDate)
                End If
                If dblRateToRef <> 0 And dblRateFromRef <> 0 Then
                    decRwUPrice = decRwUPrice * dblRateFromRef / dblRateToRef
                End If
                ' UnitPrice stores the unconverted list price. Amount is worked out in SQL from
                ' the converted unit price times BaseQuantity plus decRwTransPrice percent of
                ' that, then rounded to 2 decimals.
                If decCurrentPriceCut = 0 Then
                    Me.mSAFConnect.ExecuteSQL("UPDATE " & SqlIdentifier(strDocRowName) & " SET UnitPrice=" & SAFServFunctions.SQLDouble(curPrice) & ", Amount=round((" & SAFServFunctions.SQLDouble(decRwUPrice) & "*BaseQuantity)+(" & SAFServFunctions.SQLDouble(decRwTransPrice) & "*(" & SAFServFunctions.SQLDouble(decRwUPrice) & "*BaseQuantity)/100),2) WHERE ID=" & CStr(lngRefID))
                Else
                    ' Same as above, but the unit price is first adjusted by the cut percent.
                    ' Example: 100 with a cut of -10 and a quantity of 3 gives (100 - 10) * 3 =
                    ' 270.
                    Me.mSAFConnect.ExecuteSQL("UPDATE " & SqlIdentifier(strDocRowName) & " SET UnitPrice=" & SAFServFunctions.SQLDouble(curPrice) & ", Amount=round(((" & SAFServFunctions.SQLDouble(decRwUPrice) & "+(" & SAFServFunctions.SQLDouble(decRwUPrice) & "*" & SAFServFunctions.SQLDouble(decCurrentPriceCut) & "/100))*BaseQuantity)+(" & SAFServFunctions.SQLDouble(decRwTransPrice) & "*((" & SAFServFunctions.SQLDouble(decRwUPrice) & "+(" & SAFServFunctions.SQLDouble(decRwUPrice) & "*" & SAFServFunctions.SQLDouble(decCurrentPriceCut) & "/100))*BaseQuantity)/100),2) WHERE ID=" & CStr(lngRefID))
                End If
                .NextRec()
            Loop
        End With
' Reached on an error and also after the last row. Nothing here tells the two apart.
errProc:
    End Function

    ''' <summary>
    ''' Takes an optional CallBack used for confirmation, progress and messages, and an ID
    ''' collection. It always sets ReturnID, including after a cancel or an error.
    ''' </summary>
    Public Function CertifyDoc(ByRef params As ISAFParams) As Object
        Dim strTmp As String = ""
        Dim callBack As ISAFCallback = Nothing
        Dim strMessages As String = ""
        On Error GoTo errProc
        Dim Master As ISAFObject
        Dim strType As String
        Dim lngID As Integer
        Dim temp As ISAFParams
        Dim lngUserID As Integer = Me.mSAFConnect.UserID
        If params.Exists("CallBack") Then
            callBack = SAFServFunctions.ParamsValue(params, "CallBack")
        End If
        If Not callBack Is Nothing Then
            ' Any answer other than 1 cancels. Err.Number is still 0 then, so control passes
            ' through errProc to exitProc. strTmp is still empty at that point, so no drop is
            ' attempted.
            If CInt(callBack.MsgBox(lngUserID, Me.mSAFConnect.Parent.Translate("Mes_ConfirmCertifyDoc", SAFLanguageEnum.SAFLngLocal, SAFLanguageEnum.SAFLngHUN), 289)) <> 1 Then GoTo errProc
            callBack.Notify(lngUserID, 2, , 5)
        End If
        Randomize()
        ' The work table gets a new GUID as its suffix, so two runs never share it. It is a regular
        ' table, so exitProc must drop it on every path.
        strTmp = "tmpDIDs_" & Guid.NewGuid().ToString("N")
        Me.mSAFConnect.ExecuteSQL("CREATE TABLE " & strTmp & "(DocID int, SAFType nvarchar(20))", SQLExecuteEnum.SAFExecSQL)
        If Not callBack Is Nothing Then callBack.Notify(lngUserID, 3)
        ' Each element of the ID parameter is itself a params object, and its ID is read from its
        ' unnamed value.
        For Each temp In SAFServFunctions.ParamsObject(params, "ID")
            lngID = SAFServFunctions.ParamsValue(temp, "")
            If lngID <> 0 Then
                ' A type is the DocName, or RefType when DocName is empty. IDs of 0 are skipped,
                ' IDs with no GDocument row add nothing, and a document with several bookings
                ' adds one row.
                Me.mSAFConnect.ExecuteSQL("INSERT INTO " & strTmp & " (DocID, SAFType) SELECT DISTINCT D.ID, (case when D.DocName=N'' then D.RefType else D.DocName end) FROM GDocument D LEFT JOIN BBooking B ON D.ID=B.IDDoc WHERE D.ID=" & CStr(lngID), SQLExecuteEnum.SAFExecSQL)
            End If
        Next
        If Not callBack Is Nothing Then callBack.Notify(lngUserID, 3)
        ' Distinct types mean the access check and the update run once per type rather than once
        ' per document.
        Master = Me.mSAFConnect.Parent.InitObject("SELECT DISTINCT SAFType FROM " & strTmp, , , , SAFRecordSetType.SAFFRStatic)
        If Not callBack Is Nothing Then callBack.Notify(lngUserID, 3)
        Do While Not Master.EOF
            strType = Trim(Master("SAFType"))
            ' The access result must equal the requested value exactly. Only documents with a
            ' nonzero DocNo, an empty DealState and a BookState other than BE or DE are flagged.
            ' Others in the same type are left unchanged without any message.
            If Me.mSAFConnect.GetAccess(Me.mSAFConnect.UserID, "DOCUMENT", strType, 0, 256) = 256 Then
                Me.mSAFConnect.ExecuteSQL("UPDATE D SET IsCertified=1 FROM GDocument D, " & strTmp & " T WHERE T.SAFType=N'" & Replace(strType, "'", "''") & "' AND D.ID=T.DocID AND D.DocNo<>0 AND D.DealState=N'' AND D.BookState NOT IN ('BE','DE')", SQLExecuteEnum.SAFExecSQL)
                ' The log insert repeats the update's join and filter, so it writes one row for
                ' each document the update matched. Its timestamp combines today's date with the
                ' current time of day.
                If Me.mSAFConnect.GetAudit(Me.mSAFConnect.UserID, "Document", strType, 0, 4) Then
                    Me.mSAFConnect.ExecuteSQL("insert into SAFLog (TS, Action, Description, SAFType, RecID, Name, DocDate, IDSAFUser)" & vbCrLf _
                        & "select " & SAFServFunctions.SQLDate(Date.FromOADate(Today.ToOADate() + TimeOfDay.ToOADate()), True, True) & ", 2, 'Document certified', '" & Replace(strType, "'", "''") & "', D.ID, D.SourceDocNo, D.DocDate, " & CStr(Me.mSAFConnect.UserID) & vbCrLf _
                        & "from GDocument D inner join " & strTmp & " T on D.ID=T.DocID" & vbCrLf _
                        & "where T.SAFType=N'" & Replace(strType, "'", "''") & "' and D.DocNo<>0 and D.DealState=N'' and D.BookState not in('BE','DE')", 5)
                End If
            Else
                ' Each refused type adds a line made of its translated name followed by the
                ' translated error text. All lines are shown together in one message box at the
                ' end.
                strMessages = strMessages & If(strMessages = "", "", vbCrLf) & Me.mSAFConnect.Parent.Translate(strType, SAFLanguageEnum.SAFLngLocal, SAFLanguageEnum.SAFLngHUN) & Me.mSAFConnect.Parent.Translate("Err_CanNotCertify", SAFLanguageEnum.SAFLngLocal, SAFLanguageEnum.SAFLngHUN)
            End If
            Master.NextRec()
        Loop
        If Not callBack Is Nothing Then callBack.Notify(lngUserID, 3)
errProc:
        ' Puts the error text after any refused-type messages, so the user sees both in the final
        ' box.
        If Err.Number <> 0 Then mErrorDescription = Err.Description : strMessages = strMessages & If(strMessages = "", "", vbCrLf) & Err.Description
        GoTo exitProc
        Resume
exitProc:
        ' Cleanup runs with errors ignored, so the table drop and the final notifications still
        ' happen after a failure, whose text is shown with the refused types.
        On Error Resume Next
        Master = Nothing
        If Trim(strTmp) <> "" Then Me.mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & strTmp & "', N'U') IS NOT NULL DROP TABLE " & strTmp)
        If Not callBack Is Nothing Then
            callBack.Notify(lngUserID, 3)
            If strMessages <> "" Then callBack.MsgBox(lngUserID, strMessages, 48)
            callBack.Notify(lngUserID, 0)
        End If
        SAFServFunctions.ParamsValue(params, "ReturnID") = SAFServFunctions.ParamsValue(params, "ID", "1")
    End Function
#End Region

    ''' <summary>
    ''' Wraps a name in square brackets and doubles every closing bracket inside it, so "a]b"
    ''' becomes "[a]]b]".
    ''' </summary>
    Private Shared Function SqlIdentifier(ByVal strName As String) As String
        Return "[" & Replace(strName, "]", "]]") & "]"
    End Function

End Class
