' Creates target documents from a set of selected source documents and reports the new IDs back
' through pParams. Except when purchase receipts become GDDPurchase, the source IDs are first
' checked against GDocRel, locked and copied into a per-user buffer table. The main query joins
' that table to read one source header per row. Modes for date, source number, employee and worker
' come from pParams, else from user options, and may be changed in the CallBack dialog. The
' receipt case hands the work to a stored procedure; every other case builds one header per source
' row through rsTarget, then copies its links, file comments and rows by SQL. All paths except the
' stored-procedure one end at err_, which unlocks, drops the buffer table and deletes a half-made
' header after an unexpected failure.
Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class GDDraft

	'-----------------------------------------------
	'CreateDocument
	'-----------------------------------------------
	Public Function CreateDocument(ByRef pParams As ISAFParams) As Object

		' Set True after the creation loop finishes and also when the user cancels the dialog. A
		' cancel therefore reaches err_ without a message and without a delete of TargetID. It
		' stays False for every other jump to err_.
		Dim Done As Boolean = False
		' Set when the Lock call for a source ID fails. err_ then appends the Err_DocumentLocked
		' text to sError, and the non-empty sError also keeps the generic message and the delete
		' from running.
		Dim DocLocked As Boolean = False
		' A non-empty value marks a known failure. It skips the generic message and the delete of
		' TargetID, and it is shown in the final MsgBox. On the receipt path it is filled from
		' stored-procedure parameter 3.
		Dim sError As String = ""
		' Stays Nothing when pParams has no CallBack entry. All progress notices, the dialog and
		' the final message box are then skipped. The dialog is also skipped when NoUI is set.
		Dim CallBack As ISAFCallback = Nothing
		' Every runtime error jumps to err_. The numeric labels on the statements feed Erl()
		' there, so the generic failure message can name the label of the failing statement.
		On Error GoTo err_

1:		Dim oPS As ISAFServer = mSAFConnect.Parent
		' Reused for several reads in turn: the GDocRel check per source ID, the count of
		' non-accepted drafts and the term-payment codes. It then holds the term-payment ID
		' lookup, a schema-only source object, and finally the source-header rows that drive the
		' creation loop.
		Dim rs As ISAFObject
		' Opened with the filter 0=1, so it holds no rows. It serves only to test whether a user
		' field exists on the target header or row object.
		Dim rsDocument As ISAFObject
		' Holds the accounting-year starts and then the duplicate SourceDocNo lookup for one
		' source row. Both are rebuilt on each pass of the creation loop.
		Dim rsDB As ISAFObject
		' Opened empty and dynamic on the target object. Each source row adds one header to it,
		' with logging disabled until the row copy is done, and err_ releases it.
		Dim rsTarget As ISAFObject
		' Reused params bag for the Lock request, the dialog fields, the UnLock call and the
		' AfterUpdate call. The dialog bag is kept after InputBox so the chosen values can be read
		' back from it.
		Dim p As ISAFParams
		' First the loop variable over the ID entries of pParams, whose value is read with an
		' empty key. On the receipt path it is then replaced by the parameter bag for the
		' stored-procedure call.
		Dim pDBParams As ISAFParams
		' Also used as a table name through QuoteSQLName. It builds the row table TargetDocName &
		' "Row" and its link column "ID" & TargetDocName, and with PrevDocName forms the
		' "Source.Target" option key. After each header, a PDOrder target writes TargetID to
		' L_GDDraft.IDCreatedDoc1, and every target other than GDDPurchase and PDOrder writes it
		' to IDCreatedDoc2.
		Dim TargetDocName As String
		' One table per user, for example tmpDraftDoc_42 for UserID 42. It is dropped before it is
		' created, so a table left from an earlier run does not block CREATE TABLE. When several
		' IDs are given, non-accepted drafts stay in it, but the main query for targets other than
		' GDDPurchase leaves them out with DocState=N'A'. A single non-accepted ID is an error
		' instead.
		Dim BufferTable As String
		' Set to the first accounting-year start that is on or after the source DocDate. It is
		' reset to Nothing for every row, so when no later start exists its year is 1 and the Year
		' > 2000 test chooses the open-ended filter.
		Dim ToDate As Date
		' Taken from the target's user option GRDocType. A value of 0 means unset and stops the
		' run with Err_DocTypeMissing before any dialog. The value is written unchanged to every
		' new header.
		Dim DocType As Integer
		' Same rule as DocType, using GRDocSeries. It is checked only after DocType is non-zero,
		' so a user missing both sees only the document-type error.
		Dim DocSeries As Integer
		' Filled only when exactly one ID is given, from DocNoValue in pParams or later from the
		' dialog's DocNoValue field. It becomes the SourceDocNo only while CreateSourceDocNo is
		' empty; any other mode ignores it.
		Dim DocNo As String
		' Source object name. For a GDDPurchase target the header query reads from the table with
		' this name, while every other target reads from GDDraft. It also fills PrevDocName in
		' each new GDocRel row and names the CreatedBy flag passed to AfterUpdate.
		Dim PrevDocName As String
		' Left at the Date default, year 1, unless ODocDateValue or the dialog supplies a date.
		' The column builder uses it only when DocDateMode is empty and the date falls after the
		' first day of 1900; otherwise the date comes from the source or from today. The
		' stored-procedure input sends a fixed 1899 timestamp for any date before 1900.
		Dim DealDate As Date
		' Accounting-year start plus one day. Take years starting on B1 < B2 and a DocDate after
		' B1 but not after B2. The loop leaves FromDate = B1 + 1 day and ToDate = B2, and the
		' duplicate check then limits DocDate to BETWEEN those two.
		Dim FromDate As Date
		' After normalization the value is "" for an explicit date (the dialog value DocDateValue
		' maps to it), CURRENT, DELIVERYDATE or FROMSOURCEDOC. The header columns treat only two
		' cases apart: "" with a valid DealDate, and FROMSOURCEDOC. Every other case gives today's
		' date for both DocDate and DealDate. Comparisons such as = "DocDateValue" ignore case
		' because of Option Compare Text.
		Dim DocDateMode As String
		' An empty value means use DocNo, and FROMSOURCEDOC copies D.SourceDocNo. Anything else,
		' including CURRENT or "" without a DocNo, writes an empty SourceDocNo. The
		' stored-procedure input makes the same choice between DocNo and this mode.
		Dim CreateSourceDocNo As String
		' Used only on the receipt-to-purchase path, where it is passed to the stored procedure as
		' ReferenceNo. On every other path it stays empty.
		Dim CreateReferenceNo As String
		' Receipt path only, passed as text in the ExchangeRate entry of SPInput. The header path
		' copies the exchange rate from the source row instead.
		Dim ExchangeRate As String
		' Receipt path only. It ends as COUNT, FROMSOURCEDOC or a term-payment code, and a code is
		' replaced by its GRTermPayment ID before the stored procedure runs. It stays a code if no
		' row matches. The dialog returns translated labels, so the two fixed labels are mapped
		' back by comparing them with the uppercased translations of Count and FromSourceDoc.
		Dim PromptDate As String
		' Dialog choices for PromptDate: the translated Count and FromSourceDoc at indexes 0 and
		' 1, then every non-empty GRTermPayment code in code order. Each code grows the array by
		' one, so codes A and B give four entries, indexes 0 to 3.
		Dim PromptDateList As String()
		' First holds the comma list of non-zero source IDs for the stored procedure, later the
		' HeaderU_Fields option and then the RowU_Fields option.
		Dim AddFields As String
		' Names from the HeaderU_Fields option. Names missing from either the source or the target
		' object are blanked in place rather than removed. The indexes still line up, and the copy
		' into rsTarget skips blank entries.
		Dim HeaderFieldList As String()
		' Row-level select list, each entry ", R.<name>", built from the enabled registers and the
		' valid RowU_Fields names. The row insert uses it twice: as is in the select, and with ",
		' R." replaced by ", " as the target column list. So ", R.IDGRProject" pairs R.IDGRProject
		' with IDGRProject.
		Dim AddValues As String
		' Date and SourceDocNo expressions for the header query. Each is aliased, so rsTarget
		' reads DocDate, DealDate and SourceDocNo by the same names whichever rule chose them.
		Dim AddColumns As String
		' Entry name trimmed of spaces, so an option value written as "A, B" still matches fields
		' A and B.
		Dim AddName As String
		' Single text argument for the stored procedure, made of "Key:value" pairs joined by "; "
		' and starting with IDs:<comma list>. Source IDs 5, 0 and 7 give "IDs:5,7;
		' SourceDocNo:...", because zero IDs are dropped and Mid cuts the leading comma. Parameter
		' 3 comes back as sError and parameter 4 as ListID.
		Dim SPInput As String
		' Names from RowU_Fields. Only names present on both GDDraftRow and the target row object
		' are added to AddValues; the others are dropped.
		Dim RowFieldList As String()
		' Extra WHERE clause for the duplicate SourceDocNo check. It stays empty when the year
		' search gives a FromDate in 2000 or earlier, and the check then spans all dates.
		Dim DateFilter As String
		' Worker mode. It follows the same rule as Employee: uppercased, compared case-insensitively
		' under Option Compare Text.
		Dim Worker As String
		' Extra header select columns: register IDs, or NULL placeholders with the same aliases,
		' plus the valid HeaderU_Fields names. The placeholders mean rsTarget always finds
		' IDGRProject, IDGRDepartment and all ten register columns. Inside the loop the variable
		' holds the SQL batch that replaces the new header's file comments with the source's file
		' comments. That batch groups the comments, so duplicates collapse to one row with the
		' smallest SortNo.
		Dim Fields As String
		' EREMPLOYEE or FROMSOURCEDOC. Only FROMSOURCEDOC copies IDEREmployee from the source;
		' every other value sets GetEmployeeID(mSAFConnect) on each header. On the receipt path it
		' is passed to the stored procedure as text.
		Dim Employee As String
		' Comma-separated IDs returned in stored-procedure parameter 4. Each non-empty entry
		' becomes TargetID n, numbered from 1 by position.
		Dim ListID As String
		' Split of ListID. Empty entries are skipped but still use up a position, so "12,,15"
		' gives TargetID 1 = 12 and TargetID 3 = 15.
		Dim IDs As String()
		' Index for the header-field, row-field, register and ID loops. Each For loop sets it
		' again from its own start.
		Dim i As Integer
		' Holds each ID converted with CInt, and a value that is not numeric raises an error that
		' goes to err_. On the receipt path, zero IDs are left out of the list.
		Dim SourceID As Object
		' ID of the header just saved. Each new header gets a GDocRel row linking it to its
		' source, and its rows are copied with IDDoc = TargetID and SourceIDFirst =
		' isnull(IDFirst, ID). The header link column is set only where the source row's link is
		' not NULL. A follow-up update points IDFirst of the unlinked copies at the linked copy
		' with the same SourceIDFirst. The ID is appended to pParams as the next TargetID entry,
		' and the last one becomes ReturnID. After a generic failure, err_ deletes the GDocument
		' row with this ID.
		Dim TargetID As Integer
		' Label of the failing statement, taken from Erl() at err_ and shown in parentheses after
		' Err_CreateDoc in the generic message.
		Dim Statement As Integer
		' Error text shown below the generic message. It is read at err_ before the cleanup
		' changes the error handler.
		Dim Description As String
