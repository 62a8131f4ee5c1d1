' Works out and stores per-document values for GDocument through the shared mSAFConnect
' connection, with each routine taking its inputs from a parameter object. Approximate sums the
' document's amounts and saves how far each total lies from the nearest multiple of its currency's
' smallest unit. WriteReferenceNo fills ReferenceNo from partner company or bank data, or else
' from a configured script whose numeric result gets a check digit from SetTargetFigure. The
' remaining routines adjust or repackage parameters and hand them to SetState or EnterDocuments.
' Option Compare Text makes every string comparison and Like test here ignore case.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports WinWrap.Basic

Partial Public Class GDocument
	Implements SAFTypeLibNET.ISAFObject, SAFTypeLibNET.ISAFCallback


	''' <summary>
	''' Reads the document from DocObj and stores, per currency, the signed amount that would move
	''' its total to the nearest multiple of that currency's MinValue; it returns an empty string.
	''' </summary>
	Public Function Approximate(ByRef params As SAFParamsTypeLib.ISAFParams) As Object
		Dim lnRemainder As Double, lnCurr, lnRefCurr As Integer, loCurr As SAFTypeLibNET.ISAFObject
		Dim lnDiffCurr As Double, lnDiffBase As Double, lnDiffRef As Double, lcDriverName As String, lnCurrBase As Integer
		Dim lnUnit As Double, lnUnitBase As Double, lnUnitRef As Double

		Dim loObj As ISAFObject, loSum As ISAFObject

		loObj = ServFunctions.ParamsValue(params, "DocObj")
		Approximate = vbNullString

		With loObj
			lcDriverName = UCase(.Field("RefType"))

			' The options default to 0, and a document without its own currency is treated as
			' being in the base currency.
			lnCurrBase = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0))
			lnCurr = CInt(.Field("IDGRCurrency"))
			If lnCurr = 0 Then lnCurr = lnCurrBase
			lnRefCurr = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0))

			loCurr = mSAFConnect.Parent.NewObject("GRCurrency")
			loCurr.Init()

			' A currency that is not found keeps a unit of 0. Its rounding is then skipped below,
			' and 0 is written for it.
			If loCurr.Find("ID=" & lnCurr) Then lnUnit = loCurr.Field("MinValue")
			If loCurr.Find("ID=" & lnCurrBase) Then lnUnitBase = loCurr.Field("MinValue")
			If loCurr.Find("ID=" & lnRefCurr) Then lnUnitRef = loCurr.Field("MinValue")

			loSum = mSAFConnect.Parent.NewObject("ISAFObject")


			' These four driver names sum their own row table. All other drivers sum GDTax amounts
			' plus tax.
			If lcDriverName <> "VDVOUCHER" And lcDriverName <> "BDBOOKINGO" And lcDriverName <> "DDCOSTINVD" And lcDriverName <> "DDMOVEMENT" Then

				loSum.Query = "SELECT (SUM(Amount)+SUM(TaxAmount)) AS TAmount, (SUM(AmountBase)+SUM(TaxAmountBase)) AS TAmountBase, (SUM(AmountRef)+SUM(TaxAmountRef)) AS TAmountRef FROM GDTax WHERE IDGDocument=" & .Field("ID")

			Else

				loSum.Query = "SELECT SUM(Amount) AS TAmount, SUM(AmountBase) AS TAmountBase, SUM(AmountRef) AS TAmountRef" & _
				  " FROM " & GetRowName(lcDriverName) & _
				  " WHERE " & GetIDFieldName(lcDriverName) & "=" & .Field("ID")

			End If

			loSum.Init()

			' With no summed row, the function exits before the update, so the stored differences
			' stay as they were.
			If loSum.EOF Then Exit Function


			' Document currency
			If lnUnit <> 0 And CDec(loSum.Field("tAmount")) <> 0 Then
				' Both sides are scaled by 100 and the remainder is divided back. For a total of
				' 12.37 and a unit of 0.05: 1237 Mod 5 = 2, so the remainder is 0.02. Since 0.02 <
				' 0.03, the difference is -0.02 and the total rounds to 12.35.
				lnRemainder = ((100 * CDec(loSum.Field("tAmount"))) Mod (100 * lnUnit)) / 100
				' A negative total leaves a negative remainder; it counts from the unit below.
				If lnRemainder < 0 Then lnRemainder = lnRemainder + lnUnit

				If lnRemainder <> 0 Then
					' A remainder of exactly half the unit fails this test, so a tie rounds up.
					If lnRemainder < lnUnit - lnRemainder Then
						lnDiffCurr = -lnRemainder
					Else
						lnDiffCurr = lnUnit - lnRemainder
					End If

				End If

			End If

			' Base currency
			If lnUnitBase <> 0 And CDec(loSum.Field("tAmountBase")) <> 0 Then
				' Same rounding as for the document currency, using the base unit.
				lnRemainder = ((100 * CDec(loSum.Field("tAmountBase"))) Mod (100 * lnUnitBase)) / 100
				' A negative total leaves a negative remainder; it counts from the unit below.
				If lnRemainder < 0 Then lnRemainder = lnRemainder + lnUnitBase

				If lnRemainder <> 0 Then
					If lnRemainder < lnUnitBase - lnRemainder Then
						lnDiffBase = -lnRemainder
					Else
						lnDiffBase = lnUnitBase - lnRemainder
					End If

				End If

			End If

			' Same rounding again, using the reference currency's unit.
			If lnUnitRef <> 0 And CDec(loSum.Field("tAmountRef")) <> 0 Then
				lnRemainder = ((100 * CDec(loSum.Field("tAmountRef"))) Mod (100 * lnUnitRef)) / 100
				' A negative total leaves a negative remainder; it counts from the unit below.
				If lnRemainder < 0 Then lnRemainder = lnRemainder + lnUnitRef

				If lnRemainder <> 0 Then
					If lnRemainder < lnUnitRef - lnRemainder Then
						lnDiffRef = -lnRemainder
					Else
						lnDiffRef = lnUnitRef - lnRemainder
					End If

				End If

			End If

			' All three differences are written in one statement; a currency skipped above writes
			' 0.
			mSAFConnect.ExecuteSQL("UPDATE GDocument SET ApproxDifference=" & SQLDouble(lnDiffCurr) & _
			", ApproxDifferenceBase=" & SQLDouble(lnDiffBase) & _
			", ApproxDifferenceRef=" & SQLDouble(lnDiffRef) & _
			" WHERE ID=" & .Field("ID"))


		End With

		loSum = Nothing

	End Function

	Public Function WriteReferenceNo(ByRef params As SAFParamsTypeLib.ISAFParams) As Object
		Dim lcScript, lcCode, lcDriverName As String
		Dim loSrc As SAFTypeLibNET.ISAFObject
		Dim llLocking As Boolean
		Dim loBasic As BasicNoUIObj
		Dim loCommonObj As SAFTypeLibNET.ISAFObject
		Dim loDocObj As SAFTypeLibNET.ISAFObject
		Dim lnIDBAcc As Integer
		Dim lnIDCompany As Integer
		Dim aRes As String

		loBasic = Nothing
		loCommonObj = Nothing
		' Any failure ends at Cleanup, so the script engine is always shut down there.
		On Error GoTo Cleanup

		aRes = ""
		loDocObj = ParamsValue(params, "DocObj")
		loSrc = Nothing

		lcDriverName = loDocObj.Field("RefType")
		lnIDCompany = loDocObj.Field("IDPartner")
		lnIDBAcc = loDocObj.Field("IDPartnerBAcc")

		' These are purchase and sales drivers. Purchase drivers read the company's ReferenceNo,
		' and the others read ReferenceNoS.
		If lcDriverName = "PDOrder" Or lcDriverName = "PDReceiptD" Or lcDriverName = "PDInvoice" Or lcDriverName = "SDOrder" Or _
		  lcDriverName = "SDConsignmD" Or lcDriverName = "SDInvoice" Or lcDriverName = "DDOrder" Then
			' A bank account on the document supplies its own reference. Otherwise the company's
			' account ranked first by IsDefault, then ShowInReport, is used.
			If lnIDBAcc <> 0 Then
				loSrc = mSAFConnect.Parent.InitObject("select " & _
				  If(lcDriverName = "PDOrder" Or lcDriverName = "PDReceiptD" Or lcDriverName = "PDInvoice", "C.ReferenceNo", "C.ReferenceNoS") & " as CRefNo" & vbCrLf & _
				  vbTab & ", (select top 1 ReferenceNo from GRBankAccount where ID=" & lnIDBAcc & ") as BRefNo" & vbCrLf & _
				  "from GRCompany C" & vbCrLf & _
				  "where C.ID=" & lnIDCompany, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFROWindRS)
			Else
				loSrc = mSAFConnect.Parent.InitObject("select " & _
				  If(lcDriverName = "PDOrder" Or lcDriverName = "PDReceiptD" Or lcDriverName = "PDInvoice", "C.ReferenceNo", "C.ReferenceNoS") & " as CRefNo" & vbCrLf & _
				  vbTab & ", (select top 1 X.ReferenceNo from GRBankAccount X where C.ID=X.IDGRCompany order by X.IsDefault desc, X.ShowInReport desc) as BRefNo" & vbCrLf & _
				  "from GRCompany C" & vbCrLf & _
				  "where C.ID=" & lnIDCompany, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFROWindRS)
			End If

			' The company reference takes precedence over the bank one. It is cut to 20 characters
			' with quotes doubled, and the jump skips the script entirely.
			If loSrc.Field("CRefNo") <> "" Then
				mSAFConnect.ExecuteSQL("update GDocument set ReferenceNo=N'" & Replace(Left(loSrc.Field("CRefNo"), 20), "'", "''") & "' where ID=" & loDocObj.Field("ID"))
				GoTo Cleanup
			ElseIf loSrc.Field("BRefNo") <> "" Then
				mSAFConnect.ExecuteSQL("update GDocument set ReferenceNo=N'" & Replace(Left(loSrc.Field("BRefNo"), 20), "'", "''") & "' where ID=" & loDocObj.Field("ID"))
				GoTo Cleanup
			End If

		End If

		' The script is chosen by the document's RefType; with none configured, nothing is
		' written.
		lcScript = mSAFConnect.GetOption(0, "ReferenceNo", loDocObj.Field("RefType"), "")

		If lcScript = "" Then GoTo Cleanup

		' Outside brackets, ! is literal in Like, so this matches text containing docob! followed
		' later by another !. Only then, and only for DBType 2, is the document requeried, with
		' attribute 33 switched on for the requery and restored afterwards.
		If lcScript Like "*docob!*!*" And mSAFConnect.DBType = 2 Then
			llLocking = loDocObj.Attributes(33)

			loDocObj.let_Attributes(33, True)
			loDocObj.Requery(True, True)
			loDocObj.let_Attributes(33, llLocking)
		End If

		' Build the expression and evaluate it
		loBasic = New BasicNoUIObj
		loBasic.Secret = New System.Guid(SAXKey)
		loBasic.Initialize()
		loBasic.EventMode = True
		loBasic.AddExtension("$Feature IgnoreOnErrorIntoWithError On")

		' The document reaches the script through attribute 19 of a helper object, registered
		' under the DocOB. prefix.
		loCommonObj = mSAFConnect.Parent.NewObject("ISAFObject")
		loCommonObj.Attributes(19) = loDocObj
		loBasic.AddExtension("-DocOB.", loCommonObj)

		' The configured text is placed on the right of an assignment, so it must be a single
		' expression.
		lcCode = "Option Explicit" & vbCrLf
		lcCode = lcCode & "Public Function ScriptVal" & vbCrLf
		lcCode = lcCode & vbTab & "ScriptVal=" & lcScript & vbCrLf
		lcCode = lcCode & "End Function"

		loBasic.Code = lcCode & vbCrLf & "Sub Main" & vbCrLf & "End Sub" & vbCrLf

		' A failed syntax check leaves aRes empty, which is not numeric, so nothing is written.
		If loBasic.SyntaxCheck Then
			loBasic.Run = True
			aRes = loBasic.Evaluate("ScriptVal")

			aRes = Replace(aRes, """", "")
			aRes = Replace(aRes, "#", "")
			aRes = Replace(aRes, "%", "")
			aRes = Replace(aRes, "&", "")

		End If

		' 19 characters plus an appended 0 make 20, and SetTargetFigure replaces that 0 with the
		' check digit. With NoWrite set, the value goes back in the ReferenceNo parameter instead
		' of the table.
		If IsNumeric(aRes) Then
			aRes = Left(aRes, 19)
			aRes = SetTargetFigure(aRes & "0")
			If ParamsValue(params, "NoWrite") Then
				ParamsValue(params, "ReferenceNo") = aRes
			Else
				mSAFConnect.ExecuteSQL("UPDATE GDocument SET ReferenceNo=N'" & _
				aRes & "' WHERE ID=" & loDocObj.Field("ID"))

			End If

		End If

Cleanup:
		' Every path, including the early jumps and a failure, ends here. Cleanup errors are
		' ignored, and a failure is raised again afterwards.
		Dim loErr As Exception = Err.GetException()
		On Error Resume Next

		loDocObj = Nothing

		If loSrc IsNot Nothing Then
			' The source record set is destroyed through its safDestroy attribute before the
			' reference is dropped.
			loSrc.Attributes(ISAFObjectAttributeEnum.safDestroy) = True
			loSrc = Nothing
		End If

		If loCommonObj IsNot Nothing Then
			loCommonObj = Nothing
		End If

		If loBasic IsNot Nothing Then
			loBasic.Shutdown()
			loBasic.Disconnect()
			loBasic = Nothing
		End If
		On Error GoTo 0
		If loErr IsNot Nothing Then Throw loErr

	End Function

	''' <summary>
	''' Sets State to F in the caller's parameters and passes them to SetState; SetStateToEmpty does
	''' the same with an empty state.
	''' </summary>
	Public Function SetStateToFinished(ByRef params As SAFParamsTypeLib.ISAFParams) As Object
		ParamsValue(params, "State") = "F"
		SetState(params)
	End Function

	Public Function SetStateToEmpty(ByRef params As SAFParamsTypeLib.ISAFParams) As Object
		ParamsValue(params, "State") = ""
		SetState(params)
	End Function

	''' <summary>
	''' Copies the ID at index 1 into fresh parameters, along with WriteErrors set to True and the
	''' caller's CallBack if present, then runs EnterDocuments. Afterwards it returns that same ID
	''' as ReturnID.
	''' </summary>
	Public Function EnterOneDoc(ByRef params As SAFParamsTypeLib.ISAFParams) As Object

		Dim loTempParam As SAFParamsTypeLib.ISAFParams
		loTempParam = mSAFConnect.Parent.newISAFParams()

		ParamsValue(loTempParam, "ID", "1") = ParamsValue(params, "ID", "1")
		ParamsValue(loTempParam, "WriteErrors") = True

		If params.Exists("CallBack") Then ParamsValue(loTempParam, "CallBack") = ParamsValue(params, "CallBack")

		EnterDocuments(loTempParam)

		loTempParam = Nothing

		ParamsValue(params, "ReturnID") = ParamsValue(params, "ID", "1")

	End Function

	''' <summary>
	''' Turns a number ending in 0 into a reference number: the 0 is replaced by the 7-3-1 check digit,
	''' weights 7, 3, 1 repeating from the right over the digits before it, the digit being the distance
	''' from their weighted sum up to the next multiple of ten.
	''' </summary>
	Private Function SetTargetFigure(ByVal number As String) As String
		' The last character is dropped whatever it is. For 1230, the digits are 123; from the
		' right, 3*7 + 2*3 + 1*1 = 28, so the check digit is (10-8) Mod 10 = 2 and the result is
		' 1232.
		Dim digits As String = Left(number, Len(number) - 1)
		Dim weights() As Integer = {7, 3, 1}
		Dim sum As Integer = 0
		For i As Integer = 0 To Len(digits) - 1
			sum = sum + CInt(Mid(digits, Len(digits) - i, 1)) * weights(i Mod 3)
		Next
		' The outer Mod 10 turns 10 into 0 when the sum is already a multiple of ten.
		Return digits & CStr((10 - sum Mod 10) Mod 10)
	End Function
End Class
