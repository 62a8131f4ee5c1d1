' Wraps a generic data object behind the ISAFObject COM interface to manage rows of the GRREPORT
' table, and adds report-specific rules. The inner object mData is created the first time
' SAFConnect is assigned; InitFields then defines the columns, and most members simply forward to
' mData. The SCRIPT and REPDESCRIPTION columns are handled apart from mData. The Field setter
' holds their values and sets flags in mMemoUpdate, Update saves the main row and then writes the
' held values through a second recordset selected by ID, and the Field getter reads them straight
' from the database. Delete first clears columns in other tables that point at the report, and
' IsValid requires a non-empty Code. Execute sends "UpdateTableStruc" to a method that can rebuild
' a set of reporting views before passing the call on to mData, so SAFConnect must be set before
' any other member is used.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("GRReport_NET.GRReport")>
Public Class GRReport
  Implements ISAFObject
  
  ''' <summary>
  ''' Connection used for SQL statements, options, translations and new parameter and object
  ''' instances. Assigning it through the SAFConnect property is also what creates mData.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Inner object that holds the GRREPORT row set; almost every interface member forwards to it. It
  ''' stays Nothing until SAFConnect is first assigned, so calls made before that fail on a null
  ''' reference.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Returned by the Parent property and not used anywhere else; the inner object's Parent is set
  ''' to this wrapper instead.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Message from the last failed IsValid check, read back through Attributes(sacErrorDescription).
  ''' A later check that passes leaves the old text in place.
  ''' </summary>
  Private mErrorDescription As String = ""
  ''' <summary>
  ''' Bit flags, one for each held-aside column, so both can be pending together: emSCRIPT Or
  ''' emREPDESCRIPTION gives 3.
  ''' </summary>
  Private Enum enuMemoFields
    emNONE = &H0
    emSCRIPT = &H1
    emREPDESCRIPTION = &H2
  End Enum
  ''' <summary>
  ''' Set bit by bit in the Field setter and reset to emNONE by Update (after the memo write) and by
  ''' CancelUpdate. Any nonzero value makes Update stamp SaveDate and run the second write.
  ''' </summary>
  Private mMemoUpdate As enuMemoFields
  ''' <summary>
  ''' Last value given to Field("SCRIPT"), kept here until Update copies it into the database. Only
  ''' the flag is reset afterwards; the value itself stays stored here.
  ''' </summary>
  Private mSCRIPT As Object
  Private mREPDESCRIPTION As Object
  
  ''' <summary>
  ''' Runs before the row is removed and sets every column in four other tables that holds this
  ''' report's ID back to NULL, one statement per table. The ID is read from the current row and
  ''' joined into the SQL text as is.
  ''' </summary>
  Private Sub OnDelete()
    Dim lID As String = mData.Field("ID")
    mSAFConnect.ExecuteSQL("UPDATE SAFShortcut SET IDGRReport=NULL WHERE IDGRReport=" + lID, SQLExecuteEnum.sqlImmediate)
    mSAFConnect.ExecuteSQL("UPDATE SAFUDefault SET IDGRReport=NULL WHERE IDGRReport=" + lID, SQLExecuteEnum.sqlImmediate)
    mSAFConnect.ExecuteSQL("UPDATE BQStatement SET IDDefaultReport=NULL WHERE IDDefaultReport=" + lID, SQLExecuteEnum.sqlImmediate)
    mSAFConnect.ExecuteSQL("UPDATE WQStatement SET IDDefaultReport=NULL WHERE IDDefaultReport=" + lID, SQLExecuteEnum.sqlImmediate)
  End Sub
  
  ''' <summary>
  ''' Saves the main row through mData first, then writes any held memo values into the same row,
  ''' found again by ID. The result is the Boolean from mData.Update; the success of the memo write
  ''' does not affect it.
  ''' </summary>
  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    Dim lRes As Boolean
      ' An enum value used as a condition is True when nonzero, so SaveDate changes only when
      ' SCRIPT or REPDESCRIPTION was set since the last save or cancel.
      If (mMemoUpdate) Then
        mData.Field("SaveDate") = Now
      End If
      ' An empty DXCode is filled from GetDXCode before saving, so a row always reaches
      ' mData.Update with some value in this column, which InitFields marks NotEmpty and indexes.
      If (CStr(mData.Field("DXCode")) = "") Then
        mData.let_Field("DXCode", GetDXCode(mData, ""))
      End If
      mData.let_Field("TS", Now)
      ' X And (X Xor &H100) always clears bit &H100 and keeps every other bit. For X = &H105: X
      ' Xor &H100 = &H005, and &H105 And &H005 = &H005. For X = &H005: Xor gives &H105, and the
      ' And again gives &H005.
      mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100))
      lRes = mData.Update
      ' This block runs after mData.Update, so the main row has been saved and its ID is in place
      ' before the memo columns are selected by that ID.
      If (mMemoUpdate) Then
        Dim rs As ISAFObject
        ' The select list grows only with the pending columns. With both flags set (3) it becomes
        ' "ID,SYS_FLAGS,SCRIPT,REPDESCRIPTION"; with only emREPDESCRIPTION it becomes
        ' "ID,SYS_FLAGS,REPDESCRIPTION".
        Dim Fields As String = "ID,SYS_FLAGS"
        If (mMemoUpdate And enuMemoFields.emSCRIPT) Then
          Fields = Fields + ",SCRIPT"
        End If
        If (mMemoUpdate And enuMemoFields.emREPDESCRIPTION) Then
          Fields = Fields + ",REPDESCRIPTION"
        End If
        rs = mSAFConnect.Parent.InitObject("SELECT " + Fields + " FROM GRREPORT WHERE ID=" & CStr(mData.Field("ID")), "", "", "", SAFRecordSetType.sotUnknown)
        ' If no row matches the ID, nothing is written, yet the flags below are still reset, so
        ' the held values are not tried again on a later Update.
        If (Not rs.EOF) Then
          If (mMemoUpdate And enuMemoFields.emSCRIPT) Then
            rs.Field("Script") = mSCRIPT
          End If
          If (mMemoUpdate And enuMemoFields.emREPDESCRIPTION) Then
            rs.Field("REPDESCRIPTION") = mREPDESCRIPTION
          End If
          rs.Update
        End If
        ' Resetting here means a second Update with no new Field assignment skips both SaveDate
        ' and the memo write.
        mMemoUpdate = enuMemoFields.emNONE
      End If
      Return lRes
  End Function
  
  ''' <summary>
  ''' Discards changes in mData and drops the pending memo flags, so a later Update will not write
  ''' the values held in mSCRIPT and mREPDESCRIPTION.
  ''' </summary>
  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ISAFObject_CancelUpdate = mData.CancelUpdate
    mMemoUpdate = enuMemoFields.emNONE
  End Function
  
  ''' <summary>
  ''' Reads and writes columns by name. Names containing a dot reach into a linked object, and
  ''' SCRIPT and REPDESCRIPTION go around mData as described for Update.
  ''' </summary>
  Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
  Get
    Dim rs As ISAFObject
      Select Case pIndex
      ' Memo columns are read from the database, not from mData. A value set through Field is
      ' therefore not seen here until Update has written it. Option Compare Text makes these name
      ' matches case-insensitive.
      Case "REPDESCRIPTION", "SCRIPT"
        rs = mSAFConnect.Parent.InitObject("SELECT " + pIndex + " FROM GRREPORT WHERE ID=" & CStr(mData.Field("ID")), "", "", "", SAFRecordSetType.sotUnknown)
        ISAFObject_Field = rs.Field(pIndex)
      Case Else
        ' Every other column, including linked object fields such as GRDOCTYPE, is read from the
        ' current row of mData.
        ISAFObject_Field = mData.Field(pIndex)
      End Select
      rs = Nothing
  End Get
  Set(pValue As Object)
    ' Object values (references that are neither strings nor arrays) are handed to mData by
    ' reference assignment. This test comes before the memo check, so an object given for SCRIPT
    ' or REPDESCRIPTION goes to mData and is not held for Update.
    If (IsReference(pValue) AndAlso Not TypeOf pValue Is String AndAlso Not IsArray(pValue)) Then
      If (IsReference(pValue)) Then
        mData.Field(pIndex) = pValue
      Else
        mData.let_Field(pIndex, pValue)
      End If
    Else
      ' Dotted names address a column of a linked object. For "GRDOCTYPE.CODE" the dot is at
      ' position 10, Left(…, 9) gives "GRDOCTYPE" and Mid(…, 11) gives "CODE". Linked-object
      ' loading is turned on first so the object field returns an instance. Only the first dot
      ' splits the name; the rest goes to the sub-object unchanged.
      If (InStr(1, pIndex, ".", CompareMethod.Binary) > 0) Then
        Dim pos As Integer
          mData.let_Attributes(ISAFObjectAttributeEnum.sacLoadLinkObj, True)
          pos = InStr(pIndex, ".")
        Dim subObj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
        subObj.Field(Mid(pIndex, pos + 1)) = pValue
      Else
        ' With Option Compare Text this matches regardless of case, so "script" is also held
        ' aside. Values are only stored and flagged here; nothing reaches the database until
        ' Update.
        Select Case (pIndex)
        Case "SCRIPT"
          mSCRIPT = pValue
          mMemoUpdate = mMemoUpdate Or enuMemoFields.emSCRIPT
        Case "REPDESCRIPTION"
          mREPDESCRIPTION = pValue
          mMemoUpdate = mMemoUpdate Or enuMemoFields.emREPDESCRIPTION
        Case Else
          mData.let_Field(pIndex, pValue)
        End Select
      End If
    End If
  End Set
  End Property
  
  ''' <summary>
  ''' Passes only when mData is valid and the current row, if there is one, has a Code. On failure
  ''' mErrorDescription is set so callers can read the reason through Attributes.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      If (Not mData.IsValid) Then
        ' The inner object's own error text is copied so that Attributes(sacErrorDescription) on
        ' this wrapper reports it too.
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sacErrorDescription)
        Return False
      End If
      ' With no current row there is nothing to check, so an empty or exhausted set counts as
      ' valid.
      If (mData.EOF) Then
        Return True
      End If
      ' A DBNull Code is tested first because CStr on DBNull would throw. The message joins the
      ' translated "Code" label and the translated "must have a value" text with no separator.
      If (IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "") Then
        mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slRequested) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slRequested)
        Return False
      End If
      Return True
    End Get
  End Property
    ''' <summary>
    ''' Runs only when the Action parameter is "Update_View" (compared without case under Option
    ''' Compare Text). In that case it may delete one saved report and then creates a series of
    ''' reporting views, one CreateView call each, with a fresh parameter set holding Name and
    ''' Select. In every case it ends by passing the same parameters to mData's own
    ''' UpdateTableStruc.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        Dim liLastChange As Integer
        Dim lParams As ISAFParams
        Dim lncHeader As String
        Dim loHeader As String
        Dim ncHeader As String = ""
        Dim ndHeader As String
        Dim neHeader As String
        '----- if change then delete saved report info-----
        If CStr(ParamsValue(pParams, "Action")) = "Update_View" Then
            ' Reads the stored LastStrucChange option, defaulting to 0. The saved report with the
            ' SAFIndex literal below is deleted only when the value is nonzero and below 39367, so
            ' a missing option never deletes it.
            liLastChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
            If liLastChange <> 0 And liLastChange < 39367 Then
                mSAFConnect.ExecuteSQL("DELETE FROM GRReport WHERE SAFIndex = 'Puhkusesaldo aastate lõikes'", SQLExecuteEnum.sqlRegistry)
            End If
            ' Views are created in dependency order: C_VPIMadeOut_BPBalance_Companies,
            ' C_DPInventoryB_BPBalance_Articles, C_Company_Periods, C_Invoice_Cleared and
            ' C_Period_Payments come before the views that select from them. Moving one below its
            ' user would make that CreateView refer to a view that does not exist yet.
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_LastCARow"
            ' For each capital asset it keeps one row: among rows not named 'CDConsumption', take
            ' the latest DocDate, then the highest ID on that date. For rows (ID 5, earlier date),
            ' (ID 7, later date) and (ID 9, later date), ID 9 is chosen.
            ParamsValue(lParams, "Select") = "SELECT R.ID, R.IDCRCapitalAssets, R.DocDate, R.DepreciationRate, R.IDReceiverWorker, R.IDReceiverDepartment, R.IDBRAccount, R.IDReceiverArticle FROM CADocRow R INNER JOIN (select R2.IDCRCapitalAssets, max(R2.ID) AS MxID from CADocRow R2 inner join (select IDCRCapitalAssets, max(DocDate) as MxDate from CADocRow where DocName<>'CDConsumption' group by IDCRCapitalAssets ) Y on R2.IDCRCapitalAssets=Y.IDCRCapitalAssets and R2.DocDate=Y.MxDate where R2.DocName<>'CDConsumption' group by R2.IDCRCapitalAssets ) X on R.IDCRCapitalAssets=X.IDCRCapitalAssets AND R.ID=X.MxID"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_ArticleSOrders"
            ' Sums ordered BaseQuantity per order, company and article. The correlated subquery
            ' adds stock row quantities of documents linked to the order through GDocRel (order as
            ' IDPrevDoc, stock document as IDNextDoc), with ISNULL turning "nothing shipped" into
            ' 0.
            ParamsValue(lParams, "Select") = "SELECT D.ID AS IDSDOrder, D.IDGRCompany AS IDGRCompany, R.IDGRArticle AS IDGRARticle, SUM(R.BaseQuantity) AS BaseQuantity, (SELECT ISNULL(SUM(DR.BaseQuantity),0) FROM DDStoreDRow DR, GDocRel REL WHERE D.ID=REL.IDPrevDoc AND DR.IDDoc=REL.IDNextDoc AND DR.IDGRArticle=R.IDGRArticle) AS ShippedQuantity FROM SDOrderRow R, SDOrder D WHERE D.ID=R.IDDoc GROUP BY D.ID, D.IDGRCompany, R.IDGRArticle"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_ArticlePOrders"
            ' Same shape as C_ArticleSOrders, built over the PDOrder tables. Shipped quantity
            ' still comes from DDStoreDRow rows reached through GDocRel.
            ParamsValue(lParams, "Select") = "SELECT D.ID AS IDPDOrder, D.IDGRCompany AS IDGRCompany, R.IDGRArticle AS IDGRARticle, SUM(R.BaseQuantity) AS BaseQuantity, (SELECT ISNULL(SUM(DR.BaseQuantity),0) FROM DDStoreDRow DR, GDocRel REL WHERE D.ID=REL.IDPrevDoc AND DR.IDDoc=REL.IDNextDoc AND DR.IDGRArticle=R.IDGRArticle) AS ShippedQuantity FROM PDOrderRow R, PDOrder D WHERE D.ID=R.IDDoc GROUP BY D.ID, D.IDGRCompany, R.IDGRArticle"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_SDOrderRowShipped"
            ' The LEFT JOIN keeps order rows with no consignment rows, and each ISNULL(SUM(...),0)
            ' returns 0 for them. Only DDStoreDRow rows whose document is in SDConsignmD are
            ' counted, matched on OrderRowID.
            ParamsValue(lParams, "Select") = "SELECT ORow.ID, ORow.BASEQUANTITY, ISNULL(SUM(CRow.BASEQUANTITY),0) AS ShippedQuantity, ORow.Amount, ISNULL(SUM(CRow.Amount),0) AS ShippedAmount, ORow.AmountBase, ISNULL(SUM(CRow.AmountBase),0) AS ShippedAmountBase FROM SDOrderRow ORow LEFT JOIN (SELECT R.OrderRowID, R.BaseQuantity, R.Amount, R.AmountBase FROM DDStoreDRow R INNER JOIN SDConsignmD D on D.ID=R.IDDoc) CRow ON ORow.ID=CRow.OrderRowID GROUP BY ORow.ID, ORow.BASEQUANTITY, ORow.Amount, ORow.AmountBase"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_PDOrderRowShipped"
            ' The PDOrderRow counterpart of the previous view. It counts only stock rows whose
            ' document appears in PDReceiptD.
            ParamsValue(lParams, "Select") = "SELECT ORow.ID, ORow.BASEQUANTITY, ISNULL(SUM(CRow.BASEQUANTITY),0) AS ShippedQuantity, ORow.Amount, ISNULL(SUM(CRow.Amount),0) AS ShippedAmount, ORow.AmountBase, ISNULL(SUM(CRow.AmountBase),0) AS ShippedAmountBase FROM PDOrderRow ORow LEFT JOIN (SELECT R.OrderRowID, R.BaseQuantity, R.Amount, R.AmountBase FROM DDStoreDRow R INNER JOIN PDReceiptD D on D.ID=R.IDDoc) CRow ON ORow.ID=CRow.OrderRowID GROUP BY ORow.ID, ORow.BASEQUANTITY, ORow.Amount, ORow.AmountBase"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_DPAMovementSeries"
            ' Links each movement amount to the reserve relation that shares both its stock row
            ' and the reserve of its movement series. This is an inner join, so amounts with no
            ' such relation are left out.
            ParamsValue(lParams, "Select") = "select A.ID as IDDPAMovementAmount, REL.ID as IDDRStockReserveRel from DPAMovementAmount A, DPAMovementSeries S, DRStockReserveRel REL where A.IDDPAMovementRow=S.IDDPAMovementRow and A.IDDDStoreDRow=REL.IDDDStoreDRow and S.IDDRStockReserve=REL.IDDRStockReserve"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_BPGLedgerRowRegisters"
            ' Ten left joins add the code and name of each register, with the parentheses nesting
            ' them one at a time. A row with a null register ID still appears, with null code and
            ' name for that register.
            ParamsValue(lParams, "Select") = "select R.ID, A1.Code as A1_code, A1.Name as A1_name, A2.Code as A2_code, A2.Name as A2_name, A3.Code as A3_code, A3.Name as A3_name, A4.Code as A4_code, A4.Name as A4_name, A5.Code as A5_code, A5.Name as A5_name, B1.Code as B1_code, B1.Name as B1_name, B2.Code as B2_code, B2.Name as B2_name, B3.Code as B3_code, B3.Name as B3_name, B4.Code as B4_code, B4.Name as B4_name, B5.Code as B5_code, B5.Name as B5_name from (((((((((BPGLedgerRow R left join GARegister1 A1 on A1.ID=R.IDGARegister1) left join GARegister2 A2 on A2.ID=R.IDGARegister2) left join GARegister3 A3 on A3.ID=R.IDGARegister3) left join GARegister4 A4 on A4.ID=R.IDGARegister4) left join GARegister5 A5 on A5.ID=R.IDGARegister5) left join GBRegister1 B1 on B1.ID=R.IDGBRegister1) left join GBRegister2 B2 on B2.ID=R.IDGBRegister2) left join GBRegister3 B3 on B3.ID=R.IDGBRegister3) left join GBRegister4 B4 on B4.ID=R.IDGBRegister4) left join GBRegister5 B5 on B5.ID=R.IDGBRegister5"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_VPIMadeOut_BPBalance_Companies"
            ' GRCompany has no join condition, so every company is paired with each matching
            ' VPInvoicesMadeOut and BPBalance pair of the same user. The view that follows filters
            ' out the pairs with no data.
            ParamsValue(lParams, "Select") = "select V.ID AS IDVPInvoicesMadeOut, B.ID AS IDBPBalance, C.ID as IDGRCompany, V.IDSAFUser, V.ID as V_ID, V.IDSAFShortCut as V_IDSAFShortCut, B.ID as B_ID, B.IDSAFShortCut as B_IDSAFShortCut from VPInvoicesMadeOut V, BPBalance B, GRCompany C where V.IDSAFUser=B.IDSAFUser and V.IDSAFShortCut is not null and B.IDSAFShortCut is not null"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_VPIMadeOut_BPBalance"
            ' Adds per-company sums from both sides through left joins, with ISNULL turning
            ' missing sums into 0. The WHERE NOT clause removes a company row only when all six
            ' sums are missing, meaning neither side has any row for that company.
            ParamsValue(lParams, "Select") = "select C.IDVPInvoicesMadeOut, C.IDBPBalance, C.IDGRCompany, C.IDSAFUser, C.V_IDSAFShortCut, C.B_IDSAFShortCut, isnull(V.ABase,0) as DueAmountBase, isnull(V.ARef,0) as DueAmountRef, isnull(B.DABase,0) as DebitAmountBase, isnull(B.DARef,0) as DebitAmountRef, isnull(B.CABase,0) as CreditAmountBase, isnull(B.CARef,0) as CreditAmountRef from (C_VPIMadeOut_BPBalance_Companies C left join (select IDVPInvoicesMadeOut, IDGRCompany, sum(DueAmountBase) as ABase, sum(DueAmountRef) as ARef from VPIMadeOutDoc group by IDVPInvoicesMadeOut, IDGRCompany) V on C.V_ID=V.IDVPInvoicesMadeOut and C.IDGRCompany=V.IDGRCompany) left join (select IDBPBalance, IDGRCompany, sum(DebitAmountBase) as DABase, sum(DebitAmountRef) as DARef, sum(CreditAmountBase) as CABase, sum(CreditAmountRef) as CARef from BPBalanceRow group by IDBPBalance, IDGRCompany) B on C.B_ID=B.IDBPBalance and C.IDGRCompany=B.IDGRCompany where not (V.ABase is null And B.DABase is null And B.CABase is null and V.ARef is null And B.DARef is null And B.CARef is null)"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_DPInventoryB_BPBalance_Articles"
            ' Cross-joins every article and store with each DPInventoryB and BPBalance pair of the
            ' same user, the same pattern as the VPIMadeOut companies view.
            ParamsValue(lParams, "Select") = "select D.ID AS IDDPInventoryB, B.ID AS IDBPBalance, A.ID as IDGRArticle, S.ID as IDDRStore, D.IDSAFUser, D.ID as D_ID, D.IDSAFShortCut as D_IDSAFShortCut, B.ID as B_ID, B.IDSAFShortCut as B_IDSAFShortCut from DPInventoryB D, BPBalance B, GRArticle A, DRStore S where D.IDSAFUser=B.IDSAFUser and D.IDSAFShortCut is not null and B.IDSAFShortCut is not null"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_DPInventoryB_BPBalance"
            ' Sums inventory rows and balance rows per article and store onto the cross-joined
            ' keys. A key is dropped only when all six amount sums are null; the quantity sums are
            ' not part of that test.
            ParamsValue(lParams, "Select") = "select A.IDDPInventoryB, A.IDBPBalance, A.IDGRArticle, A.IDDRStore, A.IDSAFUser, A.D_IDSAFShortCut, A.B_IDSAFShortCut, isnull(D.ABase,0) as AmountBase, isnull(D.ARef,0) as AmountRef, isnull(B.DABase,0) as DebitAmountBase, isnull(B.DARef,0) as DebitAmountRef, isnull(B.CABase,0) as CreditAmountBase, isnull(B.CARef,0) as CreditAmountRef, isnull(D.Q,0) as Quantity, isnull(B.DQ,0) as DebitQuantity, isnull(B.CQ,0) as CreditQuantity from (C_DPInventoryB_BPBalance_Articles A left join (select IDDPInventoryB, IDGRArticle, IDDRStore, sum(AmountBase) as ABase, sum(AmountRef) as ARef, sum(Quantity) as Q from DPInventoryBRow group by IDDPInventoryB, IDGRArticle, IDDRStore) D on A.D_ID=D.IDDPInventoryB and A.IDGRArticle=D.IDGRArticle and A.IDDRStore=D.IDDRStore) left join (select IDBPBalance, IDGRArticle, IDDRStore, sum(DebitAmountBase) as DABase, sum(CreditAmountBase) as CABase, sum(DebitAmountRef) as DARef, sum(CreditAmountRef) as CARef, sum(DebitQuantity) as DQ, sum(CreditQuantity) as CQ from BPBalanceRow group by IDBPBalance, IDGRArticle, IDDRStore) B on A.B_ID=B.IDBPBalance and A.IDGRArticle=B.IDGRArticle and A.IDDRStore=B.IDDRStore where not (D.ABase is null and B.DABase is null and B.CABase is null and D.ARef is null and B.DARef is null and B.CARef is null)"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
            ' The five query texts are joined with UNION ALL into C_CPReport_BPBalance, so their
            ' seventeen columns must stay in the same order and count. This first one pairs
            ' balance rows on an asset account with summed report rows and keeps groups where the
            ' balance debit differs from the summed BasicCost or Quantity. Department, project and
            ' worker match when equal or when both are null.
            lncHeader = "SELECT 'D' as CD, R.IDBPBalance, S.IDCPReport, R.IDSAFUser, R.IDBRAccount, R.IDGRDepartment, R.IDGRProject, R.IDWorker, R.IDGRArticle, Sum(S.BasicCostBase) as ca_amount, Sum(S.BasicCostBase) as ca_amountbase, Sum(S.BasicCostRef) as ca_amountref, R.DebitAmountBase as bb_amount, R.DebitAmountBase as bb_amountbase, R.DebitAmountRef as bb_amountref, Sum(S.Quantity) as ca_quantity, R.DebitQuantity as bb_quantity FROM ((BPBalanceRow R INNER JOIN CPReportRow S ON R.IDGRArticle = S.IDGRArticle) INNER JOIN CPReport P on P.ID = S.IDCPReport) INNER JOIN CRCapitalAssets C ON C.ID=S.IDCRCapitalAssets WHERE (R.IDGRDepartment = S.IDGRDepartment OR R.IDGRDepartment Is Null AND S.IDGRDepartment Is Null) AND R.IDBRAccount = C.IDAssetsAccount AND (R.IDGRProject = S.IDGRProject OR R.IDGRProject Is Null AND S.IDGRProject Is Null) AND (R.IDWorker = S.IDEREmployee OR R.IDWorker Is Null AND S.IDEREmployee Is Null) AND (R.DebitAmountBase <> 0 OR R.DebitAmountRef <> 0 OR R.DebitQuantity <> 0) AND R.IDSAFUser = P.IDSAFUser GROUP BY R.IDBPBalance, S.IDCPReport, R.IDSAFUser, R.IDBRAccount, R.IDGRDepartment, R.IDGRProject, R.IDWorker, R.IDGRArticle, R.DebitAmountBase, R.DebitAmountRef, R.DebitQuantity HAVING (R.DebitAmountBase <> Sum(S.BasicCostBase) OR R.DebitAmountRef <> Sum(S.BasicCostRef) OR R.DebitQuantity <> Sum(S.Quantity))"
            ' Same pairing against the amortisation account, marked 'C'. Compared values are
            ' BasicCost minus Amount against the negated debit, and the quantity is reported as 0
            ' while the group is kept if the balance quantity is nonzero.
            ndHeader = "SELECT 'C' as CD, R.IDBPBalance, S.IDCPReport, R.IDSAFUser, R.IDBRAccount, R.IDGRDepartment, R.IDGRProject, R.IDWorker, R.IDGRArticle, Sum(S.BasicCostBase - S.AmountBase) as ca_amount, Sum(S.BasicCostBase - S.AmountBase) as ca_amountbase, Sum(S.BasicCostRef - S.AmountRef) as ca_amountref, -(R.DebitAmountBase) as bb_amount, -(R.DebitAmountBase) as bb_amountbase, -(R.DebitAmountRef) as bb_amountref, 0 as ca_quantity, R.DebitQuantity as bb_quantity FROM ((BPBalanceRow R INNER JOIN CPReportRow S ON R.IDGRArticle = S.IDGRArticle) INNER JOIN CPReport P on P.ID = S.IDCPReport) INNER JOIN CRCapitalAssets C ON C.ID=S.IDCRCapitalAssets WHERE (R.IDGRDepartment = S.IDGRDepartment OR R.IDGRDepartment Is Null AND S.IDGRDepartment Is Null) AND R.IDBRAccount = C.IDAmortAccount AND (R.IDGRProject = S.IDGRProject OR R.IDGRProject Is Null AND S.IDGRProject Is Null) AND (R.IDWorker = S.IDEREmployee OR R.IDWorker Is Null AND S.IDEREmployee Is Null) AND (R.DebitAmountBase <> 0 OR R.DebitAmountRef <> 0 OR R.DebitQuantity <> 0) AND R.IDSAFUser = P.IDSAFUser GROUP BY R.IDBPBalance, S.IDCPReport, R.IDSAFUser, R.IDBRAccount, R.IDGRDepartment, R.IDGRProject, R.IDWorker, R.IDGRArticle, R.DebitAmountBase, R.DebitAmountRef, R.DebitQuantity HAVING (-R.DebitAmountBase <> Sum(S.BasicCostBase - S.AmountBase) OR -R.DebitAmountRef <> Sum(S.BasicCostRef - S.AmountRef) OR R.DebitQuantity <> 0)"
            ' Balance rows with a nonzero debit for which no report row of the same report matches
            ' on article, department, project, worker and either account. The report-side columns
            ' are set to 0.
            neHeader = "SELECT 'D' as CD, R.IDBPBalance, P.ID as IDCPReport, R.IDSAFUser, R.IDBRAccount, R.IDGRDepartment, R.IDGRProject, R.IDWorker, R.IDGRArticle, 0 as ca_amount, 0 as ca_amountbase, 0 as ca_amountref, R.DebitAmountBase as bb_amount, R.DebitAmountBase as bb_amountbase, R.DebitAmountRef as bb_amountref, 0 as ca_quantity, R.DebitQuantity as bb_quantity FROM BPBalanceRow R, CPReport P WHERE (R.DebitAmountBase <> 0 OR R.DebitAmountRef <> 0 OR R.DebitQuantity <> 0) AND R.IDSAFUser = P.IDSAFUser AND NOT EXISTS (SELECT * FROM CPReportRow S INNER JOIN CRCapitalAssets C ON C.ID = S.IDCRCapitalAssets WHERE R.IDGRArticle = S.IDGRArticle AND (R.IDBRAccount = C.IDAssetsAccount OR R.IDBRAccount = C.IDAmortAccount) AND (R.IDGRDepartment = S.IDGRDepartment OR R.IDGRDepartment Is Null AND S.IDGRDepartment Is Null) AND (R.IDGRProject = S.IDGRProject OR R.IDGRProject Is Null AND S.IDGRProject Is Null) AND (R.IDWorker = S.IDEREmployee OR R.IDWorker Is Null AND S.IDEREmployee Is Null) AND S.IDCPReport = P.ID)"
            ' Report rows with no matching nonzero balance row on the asset account in a given
            ' balance, summed per balance and key. The balance-side columns are 0, and groups
            ' whose sums are all zero are dropped.
            loHeader = "SELECT 'D' as CD, P.ID as IDBPBalance, S.IDCPReport, P.IDSAFUser, C.IDAssetsAccount, S.IDGRDepartment, S.IDGRProject, S.IDEREmployee, S.IDGRArticle, Sum(S.BasicCostBase) as ca_amount, Sum(S.BasicCostBase) as ca_amountbase, Sum(S.BasicCostRef) as ca_amountref, 0 as bb_amount, 0 as bb_amountbase, 0 as bb_amountref, Sum(S.Quantity) as ca_quantity, 0 as bb_quantity FROM BPBalance P,  (CPReportRow S INNER JOIN CRCapitalAssets C ON C.ID = S.IDCRCapitalAssets) INNER JOIN CPReport CR on CR.ID = S.IDCPReport WHERE NOT EXISTS (SELECT * FROM BPBalanceRow R WHERE R.IDGRArticle = S.IDGRArticle AND (R.IDGRDepartment = S.IDGRDepartment OR R.IDGRDepartment Is Null AND S.IDGRDepartment Is Null) AND (R.IDGRProject = S.IDGRProject OR R.IDGRProject Is Null AND S.IDGRProject Is Null) AND (R.IDWorker = S.IDEREmployee OR R.IDWorker Is Null AND S.IDEREmployee Is Null) AND R.IDBPBalance = P.ID AND R.IDBRAccount = C.IDAssetsAccount AND (R.DebitAmountBase <> 0 OR R.DebitAmountRef <> 0 OR R.DebitQuantity <> 0)) AND P.IDSAFUser = CR.IDSAFUser GROUP BY P.ID, S.IDCPReport, P.IDSAFUser, C.IDAssetsAccount, S.IDGRDepartment, S.IDGRProject, S.IDEREmployee, S.IDGRArticle HAVING (Sum(S.BasicCostBase) <> 0 OR Sum(S.BasicCostRef) <> 0 OR Sum(S.Quantity) <> 0)"
            ' The amortisation-account counterpart of the previous query, marked 'C'. Its HAVING
            ' clause still tests BasicCost, not BasicCost minus Amount.
            ncHeader = "SELECT 'C' as CD, P.ID as IDBPBalance, S.IDCPReport, P.IDSAFUser, C.IDAmortAccount, S.IDGRDepartment, S.IDGRProject, S.IDEREmployee, S.IDGRArticle, Sum(S.BasicCostBase - S.AmountBase) as ca_amount, Sum(S.BasicCostBase - S.AmountBase) as ca_amountbase, Sum(S.BasicCostRef - S.AmountRef) as ca_amountref, 0 as bb_amount, 0 as bb_amountbase, 0 as bb_amountref, Sum(S.Quantity) as ca_quantity, 0 as bb_quantity FROM BPBalance P,  (CPReportRow S INNER JOIN CRCapitalAssets C ON C.ID = S.IDCRCapitalAssets) INNER JOIN CPReport CR on CR.ID = S.IDCPReport WHERE NOT EXISTS (SELECT * FROM BPBalanceRow R WHERE R.IDGRArticle = S.IDGRArticle AND (R.IDGRDepartment = S.IDGRDepartment OR R.IDGRDepartment Is Null AND S.IDGRDepartment Is Null) AND (R.IDGRProject = S.IDGRProject OR R.IDGRProject Is Null AND S.IDGRProject Is Null) AND (R.IDWorker = S.IDEREmployee OR R.IDWorker Is Null AND S.IDEREmployee Is Null) AND R.IDBPBalance = P.ID AND R.IDBRAccount = C.IDAmortAccount AND (R.DebitAmountBase <> 0 OR R.DebitAmountRef <> 0 OR R.DebitQuantity <> 0)) AND P.IDSAFUser = CR.IDSAFUser GROUP BY P.ID, S.IDCPReport, P.IDSAFUser, C.IDAmortAccount, S.IDGRDepartment, S.IDGRProject, S.IDEREmployee, S.IDGRArticle HAVING (Sum(S.BasicCostBase) <> 0 OR Sum(S.BasicCostRef) <> 0 OR Sum(S.Quantity) <> 0)"

            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_CPReport_BPBalance"
            ' Joining to bpbalance on both ID and user, then to safshortcut, keeps only rows whose
            ' balance has a shortcut, and adds that shortcut's id.
            ParamsValue(lParams, "Select") = "select x.*, ss.id as idsafshortcut from ((" + lncHeader + " union all " + ndHeader + " union all " + neHeader + " union all " + loHeader + " union all " + ncHeader + ") x inner join bpbalance bp on bp.id=x.idbpbalance and bp.idsafuser=x.idsafuser) inner join safshortcut ss on ss.id=bp.idsafshortcut"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing

            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_Company_Periods"
            ' One row per company per distinct month found in safday. For a day-20 date, adding
            ' -20+1 days gives day 1 (dpbegin). For dpend it moves one month forward and subtracts
            ' that date's day number, landing on the last day of the original month; this works
            ' even when the next month is shorter and the day is clamped.
            ParamsValue(lParams, "Select") = "SELECT gc.id AS idpartner, d.dyear, d.dmonth, d.dpbegin, d.dpend" & vbCrLf & _
                                      "FROM grcompany AS gc" & vbCrLf & _
                                      vbTab & ", (select distinct year(safdate) as dyear, month(safdate) as dmonth" & vbCrLf & _
                                      vbTab & vbTab & vbTab & ", dateadd(d,-day(safdate)+1,safdate) as dpbegin" & vbCrLf & _
                                      vbTab & vbTab & vbTab & ", dateadd(d,-day(dateadd(m, 1, safdate)),dateadd(m, 1, safdate)) as dpend" & vbCrLf & _
                                      vbTab & vbTab & "from safday) AS d"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing

            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_Invoice_Cleared"
            ' cleared is set only for docstate 'F': the latest linked voucher date, or the invoice
            ' date when no voucher exists. Other invoices get NULL, which C_Invoice_Open reads as
            ' still open.
            ParamsValue(lParams, "Select") = "SELECT si.idpartner, si.id, case when si.docstate=N'F' then isnull(max(vd.docdate),si.docdate) else Null end AS cleared, year(si.docdate) AS invyear, month(si.docdate) AS invmonth, si.docdate, si.totalamount" & vbCrLf & _
                                      "FROM sdinvoice AS si LEFT JOIN vdvoucherrow AS vr ON vr.idsourcedoc=si.id" & vbCrLf & _
                                      vbTab & "LEFT JOIN vdvoucher AS vd ON vd.id=vr.idvdvoucher" & vbCrLf & _
                                      "GROUP BY si.idpartner, si.id, si.docstate, si.docdate, si.totalamount"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing

            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_Invoice_Open"
            ' An invoice is open at the start of a period when it is dated before dpbegin and is
            ' either uncleared (NULL, replaced by dpbegin) or cleared on or after dpbegin. pamount
            ' sums voucher rows dated before dpbegin and stays NULL when there are none.
            ParamsValue(lParams, "Select") = "SELECT d.dyear, d.dmonth, d.dpbegin, d.dpend, ic.id, ic.idpartner, ic.totalamount" & vbCrLf & _
                                     vbTab & ", (select sum(vr.docamount) from vdvoucher vd inner join vdvoucherrow vr on vr.idvdvoucher=vd.id where vr.idsourcedoc=ic.id and vd.docdate<d.dpbegin) AS pamount" & vbCrLf & _
                                      "FROM C_Company_Periods AS d INNER JOIN C_Invoice_Cleared AS ic ON ic.docdate<d.dpbegin AND isnull(ic.cleared,d.dpbegin)>=d.dpbegin AND ic.idpartner=d.idpartner"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing

            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_Period_Payments"
            ' Sums payment rows with isoutgo=0 dated within each period. Because of the LEFT JOIN,
            ' a period with no payments gives one row with NULL idpartner and NULL pamount, which
            ' then matches no company in C_Company_Period_Data.
            ParamsValue(lParams, "Select") = "SELECT d.dyear, d.dmonth, d.dpbegin, d.dpend, p.idpartner, sum(p.docamount) AS pamount" & vbCrLf & _
                                     "FROM C_Company_Periods AS d" & vbCrLf & _
                                     vbTab & "LEFT JOIN (select vd.idpartner, vd.DocDate, vr.docamount from vdvoucher vd inner join vdvoucherrow vr on vr.idvdvoucher=vd.id where vr.isoutgo=0) AS p ON p.docdate>=d.dpbegin AND p.docdate<=d.dpend AND p.idpartner=d.idpartner" & vbCrLf & _
                                     "GROUP BY d.dyear, d.dmonth, d.dpbegin, d.dpend, p.idpartner"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing

            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_Company_Period_Data"
            ' invamount subtracts the amount already paid from each open invoice's total and sums
            ' the results. pamount is the period's own payments, defaulting to 0. pp.pamount is in
            ' the GROUP BY because it is one value per company and period.
            ParamsValue(lParams, "Select") = "SELECT cp.idpartner, cp.dyear, cp.dmonth, cp.dpbegin, cp.dpend, isnull(pp.pamount,0) AS pamount, sum(isnull(io.totalamount,0)-isnull(io.pamount,0)) As invamount" & vbCrLf & _
                                      "FROM C_Company_Periods AS cp" & vbCrLf & _
                                      vbTab & "LEFT JOIN C_Period_Payments AS pp ON pp.dpbegin=cp.dpbegin AND pp.idpartner=cp.idpartner" & vbCrLf & _
                                      vbTab & "LEFT JOIN C_Invoice_Open AS io ON io.dpbegin=cp.dpbegin AND io.idpartner=cp.idpartner" & vbCrLf & _
                                      "GROUP BY cp.idpartner, pp.pamount, cp.dyear, cp.dmonth, cp.dpbegin, cp.dpend"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing


            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_ContractRecordData"
            ' One row per device per safday date between its begin and end dates, with an end year
            ' of 1900 or earlier treated as no end. The flags compare the date with the device's
            ' latest record date: after it, or no record at all, sets norecord; equal sets
            ' canchange; before sets locked. xd picks the record in force on each date: recorddate
            ' on or before it, and the next record after it or none.
            ParamsValue(lParams, "Select") = "SELECT dd.safdate, case when dd.safdate>rd.maxdate or rd.maxdate is null then 1 else 0 end as norecord" & vbCrLf & _
                                     vbTab & ", case when dd.safdate=rd.maxdate then 1 else 0 end as canchange, case when dd.safdate<rd.maxdate then 1 else 0 end as locked" & vbCrLf & _
                                     vbTab & ", c.id as idgdcontract, d.id as idgdcontractdevice, t.id as idgrdevicetype, d.beginnum as devicebegin, ld.id as lastidgdcontractrecord, ld.beginnum as lastbeginnum, ld.endnum as lastendnum" & vbCrLf & _
                                     vbTab & ", ld.quantity as lastquantity, ld.amount as lastamount, ld.amountref as lastamountref, d.deviceno, d.begindate, d.enddate, d.beginnum, d.ratio, t.code, t.name, rd.mindate, rd.maxdate" & vbCrLf & _
                                     "FROM gdcontract c" & vbCrLf & _
                                     vbTab & "inner join gdcontractdevice d on d.idgdcontract=c.id" & vbCrLf & _
                                     vbTab & "inner join (select d.safdate, dev.id as idgdcontractdevice from safday d, gdcontractdevice dev) dd on dd.idgdcontractdevice=d.id" & vbCrLf & _
                                     vbTab & "inner join grdevicetype t on t.id=d.idgrdevicetype" & vbCrLf & _
                                     vbTab & "left join (select max(recorddate) as maxdate, min(recorddate) as mindate, idgdcontractdevice from gdcontractrecord group by idgdcontractdevice) rd on rd.idgdcontractdevice=d.id" & vbCrLf & _
                                     vbTab & "left join (select r.id, r.idgdcontractdevice, r.recorddate, min(n.recorddate) as nextdate" & vbCrLf & _
                                     vbTab & vbTab & vbTab & "from gdcontractrecord r left join gdcontractrecord n on n.idgdcontractdevice=r.idgdcontractdevice and n.recorddate>r.recorddate" & vbCrLf & _
                                     vbTab & vbTab & vbTab & "group by r.id, r.idgdcontractdevice, r.recorddate) xd on xd.idgdcontractdevice=dd.idgdcontractdevice and xd.recorddate<=dd.safdate and (xd.nextdate>dd.safdate or xd.nextdate is null)" & vbCrLf & _
                                     "left join gdcontractrecord ld on ld.id=xd.id" & vbCrLf & _
                                     "WHERE dd.safdate>=d.begindate and (year(d.enddate)<=1900 or dd.safdate<=d.enddate)"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing

            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_WPTaxReturn_Order"
            ' emporder follows EmpOrder: 'N' gives surname, first name and ID; 'I' gives the
            ' identity code; anything else gives the person code. tk counts rows of the same
            ' return and person with a smaller income code, and is 0 when there are none.
            ' liikgrupp is 1 for tk 0 to 3, otherwise (tk+2)/3 with integer division: tk 4 gives
            ' 2, tk 6 gives 2, tk 7 gives 3.
            ParamsValue(lParams, "Select") = "select R.ID as IDWPTaxReturnRow" & vbCrLf & _
                                     vbTab & ", case when T.EmpOrder=N'N' then isnull((E.surname+E.firstname+cast(E.ID as nvarchar)),N'') else case when T.EmpOrder=N'I' then isnull(E.IdentityCode,N'') else isnull(P.Code,N'') end end as emporder" & vbCrLf & _
                                     vbTab & ", case when isnull(R2.tk,0)<4 then 1 else cast(((isnull(R2.tk,0)+2)/3) as int) end as liikgrupp, isnull(I.Code,N'') as liik" & vbCrLf & _
                                     "from WPTaxReturn T" & vbCrLf & _
                                     vbTab & "inner join WPTaxReturnRow R on R.IDWPTaxReturn=T.ID" & vbCrLf & _
                                     vbTab & "left join (select A.ID, count(*) as tk" & vbCrLf & _
                                     vbTab & vbTab & vbTab & "from WPTaxReturnRow A" & vbCrLf & _
                                     vbTab & vbTab & vbTab & vbTab & "inner join wptaxreturnrow B on A.IDWPTaxReturn=B.IDWPTaxReturn and A.IDWRPerson=B.IDWRPerson" & vbCrLf & _
                                     vbTab & vbTab & vbTab & vbTab & "left join WRIncome I1 on I1.ID=A.IDWRIncome" & vbCrLf & _
                                     vbTab & vbTab & vbTab & vbTab & "left join WRIncome I2 on I2.ID=B.IDWRIncome" & vbCrLf & _
                                     vbTab & vbTab & vbTab & "where isnull(I1.Code,N'')>isnull(I2.Code,N'')" & vbCrLf & _
                                     vbTab & vbTab & vbTab & "group by A.ID) R2 on R2.ID=R.ID" & vbCrLf & _
                                     vbTab & "left join WRPerson P on P.ID=R.IDWRPerson" & vbCrLf & _
                                     vbTab & "left join EREmployee E on E.ID=P.IDEREmployee" & vbCrLf & _
                                     vbTab & "left join WRIncome I on I.ID=R.IDWRIncome"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing

            ' This view is created only for MSSQL databases; on other types it is skipped and the
            ' method goes straight on to the final delegate call.
            If mSAFConnect.DBType = DBTypeEnum.dbMSSQL Then
                lParams = mSAFConnect.Parent.newISAFParams
                ParamsValue(lParams, "Name") = "C_EPReport_Personnel"
                ' The window runs from the first day of the month (5 - c*(3 - m%3)) months back to
                ' one day before (2 - c*(3 - m%3)) months back, where c is 1 unless m%3 is 0. For
                ' a BeginDate in month 4: c=1, giving months 1 to 3. In month 3: c=0, giving
                ' months 10 to 12 of the year before. In month 5: months 1 to 3. So it always
                ' covers the full quarter before the one containing BeginDate. Starts fill TT and
                ' TTO; ends fill TL, TLO, TL2 and TL2O.
                ParamsValue(lParams, "Select") = "select X.ID" & vbCrLf & _
                                         ", sum(case when X.IDWRPerson is null then 0 else 1 end) as TT" & vbCrLf & _
                                         ", sum(case when X.IDWRPerson is not null and X.WorkLoad<1 then 1 else 0 end) as TTO" & vbCrLf & _
                                         ", sum(case when X.IDWRPerson2 is null then 0 else 1 end) as TL" & vbCrLf & _
                                         ", sum(case when X.IDWRPerson2 is not null and X.WorkLoad<1 then 1 else 0 end) as TLO" & vbCrLf & _
                                         ", sum(case when X.IDWRPerson2 is not null and IsFired2<>0 then 1 else 0 end) as TL2" & vbCrLf & _
                                         ", sum(case when X.IDWRPerson2 is not null and IsFired2<>0 and X.WorkLoad<1 then 1 else 0 end) as TL2O" & vbCrLf & _
                                         "from (select A.ID, P.ID as IDWRPerson, null as IDWRPerson2, 0 as IsFired2, P.WorkLoad" & vbCrLf & _
                                         "from EPPerson A" & vbCrLf & _
                                         " inner join WRPerson P on P.WorkBeginDate between dateadd(m,-(5-ceiling(month(A.BeginDate)%3/3.0)*(3-month(A.BeginDate)%3)), dateadd(d,-day(A.BeginDate)+1,A.BeginDate))" & vbCrLf & _
                                         " and dateadd(d,-1,dateadd(m,-(2-ceiling(month(A.BeginDate)%3/3.0)*(3-month(A.BeginDate)%3)),dateadd(d,-day(A.BeginDate)+1,A.BeginDate)))" & vbCrLf & _
                                         "where P.ERECORD_STATE<>'A' and P.IDWRJob is not null" & vbCrLf & _
                                         "union all select A.ID, null, P.ID, P.IsFired as IsFired2, P.WorkLoad" & vbCrLf & _
                                         "from EPPerson A" & vbCrLf & _
                                         " inner join WRPerson P on P.WorkEndDate between dateadd(m,-(5-ceiling(month(A.BeginDate)%3/3.0)*(3-month(A.BeginDate)%3)), dateadd(d,-day(A.BeginDate)+1,A.BeginDate))" & vbCrLf & _
                                         "and dateadd(d,-1,dateadd(m,-(2-ceiling(month(A.BeginDate)%3/3.0)*(3-month(A.BeginDate)%3)),dateadd(d,-day(A.BeginDate)+1,A.BeginDate)))" & vbCrLf & _
                                         "where P.ERECORD_STATE<>'A' and P.IDWRJob is not null" & vbCrLf & _
                                         ") X" & vbCrLf & _
                                         "group by X.ID"
                mSAFConnect.Execute("CreateView", lParams)
                lParams = Nothing
            End If
        End If
        ' Reached for every Action value, after any view work above, so the inner object's own
        ' structure update always runs with the caller's parameters.
        Return mData.Execute("UpdateTableStruc", pParams, 0)
    End Function
  ''' <summary>
  ''' Routes named commands: only "UpdateTableStruc" is handled here, and every other name goes to
  ''' mData. pID is used only when no parameters were passed; it is stored as ID and mData gets 0,
  ''' so with caller-supplied parameters pID has no effect.
  ''' </summary>
  Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    If (params Is Nothing) Then
      ' params is ByRef, so a caller that passed Nothing gets back this new parameter set,
      ' including the ID entry when pID was nonzero.
      params = mSAFConnect.Parent.newISAFParams
      ' An Integer used as a condition is True when nonzero, so an ID of 0 is never stored.
      If (pID) Then
        ParamsValue(params, "ID", "1") = pID
      End If
    End If
    Select Case name
    Case "UpdateTableStruc"
       Return UpdateTableStruc(params)
    Case Else
      Return mData.Execute(name, params, 0)
    End Select
  End Function
  
  ''' <summary>
  ''' Field definitions are rebuilt from scratch, so calling this again replaces any existing set.
  ''' SCRIPT and REPDESCRIPTION are the columns that Field and Update hold aside.
  ''' </summary>
  Private Sub InitFields()
    Dim Fields As ISAFFields
      Dim Field As ISAFField
      ' Clears and rebuilds the definition on the shared Fields collection of mData, so anything
      ' reading mData.Fields afterwards sees only what is added below.
      Fields = mData.Fields
      Fields.Clear
      Field = Fields.newField
      With Field
        .Name = "ID"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacRequired) = True
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .IndexType = IndexTypeEnum.itUnique
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.sdtSmallInt
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "VERSIONNUMBER"
        .FType = SAFDataType.sdtString
        .Size = 10
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "TYPE"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "TS"
        .FType = SAFDataType.sdtDateTime
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SHIFT"
        .FType = SAFDataType.sdtString
        .Size = 4
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SCRIPT"
        .FType = SAFDataType.sdtBinary
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SAVEDATE"
        .FType = SAFDataType.sdtDateTime
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SAFTYPE"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SAFINDEX"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "REPORTTYPE"
        .FType = SAFDataType.sdtString
        .Size = 2
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "REPDESCRIPTION"
        .FType = SAFDataType.sdtMemo
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "PICTURE"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "NOVERIFY"
        .FType = SAFDataType.sdtBoolean
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "NAME"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "MODE"
        .FType = SAFDataType.sdtString
        .Size = 2
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "HKEY"
        .FType = SAFDataType.sdtSmallInt
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "DXCODE"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
        .IndexType = IndexTypeEnum.itRegular
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "DONTSHOW"
        .FType = SAFDataType.sdtBoolean
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "DESCRIPTION"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "DEFAULTPRINTER"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "COPIES"
        .FType = SAFDataType.sdtInteger
        .DefaultValue = "1"
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "COMMAND"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "CODE"
        .FType = SAFDataType.sdtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.sacNotEmpty) = True
        .Attributes(ISAFFieldAttributeEnum.sacInternal) = True
        .IndexType = IndexTypeEnum.itRegular
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "IDGRDOCTYPE"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .Attributes(ISAFFieldAttributeEnum.sacUniqueIndex) = True
        .IndexType = IndexTypeEnum.itClustered
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "IDSAFSCRIPT"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .Attributes(ISAFFieldAttributeEnum.sacUniqueIndex) = True
        .IndexType = IndexTypeEnum.itClustered
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "IDBQLIST"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .Attributes(ISAFFieldAttributeEnum.sacUniqueIndex) = True
        .IndexType = IndexTypeEnum.itClustered
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "IDBQSTATEMENT"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .Attributes(ISAFFieldAttributeEnum.sacUniqueIndex) = True
        .IndexType = IndexTypeEnum.itClustered
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "IDWQLIST"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .Attributes(ISAFFieldAttributeEnum.sacUniqueIndex) = True
        .IndexType = IndexTypeEnum.itClustered
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "IDWQSTATEMENT"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .Attributes(ISAFFieldAttributeEnum.sacUniqueIndex) = True
        .IndexType = IndexTypeEnum.itClustered
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "IDSAFFILE"
        .FType = SAFDataType.sdtInteger
        .Attributes(ISAFFieldAttributeEnum.sacClustered) = True
        .Attributes(ISAFFieldAttributeEnum.sacUniqueIndex) = True
      End With
      Fields.Add(Field)
      Field = Fields.newField
      ' Object fields hold no stored data. Each names a linked table in LinkObject and resolves at
      ' run time through LinkQuery, with the linked object's ID taken from the local integer
      ' column named in LinkProperty.Value. GRDOCTYPE uses IDGRDOCTYPE, and the dotted names in
      ' the Field setter go through these fields.
      With Field
        .Name = "GRDOCTYPE"
        .FType = SAFDataType.sdtObject
        .LinkObject = "GRDOCTYPE"
        .LinkAttributes = LinkAttributeEnum.sacRunTimeLink
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRDOCTYPE"
        End With
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SAFSCRIPT"
        .FType = SAFDataType.sdtObject
        .LinkObject = "SAFSCRIPT"
        .LinkAttributes = LinkAttributeEnum.sacRunTimeLink
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFSCRIPT"
        End With
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "BQLIST"
        .FType = SAFDataType.sdtObject
        .LinkObject = "BQLIST"
        .LinkAttributes = LinkAttributeEnum.sacRunTimeLink
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBQLIST"
        End With
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "BQSTATEMENT"
        .FType = SAFDataType.sdtObject
        .LinkObject = "BQSTATEMENT"
        .LinkAttributes = LinkAttributeEnum.sacRunTimeLink
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBQSTATEMENT"
        End With
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "WQLIST"
        .FType = SAFDataType.sdtObject
        .LinkObject = "WQLIST"
        .LinkAttributes = LinkAttributeEnum.sacRunTimeLink
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWQLIST"
        End With
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "WQSTATEMENT"
        .FType = SAFDataType.sdtObject
        .LinkObject = "WQSTATEMENT"
        .LinkAttributes = LinkAttributeEnum.sacRunTimeLink
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWQSTATEMENT"
        End With
      End With
      Fields.Add(Field)
      Field = Fields.newField
      With Field
        .Name = "SAFFILE"
        .FType = SAFDataType.sdtObject
        .LinkObject = "SAFFILE"
        .LinkAttributes = LinkAttributeEnum.sacRunTimeLink
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFFILE"
        End With
      End With
      Fields.Add(Field)
      ' The query is set after all fields are defined, and it selects every column, SCRIPT and
      ' REPDESCRIPTION included, into mData.
      mData.Query = "SELECT * FROM GRREPORT"
  End Sub
  
  Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
  Get
    ' Fixed type name reported for this wrapper, whatever mData reports.
    Return "GRReport"
  End Get
  End Property
  
  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    Return mData.Init
  End Function
  
  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    ' Does not clear pending memo flags, so values set through Field before AddNew are still
    ' written by the next Update, into the new row.
    ISAFObject_AddNew = mData.AddNew
  End Function
  
  ''' <summary>
  ''' OnDelete runs first, so the referencing columns are already NULL when mData deletes the row;
  ''' its statements are issued whether or not the delete then succeeds.
  ''' </summary>
  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    OnDelete
    Return mData.Delete
  End Function
  
  ''' <summary>
  ''' Navigation, counting, searching, row fetching and the Order, Filter, Query, BOF, EOF and
  ''' Bookmark members below all forward to mData unchanged. The row they move to is the one that
  ''' Field, Update and IsValid work on.
  ''' </summary>
  Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, start)
  End Function
  
  Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec
  End Function
  
  Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec
  End Function
  
  Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec
  End Function
  
  Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec
  End Function
  
  Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property
  
  Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function
  
  Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfdCurrent) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function
  
  Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function
  
  Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property
  
  Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function
  
  Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property
  
  Private Property ISAFObject_Order() As String Implements ISAFObject.Order
  Get
    Return mData.Order
  End Get
  Set(value As String)
    mData.Order = value
  End Set
  End Property
  
  Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
  Get
    Return mData.Filter
  End Get
  Set(value As String)
    mData.Filter = value
  End Set
  End Property
  
  Private Property ISAFObject_Query() As String Implements ISAFObject.Query
  Get
    Return mData.Query
  End Get
  Set(value As String)
    mData.Query = value
  End Set
  End Property
  
  Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property
  
  Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property
  
  Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
  Get
    Return mData.Bookmark
  End Get
  Set(value As Object)
    mData.Bookmark = value
  End Set
  End Property
  
  ''' <summary>
  ''' A few attributes are answered here and the rest are forwarded. The setter always goes to
  ''' mData, so setting an attribute answered here does not change what the getter returns.
  ''' </summary>
  Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
  Get
    Dim lParams As ISAFParams
    Dim lRes As Object(,)
    Select Case index
    Case ISAFObjectAttributeEnum.sacObjectDefinition
      lParams = mSAFConnect.Parent.newISAFParams
      ' ID is both the clustered and primary key. Indexes starting with U_ are marked Unique
      ' (DXCODE and CODE), while the I_ entries list one column each with no Unique flag.
      ParamsValue(lParams, "Clustered") = "ID"
      ParamsValue(lParams, "Primary") = "ID"
      ParamsValue(lParams, "U_GRReport_DXCODE", "Unique") = True
      ParamsValue(lParams, "U_GRReport_DXCODE", "Field_1") = "DXCODE"
      ParamsValue(lParams, "U_GRReport_CODE", "Unique") = True
      ParamsValue(lParams, "U_GRReport_CODE", "Field_1") = "CODE"
      ParamsValue(lParams, "I_GRReport_IDGRDOCTYPE", "Field_1") = "IDGRDOCTYPE"
      ParamsValue(lParams, "I_GRReport_IDSAFSCRIPT", "Field_1") = "IDSAFSCRIPT"
      ParamsValue(lParams, "I_GRReport_IDBQLIST", "Field_1") = "IDBQLIST"
      ParamsValue(lParams, "I_GRReport_IDBQSTATEMENT", "Field_1") = "IDBQSTATEMENT"
      ParamsValue(lParams, "I_GRReport_IDWQLIST", "Field_1") = "IDWQLIST"
      ParamsValue(lParams, "I_GRReport_IDWQSTATEMENT", "Field_1") = "IDWQSTATEMENT"
      Return lParams
    Case ISAFObjectAttributeEnum.sacObjectReferences
      ' ReDim (6, 2) makes a 7-by-3 array: one row per referencing table, holding table name,
      ' column name and True.
      ReDim lRes(6, 2)
      lRes(0, 0) = "GRCompReport"
      lRes(0, 1) = "IDGRREPORT"
      lRes(0, 2) = True
      lRes(1, 0) = "SAFUDefault"
      lRes(1, 1) = "IDGRREPORT"
      lRes(1, 2) = True
      lRes(2, 0) = "SAFShortcut"
      lRes(2, 1) = "IDGRREPORT"
      lRes(2, 2) = True
      lRes(3, 0) = "BQList"
      lRes(3, 1) = "IDDEFAULTREPORT"
      lRes(3, 2) = True
      lRes(4, 0) = "BQStatement"
      lRes(4, 1) = "IDDEFAULTREPORT"
      lRes(4, 2) = True
      lRes(5, 0) = "WQList"
      lRes(5, 1) = "IDDEFAULTREPORT"
      lRes(5, 2) = True
      lRes(6, 0) = "WQStatement"
      lRes(6, 1) = "IDDEFAULTREPORT"
      lRes(6, 2) = True
      Return lRes
    Case ISAFObjectAttributeEnum.sacErrorDescription
      Return mErrorDescription
    Case ISAFObjectAttributeEnum.sacReadOnly
      Return False
    Case ISAFObjectAttributeEnum.sacAllowAddNew
      Return False
    Case ISAFObjectAttributeEnum.sacStrucVersion
      ' A fixed structure version returned to callers, not read from mData.
      Return 55
    Case Else
      ISAFObject_Attributes = mData.Attributes(index)
    End Select
  End Get
  Set(pValue As Object)
    ' Unlike the Field setter, arrays are not excluded here: any non-string reference is assigned as an
    ' object.
    If (IsReference(pValue) AndAlso Not TypeOf pValue Is String) Then
      mData.Attributes(index) = pValue
    Else
      mData.let_Attributes(index, pValue)
    End If
  End Set
  End Property
  
  Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
  Get
    Return mData.Tag
  End Get
  Set(value As Object)
    mData.Tag = value
  End Set
  End Property
  
  ''' <summary>
  ''' The first assignment creates mData from the connection, makes this wrapper its parent, passes
  ''' the connection on and defines the fields. Later assignments replace only mSAFConnect; mData
  ''' keeps the connection it was given first and its field definitions.
  ''' </summary>
  Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
  Get
    Return mSAFConnect
  End Get
  Set(value As ISAFConnect)
    mSAFConnect = value
    If (mData Is Nothing) Then
      mData = mSAFConnect.GetISAFObjectImpl
      mData.Parent = Me
      mData.SAFConnect = mSAFConnect
      InitFields
    End If
  End Set
  End Property
  
  ''' <summary>
  ''' Stored only on this wrapper; it does not change the parent of mData, which stays this object.
  ''' </summary>
  Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
  Get
    Return mParent
  End Get
  Set(value As ISAFObject)
    mParent = value
  End Set
  End Property
End Class