2:		Dim UserID As Integer = mSAFConnect.UserID

3:		If pParams.Exists("CallBack") Then
4:			CallBack = ParamsValue(pParams, "CallBack")
5:		End If
6:		If CallBack IsNot Nothing Then
7:			CallBack.Notify(1001, enuSAFNotifies.txnStart, , 8)
8:		End If
9:		PrevDocName = ParamsValue(pParams, "SourceDoc")
10:		TargetDocName = ParamsValue(pParams, "TargetDoc")
		' Must start empty. Trim(BufferTable) <> "" at err_ decides whether a buffer table exists to
		' drop.
		BufferTable = ""

11:		If Not (PrevDocName = "PDReceiptD" And TargetDocName = "GDDPurchase") Then
12:			BufferTable = "tmpDraftDoc_" & UserID
			'Update or create the buffer table
			On Error Resume Next
13:			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & BufferTable & "', N'U') IS NOT NULL DROP TABLE " & BufferTable, SQLExecuteEnum.sqlExec)
			' The DROP runs under Resume Next, so a failure there does not abort the run. The
			' handler is restored at once, so CREATE TABLE and everything after it still lead to
			' err_.
			On Error GoTo err_

14:			mSAFConnect.ExecuteSQL("CREATE TABLE " & BufferTable & " (ID int)")

15:			If ParamsCount(pParams, "ID") > 0 Then
16:				For Each pDBParams In ParamsObject(pParams, "ID")

17:					SourceID = CInt(ParamsValue(pDBParams, ""))

18:					rs = mSAFConnect.Parent.InitObject("select ID from GDocRel with (nolock) where IDPrevDoc=" & CStr(SourceID) & " and PrevDocName=N'" & Replace(PrevDocName, "'", "''") & "' and NextDocName='" & Replace(TargetDocName, "'", "''") & "'")
19:					If rs.EOF = False Then
20:						sError = oPS.Translate("Err_ExistsSDInvoice")
21:						GoTo err_
22:					End If
23:					rs = Nothing

24:					p = oPS.newISAFParams
25:					ParamsValue(p, "ID", "1") = SourceID
26:					ParamsValue(p, "SAFType") = "GDocument"
27:					If Not CBool(mSAFConnect.Execute("Lock", p)) Then
28:						DocLocked = True
29:						GoTo err_
30:					Else
						'Insert value in BufferTable
31:						mSAFConnect.ExecuteSQL("INSERT INTO " & BufferTable & " (ID) VALUES (" & CStr(SourceID) & ")")
32:					End If
33:					p = Nothing
34:				Next
35:			Else
36:				GoTo err_
37:			End If

