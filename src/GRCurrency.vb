Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' COM-visible business object for the currency register. It wraps a generic object (mData) and
''' forwards most members to it, adding code validation, merging and the structure upgrade.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
 ComVisible(True), _
 ComDefaultInterface(GetType(ISAFObject)), _
 ProgId("GRCurrency_NET.GRCurrency")> _
Public Class GRCurrency
    Implements ISAFObject

    ''' <summary>
    ''' Connection assigned through the SAFConnect property. Every other member reads options, runs
    ''' SQL, writes logs, translates text or creates params through it. SAFConnect must therefore be
    ''' assigned before any other member of this object is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Wrapped object that holds the records and field definitions. It stays Nothing until the
    ''' first SAFConnect assignment creates it. Almost every interface member forwards to it, so it
    ''' must exist before those members are called.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent reference, only stored and returned by the Parent property. It is not passed on to
    ''' mData; mData gets this wrapper as its parent.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Error text returned by Attributes(OBJECTERRORDESCRIPTION). In the shown code it is assigned
    ''' only when IsValid or Update fails.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs its checks in a fixed order: the wrapped object's own validation, then the empty-set
    ''' shortcut, then the presence of Code. The first failing check decides the result and the
    ''' error text.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Validation of the wrapped object runs first. Its error text is copied here
            ' because the Attributes getter returns mErrorDescription, not the wrapped
            ' object's text.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.OBJECTERRORDESCRIPTION)
                Return False
            End If
            ' An empty record set counts as valid, because there is no current record to check
            ' for a code.
            If mData.EOF Then Return True
            ' IsDBNull is tested first, and OrElse skips CStr on a DBNull value, which would
            ' otherwise throw.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message joins two translations: the field label "Code" and the generic
                ' must-have-a-value text. Both are looked up with the same language arguments.
                ' Example: if the first gives "Code" and the second " must have a value", the
                ' stored text is "Code must have a value".
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SL_CURRENTSESSION, SAFLanguageEnum.SL_FORCEDLIB) & _
                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SL_CURRENTSESSION, SAFLanguageEnum.SL_FORCEDLIB)
                Return False
            End If
            ' Reached only when the wrapped validation passed and the current record has a
            ' non-empty Code.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Merges each listed ID through AggrRec, then writes one audit entry against TargetID.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As ISAFParams)

        ' Stays Nothing unless every merge succeeds. The function has no declared return type, so
        ' callers receive an Object.
        Dim ReturnValue As Object = Nothing
        ' Each ID child value is assigned to this Integer. The If test below treats any non-zero
        ' value as true.
        Dim ID As Integer
        Dim ps As ISAFParams
        Dim rec As ISAFObject
        Dim ok As Boolean = True

        ' Aggregate Operations

        For Each ps In SAFServFunctions.ParamsObject(params, "ID")
            ' Each child params object under "ID" carries one record ID as its value, read with an
            ' empty key.
            ID = SAFServFunctions.ParamsValue(ps, "")
            ' IDs that convert to 0 are skipped. A failed merge clears ok, but the remaining
            ' IDs are still processed.
            If ID Then
                ' AggrRec receives the wrapped object, the ID and the whole params set, not only
                ' the child entry. Later IDs are still tried after a failure.
                If Not SAFServFunctions.AggrRec(mData, ID, params) Then
                    ok = False
                End If
            End If
        Next

        ' The audit entry and the True result both depend on every non-zero ID having merged. A
        ' single failure skips logging entirely.
        If ok Then

            ' Write to log the operation

            If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, 4) = 4 Then
                ' CLng(Val(...)) puts only a number into the SQL text. A non-numeric TargetID
                ' becomes 0.
                rec = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CLng(Val(SAFServFunctions.ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.SR_READONLY)
                ' The log entry is written only when the target record exists. Its Code becomes
                ' the log text. Example: TargetID "12" queries ID=12 and, if a row is found, logs
                ' an edit against 12 with text "GRCurrency Aggregated/Updated".
                If Not rec.EOF Then mSAFConnect.WriteLog(LogActionEnum.LG_EDIT, SAFType, CInt(SAFServFunctions.ParamsValue(params, "TargetID")), SAFType & " Aggregated/Updated", CType(rec.Field("Code"), String), 0)
                ' Releases the read-only record object once the log entry has been written.
                rec = Nothing
            End If

            ' Returns True on full success and Nothing otherwise, never False. Callers must
            ' test for True.
            ReturnValue = True

        End If

        ' True after full success, otherwise Nothing.
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Runs once-only repairs based on the last structure change date, then the normal
    ''' structure update.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        ' 	Purpose : Update table structure using former data
        ' 
        Dim vBaseCurrency As Integer
        ' Reference currency ID from options. A value of 0 skips the whole amount repair block.
        Dim vRefCurrency As Integer
        ' Compared with the CurrencyChanged option to decide whether the base-amount branch runs.
        ' If its option read fails it stays 0, and any non-negative CurrencyChanged value passes
        ' that comparison.
        Dim vLastCurrChange As Integer
        ' Last structure change date. It selects which once-only repairs apply.
        Dim vDate As Date
        ' Name of the per-document, per-tax work table. It stays empty unless the amount repair
        ' block runs, and the final cleanup tests for that.
        Dim tmpList As String = ""
        ' Holds each built SQL statement just before it is executed.
        Dim sqlstr As String = ""
        ' Name of the table that collects booking IDs to delete, together with their document IDs.
        ' Both repair branches add to it.
        Dim tmpBookings As String = ""
        ' Name of the table holding recomputed document totals. It is created by SELECT INTO, so
        ' it must not exist beforehand.
        Dim tmpStm As String = ""
        ' SQL date literal compared with booking deal dates. It is set before either repair branch
        ' runs.
        Dim fixedDate As String = ""

        ' Base currency ID. The CurrencyChanged fix uses it to select documents that are in base
        ' currency.
        vBaseCurrency = mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "GRCurrency", "BaseCurrency", 0, False)
        ' Default 0. It is read without error trapping, unlike the next option.
        vRefCurrency = mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "GRCurrency", "RefCurrency", 0, False)
        ' Errors are suppressed only for this read. A failure leaves vLastCurrChange at its
        ' initial 0 instead of stopping the upgrade.
        On Error Resume Next
        vLastCurrChange = mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "GRCurrency", "RefCurrencySet", 0, False)
        ' Normal error handling resumes here, so later failures in the SQL steps propagate to the
        ' caller.
        On Error GoTo 0

        ' LastStrucChange is read as an OLE Automation date serial, and CInt drops any
        ' fraction. An option value of 0 gives a date before the lower bound, so none of the
        ' upgrade steps below run.
        vDate = Date.FromOADate(CInt(mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "Database", "LastStrucChange", 0, False)))

        ' The reciprocal columns are filled only for databases last changed before the first
        ' cutoff, and only on the Update_View action. Rows with a zero rate are skipped to
        ' avoid division by zero. 1e0 makes the division floating point. Example: FixedRate 4
        ' gives RFixedRate 0.25.
        If vDate > #1/1/1900# And vDate < #1/7/2011# Then
            ' Option Compare Text makes this comparison case-insensitive, so "update_view" also
            ' matches. Other actions skip the rate repair even on old databases.
            If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then
                ' Stores the reciprocal of each currency's fixed rate, rounded to 10 decimals, in
                ' the RFIXEDRATE field defined in InitFields.
                mSAFConnect.ExecuteSQL("update grcurrency set rfixedrate=round(1e0/fixedrate,10) where fixedrate<>0", SQLExecuteEnum.SQ_UPDATE)
                ' Applies the same reciprocal rule to the conversion rates of the child value
                ' table.
                mSAFConnect.ExecuteSQL("update grcurvalue set rconversionrate=round(1e0/conversionrate,10) where conversionrate<>0", SQLExecuteEnum.SQ_UPDATE)
            End If
        End If
        ' The amount repair needs a reference currency to be configured and a structure change
        ' older than the second cutoff. Every statement in this block runs only for the
        ' Update_View action.
        If vRefCurrency <> 0 And vDate > #1/1/1900# And vDate < #1/28/2011# Then
            ' The action test sits inside the date test, so a matching action on a newer database
            ' does nothing here.
            If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then

                ' Fix Database change in GRCurrency table
                If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM tmpRepCur_110128") Then
                    ' A work table left from an earlier run is dropped whenever the count query
                    ' succeeds. The create statement below then starts from an empty table.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpRepCur_110128', N'U') IS NOT NULL drop table tmpRepCur_110128", SQLExecuteEnum.SQ_UPDATE)
                End If
                ' Fresh one-column list of document IDs. It is reused by the statements that
                ' follow.
                mSAFConnect.ExecuteSQL("create table tmpRepCur_110128 (ID int)", SQLExecuteEnum.SQ_UPDATE)

                ' When CurrencyChanged is set, documents stored in base currency with exactly this
                ' exchange rate are reset so that their base amounts equal their document amounts.
                If mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "GRCurrency", "CurrencyChanged", 0, False) Then
                    ' Only the listed document types qualify. The exchange-rate filter is an exact
                    ' equality on the stored value.
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select ID from GDocument where RefType in('VDVoucher','PDOrder','SDOrder','PDInvoice','SDInvoice','PDReceiptD','SDConsignmD','BDBookingO') and IDGRCurrency=" & vBaseCurrency & " and ExchangeRate=1.0000025565", SQLExecuteEnum.SQ_UPDATE)
                    ' Voucher rows copy both amounts into their base columns and zero every base
                    ' difference and rate-difference column. Their join key is IDVDVoucher, unlike
                    ' most row tables below.
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount, PAmountBase=R.PAmount, ApproxDifferenceBase=0, RateDiffProfit=0, RateDiffLoss=0 from VDVoucherRow R, tmpRepCur_110128 T where T.ID=R.IDVDVoucher", SQLExecuteEnum.SQ_UPDATE)
                    ' Each row table is joined on its own document key column: IDDoc here,
                    ' IDBDBookingO for booking rows, IDGDocument for tax rows.
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount, TaxAmountBase=R.TaxAmount from SDOrderRow R, tmpRepCur_110128 T where T.ID=R.IDDoc", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount, TaxAmountBase=R.TaxAmount from PDOrderRow R, tmpRepCur_110128 T where T.ID=R.IDDoc", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount, TaxAmountBase=R.TaxAmount from SDInvoiceRow R, tmpRepCur_110128 T where T.ID=R.IDDoc", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount, TaxAmountBase=R.TaxAmount from PDInvoiceRow R, tmpRepCur_110128 T where T.ID=R.IDDoc", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount, TaxAmountBase=R.TaxAmount from DDStoreDRow R, tmpRepCur_110128 T where T.ID=R.IDDoc", SQLExecuteEnum.SQ_UPDATE)
                    ' Booking rows only have AmountBase to copy; there is no tax column.
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount from BDBookingORow R, tmpRepCur_110128 T where T.ID=R.IDBDBookingO", SQLExecuteEnum.SQ_UPDATE)
                    ' Tax summary rows are reset the same way, keyed by IDGDocument.
                    mSAFConnect.ExecuteSQL("update R  set AmountBase=R.Amount, TaxAmountBase=R.TaxAmount from GDTax R, tmpRepCur_110128 T where T.ID=R.IDGDocument", SQLExecuteEnum.SQ_UPDATE)
                    ' The header is updated last. Once ExchangeRate is set to 1, these documents
                    ' no longer match the selection at the top of this block, so a second run
                    ' would not pick them again.
                    mSAFConnect.ExecuteSQL("update D  set TotalAmountBase=D.TotalAmount, TaxAmountBase=D.TaxAmount, ExchangeRate=1 from GDocument D, tmpRepCur_110128 T where T.ID=D.ID", SQLExecuteEnum.SQ_UPDATE)
                End If

                ' The ID list is dropped here. The branches below create it again with their own
                ' selection.
                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpRepCur_110128', N'U') IS NOT NULL drop table tmpRepCur_110128", SQLExecuteEnum.SQ_UPDATE)

                ' End of fix
                tmpList = "[tmpCurrC]"
                ' Bracketed names of regular tables, not session temporary tables. They persist
                ' until dropped, which is why every path drops them explicitly.
                tmpStm = "[tmpCurrX]"
                ' This table gathers bookings from both the document and the voucher steps of
                ' whichever branch runs. All of them are deleted together near the end.
                tmpBookings = "[tmpCurrB]"

                ' Two columns: the booking ID to delete and the document whose book state is reset
                ' afterwards.
                sqlstr = "create table " & tmpBookings & " (id int, iddoc int)"
                ' Created with no existence check, unlike the other work tables. The final cleanup
                ' and the drop after the deletion remove it.
                mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                ' fixedDate is the fixed booking date from options, formatted as a SQL date literal.
                ' Bookings on or before it are never collected for deletion.
                fixedDate = SAFServFunctions.SQLDate(Date.FromOADate(mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "DateFixed", "Booking", 0, False)), False, False)

                ' Fix Database change in GRCurrency table

                ' Preparation of documents data

                If Not CBool(mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "GRCurrency", "CurrencyChanged", 0, False)) Then

                    ' Recreate the temporary table - page 1

                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM tmpRepCur_110128") Then
                        ' Same leftover-table guard as before, because this branch reuses the same
                        ' list table name.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpRepCur_110128', N'U') IS NOT NULL drop table tmpRepCur_110128", SQLExecuteEnum.SQ_UPDATE)
                    End If
                    ' Rebuilt empty. The reference-amount branch fills it with its own selection.
                    mSAFConnect.ExecuteSQL("create table tmpRepCur_110128 (ID int)", SQLExecuteEnum.SQ_UPDATE)

                    ' Select All Documents with an AmTax <> 0 (case )
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDSDOrder from SDOrderRow group by IDSDOrder having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    ' Using abs means opposite taxes cannot cancel out. Example: rows with tax 5
                    ' and -5 give sum(abs) 10, so the document is included, while a plain sum
                    ' would give 0.
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDPDOrder from PDOrderRow group by IDPDOrder having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    ' Sales invoices are keyed by IDSDInvoice, matching the grouping used for them
                    ' on page 2.
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDSDInvoice from SDInvoiceRow group by IDSDInvoice having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    ' Purchase invoices follow the same rule.
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDPDInvoice from PDInvoiceRow group by IDPDInvoice having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    ' Store document rows count only for documents whose RefType is not
                    ' DDMovement or DDCostInvD.
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select D.ID from DDStoreDRow R inner join GDocument D on D.ID=R.IDGDocument where D.RefType not in ('DDMovement', 'DDCostInvD') group by D.ID having sum(abs(R.TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)

                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM " & tmpList) Then
                        ' Dropped so the create below gets a table with the expected four columns.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpList & "', N'U') IS NOT NULL drop table " & tmpList, SQLExecuteEnum.SQ_UPDATE)
                    End If

                    ' One row per document and tax, holding summed reference amount (aref) and
                    ' reference tax (xref) from the document rows.
                    sqlstr = "create table " & tmpList & " (id int, idgrtax int, aref money, xref money)"
                    ' Money columns hold the per-tax sums built on page 2.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                    ' Get unaggregated tax summary for every tax - page 2

                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, aref, xref) select R.IDSDOrder, R.IDGRTax, sum(R.AmountRef), sum(R.TaxAmountRef) from SDOrderRow R inner join tmpRepCur_110128 T on R.IDSDOrder=T.ID group by R.IDSDOrder, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    ' Grouping by tax as well gives one row per tax. Rows with a null IDGRTax form
                    ' a single null group, which the second GDTax update handles.
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, aref, xref) select R.IDPDOrder, R.IDGRTax, sum(R.AmountRef), sum(R.TaxAmountRef) from PDOrderRow R inner join tmpRepCur_110128 T on R.IDPDOrder=T.ID group by R.IDPDOrder, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    ' Same per-tax summing for sales invoice rows.
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, aref, xref) select R.IDSDInvoice, R.IDGRTax, sum(R.AmountRef), sum(R.TaxAmountRef) from SDInvoiceRow R inner join tmpRepCur_110128 T on R.IDSDInvoice=T.ID group by R.IDSDInvoice, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    ' Same per-tax summing for purchase invoice rows.
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, aref, xref) select R.IDPDInvoice, R.IDGRTax, sum(R.AmountRef), sum(R.TaxAmountRef) from PDInvoiceRow R inner join tmpRepCur_110128 T on R.IDPDInvoice=T.ID group by R.IDPDInvoice, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    ' Store rows are keyed by IDGDocument. They are summed only for documents
                    ' selected into the ID list above.
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, aref, xref) select R.IDGDocument, R.IDGRTax, sum(R.AmountRef), sum(R.TaxAmountRef) from DDStoreDRow R inner join tmpRepCur_110128 T on R.IDGDocument=T.ID group by R.IDGDocument, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)

                    ' Update GDTax.AmountRef, GDTax.TaxAmountRef correctly - page 3

                    sqlstr = "update x set amountref=t.aref, taxamountref=t.xref" & _
                        " from gdtax x, " & tmpList & " t" & _
                        " where x.idgdocument=t.id and x.idgrtax=t.idgrtax"
                    ' Equality never matches null tax IDs, so tax summary rows without a tax are
                    ' left for the next statement.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                    sqlstr = "update x  set amountref=t.aref" & _
                        " from gdtax x, " & tmpList & " t" & _
                        " where x.idgdocument=t.id and x.idgrtax is null and t.idgrtax is null"
                    ' Rows without a tax receive only the amount. Their TaxAmountRef is left
                    ' unchanged.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                    ' Update GDocument.TotalAmountRef correctly

                    sqlstr = "select d.id, sum(isnull(x.amountref, 0)+isnull(x.taxamountref,0)) as tref into " & _
                        tmpStm & _
                        " from gdtax x inner join gdocument d on d.id=x.idgdocument" & _
                        " where exists (select * from " & tmpList & " t where t.id=d.id) group by d.id"
                    ' Builds each document's total from its tax summary rows, treating null parts
                    ' as 0. Example: rows (100, 20) and (50, null) give tref 170.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                    ' The bookings and totals steps run only behind this count query. If they are
                    ' skipped, the final cleanup drops tmpStm.
                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM " & tmpStm) Then

                        ' Bookings are collected before the totals change. The filter compares the
                        ' stored total with the new one, and after the update no document would
                        ' differ. Only uncertified bookings dated after fixedDate qualify.
                        sqlstr = "insert into " & tmpBookings & " (id, iddoc)" & _
                            " select b.id, b.iddoc from (bbooking b inner join " & _
                            tmpStm & " t on t.id=b.iddoc) inner join gdocument d on d.id=t.id" & _
                            " where b.iscertified=0 and b.dealdate>" & fixedDate & _
                            " and d.totalamountref<>t.tref+d.approxdifferenceref"
                        ' Inserts the matching booking and document pairs into the deletion list.
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                        ' The new total is the tax sum plus the document's own rounding
                        ' difference. Example: tref 170 and approxdifferenceref 0.01 turn a stored
                        ' 170.02 into 170.01.
                        sqlstr = "update d  set totalamountref=t.tref+d.approxdifferenceref" & _
                            " from gdocument d, " & tmpStm & " t" & _
                            " where d.id=t.id and d.totalamountref<>t.tref+d.approxdifferenceref"
                        ' The inequality limits the write to documents whose total actually
                        ' changes.
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                        ' tmpStm is dropped as soon as it has been used. The name is created again
                        ' by SELECT INTO in the base branch only if that branch runs instead.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpStm & "', N'U') IS NOT NULL drop table " & tmpStm, SQLExecuteEnum.SQ_UPDATE)

                    End If

                    ' tmpList must be gone before page 4, which recreates it with SELECT INTO and
                    ' a different column layout.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpList & "', N'U') IS NOT NULL drop table " & tmpList, SQLExecuteEnum.SQ_UPDATE)
                    ' The ID list is no longer needed once the totals are fixed.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpRepCur_110128', N'U') IS NOT NULL drop table tmpRepCur_110128", SQLExecuteEnum.SQ_UPDATE)

                    ' Page 4

                    sqlstr = "select s.reftype,s.id, s.totalamountbase, s.totalamountref, v.maxid, v.paidamountbase, v.paidamountref, (s.totalamountref-v.paidamountref) as diffref into " & tmpList & _
                        " from gdocument s inner join" & _
                        " ( select idsourcedoc, max(id) as maxid," & _
                        " sum(amountbase+approxdifferencebase+(case when isoutgo=0 then -1 else 1 end)*(ratediffprofit-ratediffloss)) as paidamountbase," & _
                        " sum(amountref + approxdifferenceref+(case when isoutgo=0 then -1 else 1 end)*(ratediffprofitref-ratedifflossref)) as paidamountref" & _
                        " from vdvoucherrow group by idsourcedoc) v" & _
                        " on v.idsourcedoc=s.id where s.docstate=N'F' and s.totalamountref <> v.paidamountref and s.totalamountbase = v.paidamountbase"
                    ' Selects finished documents (docstate F) whose voucher payments match in base
                    ' amount but not in reference amount. Payment sums add rate differences with a
                    ' negative sign when isoutgo is 0. Example: amount 100, profit 2, loss 0,
                    ' isoutgo 0 gives 98.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                    ' The voucher adjustment runs only when the selection query reports a result.
                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM " & tmpList) Then

                        ' The whole difference goes to the voucher row with the highest ID for
                        ' each source document, so exactly one row per document absorbs it.
                        ' Example: diffref 0.02 raises that row's ApproxDifferenceRef by 0.02.
                        sqlstr = "update v set approxdifferenceref=v.approxdifferenceref+t.diffref from vdvoucherrow v, " & tmpList & " t where v.id=t.maxid"
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                        ' Collects the bookings of each voucher whose row was adjusted. No amount
                        ' comparison is needed because the difference was applied just before.
                        sqlstr = "insert into " & tmpBookings & " (id, iddoc)" & _
                            " select b.id, b.iddoc from (vdvoucherrow v inner join " & _
                            tmpList & " t on v.id=t.maxid) inner join bbooking b on v.idvdvoucher=b.iddoc" & _
                            " where b.iscertified=0 and b.dealdate>" & fixedDate
                        ' Inserts those pairs into the shared deletion list.
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                        ' Drops the page 4 selection. The final cleanup covers the case where this
                        ' block was skipped.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpList & "', N'U') IS NOT NULL drop table " & tmpList, SQLExecuteEnum.SQ_UPDATE)

                    End If

                ElseIf CBool(mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "GRCurrency", "CurrencyChanged", 0, False)) And _
                     CInt(mSAFConnect.GetOption(OptionTypeEnum.ALL_GUI, "GRCurrency", "CurrencyChanged", 0, False)) >= vLastCurrChange Then

                    ' Recreate the temporary table - page 6bis

                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM tmpRepCur_110128") Then
                        ' Base-amount branch, taken when CurrencyChanged is set and not lower than
                        ' the stored RefCurrencySet value. It repeats the reference steps on the
                        ' base columns.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpRepCur_110128', N'U') IS NOT NULL drop table tmpRepCur_110128", SQLExecuteEnum.SQ_UPDATE)
                    End If

                    ' Rebuilt empty before the base-branch selection.
                    mSAFConnect.ExecuteSQL("create table tmpRepCur_110128 (ID int)", SQLExecuteEnum.SQ_UPDATE)

                    ' Select All Documents with an AmTax <> 0 (case )

                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDSDOrder from SDOrderRow group by IDSDOrder having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    ' Same tax-bearing document selection as the reference branch, so both repairs
                    ' cover the same documents.
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDPDOrder from PDOrderRow group by IDPDOrder having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDSDInvoice from SDInvoiceRow group by IDSDInvoice having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select IDPDInvoice from PDInvoiceRow group by IDPDInvoice having sum(abs(TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)
                    ' Store documents are again limited to RefTypes other than DDMovement and
                    ' DDCostInvD.
                    mSAFConnect.ExecuteSQL("insert into tmpRepCur_110128 (ID) select D.ID from DDStoreDRow R inner join GDocument D on D.ID=R.IDGDocument where D.RefType not in ('DDMovement', 'DDCostInvD') group by D.ID having sum(abs(R.TaxAmount))>0", SQLExecuteEnum.SQ_UPDATE)

                    ' Clean the temporary table

                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM " & tmpList) Then
                        ' Leftover guard for the list table before it is recreated with base
                        ' columns.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpList & "', N'U') IS NOT NULL drop table " & tmpList, SQLExecuteEnum.SQ_UPDATE)
                    End If

                    ' Recreate table
                    sqlstr = "create table " & tmpList & " (id int, idgrtax int, abase money, xbase money)"
                    ' Recreated with base columns instead of reference columns. The name is shared
                    ' with the reference branch, but only one branch runs per call.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                    ' Get unaggregated tax summary for every tax
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, abase, xbase) select R.IDSDOrder, R.IDGRTax, sum(R.Amountbase), sum(R.TaxAmountbase) from SDOrderRow R inner join tmpRepCur_110128 T on R.IDSDOrder=T.ID group by R.IDSDOrder, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    ' Sums base amounts per document and tax. Null taxes again form one group.
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, abase, xbase) select R.IDPDOrder, R.IDGRTax, sum(R.Amountbase), sum(R.TaxAmountbase) from PDOrderRow R inner join tmpRepCur_110128 T on R.IDPDOrder=T.ID group by R.IDPDOrder, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, abase, xbase) select R.IDSDInvoice, R.IDGRTax, sum(R.Amountbase), sum(R.TaxAmountbase) from SDInvoiceRow R inner join tmpRepCur_110128 T on R.IDSDInvoice=T.ID group by R.IDSDInvoice, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, abase, xbase) select R.IDPDInvoice, R.IDGRTax, sum(R.Amountbase), sum(R.TaxAmountbase) from PDInvoiceRow R inner join tmpRepCur_110128 T on R.IDPDInvoice=T.ID group by R.IDPDInvoice, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)
                    ' Store rows keyed by IDGDocument, as in the reference branch.
                    mSAFConnect.ExecuteSQL("insert into " & tmpList & " (id, idgrtax, abase, xbase) select R.IDGDocument, R.IDGRTax, sum(R.Amountbase), sum(R.TaxAmountbase) from DDStoreDRow R inner join tmpRepCur_110128 T on R.IDGDocument=T.ID group by R.IDGDocument, R.IDGRTax", SQLExecuteEnum.SQ_UPDATE)

                    ' Update GDTax.AmountBase, GDTax.TaxAmountBase correctly

                    sqlstr = "update x set amountbase=t.abase, taxamountbase=t.xbase from gdtax x, " & tmpList & " t where x.idgdocument=t.id and x.idgrtax=t.idgrtax"
                    ' Matched by document and tax ID. Null tax IDs are handled by the next
                    ' statement.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                    sqlstr = "update x set amountbase=t.abase from gdtax x, " & tmpList & " t where x.idgdocument=t.id and x.idgrtax is null and t.idgrtax is null"
                    ' Only AmountBase is set for rows without a tax.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                    ' Update GDocument.TotalAmountBase correctly

                    sqlstr = "select d.id, sum(isnull(x.amountbase,0)+isnull(x.taxamountbase,0)) as tbase into " & _
                        tmpStm & " from gdtax x inner join gdocument d on d.id=x.idgdocument where exists (select * from " & _
                        tmpList & " t where t.id=d.id) group by d.id"
                    ' Example: base tax rows (80, 16) and (20, null) give tbase 116.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                    ' The bookings and totals steps run only behind this count query.
                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM " & tmpStm) Then

                        ' Collected before the totals update, for the same reason as on the
                        ' reference side: the comparison must still see the old totals.
                        sqlstr = "insert into " & tmpBookings & " (id, iddoc) select b.id, b.iddoc from (bbooking b inner join " & _
                            tmpStm & " t on t.id=b.iddoc) inner join gdocument d on d.id=t.id" & _
                            " where b.iscertified=0 and b.dealdate>" & fixedDate & " and d.totalamountbase<>t.tbase+d.approxdifferencebase"
                        ' Inserts the base-side booking pairs into the shared deletion list.
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                        ' The new base total is tbase plus approxdifferencebase. Only differing
                        ' documents are written.
                        sqlstr = "update d set totalamountbase=t.tbase+d.approxdifferencebase from gdocument d, " & tmpStm & " t where d.id=t.id and d.totalamountbase<>t.tbase+d.approxdifferencebase"
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                        ' Dropped after use. The final cleanup covers a skipped block.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpStm & "', N'U') IS NOT NULL drop table " & tmpStm, SQLExecuteEnum.SQ_UPDATE)

                    End If

                    ' Must be gone before page 6 recreates the same name with SELECT INTO.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpList & "', N'U') IS NOT NULL drop table " & tmpList, SQLExecuteEnum.SQ_UPDATE)
                    ' Drops the base-branch ID list.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpRepCur_110128', N'U') IS NOT NULL drop table tmpRepCur_110128", SQLExecuteEnum.SQ_UPDATE)

                    ' Page 6

                    sqlstr = "select s.reftype,s.id, s.totalamountbase, s.totalamountref, v.maxid, v.paidamountbase, v.paidamountref, (s.totalamountbase-v.paidamountbase) as diffbase into " & tmpList & _
                        " from gdocument s inner join" & _
                        " ( select idsourcedoc, max(id) as maxid," & _
                        " sum(amountbase+approxdifferencebase+(case when isoutgo=0 then -1 else 1 end)*(ratediffprofit-ratediffloss)) as paidamountbase," & _
                        " sum(amountref + approxdifferenceref+(case when isoutgo=0 then -1 else 1 end)*(ratediffprofitref-ratedifflossref)) as paidamountref" & _
                        " from vdvoucherrow group by idsourcedoc) v" & _
                        " on v.idsourcedoc=s.id where s.docstate=N'F' and s.totalamountref = v.paidamountref and s.totalamountbase <> v.paidamountbase"
                    ' The mirror of page 4: reference amounts match the payments while base
                    ' amounts differ. diffbase is the total minus the base payments.
                    mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                    ' The base adjustment runs only when the selection query reports a result.
                    If SAFServFunctions.RunQuery(mSAFConnect, "SELECT count(*) FROM " & tmpList) Then

                        ' The voucher row with the highest ID per source document absorbs
                        ' diffbase. Example: diffbase -0.03 lowers that row's ApproxDifferenceBase
                        ' by 0.03.
                        sqlstr = "update v set approxdifferencebase=v.approxdifferencebase+t.diffbase from vdvoucherrow v, " & tmpList & " t where v.id=t.maxid"
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                        ' Same uncertified, after-fixedDate rule as on the reference side.
                        sqlstr = "insert into " & tmpBookings & " (id, iddoc) select b.id, b.iddoc from (vdvoucherrow v inner join " & _
                            tmpList & " t on v.id=t.maxid) inner join bbooking b on v.idvdvoucher=b.iddoc" & _
                            " where b.iscertified=0 and b.dealdate>" & fixedDate
                        ' Inserts those voucher bookings into the deletion list.
                        mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UPDATE)

                        ' Drops the page 6 selection.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpList & "', N'U') IS NOT NULL drop table " & tmpList, SQLExecuteEnum.SQ_UPDATE)

                    End If

                End If

                ' Runs after either branch, or after neither, in which case the list is empty and
                ' nothing is deleted.
                sqlstr = _
                "delete b from bbooking b where b.id in (select id from " & tmpBookings & ")"
                ' IN tolerates the same booking ID appearing more than once in the list.
                mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                ' Every document that lost a booking gets book state N. The join uses the document
                ' ID stored beside each booking.
                sqlstr = _
                "update d set bookstate=N'N'" & _
                " from gdocument d, " & _
                tmpBookings & " t" & _
                " where d.id=t.iddoc"
                ' A document listed several times is simply updated with the same value each time.
                mSAFConnect.ExecuteSQL(sqlstr, SQLExecuteEnum.SQ_UCPY)

                ' Drops the deletion list once both uses are done.
                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpBookings & "', N'U') IS NOT NULL drop table " & tmpBookings, SQLExecuteEnum.SQ_UPDATE)

            End If

        End If

        ' tmpList is non-empty only when the amount repair block ran. Its temp tables are then
        ' dropped again in case an early path left any behind.
        If tmpList <> "" Then
            ' IF OBJECT_ID makes each drop do nothing when the table is already gone, so repeating
            ' the earlier drops is harmless.
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpList & "', N'U') IS NOT NULL drop table " & tmpList, SQLExecuteEnum.SQ_UPDATE)
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpStm & "', N'U') IS NOT NULL drop table " & tmpStm, SQLExecuteEnum.SQ_UPDATE)
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpBookings & "', N'U') IS NOT NULL drop table " & tmpBookings, SQLExecuteEnum.SQ_UPDATE)
        End If

        ' The standard structure update of the wrapped object always runs, whether or not any
        ' repair above applied, and its result is returned.
        UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams, 0)

    End Function

    ''' <summary>
    ''' When no params are passed, a new set is created, and a non-zero pID is stored under ID.
    ''' A params object supplied by the caller is used as given, and pID is then ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a set created here is also handed back to the caller's variable.
        If params Is Nothing Then
            ' A fresh params set is created from the connection's parent.
            params = mSAFConnect.Parent.newISAFParams
            ' Any non-zero pID counts as true. A zero pID adds no ID entry.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes these name matches case-insensitive.
        Select Case name
            Case "AggregateRecords"
                ' pID reaches the merge only through the params set, never directly.
                Return AggregateRecords(params)
            Case "UpdateTableStruc"
                ' The structure update receives the same params, including any Action entry.
                Return UpdateTableStruc(params)
            Case Else
                ' Any name other than the two handled here goes to the wrapped object.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Defines the wrapped object's columns in a fixed order and finally sets its base query. It is
    ''' called once, from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim fld As ISAFField
        fields = mData.Fields
        ' Fields are cleared first, so calling this again rebuilds the definition instead of
        ' adding duplicates.
        fields.Clear()

        ' Autoincrement key, marked as both the clustered index and the primary index. It matches
        ' what the OBJECTPRIMARY attribute reports.
        fld = fields.newField
        With fld
            .Name = "ID"
            .FType = SAFDataType.SF_AUTOINCREMENT
            .Attributes(ISAFFieldAttributeEnum.CLUSTERED_INDEX) = True
            .Attributes(ISAFFieldAttributeEnum.FLDTS) = True
            .IndexType = IndexTypeEnum.INDX_PRIMARY
        End With
        fields.Add(fld)

        ' Numeric flag field. Update clears bit 256 of it before every save.
        fld = fields.newField
        With fld
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SF_NUMERIC
            .Attributes(ISAFFieldAttributeEnum.FLDTS) = True
        End With
        fields.Add(fld)

        ' One-character state field.
        fld = fields.newField
        With fld
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SF_STRING
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' Timestamp field. Update sets it to Now before every save.
        fld = fields.newField
        With fld
            .Name = "TS"
            .FType = SAFDataType.SF_TS
            .Attributes(ISAFFieldAttributeEnum.FLDTS) = True
        End With
        fields.Add(fld)

        ' Required string of up to 127 characters.
        fld = fields.newField
        With fld
            .Name = "SAFINDEX"
            .FType = SAFDataType.SF_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.REQUIRED_FIELD) = True
            .Attributes(ISAFFieldAttributeEnum.FLDTS) = True
        End With
        fields.Add(fld)

        ' Double field that the upgrade fills with the rounded reciprocal of FIXEDRATE.
        fld = fields.newField
        With fld
            .Name = "RFIXEDRATE"
            .FType = SAFDataType.SF_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' Required name, up to 127 characters.
        fld = fields.newField
        With fld
            .Name = "NAME"
            .FType = SAFDataType.SF_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.REQUIRED_FIELD) = True
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' Currency-typed amount field.
        fld = fields.newField
        With fld
            .Name = "MINVALUE"
            .FType = SAFDataType.SF_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' Boolean field.
        fld = fields.newField
        With fld
            .Name = "ISTRIANGULATION"
            .FType = SAFDataType.SF_BOOLEAN
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' Double rate. Rows where it is 0 are skipped when RFIXEDRATE is filled.
        fld = fields.newField
        With fld
            .Name = "FIXEDRATE"
            .FType = SAFDataType.SF_DOUBLE
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' Required and indexed. Update generates it when empty, and OBJECTPRIMARY declares a
        ' unique index on it.
        fld = fields.newField
        With fld
            .Name = "DXCODE"
            .FType = SAFDataType.SF_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.REQUIRED_FIELD) = True
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
            .IndexType = IndexTypeEnum.INDX_STANDARD
        End With
        fields.Add(fld)

        ' Currency-typed amount field.
        fld = fields.newField
        With fld
            .Name = "DIVTHRESHOLD"
            .FType = SAFDataType.SF_CURRENCY
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' One-character string field.
        fld = fields.newField
        With fld
            .Name = "CURKEY"
            .FType = SAFDataType.SF_STRING
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
        End With
        fields.Add(fld)

        ' Required and indexed. IsValid rejects an empty value, and OBJECTPRIMARY declares a
        ' unique index on it.
        fld = fields.newField
        With fld
            .Name = "CODE"
            .FType = SAFDataType.SF_STRING
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.REQUIRED_FIELD) = True
            .Attributes(ISAFFieldAttributeEnum.FLDSYSTEM) = True
            .IndexType = IndexTypeEnum.INDX_STANDARD
        End With
        fields.Add(fld)

        ' Child GRCurValue rows link through IDGRCURRENCY to this record's ID. Deletes and
        ' updates cascade to them.
        fld = fields.newField
        With fld
            .Name = "GRCURVALUE"
            .FType = SAFDataType.SF_FOREIGN_KEY_GROUP
            ' Links to the GRCURVALUE object.
            .LinkObject = "GRCURVALUE"
            ' Combines the cascade-delete and cascade-update link flags.
            .LinkAttributes = LinkAttributeEnum.LK_DELETEONCASCADE + LinkAttributeEnum.LK_UPDATEONCASCADE
            ' Link query on the child's IDGRCURRENCY column.
            .LinkQuery = "IDGRCURRENCY=<?>"
            ' The link property pairs the child's IDGRCURRENCY with this object's ID field.
            With .LinkProperty
                .Name = "IDGRCURRENCY"
                .Value = "ID"
            End With
        End With
        fields.Add(fld)

        ' The base query is set only after every field is defined. The Query property can change
        ' it later.
        mData.Query = "SELECT * FROM GRCURRENCY"

    End Sub

    ''' <summary>
    ''' Type name, used as the table name in the SQL text of AggregateRecords and as the object type
    ''' in its audit and log calls.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRCurrency"
        End Get
    End Property

    ''' <summary>
    ''' Initialization is left entirely to the wrapped object.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' New records are created in the wrapped object. Validation happens only through IsValid and
    ''' Update.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    ''' <summary>
    ''' Prepares DXCode, TS and SYS_FLAGS, then checks uniqueness, and only then saves through the
    ''' wrapped object.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' 	Purpose : Set TS and DXCode before the record is saved

        If CStr(mData.Field("DXCode")) = "" Then
            ' An empty DXCode gets a generated value before the uniqueness check runs.
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(OptionTypeEnum.ALL_GUI, "GDocument", "UpdateRegisterXML", 0, False) Then
            ' With the user option set, an existing DXCode is replaced by the current Code.
            mData.Field("DXCode") = mData.Field("Code")
        End If
        ' TS is refreshed on every save, including saves that fail the uniqueness check below.
        mData.Field("TS") = Now()

        ' Clears bit 256 of SYS_FLAGS and keeps every other bit. Example: 260 Xor 256 = 4,
        ' then 260 And 4 = 4. If the bit is already clear, 4 Xor 256 = 260 and 4 And 260 = 4,
        ' so the value is unchanged.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        ' A non-empty result means a uniqueness conflict. The edit is cancelled and the
        ' updating flag cleared, and the message becomes the object's error description. The
        ' method returns False without saving.
        Dim res As String = SAFServFunctions.CheckUniqueFields(mData)
        ' The uniqueness check runs after DXCode is filled, so a generated DXCode is also checked.
        If res <> "" Then
            ' Goes through this object's own CancelUpdate, which forwards to the wrapped object.
            ISAFObject_CancelUpdate()
            ' The flag is cleared on the wrapped object directly.
            mData.Attributes(ISAFObjectAttributeEnum.OBJECTISUPDATING) = False
            mErrorDescription = res
            Return False
        End If

        ' The actual save is performed by the wrapped object.
        Return mData.Update()

    End Function

    ''' <summary>
    ''' Cancelling is forwarded unchanged. Update also calls it on a uniqueness conflict.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    ''' <summary>
    ''' Deletion is forwarded. Cascading to GRCURVALUE rests on the link flags set in InitFields.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' This and the navigation members below forward unchanged. The current-record position exists
    ''' only in mData.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    ''' <summary>
    ''' The record count comes straight from the wrapped object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three requery flags are passed through unchanged.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' The search string and direction are passed through unchanged.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SF_AFTERCURRENT) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Structure changes bypass InitFields and go straight to the wrapped object.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' The link property is read from the wrapped object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Every argument, including the -1 row default, is passed through unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns the wrapped object's collection itself, the one InitFields filled.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always forward by name. Writes choose among direct storage, nested-member storage and
    ''' plain storage.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' A non-string object is stored directly. A name containing a dot is split at the
            ' first dot. Example: "A.B.C" writes field "B.C" on member "A", so deeper dots are
            ' resolved by the nested object.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Nested-member mode is switched on before the nested field is written.
                mData.Attributes(ISAFObjectAttributeEnum.OBJECTNESTMEMBERS) = True
                Dim dot As Integer = InStr(1, pIndex, ".")
                With CType(mData.Field(Left(pIndex, dot - 1)), ISAFObject)
                    .Field(Mid(pIndex, dot + 1)) = Value
                End With
            Else
                ' A plain value with an undotted name is stored directly on the wrapped object.
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sort order is kept by the wrapped object.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    ''' <summary>
    ''' Filter is kept by the wrapped object.
    ''' </summary>
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as SELECT * FROM GRCURRENCY, set by InitFields. Assigning it here replaces that query
    ''' on the wrapped object.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF is read from the wrapped object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ''' <summary>
    ''' IsValid relies on this same EOF state to skip the Code check.
    ''' </summary>
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Bookmarks are read and written on the wrapped object.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Six attributes are answered here. Every other attribute, and every write, goes to the
    ''' wrapped object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.OBJECTPRIMARY
                    ' A new params set is built on every read, so callers can change it without
                    ' affecting later reads.
                    Dim ps As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ' ID is both the clustered and the primary key. DXCODE and CODE each carry
                    ' their own unique index.
                    SAFServFunctions.ParamsValue(ps, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(ps, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(ps, "U_GRCurrency_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(ps, "U_GRCurrency_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(ps, "U_GRCurrency_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(ps, "U_GRCurrency_CODE", "Field_1") = "CODE"
                    Return ps

                Case ISAFObjectAttributeEnum.OBJECTRELATIONS
                    ' Bounds are inclusive: 37 relations (0 to 36) with 3 columns each. Adding
                    ' a relation means raising the first bound. VDVoucherRow appears twice,
                    ' once for each of its currency columns.
                    Dim Result(36, 2)

                    ' Column 0 names the referencing table, column 1 its column holding a currency
                    ' ID, and column 2 is a Boolean flag returned as given.
                    Result(0, 0) = "GRCompany"
                    Result(0, 1) = "IDGRCURRENCY"
                    Result(0, 2) = True
                    Result(1, 0) = "GRBankAccount"
                    Result(1, 1) = "IDGRCURRENCY"
                    Result(1, 2) = True
                    Result(2, 0) = "GRPriceList"
                    Result(2, 1) = "IDGRCURRENCY"
                    Result(2, 2) = True
                    Result(3, 0) = "GDDraftRow"
                    Result(3, 1) = "IDSTATCURRENCY"
                    Result(3, 2) = True
                    Result(4, 0) = "GRCurValue"
                    Result(4, 1) = "IDGRCURRENCY"
                    Result(4, 2) = False
                    Result(5, 0) = "GDocument"
                    Result(5, 1) = "IDGRCURRENCY"
                    Result(5, 2) = True
                    Result(6, 0) = "BBooking"
                    Result(6, 1) = "IDGRCURRENCY"
                    Result(6, 2) = True
                    Result(7, 0) = "BTBooking"
                    Result(7, 1) = "IDGRCURRENCY"
                    Result(7, 2) = False
                    Result(8, 0) = "BPBookingRow"
                    Result(8, 1) = "IDGRCURRENCY"
                    Result(8, 2) = False
                    Result(9, 0) = "BPBalanceRow"
                    Result(9, 1) = "IDGRCURRENCY"
                    Result(9, 2) = False
                    Result(10, 0) = "BPDaybookRow"
                    Result(10, 1) = "IDGRCURRENCY"
                    Result(10, 2) = False
                    Result(11, 0) = "BPFlowRow"
                    Result(11, 1) = "IDGRCURRENCY"
                    Result(11, 2) = False
                    Result(12, 0) = "BPGLedgerRow"
                    Result(12, 1) = "IDGRCURRENCY"
                    Result(12, 2) = False
                    Result(13, 0) = "FRTaxonomyPeriod"
                    Result(13, 1) = "IDGRCURRENCY"
                    Result(13, 2) = True
                    Result(14, 0) = "VBalanceBank"
                    Result(14, 1) = "IDGRCURRENCY"
                    Result(14, 2) = True
                    Result(15, 0) = "VBalanceCash"
                    Result(15, 1) = "IDGRCURRENCY"
                    Result(15, 2) = True
                    Result(16, 0) = "VRCashDesk"
                    Result(16, 1) = "IDGRCURRENCY"
                    Result(16, 2) = True
                    Result(17, 0) = "VDVoucherRow"
                    Result(17, 1) = "IDGRCURRENCY"
                    Result(17, 2) = True
                    Result(18, 0) = "VDVoucherRow"
                    Result(18, 1) = "IDPCURRENCY"
                    Result(18, 2) = True
                    Result(19, 0) = "VPBalanceDoc"
                    Result(19, 1) = "IDGRCURRENCY"
                    Result(19, 2) = False
                    Result(20, 0) = "VPBalanceVoucher"
                    Result(20, 1) = "IDGRCURRENCY"
                    Result(20, 2) = False
                    Result(21, 0) = "VPIMadeOutDoc"
                    Result(21, 1) = "IDGRCURRENCY"
                    Result(21, 2) = False
                    Result(22, 0) = "VPIMadeOutVoucher"
                    Result(22, 1) = "IDGRCURRENCY"
                    Result(22, 2) = False
                    Result(23, 0) = "VPPassbookRow"
                    Result(23, 1) = "IDGRCURRENCY"
                    Result(23, 2) = False
                    Result(24, 0) = "VPPassbookAmount"
                    Result(24, 1) = "IDGRCURRENCY"
                    Result(24, 2) = False
                    Result(25, 0) = "VPSettlVoucher"
                    Result(25, 1) = "IDGRCURRENCY"
                    Result(25, 2) = False
                    Result(26, 0) = "VPSettlDoc"
                    Result(26, 1) = "IDGRCURRENCY"
                    Result(26, 2) = False
                    Result(27, 0) = "VPTelebank"
                    Result(27, 1) = "IDGRCURRENCY"
                    Result(27, 2) = False
                    Result(28, 0) = "VPTelebankRow"
                    Result(28, 1) = "IDGRCURRENCY"
                    Result(28, 2) = False
                    Result(29, 0) = "PDInvoiceRow"
                    Result(29, 1) = "IDSTATCURRENCY"
                    Result(29, 2) = True
                    Result(30, 0) = "PDOrderRow"
                    Result(30, 1) = "IDSTATCURRENCY"
                    Result(30, 2) = True
                    Result(31, 0) = "SDInvoiceRow"
                    Result(31, 1) = "IDSTATCURRENCY"
                    Result(31, 2) = True
                    Result(32, 0) = "SDOrderRow"
                    Result(32, 1) = "IDSTATCURRENCY"
                    Result(32, 2) = True
                    Result(33, 0) = "SDSupplyRow"
                    Result(33, 1) = "IDSTATCURRENCY"
                    Result(33, 2) = True
                    Result(34, 0) = "GDContract"
                    Result(34, 1) = "IDGRCURRENCY"
                    Result(34, 2) = True
                    Result(35, 0) = "DDStoreDRow"
                    Result(35, 1) = "IDSTATCURRENCY"
                    Result(35, 2) = True
                    Result(36, 0) = "GRCPriceList"
                    Result(36, 1) = "IDGRCURRENCY"
                    Result(36, 2) = True
                    ' Returned as a two-dimensional Object array.
                    Return Result

                Case ISAFObjectAttributeEnum.OBJECTERRORDESCRIPTION
                    ' Returns this wrapper's own text, set by IsValid or Update, not the wrapped
                    ' object's.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.OBJECTINACTIVERECORD
                    ' Always False for this type, whatever the wrapped object holds.
                    Return False

                Case ISAFObjectAttributeEnum.OBJECTREADONLY
                    ' Always False for this type.
                    Return False

                Case ISAFObjectAttributeEnum.OBJECTTYPE
                    ' A fixed type number, returned without consulting the wrapped object.
                    Return 38

                Case Else
                    ' Every other attribute, including OBJECTISUPDATING and OBJECTNESTMEMBERS,
                    ' comes from the wrapped object.
                    Return mData.Attributes(index)

            End Select
        End Get
        Set(ByVal Value As Object)
            ' Every write goes to the wrapped object, including the attributes the getter answers
            ' locally. Writing OBJECTERRORDESCRIPTION therefore does not change what the getter
            ' returns.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The tag is stored on the wrapped object.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal sConn As ISAFConnect)
            ' The wrapped object is created and its fields defined only on the first
            ' assignment. Later assignments change mSAFConnect only, and the wrapped object
            ' keeps the connection it was first given.
            mSAFConnect = sConn
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The wrapped object's parent is this wrapper, not mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs only after the wrapped object has its connection, because defining the
                ' fields goes through it.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the local field is set. The wrapped object keeps this wrapper as its parent.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal pSys As ISAFObject)
            mParent = pSys
        End Set
    End Property

End Class
