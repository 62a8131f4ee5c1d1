Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class CreateDocFunc
    Implements ISAFCallback

    ''' <summary>
    ''' Builds booking orders (BDBookingO) from the source documents listed under the ID entries of
    ''' pParams and reports through pParams rather than a return value: TargetID(1..n) holds each
    ''' created or refilled booking order, ReturnID the first ID entry, and FailedMessage the error
    ''' text shown to the user. The work runs in phases: lock the sources and stage GDocRel rows
    ''' under a random session number, ask for options, then create or refill one booking order per
    ''' staged source. The shared ErrHandler block then either keeps the session's relations or
    ''' deletes what the session created.
    ''' </summary>
    Public Function CreateBookingOrder(ByRef pParams As ISAFParams, ByRef SAFConnect As ISAFConnect)

        ' J is reused as a running counter: the relation SortNo and count of non-zero IDs in the
        ' lock loop, the account array index, the register number 1 to 5, and finally the TargetID
        ' index.
        Dim J, UserID As Integer
        ' Accounts and AccountsID are parallel arrays: Accounts(i) is the code offered in the
        ' dialog and AccountsID(i) its BRAccount ID; slot 0 is a blank code with ID 0, so an empty
        ' choice resolves to 0.
        Dim Accounts() As String
        Dim AccountsID() As Integer
        ' D_AccountID and IDC_Account stay 0 until a chosen code matches an array entry, and 0 in
        ' either stops the run before any document is made; otherwise they go into every inserted
        ' BDBookingORow as IDD_Account and IDC_Account.
        Dim D_AccountID As Integer
        Dim IDC_Account As Integer
        ' KeyCode first holds each source document ID from pParams and later the ID of each saved
        ' booking order.
        Dim KeyCode As Integer
        ' LastKeyCode is the last source that was locked; it is read only when OneSource is True,
        ' where it is the single source that supplies default accounts.
        Dim LastKeyCode As Integer
        ' JobNo tags every GDocRel row staged by this run as its SessionID; at the end the
        ' surviving rows are moved to SessionID 0, the value the refill cleanup deletes from.
        Dim JobNo As Integer
        ' tmpDate keeps Date's default value when no date is supplied, and everything below treats
        ' a value before 1900 as no date given; ODocDateValue from the caller seeds it and the
        ' dialog can replace it.
        Dim tmpDate As Date
        ' ToArchive is 1 only when the user has access bit 1024 on BDBookingO and the
        ' EnterDocument option is set; it is only passed on as the fourth argument of the period
        ' stored procedure.
        Dim ToArchive As Short
        ' Locked records that at least one Lock call failed, whether on a source or on a booking
        ' order being refilled; the handler then appends the locked-document message.
        Dim Locked As Boolean
        ' Err_ set to True tells the handler not to build the generic error text: the run
        ' succeeded, the user cancelled, or a message was already shown.
        Dim Err_ As Boolean
        Dim CloseConnection As Boolean
        ' ErrorString is the message for the user; whatever it holds when the handler ends is
        ' shown and copied to FailedMessage.
        Dim ErrorString As String = ""
        Dim ErrDescription As String = ""
        ' ErrLine receives Erl(), which reports the nearest numeric label before the failing
        ' statement, so the generic message names the step that failed.
        Dim ErrLine As Integer
        ' SourceDocName is concatenated into SQL as a table name, with Row appended for the row
        ' table, and stored as PrevDocName in GDocRel; for example PDInvoice reads the
        ' PDInvoiceRow rows whose IDPDInvoice equals the source ID.
        Dim SourceDocName As String = ""
        ' PeriodDocType names the target document type for access checks, user options, InitObject
        ' and audit logging.
        Dim PeriodDocType As String = ""
        ' RefilledTargets is a comma-prefixed list of existing booking order IDs being refilled,
        ' such as ",15,22", and Mid(…, 2) turns it into "15,22" for SQL IN lists. While it is
        ' non-empty, each save first deletes the committed relations that point at listed targets
        ' and the current order's old rows; on failure the handler spares the listed documents
        ' from deletion.
        Dim RefilledTargets As String
        ' AuditString gathers one line per linked source for the audit log; it is reset only once,
        ' before the main loop, so later log entries also carry the lines of earlier targets.
        Dim AuditString As String
        ' ISAFCallback is the caller's UI callback from the CallBack parameter; when it is
        ' Nothing, every notification, prompt, message box and the options dialog are skipped.
        Dim ISAFCallback As ISAFCallback = Nothing
        ' SAFParams is rebuilt for each lock, unlock and post-save call; UserOptions carries the
        ' dialog fields, and SPParams the stored procedure arguments and its output value.
        Dim SAFParams, UserOptions, SPParams As ISAFParams
        ' Each ID entry of pParams is read with an empty key to get its source document ID, and a
        ' zero ID is ignored entirely.
        Dim IDParams As ISAFParams
        Dim Server As ISAFServer
        ' Row walks the staged source documents, and Master is the booking order being created or
        ' refilled for the current Row.
        Dim Row, Master As ISAFObject
        Dim rSet As ISAFObject
        Dim Rowset As ISAFObject
        ' LockID is a fresh GUID passed as LockType on every Lock call, so the handler can release
        ' all of this run's locks with one UnLock.
        Dim LockID, D_Account_Value, C_Account_Value, DocNo, ArchiveFilter As String
        ' DocDateValue and SourceDocNoChoice hold the dialog's choice of "", Current or
        ' FromSourceDoc; Option Compare Text makes the later comparisons with "FROMSOURCEDOC"
        ' case-insensitive.
        Dim DocDateValue, SourceDocNoChoice As String
        ' A PeriodCount_Value above 1 hands the saved booking order to the
        ' BDBookingO_CreatePeriods procedure together with PeriodDate_value; 0 or 1 runs
        ' AfterUpdate instead.
        Dim PeriodCount_Value, PeriodDate_value As Integer
        ' OneSource is True when at most one non-zero ID was given, and with zero IDs as well. It
        ' decides whether a problem aborts the whole run or only skips the failing source, so a
        ' single source that cannot be locked stops the run at once.
        Dim OneSource As Boolean = False
        ' True when the user lacks access bit 4 on BDBookingO; sources that already have a booking
        ' order are then skipped with Err_DisableChange instead of being refilled.
        Dim RecreateIsLocked As Boolean = False

        ' Setup keeps SAFConnect in the class field mSAFConnect, reads SourceDoc and the optional
        ' CallBack, and derives RecreateIsLocked and ToArchive from access checks before anything
        ' is locked.
        RefilledTargets = ""
        ' Every statement below carries a numeric label so Erl() in the handler can report where a
        ' failure happened; success, cancellation and errors all end in the ErrHandler block.
        On Error GoTo ErrHandler
1:          mSAFConnect = SAFConnect
2:          SourceDocName = SAFServFunctions.ParamsValue(pParams, "SourceDoc")
3:          PeriodDocType = "BDBookingO"
4:          UserID = mSAFConnect.UserID
5:          Server = mSAFConnect.Parent
6:          RecreateIsLocked = (4 <> mSAFConnect.GetAccess(UserID, "Document", PeriodDocType, 0, 4, ""))
7:          If pParams.Exists("CallBack") Then
8:              ISAFCallback = SAFServFunctions.ParamsValue(pParams, "CallBack")
9:          End If
10:         If mSAFConnect.GetAccess(UserID, "DOCUMENT", "BDBookingO", 0, 1024, "") <> 0 Then
11:             If CInt(mSAFConnect.GetUserOption(UserID, "GDocument", "EnterDocument", 0, False)) <> 0 Then
12:                 ToArchive = 1
13:             End If
14:         End If
        ' JobNo is a random number from 1 to 1,000,000,000, which fits in Integer. Each non-zero
        ' source ID is then locked under LockID, and a failed lock only sets Locked. A locked
        ' source gets a staged GDocRel row. With no existing booking order it is a plain row. With
        ' exactly one, the user may decline, and a reply of 7 ends the run silently; otherwise the
        ' row records PrevCreated 1 and the existing target ID. With two or more, the run aborts
        ' with Err_RecreateMultipleDoc.
        LockID = ""
        'Create random number
15:         Randomize()
16:         JobNo = Format(Int(1000000000 * Rnd() + 1), "000000000")
        ' Create the lock session id for the booking order creation.
17:         LockID = Guid.NewGuid().ToString()
18:         SAFParams = Server.newISAFParams()
19:         If Not ISAFCallback Is Nothing Then
20:             ISAFCallback.Notify(1001, 2, "", 12)
21:             ISAFCallback.Notify(1001, 3, "", Nothing)
22:         End If
23:         J = 1
24:         For Each IDParams In SAFServFunctions.ParamsObject(pParams, "ID")
25:             KeyCode = SAFServFunctions.ParamsValue(IDParams, "")
26:             If KeyCode <> 0 Then
                'Lock document
27:                 SAFServFunctions.ParamsValue(SAFParams, "ID", "1") = KeyCode
28:                 SAFServFunctions.ParamsValue(SAFParams, "SAFType") = "GDocument"
29:                 SAFServFunctions.ParamsValue(SAFParams, "LockType") = LockID
30:                 If Not CBool(mSAFConnect.Execute("Lock", SAFParams)) Then
                    'Document is locked
31:                     Locked = True
32:                 Else
33:                     LastKeyCode = KeyCode
34:                     rSet = Server.InitObject("SELECT COUNT(REL.ID) AS C, MAX(REL.IDNextDoc) AS IDNextDoc" & vbCrLf &
                     "FROM GDocRel REL with (nolock) INNER JOIN L_BDBookingO L with (nolock) ON L.IDRef=REL.IDNextDoc" & vbCrLf &
                     "WHERE REL.IDPrevDoc=" & KeyCode & " AND REL.PrevDocName=N'" & Replace(SourceDocName, "'", "''") & "' AND REL.NextDocName=N'BDBookingO'", "", "", "", 9)

35:                     If CInt(rSet.Field("C")) = 0 Then
36:                         mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevDocName, NextDocName)" & vbCrLf &
                         "VALUES (" & JobNo & ", " & KeyCode & ", " & J & ", N'" & Replace(SourceDocName, "'", "''") & "', N'BDBookingO')", 1)
37:                     ElseIf CInt(rSet.Field("C")) < 2 Then
38:                         If Not ISAFCallback Is Nothing Then
39:                             If ISAFCallback.MsgBox(mSAFConnect.UserID, Server.Translate("Mes_ExistsBDBookingO", 2, 1), 4, "", "", 0) = 7 Then
40:                                 ErrorString = ""
41:                                 Err_ = True
42:                                 GoTo ErrHandler
43:                             End If
44:                         End If
45:                         mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevCreated, PrevTargetID, PrevDocName, NextDocName)" & vbCrLf &
                             "VALUES (" & JobNo & ", " & KeyCode & ", " & J & ", 1, " & CStr(rSet.Field("IDNextDoc")) & ", N'" & Replace(SourceDocName, "'", "''") & "', N'BDBookingO')", 1)
46:                     Else
47:                         ErrorString = Server.Translate("Err_RecreateMultipleDoc", 2, 1)
48:                         GoTo ErrHandler
49:                     End If
50:                     rSet.Attributes(-93) = True
51:                     rSet = Nothing
52:                 End If 'Locking succeed
53:                 J = J + 1
54:             End If
55:         Next
56:         SAFParams = Nothing
57:         If J < 3 Then
58:             OneSource = True
59:         End If

60:         If Locked And OneSource Then
61:             GoTo ErrHandler
62:         End If
63:         If Not ISAFCallback Is Nothing Then
64:             If Not ISAFCallback.Notify(1001, 3, "", Nothing) Then
65:                 Err_ = True
66:                 GoTo ErrHandler
67:             End If
68:         End If
        ' OwnerCompanyID comes from the Owner option and becomes both partner and company of each
        ' booking order header. DocType and DocSeries come from the user's BDBookingO options
        ' after the dialog, and each must be non-zero or the run stops before anything is created.
        Dim OwnerCompanyID, DocSeries, DocType As Integer
        ' The dialog runs only with a callback and without NoUI; it offers the date and number
        ' choices, both account lists with their defaults preselected, and the period count and
        ' date, and a cancelled dialog ends the run with no error text. An empty DocDateValue
        ' means no choice was made, so the date comes from tmpDate when one was given, else today.
        DocDateValue = ""
        ' Account codes are resolved to IDs by a linear scan of Accounts. Under Option Compare
        ' Text the match ignores case, and a later duplicate code overwrites an earlier one. An
        ' empty code matches slot 0 and yields ID 0, so both accounts must end up chosen.
        D_Account_Value = ""
        ' Both codes start empty. With one source, the first row of its purchase or sales invoice
        ' rows presets one of them: the debit account for an SDInvoice, otherwise the credit
        ' account. The other has to come from the dialog.
        C_Account_Value = ""
        SourceDocNoChoice = ""
        ' DocNo is read from the dialog only when exactly one ID entry was passed, and is used as
        ' SourceDocNo only while the Sourcedocno choice is left empty; without a dialog the new
        ' order's SourceDocNo is blank.
        DocNo = ""
        ' ArchiveFilter stays empty unless the ShowArchiveRegisters option is off, in which case
        ' accounts with RECORD_STATE 'A' are left out of the list.
        ArchiveFilter = ""
69:         If Not CBool(mSAFConnect.GetUserOption(UserID, "GDocument", "ShowArchiveRegisters", 0, False)) Then
70:             ArchiveFilter = " AND RECORD_STATE<>'A'"
71:         End If

72:         OwnerCompanyID = CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False))
73:         UserOptions = Server.newISAFParams()
74:         If IsDate(SAFServFunctions.ParamsValue(pParams, "ODocDateValue")) Then
75:             tmpDate = SAFServFunctions.ParamsValue(pParams, "ODocDateValue")
76:         End If

77:         rSet = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM BRAccount where 1=1 " & ArchiveFilter & " ORDER BY Code", "", "", "", 9)

78:         J = 1
79:         With rSet
80:             If OneSource Then
                'Default accounts from the source document
81:                 Rowset = mSAFConnect.Parent.InitObject("select D.RefType, A.ID, A.Code" & vbCrLf &
             "from GDocument D with (nolock)" & vbCrLf &
             "   left join (select IDDoc, min(ID) as ID from PDInvoiceRow with (nolock) group by IDDoc) R1 on D.ID=R1.IDDoc" & vbCrLf &
             "   left join PDInvoiceRow R with (nolock) on R.ID=R1.ID" & vbCrLf &
             "   left join (select IDDoc, min(ID) as ID from SDInvoiceRow with (nolock) group by IDDoc) R21 on D.ID=R21.IDDoc" & vbCrLf &
             "   left join SDInvoiceRow R2 with (nolock) on R2.ID=R21.ID" & vbCrLf &
             "   left join BRAccount A with (nolock) on A.ID=isnull(R.IDBRAccount,R2.IDBRAccount)" & vbCrLf &
             "where D.ID=" & LastKeyCode, "", "", "", 1)
82:                 If Not Rowset.EOF Then
83:                     If CStr(Rowset.Field("RefType")) = "SDInvoice" Then
84:                         D_Account_Value = Rowset.Field("Code")
85:                     Else
86:                         C_Account_Value = Rowset.Field("Code")
87:                     End If
88:                 End If
89:                 Rowset.Attributes(-93) = True
90:                 Rowset = Nothing
91:             End If

92:             ReDim Accounts(.Count)
93:             ReDim AccountsID(.Count)
94:             Accounts(0) = ""
95:             AccountsID(0) = 0
96:             Do Until .EOF
97:                 Accounts(J) = .Field("Code")
98:                 AccountsID(J) = .Field("ID")
99:                 J = J + 1
100:                .NextRec()
101:            Loop
102:        End With
103:        rSet.Attributes(-93) = True
104:        rSet = Nothing
105:        If Not ISAFCallback Is Nothing And Not CBool(SAFServFunctions.ParamsValue(pParams, "NoUI")) Then
106:            SAFServFunctions.ParamsValue(UserOptions, "DocDate") = New Object() {"", "Current", "FromSourceDoc"}
107:            SAFServFunctions.ParamsValue(UserOptions, "DocDate", "DefaultValue") = "FromSourceDoc"
108:            SAFServFunctions.ParamsValue(UserOptions, "DocDate", "Translate") = True
109:            SAFServFunctions.ParamsValue(UserOptions, "DocDate", "SelectOnly") = True
110:            SAFServFunctions.ParamsValue(UserOptions, "DocDateValue") = If(tmpDate < #1/1/1900#, "", CObj(tmpDate))
111:            SAFServFunctions.ParamsValue(UserOptions, "DocDateValue", "DateFormat") = True
            'SourceDocno
112:            SAFServFunctions.ParamsValue(UserOptions, "Sourcedocno") = New Object() {"", "Current", "FromSourceDoc"}
113:            SAFServFunctions.ParamsValue(UserOptions, "Sourcedocno", "Translate") = True
114:            SAFServFunctions.ParamsValue(UserOptions, "Sourcedocno", "DefaultValue") = "Current"
115:            SAFServFunctions.ParamsValue(UserOptions, "Sourcedocno", "SelectOnly") = True
116:            SAFServFunctions.ParamsValue(UserOptions, "DocNoValue") = ""
117:            SAFServFunctions.ParamsValue(UserOptions, "DocNoValue", "DefaultValue") = ""
118:            SAFServFunctions.ParamsValue(UserOptions, "D_Account") = Accounts
119:            SAFServFunctions.ParamsValue(UserOptions, "D_Account", "DefaultValue") = D_Account_Value
120:            SAFServFunctions.ParamsValue(UserOptions, "D_Account", "SelectOnly") = True
121:            SAFServFunctions.ParamsValue(UserOptions, "C_Account") = Accounts
122:            SAFServFunctions.ParamsValue(UserOptions, "C_Account", "DefaultValue") = C_Account_Value
123:            SAFServFunctions.ParamsValue(UserOptions, "C_Account", "SelectOnly") = True
124:            SAFServFunctions.ParamsValue(UserOptions, "PeriodCount") = ""
125:            SAFServFunctions.ParamsValue(UserOptions, "PeriodCount", "DefaultValue") = 0
126:            SAFServFunctions.ParamsValue(UserOptions, "PeriodDate") = ""
127:            SAFServFunctions.ParamsValue(UserOptions, "PeriodDate", "DefaultValue") = 1
128:            SAFServFunctions.ParamsValue(UserOptions, "Callback") = Me
129:            If ISAFCallback.InputBox(1001, UserOptions, 1, "") Then
130:                If IsDate(SAFServFunctions.ParamsValue(UserOptions, "DocDateValue")) Then
131:                    tmpDate = SAFServFunctions.ParamsValue(UserOptions, "DocDateValue")
132:                End If
133:                DocDateValue = UCase(CStr(SAFServFunctions.ParamsValue(UserOptions, "DocDate")))
134:                SourceDocNoChoice = SAFServFunctions.ParamsValue(UserOptions, "Sourcedocno")
135:                If SAFServFunctions.ParamsCount(pParams, "ID") = 1 Then
136:                    DocNo = Trim(SAFServFunctions.ParamsValue(UserOptions, "DocNoValue"))
137:                End If
138:                D_Account_Value = SAFServFunctions.ParamsValue(UserOptions, "D_Account")
139:                C_Account_Value = SAFServFunctions.ParamsValue(UserOptions, "C_Account")
140:                If IsNumeric(SAFServFunctions.ParamsValue(UserOptions, "PeriodCount")) Then
141:                    PeriodCount_Value = SAFServFunctions.ParamsValue(UserOptions, "PeriodCount")
142:                End If
143:                If IsNumeric(SAFServFunctions.ParamsValue(UserOptions, "PeriodDate")) Then
144:                    PeriodDate_value = SAFServFunctions.ParamsValue(UserOptions, "PeriodDate")
145:                End If
146:            Else
147:                Err_ = True
148:                GoTo ErrHandler
149:            End If
150:        End If

151:        For J = 0 To UBound(Accounts)
152:            If D_Account_Value = Accounts(J) Then
153:                D_AccountID = AccountsID(J)
154:            End If
155:            If C_Account_Value = Accounts(J) Then
156:                IDC_Account = AccountsID(J)
157:            End If
158:        Next

159:        If D_AccountID = 0 Or IDC_Account = 0 Then
160:            ErrorString = Server.Translate("D_Account", 2, 1) & "/" & Server.Translate("C_Account", 2, 1) & Server.Translate("Err_MustHaveAValue", 2, 1)
161:            GoTo ErrHandler
162:        End If
163:        DocType = CInt(mSAFConnect.GetUserOption(UserID, PeriodDocType, "GRDocType", 0, False))
164:        DocSeries = CInt(mSAFConnect.GetUserOption(UserID, PeriodDocType, "GRDocSeries", 0, False))
165:        If DocType = 0 Then
166:            ErrorString = Server.Translate(PeriodDocType, 2, 1) & " - " & Server.Translate("Err_DocTypeMissing", 2, 1)
167:            GoTo ErrHandler
168:        ElseIf DocSeries = 0 Then
169:            ErrorString = Server.Translate(PeriodDocType, 2, 1) & " - " & Server.Translate("Err_DocSeriesMissing", 2, 1)
170:            GoTo ErrHandler
171:        End If

        ' SelectFieldList adds columns to the Row query. For the dates, an empty choice with a
        ' supplied date writes that date as a literal for both DocDate and DealDate, FromSourceDoc
        ' copies the source's dates, and any other choice uses today. SourceDocNo is the typed
        ' number, the source's number or empty. Each register column is copied only when its
        ' UseRegister option is on and is otherwise selected as NULL under the same alias, so
        ' every Row.Field read in the main loop finds a column.
        Dim SelectFieldList As String = ""
172:        If DocDateValue = "" And tmpDate > #1/1/1900# Then
173:            SelectFieldList = SelectFieldList + ", " + SAFServFunctions.SQLDate(tmpDate, False, True) + " AS DocDate, " + SAFServFunctions.SQLDate(tmpDate, False, True) + " AS DealDate"
174:        ElseIf DocDateValue = "FROMSOURCEDOC" Then
175:            SelectFieldList = SelectFieldList + ", D.DocDate, D.DealDate"
176:        Else
177:            SelectFieldList = SelectFieldList + ", " + SAFServFunctions.SQLDate(Today, False, True) + " AS DocDate, " + SAFServFunctions.SQLDate(Today, False, True) + " AS DealDate"
178:        End If
179:        If DocNo <> "" And SourceDocNoChoice = "" Then
180:            SelectFieldList = SelectFieldList + ", N'" + Replace(DocNo, "'", "''") + "' AS SourceDocNo"
181:        ElseIf SourceDocNoChoice = "FROMSOURCEDOC" Then
182:            SelectFieldList = SelectFieldList + ", D.SourceDocNo"
183:        Else
184:            SelectFieldList = SelectFieldList + ", N'' AS SourceDocNo"
185:        End If
186:        If CBool(mSAFConnect.GetOption(UserID, "UseRegister", "GRProject", 0, False)) Then
187:            SelectFieldList = SelectFieldList + ", D.IDGRProject"
188:        Else
189:            SelectFieldList = SelectFieldList + ", NULL AS IDGRProject"
190:        End If
191:        If CBool(mSAFConnect.GetOption(UserID, "UseRegister", "GRDepartment", 0, False)) Then
192:            SelectFieldList = SelectFieldList + ", D.IDGRDepartment"
193:        Else
194:            SelectFieldList = SelectFieldList + ", NULL AS IDGRDepartment"
195:        End If
196:        For J = 1 To 5
197:            If CBool(mSAFConnect.GetOption(UserID, "UseRegister", "GARegister" & J, 0, False)) Then
198:                SelectFieldList = SelectFieldList & ", D.IDGARegister" & J
199:            Else
200:                SelectFieldList = SelectFieldList & ", NULL AS IDGARegister" & J
201:            End If
202:            If CBool(mSAFConnect.GetOption(UserID, "UseRegister", "GBRegister" & J, 0, False)) Then
203:                SelectFieldList = SelectFieldList & ", D.IDGBRegister" & J
204:            Else
205:                SelectFieldList = SelectFieldList & ", NULL AS IDGBRegister" & J
206:            End If
207:        Next

208:        Row = Server.InitObject("select D.ID, REL.PrevCreated, REL.PrevTargetID, D.IDPartner, D.IDGRCurrency, D.ExchangeRate, D.ExchangeRateRef" & vbCrLf &
             vbTab & ", D.Description, D.Explanation, D.IsCertified, D.IDDRStore, D.IDWorker" & vbCrLf &
             SelectFieldList & vbCrLf &
             "from " & SourceDocName & " D inner join GDocRel REL with (nolock) on D.ID=REL.IDPrevDoc" & vbCrLf &
             "where REL.SessionID=" & JobNo & vbCrLf &
             "order by D.ID", "", "", "", 9)

209:        If Row.EOF Then
210:            GoTo ErrHandler
211:        End If

212:        If Not ISAFCallback Is Nothing Then
213:            If Not ISAFCallback.Notify(1001, 3, "", Nothing) Then
214:                Err_ = True
215:                GoTo ErrHandler
216:            End If
217:            ISAFCallback.Notify(1001, 3, "", Nothing)
218:        End If

        ' For each staged source in ID order, a booking order is either created (PrevCreated 0) or
        ' relocked and reloaded (PrevCreated 1). Its header takes the owner company, the source's
        ' fields and the chosen dates, number and registers. Once it is saved, the staged relation
        ' gets IDNextDoc. Rows are rebuilt by summing the source rows per dimension set, with the
        ' chosen accounts and the source's IDPartner as both companies. Then the target is
        ' unlocked, currency and period or AfterUpdate processing run, and an audit entry lists
        ' the linked sources. J restarts at 1 to number the TargetID entries.
        AuditString = "" : J = 1
        'Create prev doc - next doc relations
219:        Do Until Row.EOF
220:            If CDate(Row.Field("DocDate")) < #1/1/1900# Then
221:                ErrorString = Server.Translate("Err_CreateDoc", 2, 1) & vbCrLf & Server.Translate("Err_DocDateMissing", 2, 1)
222:                GoTo ErrHandler
223:            End If
224:            If CInt(Row.Field("PrevCreated")) = 0 Then
225:                Master = Server.InitObject(PeriodDocType, "", "0=1", "", 4)
226:                Master.AddNew()
227:            ElseIf CInt(Row.Field("PrevCreated")) = 1 Then
228:                If RecreateIsLocked Then
229:                    If InStr(1, ErrorString, Server.Translate("Err_DisableChange", 2, 1)) = 0 Then
230:                        ErrorString = Server.Translate("Err_DisableChange", 2, 1)
231:                    End If
232:                    GoTo ErrHandler_2
233:                End If

                ' Check that the document is not locked
234:                SAFParams = Server.newISAFParams()
235:                SAFServFunctions.ParamsValue(SAFParams, "ID", "1") = Row.Field("PrevTargetID")
236:                SAFServFunctions.ParamsValue(SAFParams, "SAFType") = "GDocument"
237:                SAFServFunctions.ParamsValue(SAFParams, "LockType") = LockID
238:                If Not CBool(mSAFConnect.Execute("Lock", SAFParams)) Then
239:                    Locked = True
240:                    GoTo ErrHandler_2
241:                End If
242:                SAFParams = Nothing

243:                Master = Server.InitObject(PeriodDocType, "", "ID = " & CStr(Row.Field("PrevTargetID")), "", 4)

244:                If CBool(Master.Field("ISCertified")) And OneSource Then
245:                    If Not ISAFCallback Is Nothing Then
246:                        ISAFCallback.MsgBox(mSAFConnect.UserID, Server.Translate("Mes_NoRecreate_IsCertified", 2, 1), 48, "", "", 0)
247:                        ErrorString = ""
248:                        Err_ = True
                        ' With a callback, a certified target in a single-source run is reported
                        ' in a message box, and the whole run stops without a second message.
                        GoTo ErrHandler
249:                    End If
                ElseIf CBool(Master.Field("ISCertified")) Then
                    ' In a multi-source run a certified target only skips this source; the message
                    ' is kept and shown when the run ends.
                    ErrorString = Server.Translate("Mes_NoRecreate_IsCertified", 2, 1)
                    ' Jumping to ErrHandler_2 leaves this source's staged relation without
                    ' IDNextDoc, so the cleanup after the loop deletes it.
                    GoTo ErrHandler_2
250:                End If

251:                RefilledTargets = RefilledTargets & "," & CStr(Row.Field("PrevTargetID"))
252:            Else
253:                If OneSource Then
254:                    ErrorString = Server.Translate("Err_CombinedTarget", 2, 1)
255:                    GoTo ErrHandler
256:                Else
257:                    GoTo ErrHandler_2
258:                End If
259:            End If

260:            With Master
261:                .Execute("DisableLogging", Nothing, 0)
262:                .Field("IDPartner") = OwnerCompanyID
263:                .Field("IDGRCompany") = OwnerCompanyID
264:                .Field("IDSourceDoc") = Row.Field("ID")
265:                .Field("DocDate") = Row.Field("DocDate")
266:                .Field("DealDate") = Row.Field("DealDate")
267:                .Field("Sourcedocno") = Row.Field("Sourcedocno")
268:                .Field("IDEREmployee") = SAFServFunctions.GetEmployeeID(mSAFConnect)
269:                .Field("IDSAFUser") = UserID
270:                .Field("IDGRDocType") = DocType
271:                .Field("IDGRDocSeries") = DocSeries
272:                .Field("IDGRCurrency") = Row.Field("IDGRCurrency")
273:                .Field("ExchangeRate") = Row.Field("ExchangeRate")
274:                .Field("ExchangeRateRef") = Row.Field("ExchangeRateRef")
275:                .Field("Description") = Row.Field("Description")
276:                .Field("Explanation") = Row.Field("Explanation")
277:                .Field("IDGRProject") = Row.Field("IDGRProject")
278:                .Field("IDGRDepartment") = Row.Field("IDGRDepartment")
279:                .Field("IDGARegister1") = Row.Field("IDGARegister1")
280:                .Field("IDGARegister2") = Row.Field("IDGARegister2")
281:                .Field("IDGARegister3") = Row.Field("IDGARegister3")
282:                .Field("IDGARegister4") = Row.Field("IDGARegister4")
283:                .Field("IDGARegister5") = Row.Field("IDGARegister5")
284:                .Field("IDGBRegister1") = Row.Field("IDGBRegister1")
285:                .Field("IDGBRegister2") = Row.Field("IDGBRegister2")
286:                .Field("IDGBRegister3") = Row.Field("IDGBRegister3")
287:                .Field("IDGBRegister4") = Row.Field("IDGBRegister4")
288:                .Field("IDGBRegister5") = Row.Field("IDGBRegister5")

289:                .Update()

290:                If Not .IsValid Then
291:                    ErrorString = Server.Translate("Err_CreateDoc", 2, 1) & vbCrLf & CStr(.Attributes(37))
292:                    .Execute("EnableLogging", Nothing, 0)
293:                    GoTo ErrHandler
294:                End If

295:                KeyCode = .Field("ID")

296:                mSAFConnect.ExecuteSQL("update GDocRel set IDNextDoc=" & KeyCode & " where SessionID=" & JobNo & " and IDPrevDoc=" & CStr(Row.Field("ID")), 5)

297:                If RefilledTargets <> "" Then
298:                    mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE IDNextDoc IN (" & Mid(RefilledTargets, 2) & ") AND SessionID=0", 1)
299:                    mSAFConnect.ExecuteSQL("DELETE FROM BDBookingORow WHERE IDBDBookingO=" & KeyCode, 5)
300:                End If

                'Insert the booking order rows, summing the rows of the source document
301:                mSAFConnect.ExecuteSQL("insert into BDBookingORow (IDBDBookingO, Amount, IDD_Account, IDC_Account, IDD_GRCompany, IDC_GRCompany, IDD_GRProject, IDC_GRProject, IDD_GRDepartment, IDC_GRDepartment, IDD_DRStore, IDC_DRStore, IDWorker, IDGRArticle" & vbCrLf &
                 vbTab & ", IDD_GARegister1, IDC_GARegister1, IDD_GARegister2, IDC_GARegister2, IDD_GARegister3, IDC_GARegister3, IDD_GARegister4, IDC_GARegister4, IDD_GARegister5, IDC_GARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbCrLf &
                 "select " & KeyCode & ", sum(R.Amount), " & D_AccountID & ", " & IDC_Account & ", " & CStr(Row.Field("IDPartner")) & ", " & CStr(Row.Field("IDPartner")) & vbCrLf &
                 vbTab & ", R.IDGRProject, R.IDGRProject, R.IDGRDepartment, R.IDGRDepartment, R.IDDRStore, R.IDDRStore, R.IDWorker, R.IDGRArticle" & vbCrLf &
                 vbTab & ", R.IDGARegister1, R.IDGARegister1, R.IDGARegister2, R.IDGARegister2, R.IDGARegister3, R.IDGARegister3, R.IDGARegister4, R.IDGARegister4, R.IDGARegister5, R.IDGARegister5" & vbCrLf &
                 vbTab & ", R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf &
                 "from " & SourceDocName & "Row R with (nolock)" & vbCrLf &
                 "where R.ID" & SourceDocName & "=" & CStr(Row.Field("ID")) & vbCrLf &
                 "group by R.IDGRProject, R.IDGRProject, R.IDGRDepartment, R.IDGRDepartment, R.IDDRStore, R.IDDRStore, R.IDWorker, R.IDGRArticle" & vbCrLf &
                 vbTab & ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5", 5)

                'UnLock document
302:                SAFParams = Server.newISAFParams()
303:                SAFServFunctions.ParamsValue(SAFParams, "IDSAFUser") = UserID
304:                SAFServFunctions.ParamsValue(SAFParams, "LockType") = LockID
305:                SAFServFunctions.ParamsValue(SAFParams, "ID", "1") = .Field("ID")
306:                mSAFConnect.Execute("UnLock", SAFParams)
307:                SAFParams = Nothing

308:                .Execute("EnableLogging", Nothing, 0)
309:                SAFParams = Server.newISAFParams()
310:                SAFServFunctions.ParamsValue(SAFParams, "ID", "1") = .Field("ID")
311:                SAFServFunctions.ParamsValue(SAFParams, "IsCreated") = True
312:                SAFServFunctions.ParamsValue(SAFParams, "CreatedBy" & SourceDocName) = True

313:                If CInt(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0, False)) <> 0 Then
314:                    If CDate(.Field("DocDate")) >= DateTime.FromOADate(CDbl(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909, False))) And CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0 And CInt(.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)) Then
315:                        .Execute("ChangeCurrency", SAFParams, 0)
316:                    ElseIf CDate(.Field("DocDate")) >= DateTime.FromOADate(CDbl(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 40909, False))) And CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) = 0 And CInt(.Field("IDGRCurrency")) = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)) Then
317:                        SAFServFunctions.ParamsValue(SAFParams, "BaseToRef") = True
318:                        .Execute("ChangeCurrency", SAFParams, 0)
319:                    End If
320:                End If

321:                If PeriodCount_Value > 1 Then
322:                    SPParams = mSAFConnect.Parent.newISAFParams()
323:                    SAFServFunctions.ParamsValue(SPParams, "Name") = "BDBookingO_CreatePeriods"
324:                    SAFServFunctions.AddSPParams(SPParams, 1, 3, 1, .Field("ID"), 0)
325:                    SAFServFunctions.AddSPParams(SPParams, 2, 3, 1, PeriodCount_Value, 0)
326:                    SAFServFunctions.AddSPParams(SPParams, 3, 3, 1, PeriodDate_value, 0)
327:                    SAFServFunctions.AddSPParams(SPParams, 4, 3, 1, ToArchive, 0)
328:                    SAFServFunctions.AddSPParams(SPParams, 5, 3, 2, Nothing, 0)
329:                    mSAFConnect.Execute("ExecuteSP", SPParams)
330:                    If CInt(SAFServFunctions.ParamsValue(SPParams, "SPParams", 5, "Value")) > 0 Then
331:                        ErrorString = mSAFConnect.Parent.Translate("Err_CreateDoc", 2, 1)
332:                        GoTo ErrHandler
333:                    End If
334:                    SPParams = Nothing
335:                Else
336:                    .Execute("AfterUpdate", SAFParams, 0)
337:                End If

338:                Rowset = mSAFConnect.Parent.InitObject("select distinct D.ID, D.SourceDocNo, D.DocDate" & vbCrLf &
                 "from GDocRel REL with (nolock) inner join GDocument D with (nolock) on D.ID=REL.IDPrevDoc" & vbCrLf &
                 "where REL.SessionID=" & JobNo & " and REL.IDNextDoc=" & CStr(.Field("ID")), "", "", "", 1)

339:                Do Until Rowset.EOF
340:                    AuditString = AuditString & vbCrLf &
                    "  ID: " & CStr(Rowset.Field("ID")) &
                    "  SourceDocNo: " & CStr(Rowset.Field("SourceDocNo")) &
                    "  DocDate: " & CStr(Rowset.Field("DocDate"))
341:                    Rowset.NextRec()
342:                Loop
343:                Rowset.Attributes(-93) = True
344:                Rowset = Nothing

                ' Write to the audit log
345:                If mSAFConnect.GetAudit(0, "Document", PeriodDocType, 0, 8) = 8 Then
346:                    mSAFConnect.WriteLog(8192, PeriodDocType, CInt(.Field("ID")), PeriodDocType & " Created/Updated (from " & SourceDocName & AuditString & ")", CStr(.Field("SourceDocNo")), CInt(CDate(.Field("DocDate")).ToOADate()))
347:                End If

348:                SAFServFunctions.ParamsValue(pParams, "TargetID", J) = .Field("ID") : J = J + 1
349:            End With
' Skipped sources and completed ones both arrive here: Master is released and the next staged
' source is read.
ErrHandler_2:
350:            Master = Nothing
351:            Row.NextRec()
352:        Loop

353:        Row = Nothing

354:        If Not ISAFCallback Is Nothing Then
355:            If Not ISAFCallback.Notify(1001, 3, "", Nothing) Then
356:                Err_ = True
357:                GoTo ErrHandler
358:            End If
359:            ISAFCallback.Notify(1001, 3, "", Nothing)
360:            ISAFCallback.Notify(1001, 3, "", Nothing)
361:        End If

362:        SAFServFunctions.ParamsValue(pParams, "ReturnID") = SAFServFunctions.ParamsValue(pParams, "ID", "1")
363:        mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE (IDPrevDoc IS NULL OR IDNextDoc IS NULL) AND SessionID=" & JobNo, 1)
364:        mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & JobNo, 5)
365:        Err_ = True
' The success path also falls into this block with Err_ set, so the shared cleanup runs on every
' exit, and error number -2147220883 makes the raised description the user's message. A successful
' run has already moved its GDocRel rows to SessionID 0, so the session-scoped deletes below match
' nothing. After a failure they remove the booking orders created in this session (not refilled
' ones), BBooking rows of the session's targets when any were refilled, and incomplete relations;
' the rest move to SessionID 0.
ErrHandler:
366:        ErrLine = Erl()
367:        ErrDescription = Err.Description
368:        If Err.Number = -2147220883 Then
369:            ErrorString = Err.Description
370:        End If
        ' Cleanup runs under On Error Resume Next, so each step is tried even when an earlier one
        ' fails. One UnLock with only the user and LockID releases this run's locks. A lock
        ' failure appends Err_DocumentLocked; with several sources it first replaces any earlier
        ' text with Mes_EndCreatingDoc. With no message and Err_ unset, a generic Err_CreateDoc
        ' text with the Erl line and error description is built. When a callback exists, the
        ' message is shown and stored as FailedMessage(1).
        On Error Resume Next
371:        SAFParams = Server.newISAFParams()
372:        SAFServFunctions.ParamsValue(SAFParams, "IDSAFUser") = UserID
373:        SAFServFunctions.ParamsValue(SAFParams, "LockType") = LockID
374:        mSAFConnect.Execute("UnLock", SAFParams)
375:        SAFParams = Nothing
376:        If Locked Then
377:            If Not OneSource Then
378:                ErrorString = Server.Translate("Mes_EndCreatingDoc", 2, 1) & vbCrLf
379:            End If
380:            ErrorString += Server.Translate("Err_DocumentLocked", 2, 1)
381:        End If
382:        If CloseConnection Then mSAFConnect.Rollback()
383:        If Not Err_ And ErrorString = "" Then
384:            ErrorString = Server.Translate("Err_CreateDoc", 2, 1) & " (" & ErrLine & ")" & vbCrLf & ErrDescription
385:        End If

386:        If JobNo <> 0 Then
387:            If RefilledTargets <> "" Then
388:                mSAFConnect.ExecuteSQL("DELETE D FROM GDocument D" & vbCrLf &
            "WHERE EXISTS(SELECT * FROM GDocRel X with (nolock) WHERE X.IDNextDoc=D.ID AND X.SessionID=" & JobNo & ")" & vbCrLf &
            vbTab & "AND D.ID NOT IN(" & Mid(RefilledTargets, 2) & ")", 1)
389:                mSAFConnect.ExecuteSQL("DELETE B FROM BBooking B" & vbCrLf &
            "WHERE EXISTS(SELECT * FROM GDocRel X with (nolock) WHERE X.IDNextDoc=B.IDDoc AND X.SessionID=" & JobNo & ")", 1)
390:            Else
391:                mSAFConnect.ExecuteSQL("DELETE D FROM GDocument D" & vbCrLf &
                                 "WHERE EXISTS(SELECT * FROM GDocRel X with (nolock) WHERE X.IDNextDoc=D.ID AND X.SessionID=" & JobNo & ")", 1)
392:            End If
393:            mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE (IDPrevDoc IS NULL OR IDNextDoc IS NULL) AND SessionID=" & JobNo, 1)
394:            mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & JobNo, 5)
395:        End If
396:        Row = Nothing
397:        Master = Nothing
398:        UserOptions = Nothing
399:        If Not ISAFCallback Is Nothing Then
400:            ISAFCallback.Notify(1001, 3, "", Nothing)
401:            If ErrorString <> "" Then
402:                ISAFCallback.MsgBox(1001, ErrorString, 64, "", "", 0)
403:                SAFServFunctions.ParamsValue(pParams, "FailedMessage", "1") = ErrorString
404:            End If
405:            ISAFCallback.Notify(1001, 0, "", Nothing)
406:        End If
    End Function

End Class