38:			If CallBack IsNot Nothing Then
39:				CallBack.Notify(UserID, enuSAFNotifies.txnProgress)
40:			End If

41:			If TargetDocName <> "GDDPurchase" Then
42:				rs = oPS.InitObject("select count(*) as C from GDocument D with (nolock) inner join " & BufferTable & " T on D.ID=T.ID where D.DocState<>'A'", , , , SAFRecordSetType.rstForward)
43:				If CInt(rs.Field("C")) > 0 Then
44:					If ParamsCount(pParams, "ID") = 1 Then
45:						sError = oPS.Translate("Err_CreateNotAccept")
46:						GoTo err_
47:					Else
48:						If CallBack IsNot Nothing Then
49:							CallBack.MsgBox(UserID, oPS.Translate("Err_CreateNotAccept"), SAFMsgBoxStyle.msbInformation)
50:						End If
51:					End If
52:				End If
53:				rs = Nothing
54:			End If

55:		End If

		'Check if exists records in GDocType, GDocSeries
56:		DocType = mSAFConnect.GetUserOption(UserID, TargetDocName, "GRDocType", 0, False)
57:		DocSeries = mSAFConnect.GetUserOption(UserID, TargetDocName, "GRDocSeries", 0, False)
58:		If DocType = 0 Then
59:			sError = oPS.Translate(TargetDocName) & " - " & oPS.Translate("Err_DocTypeMissing")
60:			GoTo err_
61:		ElseIf DocSeries = 0 Then
62:			sError = oPS.Translate(TargetDocName) & " - " & oPS.Translate("Err_DocSeriesMissing")
63:			GoTo err_
64:		End If

		' Starts empty and stays empty unless exactly one ID is given with a non-empty DocNoValue,
		' or the one-ID dialog fills it.
		DocNo = ""
65:		p = mSAFConnect.Parent.newISAFParams
66:		If IsDate(ParamsValue(pParams, "ODocDateValue")) Then
67:			DealDate = ParamsValue(pParams, "ODocDateValue")
68:		End If
69:		If ParamsCount(pParams, "ID") = 1 And Len(CStr(ParamsValue(pParams, "DocNoValue"))) > 0 Then
70:			DocNo = ParamsValue(pParams, "DocNoValue")
71:		End If
72:		If Len(CStr(ParamsValue(pParams, "ODocDate"))) > 0 Then
73:			DocDateMode = ParamsValue(pParams, "ODocDate")
74:		Else
75:			DocDateMode = UCase(CStr(mSAFConnect.GetUserOption(UserID, PrevDocName & "." & TargetDocName, "DocDate", "Current", False)))
76:		End If
77:		If Len(CStr(ParamsValue(pParams, "ODocNo"))) > 0 Then
78:			CreateSourceDocNo = ParamsValue(pParams, "ODocNo")
79:		Else
80:			CreateSourceDocNo = UCase(CStr(mSAFConnect.GetUserOption(UserID, PrevDocName & "." & TargetDocName, "SourceDocNo", "Current", False)))
81:		End If
82:		If Len(CStr(ParamsValue(pParams, "OEmployee"))) > 0 Then
83:			Employee = ParamsValue(pParams, "OEmployee")
84:		Else
85:			Employee = UCase(CStr(mSAFConnect.GetUserOption(UserID, PrevDocName & "." & TargetDocName, "EREmployee", "EREmployee", False)))
86:		End If
87:		If Len(CStr(ParamsValue(pParams, "OWorker"))) > 0 Then
88:			Worker = ParamsValue(pParams, "OWorker")
89:		Else
90:			Worker = UCase(CStr(mSAFConnect.GetUserOption(UserID, PrevDocName & "." & TargetDocName, "Worker", "FromSourceDoc", False)))
91:		End If

92:		If DocDateMode = "DocDateValue" Then
93:			DocDateMode = ""
94:		End If
95:		If CreateSourceDocNo = "DocNoValue" Then
96:			CreateSourceDocNo = ""
97:		End If
		' The receipt-only settings start empty, and every other path keeps these values
		' throughout.
		CreateReferenceNo = ""
		ExchangeRate = ""
		' An empty array, not Nothing, so it is already a valid list when the receipt branch does
		' not fill it.
		PromptDateList = {}
		PromptDate = ""
98:		If PrevDocName = "PDReceiptD" AndAlso TargetDocName = "GDDPurchase" Then
99:			If Len(ParamsValue(pParams, "ORefNo")) > 0 Then
100:				CreateReferenceNo = ParamsValue(pParams, "ORefNo")
101:			Else
102:				CreateReferenceNo = UCase(CStr(mSAFConnect.GetUserOption(UserID, PrevDocName & "." & TargetDocName, "ReferenceNo", "FromSourceDoc", False)))
103:			End If
104:			ReDim PromptDateList(1)
105:			PromptDateList(0) = oPS.Translate("Count")
106:			PromptDateList(1) = oPS.Translate("FromSourceDoc")
107:			rs = oPS.InitObject("select Code from GRTermPayment with (nolock) order by Code", , , , SAFRecordSetType.rstForward)
108:			Do While rs.EOF = False
109:				If CStr(rs.Field("Code")) <> "" Then
110:					ReDim Preserve PromptDateList(UBound(PromptDateList) + 1)
111:					PromptDateList(UBound(PromptDateList)) = rs.Field("Code")
112:				End If
113:				rs.NextRec()
114:			Loop
115:			rs.Attributes(ISAFObjectAttributeEnum.rstChangeBackward + ISAFObjectAttributeEnum.rstChangeForward + ISAFObjectAttributeEnum.rstScrollForward) = True
116:			rs = Nothing
117:			If Len(ParamsValue(pParams, "OCountPDate")) > 0 Then
118:				PromptDate = ParamsValue(pParams, "OCountPDate")
119:			Else
120:				PromptDate = UCase(CStr(mSAFConnect.GetUserOption(UserID, PrevDocName & "." & TargetDocName, "PromptDate", "Count", False)))
121:			End If

122:			If Len(ParamsValue(pParams, "ORate")) > 0 Then
123:				ExchangeRate = ParamsValue(pParams, "ORate")
124:			Else
125:				ExchangeRate = UCase(CStr(mSAFConnect.GetUserOption(UserID, PrevDocName & "." & TargetDocName, "ExchangeRate", "FromSourceDoc", False)))
126:			End If
127:		End If
		'-------------------------------------------------------------------------
128:		If CallBack IsNot Nothing And Not CBool(ParamsValue(pParams, "NoUI")) Then
			'Prepare dialog fields
129:			If Not CBool(ParamsValue(pParams, "ODocDate", "HideInDialog")) Then
130:				ParamsValue(p, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
131:				ParamsValue(p, "DocDate", "DefaultValue") = DocDateMode
132:				ParamsValue(p, "DocDate", "Translate") = True
133:				ParamsValue(p, "DocDate", "SelectOnly") = True
134:				If DocDateMode = "" Then
135:					ParamsValue(p, "DocDateValue") = Today
136:					ParamsValue(p, "DocDateValue", "DefaultValue") = Today
137:				End If
138:				ParamsValue(p, "DocDateValue", "DateFormat") = True
139:			End If

140:			ParamsValue(p, "Sourcedocno", "DefaultValue") = CreateSourceDocNo
141:			ParamsValue(p, "Sourcedocno", "Translate") = True
142:			ParamsValue(p, "Sourcedocno", "SelectOnly") = True

143:			If ParamsCount(pParams, "ID") = 1 Then
144:				ParamsValue(p, "Sourcedocno") = New Object() {"", "Current", "FromSourceDoc"}
145:				ParamsValue(p, "DocNoValue") = ""
146:				ParamsValue(p, "DocNoValue", "DefaultValue") = ""
147:			Else
148:				ParamsValue(p, "Sourcedocno") = New Object() {"Current", "FromSourceDoc"}
149:			End If

150:			If PrevDocName = "PDReceiptD" AndAlso TargetDocName = "GDDPurchase" Then
151:				ParamsValue(p, "ReferenceNo") = New Object() {"Current", "FromSourceDoc"}
152:				ParamsValue(p, "ReferenceNo", "DefaultValue") = CreateReferenceNo
153:				ParamsValue(p, "ReferenceNo", "Translate") = True
154:				ParamsValue(p, "ReferenceNo", "SelectOnly") = True
155:				ParamsValue(p, "PromptDate") = PromptDateList
156:				ParamsValue(p, "PromptDate", "DefaultValue") = oPS.Translate(PromptDate)
157:				ParamsValue(p, "PromptDate", "SelectOnly") = True
158:				ParamsValue(p, "ExchangeRate") = New Object() {"FromSourceDoc", "Current"}
159:				ParamsValue(p, "ExchangeRate", "DefaultValue") = ExchangeRate
160:				ParamsValue(p, "ExchangeRate", "Translate") = True
161:				ParamsValue(p, "ExchangeRate", "SelectOnly") = True
162:			End If

163:			ParamsValue(p, "EREmployee") = New Object() {"EREmployee", "FromSourceDoc"}
164:			ParamsValue(p, "EREmployee", "DefaultValue") = Employee
165:			ParamsValue(p, "EREmployee", "Translate") = True
166:			ParamsValue(p, "EREmployee", "SelectOnly") = True

167:			ParamsValue(p, "Worker") = New Object() {"Worker", "FromSourceDoc"}
168:			ParamsValue(p, "Worker", "DefaultValue") = Worker
169:			ParamsValue(p, "Worker", "Translate") = True
170:			ParamsValue(p, "Worker", "SelectOnly") = True

171:			ParamsValue(p, "Callback") = Me

172:			If CallBack.InputBox(1001, p, SAFMsgBoxStyle.msbOKCancel, "") Then
173:				If Not CBool(ParamsValue(pParams, "ODocDate", "HideInDialog")) Then
174:					If IsDate(ParamsValue(p, "DocDateValue")) Then
175:						DealDate = ParamsValue(p, "DocDateValue")
176:					End If
177:					DocDateMode = UCase(CStr(ParamsValue(p, "DocDate")))
178:				End If

179:				CreateSourceDocNo = UCase(CStr(ParamsValue(p, "Sourcedocno")))

180:				If PrevDocName = "PDReceiptD" And TargetDocName = "GDDPurchase" Then
181:					CreateReferenceNo = UCase(CStr(ParamsValue(p, "ReferenceNo")))
182:					PromptDate = UCase(CStr(ParamsValue(p, "PromptDate")))
183:					If PromptDate = UCase(oPS.Translate("Count")) Then
184:						PromptDate = "COUNT"
185:					ElseIf PromptDate = UCase(oPS.Translate("FromSourceDoc")) Then
186:						PromptDate = "FROMSOURCEDOC"
187:					End If
188:					ExchangeRate = UCase(CStr(ParamsValue(p, "ExchangeRate")))
189:				End If

190:				Employee = UCase(CStr(ParamsValue(p, "EREmployee")))
191:				Worker = UCase(CStr(ParamsValue(p, "Worker")))
192:				If ParamsCount(pParams, "ID") = 1 Then
193:					DocNo = ParamsValue(p, "DocNoValue")
194:				End If
195:			Else
196:				Done = True
197:				GoTo err_
198:			End If
199:		End If

		'-------------------------------------------------------------------------
200:		If CallBack IsNot Nothing Then
201:			CallBack.Notify(1001, enuSAFNotifies.txnProgress)
202:		End If

		' Reset before the receipt path collects the non-zero source IDs. If no non-zero ID exists
		' it stays empty, and the run goes to err_ with the generic failure.
		AddFields = ""
		' Stays empty when parameter 4 comes back as DBNull, so no TargetID entries are added.
		ListID = ""
		SPInput = ""

203:		If PrevDocName = "PDReceiptD" And TargetDocName = "GDDPurchase" Then

204:			For Each pDBParams In ParamsObject(pParams, "ID")
205:				SourceID = CInt(ParamsValue(pDBParams, ""))
206:				If CInt(SourceID) <> 0 Then
207:					AddFields = AddFields & "," & CStr(SourceID)
208:				End If
209:			Next
210:			If AddFields <> "" Then
211:				AddFields = Mid(AddFields, 2)
212:			End If

213:			If AddFields <> "" Then
214:				If PromptDate <> "COUNT" AndAlso PromptDate <> "FROMSOURCEDOC" Then
215:					rs = oPS.InitObject("SELECT ID FROM GRTermPayment where Code=N'" & Replace(PromptDate, "'", "''") & "'", , , , SAFRecordSetType.rstReference)
216:					If rs.EOF = False Then
217:						PromptDate = rs.Field("ID")
218:					End If
219:					rs.Attributes(ISAFObjectAttributeEnum.rstChangeBackward + ISAFObjectAttributeEnum.rstChangeForward + ISAFObjectAttributeEnum.rstScrollForward) = True
220:					rs = Nothing
221:				End If
222:				SPInput = "IDs:" & AddFields
223:				SPInput = SPInput & "; SourceDocNo:" & If(DocNo <> "" And CreateSourceDocNo = "", DocNo, CreateSourceDocNo)
224:				SPInput = SPInput & "; ReferenceNo:" & CreateReferenceNo
225:				SPInput = SPInput & "; ExchangeRate:" & ExchangeRate
226:				SPInput = SPInput & "; ODocDate:" & DocDateMode
227:				SPInput = SPInput & "; DocDate:" & If(DealDate < #1/1/1900#, "1899-12-30T00:00:00", Replace(SQLDate(DealDate, False, False), "'", ""))
228:				SPInput = SPInput & "; TermPayment:" & PromptDate
229:				SPInput = SPInput & "; Employee:" & Employee
230:				SPInput = SPInput & "; Worker:" & Worker
231:				SPInput = SPInput & "; IDGRTax:" & CStr(ParamsValue(pParams, "IDGRTax"))
232:				SPInput = SPInput & "; IDGRDocType:" & CStr(ParamsValue(pParams, "IDGRDocType"))
233:				SPInput = SPInput & "; IDGRDocSeries:" & CStr(ParamsValue(pParams, "IDGRDocSeries"))

234:				pDBParams = mSAFConnect.Parent.newISAFParams
235:				ParamsValue(pDBParams, "Name") = "PDReceiptD_CreateGDDPurchase"
236:				AddSPParams(pDBParams, 1, 203, 1, SPInput, 0)
237:				AddSPParams(pDBParams, 2, 203, 2, Nothing, 0)
238:				AddSPParams(pDBParams, 3, 203, 2, Nothing, 0)
239:				AddSPParams(pDBParams, 4, 203, 2, Nothing, 0)
240:				mSAFConnect.Execute("ExecuteSP", pDBParams)
241:				sError = ParamsValue(pDBParams, "SPParams", "3", "Value")
242:				If IsDBNull(ParamsValue(pDBParams, "SPParams", "4", "Value")) = False Then
243:					ListID = ParamsValue(pDBParams, "SPParams", "4", "Value")
244:				End If
245:				If ListID <> "" Then
246:					IDs = ListID.Split(","c)
247:					For i = 0 To UBound(IDs)
248:						If IDs(i) <> "" Then
249:							ParamsValue(pParams, "TargetID", CStr(i + 1)) = IDs(i)
250:						End If
251:					Next
252:				End If
253:				pDBParams = Nothing
254:				GoTo Exit_
255:			Else
256:				GoTo err_
257:			End If

258:		End If

		' The header select extras start empty and are built below in a fixed order: date columns,
		' SourceDocNo, project, department, then registers 1 to 5, alternating GA and GB.
		Fields = ""
		AddValues = ""
		AddColumns = ""

259:		If DocDateMode = "" And DealDate > #1/1/1900# Then
260:			AddColumns = AddColumns & ", " & SQLDate(DealDate, False, True) & " AS DocDate, " & SQLDate(DealDate, False, True) & " AS DealDate"
261:		ElseIf DocDateMode = "FROMSOURCEDOC" Then
262:			AddColumns = AddColumns & ", D.DocDate AS DocDate, D.DealDate AS DealDate"
263:		Else
264:			AddColumns = AddColumns & ", " & SQLDate(Today, False, True) & " AS DocDate, " & SQLDate(Today, False, True) & " AS DealDate"
265:		End If

266:		If DocNo <> "" And CreateSourceDocNo = "" Then
267:			AddColumns = AddColumns & ", '" & Replace(DocNo, "'", "''") & "' AS SourceDocNo"
268:		ElseIf CreateSourceDocNo = "FROMSOURCEDOC" Then
269:			AddColumns = AddColumns & ", D.SourceDocNo AS SourceDocNo"
270:		Else
271:			AddColumns = AddColumns & ", '' AS SourceDocNo"
272:		End If

273:		If mSAFConnect.GetOption(UserID, "UseRegister", "GRProject", 0, False) Then
274:			Fields = Fields & ", D.IDGRProject"
275:			AddValues = AddValues & ", R.IDGRProject"
276:		Else
277:			Fields = Fields & ", NULL AS IDGRProject"
278:		End If
279:		If mSAFConnect.GetOption(UserID, "UseRegister", "GRDepartment", 0, False) Then
280:			Fields = Fields & ", D.IDGRDepartment"
281:			AddValues = AddValues & ", R.IDGRDepartment"
282:		Else
283:			Fields = Fields & ", NULL AS IDGRDepartment"
284:		End If

285:		For i = 1 To 5
286:			If mSAFConnect.GetOption(UserID, "UseRegister", "GARegister" & i, 0, False) Then
287:				Fields = Fields & ", D.IDGARegister" & i
288:				AddValues = AddValues & ", R.IDGARegister" & i
289:			Else
290:				Fields = Fields & ", NULL AS IDGARegister" & i
291:			End If
292:			If mSAFConnect.GetOption(UserID, "UseRegister", "GBRegister" & i, 0, False) Then
293:				Fields = Fields & ", D.IDGBRegister" & i
294:				AddValues = AddValues & ", R.IDGBRegister" & i
295:			Else
296:				Fields = Fields & ", NULL AS IDGBRegister" & i
297:			End If
298:		Next

		' An empty array, so Join gives "" and the header-field copy is skipped when
		' HeaderU_Fields is not set. When the option is set, Split replaces it.
		HeaderFieldList = {}
		'Check user defined fields in Document
299:		AddFields = mSAFConnect.GetOption(0, PrevDocName & "." & TargetDocName, "HeaderU_Fields", "", False)
300:		If AddFields <> "" Then
301:			rs = oPS.InitObject(PrevDocName, , "0=1")
302:			rsDocument = oPS.InitObject(TargetDocName, , "0=1")
303:			HeaderFieldList = Split(AddFields, ",")
304:			For i = 0 To UBound(HeaderFieldList)
305:				AddName = Trim(HeaderFieldList(i))
306:				If rs.Fields.Exists(AddName) And rsDocument.Fields.Exists(AddName) Then
					'User defined column
307:					Fields = Fields & ", D." & AddName
308:				Else
					'User defined row column - Not valid in this case - Posible values aretaken form parent object
					' D. - parent object
					' R. - detail object
					HeaderFieldList(i) = ""
309:				End If
310:			Next
311:			rs = Nothing
312:			rsDocument = Nothing
313:		End If

314:		AddFields = mSAFConnect.GetOption(0, PrevDocName & "." & TargetDocName, "RowU_Fields", "", False)
315:		If AddFields <> "" Then
316:			rs = oPS.InitObject("GDDraftRow", , "0=1")
317:			rsDocument = oPS.InitObject(TargetDocName & "Row", , "0=1")
318:			RowFieldList = Split(AddFields, ",")
319:			For i = 0 To UBound(RowFieldList)
320:				AddName = Trim(RowFieldList(i))
321:				If rs.Fields.Exists(AddName) And rsDocument.Fields.Exists(AddName) Then
					'User defined column
322:					AddValues = AddValues & ", R." & AddName
323:				Else
324:				End If
325:			Next
326:			rs = Nothing
327:			rsDocument = Nothing
328:		End If

329:		If TargetDocName = "GDDPurchase" Then
330:			rs = oPS.InitObject("select D.ID, D.ReferenceNo, D.IDGDContract, D.FileSource, D.IDSAFFile" & vbCrLf & _
	   "   , D.PartnerName, D.PartnerAddr, D.CompanyName, D.CompanyAddr, D.IDPartner, D.IDGRCompany, D.IDGRCompContPerson, D.IDPartnerBAcc, D.KMDINF" & vbCrLf & _
	   "   , D.IsApproximated, D.ApproxDifference, D.ApproxDifferenceBase, D.ApproxDifferenceRef" & vbCrLf & _
	   "   , D.TaxAmount, D.IDGRTax, D.IDGRCurrency, D.ExchangeRate, D.ExchangeRateRef" & vbCrLf & _
	   "   , D.PromptDate, D.IDGRTermPayment, D.PenaltyPercent, D.DeliveryDate, D.IDGRTermDelivery, D.IDGRPriceList, D.PriceList, D.PriceCut" & vbCrLf & _
	   "   , D.Description, D.Explanation, D.FileSource, D.IDDRStore, D.IDEREmployee, D.IDWorker, D.IDBRAccount" & vbCrLf & _
	   AddColumns & Fields & vbCrLf & _
	   "from " & QuoteSQLName(PrevDocName) & " D inner join " & BufferTable & " T on D.ID=T.ID" & vbCrLf & _
	   "order by D.ID")
331:		Else
332:			rs = oPS.InitObject("select D.ID, D.ReferenceNo, D.IDGDContract, D.FileSource, D.IDSAFFile" & vbCrLf & _
	   "   , D.PartnerName, D.PartnerAddr, D.CompanyName, D.CompanyAddr, D.IDPartner, D.IDGRCompany, D.IDGRCompContPerson, D.IDPartnerBAcc, D.KMDINF" & vbCrLf & _
	   "   , D.IsApproximated, D.ApproxDifference, D.ApproxDifferenceBase, D.ApproxDifferenceRef" & vbCrLf & _
	   "   , D.TaxAmount, D.IDGRTax, D.IDGRCurrency, D.ExchangeRate, D.ExchangeRateRef" & vbCrLf & _
	   "   , D.PromptDate, D.IDGRTermPayment, D.PenaltyPercent, D.DeliveryDate, D.IDGRTermDelivery, D.IDGRPriceList, D.PriceList, D.PriceCut" & vbCrLf & _
	   "   , D.Description, D.Explanation, D.FileSource, D.IDDRStore, D.IDEREmployee, D.IDWorker, D.IDBRAccount" & vbCrLf & _
	   AddColumns & Fields & vbCrLf & _
	   "from GDDraft D inner join " & BufferTable & " T on D.ID=T.ID" & vbCrLf & _
	   "where D.DocState=N'A'" & vbCrLf & _
	   "order by D.ID")
333:		End If

334:		If rs.EOF Then
335:			GoTo err_
336:		End If
337:		If CallBack IsNot Nothing Then
338:			CallBack.Notify(1001, enuSAFNotifies.txnProgress)
339:		End If

		' Stays empty when neither AskDoc nor AskDocDisabled is set, because the duplicate check
		' runs only then.
		DateFilter = ""
340:		rsTarget = oPS.InitObject(TargetDocName, , "0=1", , SAFRecordSetType.rstDynamic)
341:		Do While Not rs.EOF

342:			If CBool(mSAFConnect.GetUserOption(UserID, TargetDocName, "AskDocDisabled", 0, False)) Or CBool(mSAFConnect.GetUserOption(UserID, TargetDocName, "AskDoc", 0, False)) Then
				' Each source row finds its own accounting year and date range.
				ToDate = Nothing
				' Cleared for each source row, so a row whose year search yields nothing keeps no
				' filter from the row before. Take starts B1 < B2 < B3. A DocDate before B1 + 1
				' day stops at B2 with FromDate = B1 + 1 day, giving DocDate < that date. A
				' DocDate after B3 runs out of rows with FromDate = B3 + 1 day and no ToDate,
				' giving DocDate >= that date. A match with the same company and trimmed
				' SourceDocNo stops the run with AnalogousDocDisabled.
				DateFilter = ""
343:				rsDB = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin")
344:				Do While rsDB.EOF = False
345:					FromDate = DateAdd(DateInterval.Day, 1, rsDB.Field("AccYearBegin"))
346:					rsDB.NextRec()
347:					If rsDB.EOF = False Then
348:						If CDate(rsDB.Field("AccYearBegin")) >= CDate(rs.Field("DocDate")) Then
349:							ToDate = rsDB.Field("AccYearBegin")
350:							Exit Do
351:						End If
352:					End If
353:				Loop
354:				rsDB = Nothing

355:				If Year(FromDate) > 2000 Then
356:					If FromDate > CDate(rs.Field("DocDate")) Then
357:						DateFilter = " AND DocDate < " & SQLDate(FromDate, False, True)
358:					ElseIf Year(ToDate) > 2000 Then
359:						DateFilter = " AND DocDate BETWEEN " & SQLDate(FromDate, False, True) & " AND " & SQLDate(ToDate, False, True)
360:					Else
361:						DateFilter = " AND DocDate >= " & SQLDate(FromDate, False, True)
362:					End If
363:				End If

364:				rsDB = oPS.InitObject("SELECT ID FROM " & QuoteSQLName(TargetDocName) & vbCrLf & _
				"WHERE IDGRCompany=" & CStr(rs.Field("IDGRCompany")) & vbCrLf & _
				"   AND SourceDocNo=N'" & Replace(Trim(CStr(rs.Field("SourceDocNo"))), "'", "''") & "'" & vbCrLf & _
				DateFilter)
365:				If rsDB.EOF = False Then
366:					sError = oPS.Translate("AnalogousDocDisabled")
367:					GoTo err_
368:				End If
369:				rsDB = Nothing
370:			End If

371:			With rsTarget
372:				.AddNew()
373:				.Execute("DisableLogging")

374:				.Field("IDSAFUser") = UserID
375:				.Field("IDGRDocType") = DocType
376:				.Field("IDGRDocSeries") = DocSeries
377:				.Field("DocDate") = rs.Field("DocDate")
378:				.Field("DealDate") = rs.Field("DealDate")
379:				.Field("SourceDocNo") = rs.Field("SourceDocNo")
380:				.Field("ReferenceNo") = rs.Field("ReferenceNo")
381:				.Field("IDGDContract") = rs.Field("IDGDContract")
382:				.Field("PartnerName") = rs.Field("PartnerName")
383:				.Field("PartnerAddr") = rs.Field("PartnerAddr")
384:				.Field("CompanyName") = rs.Field("CompanyName")
385:				.Field("CompanyAddr") = rs.Field("CompanyAddr")
386:				.Field("IDPartner") = rs.Field("IDPartner")
387:				.Field("IDGRCompany") = rs.Field("IDGRCompany")
388:				.Field("IDGRCompContPerson") = rs.Field("IDGRCompContPerson")
389:				.Field("IDPartnerBAcc") = rs.Field("IDPartnerBAcc")
390:				.Field("IsApproximated") = rs.Field("IsApproximated")
391:				.Field("ApproxDifference") = rs.Field("ApproxDifference")
392:				.Field("ApproxDifferenceBase") = rs.Field("ApproxDifferenceBase")
393:				.Field("ApproxDifferenceRef") = rs.Field("ApproxDifferenceRef")
394:				.Field("TaxAmount") = rs.Field("TaxAmount")
395:				.Field("IDGRTax") = rs.Field("IDGRTax")
396:				.Field("IDGRCurrency") = rs.Field("IDGRCurrency")
397:				.Field("ExchangeRate") = rs.Field("ExchangeRate")
398:				.Field("ExchangeRateRef") = rs.Field("ExchangeRateRef")
399:				.Field("PromptDate") = rs.Field("PromptDate")
400:				.Field("IDGRTermPayment") = rs.Field("IDGRTermPayment")
401:				.Field("PenaltyPercent") = rs.Field("PenaltyPercent")
402:				.Field("DeliveryDate") = rs.Field("DeliveryDate")
403:				.Field("IDGRTermDelivery") = rs.Field("IDGRTermDelivery")
404:				.Field("IDGRPriceList") = rs.Field("IDGRPriceList")
405:				.Field("PriceList") = rs.Field("PriceList")
406:				.Field("PriceCut") = rs.Field("PriceCut")
407:				.Field("Description") = rs.Field("Description")
408:				.Field("Explanation") = rs.Field("Explanation")
409:				.Field("FileSource") = rs.Field("FileSource")
410:				.Field("KMDINF") = rs.Field("KMDINF")

411:				If Employee = "FromSourceDoc" Then
412:					.Field("IDEREmployee") = rs.Field("IDEREmployee")
413:				Else
414:					.Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
415:				End If

416:				If Worker = "FromSourceDoc" Then
417:					.Field("IDWorker") = rs.Field("IDWorker")
418:				Else
419:					.Field("IDWorker") = GetEmployeeID(mSAFConnect)
420:				End If

421:				.Field("IDBRAccount") = rs.Field("IDBRAccount")
422:				.Field("IDDRStore") = rs.Field("IDDRStore")
423:				.Field("IDGRProject") = rs.Field("IDGRProject")
424:				.Field("IDGRDepartment") = rs.Field("IDGRDepartment")

425:				For i = 1 To 5
426:					.Field("IDGARegister" & i) = rs.Field("IDGARegister" & i)
427:					.Field("IDGBRegister" & i) = rs.Field("IDGBRegister" & i)
428:				Next

429:				.let_Field("FileSource", rs.Field("FileSource"))
430:				.let_Field("IDSAFFile", rs.Field("IDSAFFile"))

431:				If Len(Join(HeaderFieldList, "")) > 0 Then
432:					For i = 0 To UBound(HeaderFieldList)
433:						If HeaderFieldList(i) <> "" Then .Field(Trim(HeaderFieldList(i))) = rs.Field(Trim(HeaderFieldList(i)))
434:					Next
435:				End If

436:				.Update()

437:				If .IsValid = False Then
438:					sError = oPS.Translate("Err_CreateDoc") & vbCrLf & CStr(.Attributes(ISAFObjectAttributeEnum.sysErrDescription + ISAFObjectAttributeEnum.sysErrSeverity + ISAFObjectAttributeEnum.sysErrSource))
439:					.Execute("EnableLogging")
440:					GoTo err_
441:				End If

442:				TargetID = .Field("ID")
443:				mSAFConnect.ExecuteSQL("insert into GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc)" & vbCrLf & _
				"values ('" & Replace(PrevDocName, "'", "''") & "','" & Replace(TargetDocName, "'", "''") & "', " & CStr(rs.Field("ID")) & ", " & TargetID & ")", SQLExecuteEnum.sqlExec)

				'Insert comments attached to DB

444:				Fields = "delete from GRComment where IDGDocument=" & TargetID & " and IDSAFFile is not null" & vbCrLf & vbCrLf & _
					"insert into GRComment (SortNo, [Description], CommentDate, [Action], IDGRCommentType, IDGDocument, IDEREmployee, IDSAFFile)" & vbCrLf & _
					"select min(C.SortNo), cast(C.[Description] as nvarchar(max)), C.CommentDate, C.[Action], C.IDGRCommentType, " & TargetID & ", C.IDEREmployee, C.IDSAFFile" & vbCrLf & _
					"from GRComment C with (nolock)" & vbCrLf & _
					vbTab & "inner join GRCommentType T with (nolock) on T.ID=C.IDGRCommentType" & vbCrLf & _
					"where C.IDGDocument=" & CStr(rs.Field("ID")) & vbCrLf & _
					vbTab & "and T.IsFile=1 and C.IDSAFFile is not null" & vbCrLf & _
					"group by cast(C.[Description] as nvarchar(max)), C.CommentDate, C.[Action], C.IDGRCommentType, C.IDEREmployee, C.IDSAFFile"

445:				mSAFConnect.ExecuteSQL(Fields, SQLExecuteEnum.sqlExec)

446:				If TargetDocName = "GDDPurchase" Then
447:					mSAFConnect.ExecuteSQL("insert into GDDraftRow (IDGDDraft, IDDoc, SourceIDFirst, SortNo" & vbCrLf & _
					"   , Name, Quantity, BaseQuantity, Amount, AmountBase, AmountRef, TaxAmount, TaxAmountBase, TaxAmountRef, UnitPrice, SourceDocNo, DocDate" & vbCrLf & _
					"   , Explanation, ArticleType, CompletionType, DeliveryDate, NetMass, CNQuantity, StatAmount, Country, AltQuantity, AltUnit, TSDCode" & vbCrLf & _
					"   , IDGRArticle, IDGRUnit, IDBRAccount, IDDRStore, IDGRTax, IDGRArticleCat, IDWorker, IDGRBarCode, IDGRCompany" & vbCrLf & _
					Replace(AddValues, ", R.", ", ") & ")" & vbCrLf & _
					"select case when R.IDPDOrder is null then NULL else " & TargetID & " end, " & TargetID & ", isnull(R.IDFirst, R.ID), R.SortNo" & vbCrLf & _
					"   , R.Name, R.Quantity, R.BaseQuantity, R.Amount, R.AmountBase, R.AmountRef, R.TaxAmount, R.TaxAmountBase, R.TaxAmountRef, R.UnitPrice, R.SourceDocNo, R.DocDate" & vbCrLf & _
					"   , R.Explanation, R.ArticleType, R.CompletionType, R.DeliveryDate, R.NetMass, R.CNQuantity, R.StatAmount, R.Country, R.AltQuantity, R.AltUnit, R.TSDCode" & vbCrLf & _
					"   , R.IDGRArticle, R.IDGRUnit, R.IDBRAccount, R.IDDRStore, R.IDGRTax, R.IDGRArticleCat, R.IDWorker, R.IDGRBarCode, R.IDGRCompany" & vbCrLf & _
					AddValues & vbCrLf & "from PDOrderRow R" & vbCrLf & "where R.IDDoc=" & CStr(rs.Field("ID")), SQLExecuteEnum.sqlExec)
448:				Else
449:					mSAFConnect.ExecuteSQL("insert into " & QuoteSQLName(TargetDocName & "Row") & " (" & QuoteSQLName("ID" & TargetDocName) & ", IDDoc, SourceIDFirst, SortNo" & vbCrLf & _
					"   , Name, Quantity, BaseQuantity, Amount, AmountBase, AmountRef, TaxAmount, TaxAmountBase, TaxAmountRef, UnitPrice, SourceDocNo, DocDate" & vbCrLf & _
					"   , Explanation, ArticleType, CompletionType, DeliveryDate, NetMass, CNQuantity, StatAmount, Country, AltQuantity, AltUnit, TSDCode" & vbCrLf & _
					"   , IDGRArticle, IDGRUnit, IDBRAccount, IDDRStore, IDGRTax, IDGRArticleCat, IDWorker, IDGRBarCode, IDGRCompany" & vbCrLf & _
					Replace(AddValues, ", R.", ", ") & ")" & vbCrLf & _
					"select case when R.IDGDDraft is null then NULL else " & TargetID & " end, " & TargetID & ", isnull(R.IDFirst, R.ID), R.SortNo" & vbCrLf & _
					"   , R.Name, R.Quantity, R.BaseQuantity, R.Amount, R.AmountBase, R.AmountRef, R.TaxAmount, R.TaxAmountBase, R.TaxAmountRef, R.UnitPrice, R.SourceDocNo, R.DocDate" & vbCrLf & _
					"   , R.Explanation, R.ArticleType, R.CompletionType, R.DeliveryDate, R.NetMass, R.CNQuantity, R.StatAmount, R.Country, R.AltQuantity, R.AltUnit, R.TSDCode" & vbCrLf & _
					"   , R.IDGRArticle, R.IDGRUnit, R.IDBRAccount, R.IDDRStore, R.IDGRTax, R.IDGRArticleCat, R.IDWorker, R.IDGRBarCode, R.IDGRCompany" & vbCrLf & _
					AddValues & vbCrLf & "from GDDraftRow R" & vbCrLf & "where R.IDGDDraft=" & CStr(rs.Field("ID")), SQLExecuteEnum.sqlExec)
450:				End If

451:				If TargetDocName = "GDDPurchase" Then
452:					mSAFConnect.ExecuteSQL("update R" & vbCrLf & "set IDFirst=R2.ID" & vbCrLf & _
					"from GDDraftRow R inner join GDDraftRow R2 on R.SourceIDFirst=R2.SourceIDFirst" & vbCrLf & _
					"where R.IDDoc=" & TargetID & " and R.IDGDDraft is null and R2.IDGDDraft=" & TargetID, SQLExecuteEnum.sqlExec)
453:				Else
454:					mSAFConnect.ExecuteSQL("update R" & vbCrLf & "set IDFirst=R2.ID" & vbCrLf & _
					"from " & QuoteSQLName(TargetDocName & "Row") & " R inner join " & QuoteSQLName(TargetDocName & "Row") & " R2 on R.SourceIDFirst=R2.SourceIDFirst" & vbCrLf & _
					"where R.IDDoc=" & TargetID & " and R." & QuoteSQLName("ID" & TargetDocName) & " is null and R2." & QuoteSQLName("ID" & TargetDocName) & "=" & TargetID, SQLExecuteEnum.sqlExec)
455:				End If

456:				.Execute("EnableLogging")

457:				p = oPS.newISAFParams
458:				ParamsValue(p, "ID", "1") = TargetID
459:				ParamsValue(p, "IsCreated") = True
460:				ParamsValue(p, "CreatedBy" & PrevDocName) = True
461:				.Execute("AfterUpdate", p)

462:				If mSAFConnect.GetAudit(0, "Document", TargetDocName, 0, 8) = 8 Then
463:					mSAFConnect.WriteLog(LogActionEnum.logAuditAction, TargetDocName, TargetID, TargetDocName & " Created/Updated (from: " & PrevDocName & ")", .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate))
464:				End If

465:				ParamsValue(pParams, "TargetID", CStr(ParamsCount(pParams, "TargetID") + 1)) = TargetID
466:			End With

467:			If TargetDocName = "GDDPurchase" Then
468:			ElseIf TargetDocName = "PDOrder" Then
469:				mSAFConnect.ExecuteSQL("update L_GDDraft set IDCreatedDoc1=" & TargetID & " where IDRef=" & CStr(rs.Field("ID")), SQLExecuteEnum.sqlUpdRef)
470:			Else
471:				mSAFConnect.ExecuteSQL("update L_GDDraft set IDCreatedDoc2=" & TargetID & " where IDRef=" & CStr(rs.Field("ID")), SQLExecuteEnum.sqlUpdRef)
472:			End If

473:			rs.NextRec()
474:		Loop
475:		rs = Nothing

476:		If CallBack IsNot Nothing Then
477:			CallBack.Notify(1001, enuSAFNotifies.txnProgress)
478:			CallBack.Notify(1001, enuSAFNotifies.txnProgress)
479:		End If

480:		ParamsValue(pParams, "ReturnID") = TargetID
481:		Done = True

' Execution reaches this label both on success, by falling through, and on failure. Done and
' sError tell the two apart. The unlock and the buffer-table drop below run in either case.
err_:
482:		Statement = Erl()
483:		Description = Err.Description

		' Cleanup must run to the end even if UnLock or the drop fails. This statement clears Err,
		' which is why Statement and Description are read before it. UnLock receives only
		' IDSAFUser, not the source IDs.
		On Error Resume Next

484:		p = oPS.newISAFParams
485:		ParamsValue(p, "IDSAFUser") = UserID
486:		mSAFConnect.Execute("UnLock", p)
487:		p = Nothing

488:		If DocLocked Then
489:			sError = sError & oPS.Translate("Err_DocumentLocked")
490:		End If

491:		If Trim(BufferTable) <> "" Then
492:			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & BufferTable & "', N'U') IS NOT NULL DROP TABLE " & BufferTable, SQLExecuteEnum.sqlExec)
493:		End If

494:		If Done = False And sError = "" Then
495:			If TargetID <> 0 Then
496:				mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & TargetID)
497:			End If
498:			sError = oPS.Translate("Err_CreateDoc") & " (" & Statement & ")" & vbCrLf & Description
499:		End If
500:		rsTarget = Nothing
' The receipt-to-purchase path jumps here directly after the stored procedure. It takes no locks
' and leaves BufferTable empty, so skipping err_ leaves nothing to unlock or drop.
Exit_:
501:		If CallBack IsNot Nothing Then
502:			CallBack.Notify(1001, enuSAFNotifies.txnProgress)
503:			If sError <> "" Then
504:				CallBack.MsgBox(1001, sError, SAFMsgBoxStyle.msbOKOnly)
505:			End If
506:			CallBack.Notify(1001, enuSAFNotifies.txnComplete)
507:		End If
	End Function

	''' <summary>
	''' Wraps a name in square brackets and doubles any "]" inside, so "A]B" becomes "[A]]B]" and is
	''' read as one identifier. It is used for the source, target and target-row table names and for
	''' the row link column.
	''' </summary>
	Private Shared Function QuoteSQLName(ByVal Name As String) As String
		Return "[" & Replace(Name, "]", "]]") & "]"
	End Function

End Class
