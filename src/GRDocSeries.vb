' Wraps a generic data object that the connection supplies and adapts it as a document-series
' record type. Nearly every ISAFObject member is passed straight to that inner object, while this
' class adds the field layout, validation, save-time defaults and three named commands. Setting
' SAFConnect creates the inner object and builds its field list, so almost every other member
' fails until that setter has run. IsValid and a failed Update store their message in a shared
' error string, which callers then read through the error-description attribute. Option Compare
' Text makes the plain string comparisons and the Select Case on command names case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<ProgId("GRDocSeries_NET.GRDocSeries"), ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Partial Public Class GRDocSeries
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection to the host. It is used for SQL, options, audit, logging, translation and
    ''' creating other objects.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner data object that holds the records. It is created once in the SAFConnect setter and
    ''' stays Nothing until then.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    Private mParent As SAFTypeLibNET.ISAFObject


    ''' <summary>
    ''' Last validation or uniqueness message. It is returned through Attributes(saAttribErrorDesc)
    ''' and stays set until it is overwritten.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in a fixed order: the inner object's own validity first, then an empty recordset,
    ''' then the Code value.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' When the inner object is already invalid, its own message is copied so that callers
            ' see the underlying reason.
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.saAttribErrorDesc))
                Return False
            End If
            ' With no current record there is nothing to check, so the object counts as valid.
            If mData.EOF Then
                Return True
            End If
            ' OrElse stops the check before CStr can run on a DBNull value. Under Option Compare
            ' Text, an empty string is the only value that equals "".
            If IsDBNull(mData("Code")) OrElse CStr(mData("Code")) = "" Then
                ' Builds the message from the translated field label followed by the translated
                ' "must have a value" text.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.saLangUsr, SAFLanguageEnum.saLangSys) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLangUsr, SAFLanguageEnum.saLangSys)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Fills in defaults, stamps the record and clears a flag bit, then checks uniqueness before it
    ''' commits. A uniqueness clash cancels the edit and returns False.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Dim sRez As String

        ' A zero EndNum is replaced by 99999. Any other value is kept.
        If CInt(mData("EndNum")) = 0 Then
            mData.Field("EndNum") = 99999
        End If
        ' An empty DXCode gets a generated value. A non-empty one is overwritten with Code only
        ' when the user option is on, and is otherwise left as typed.
        If CStr(mData("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        ' Time stamp in local time, set on every save.
        mData.Field("TS") = Now
        ' Clears the 256 bit and keeps all the others. For example, 260 Xor 256 = 4 and 260 And 4
        ' = 4. For 4, 4 Xor 256 = 260 and 4 And 260 = 4, so the value is unchanged.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' Runs after DXCode is filled, so a generated DXCode is included in the uniqueness check.
        ' A non-empty result is the error text.
        sRez = SAFServFunctions.CheckUniqueFields(mData)
        If sRez <> "" Then
            ' Discards the pending edits before the object is marked invalid, so the clashing
            ' values are not kept in the buffer.
            Call ISAFObject_CancelUpdate()
            ' The error text becomes this object's error description, which the host reads.
            mData.Attributes(ISAFObjectAttributeEnum.saAttribIsValid) = False
            mErrorDescription = sRez
            Return False
        End If

        ' A clean save returns whatever the inner Update returns.
        ISAFObject_Update = mData.Update
    End Function
    ''' <summary>
    ''' Rolls the per-series number counters forward for series that have no set period. Unless
    ''' NoEnumerate is set, it then asks GDocument to renumber documents from the old EndDate
    ''' onward. The function never sets a return value, so it returns Nothing.
    ''' </summary>
    Public Function ChangeFiscalYear(ByRef params As ISAFParams) As Object
        ' Any error jumps to the cleanup label and is raised again to the caller. Whatever
        ' updates already ran stay as they are, because nothing here undoes them.
        On Error GoTo Cleanup
        Dim oISAFObject As ISAFObject
        Dim oParams As ISAFParams

        Dim CallBack As ISAFCallback
        CallBack = Nothing

        ' An EndDate earlier than 1900 makes the call a no-op, with no SQL and no renumbering.
        If CDate(ParamsValue(params, "EndDate")) < #1/1/1900# Then
            Exit Function
        End If

        ' Inside one SQL UPDATE, the right-hand sides read the values from before the update.
        ' DLastNoPrev therefore gets the old DLastNoNow, and DLastNoNow becomes the highest
        ' GDocument DocNo in this series dated from BeginDate to EndDate. SDLastNoNext is not
        ' reset in this branch.
        If CBool(ParamsValue(params, "NoEnumerate")) Then
            mSAFConnect.ExecuteSQL("update S" & vbCrLf & _
                                    "set DLastNoPrev=S.DLastNoNow, SDLastNoPrev=S.SDLastNoNow, DLastNoNow=(select max(X.DocNo) from GDocument X " & _
                                    "where S.ID=X.IDGRDocSeries and X.DealDate between " & SQLDate(ParamsValue(params, "BeginDate"), False, True) & " and " & _
                                    SQLDate(ParamsValue(params, "EndDate"), False, True) & "), SDLastNoNow=S.SDLastNoNext" & vbCrLf & _
                                    "from GRDocSeries S" & vbCrLf & _
                                    "where NOT(year(S.BeginPeriod)>1900 OR year(S.EndPeriod)>1900)", SQLExecuteEnum.saSQLExecNoTransaction)
        Else
            ' Rotates both counter triples. For example, Prev 10, Now 20, Next 5 becomes Prev 20,
            ' Now 5, Next 0. The WHERE clause keeps only rows where neither BeginPeriod nor
            ' EndPeriod has a year above 1900.
            mSAFConnect.ExecuteSQL("UPDATE GRDocSeries " & _
                                        "SET DLastNoPrev=DLastNoNow, " & _
                                            "DLastNoNow=DLastNoNext, " & _
                                            "DLastNoNext=0, " & _
                                            "SDLastNoPrev=SDLastNoNow, " & _
                                            "SDLastNoNow=SDLastNoNext, " & _
                                            "SDLastNoNext=0 " & _
                                        "WHERE NOT(YEAR(BeginPeriod)>1900 OR YEAR(EndPeriod)>1900)", SQLExecuteEnum.saSQLExecNoTransaction)
        End If

        'Change docs with new no
        oParams = mSAFConnect.Parent.newISAFParams
        ' The renumbering starts at the caller's EndDate, which becomes the BeginDate for
        ' GDocument.
        ParamsValue(oParams, "BeginDate") = ParamsValue(params, "EndDate")
        ' The callback goes both to GDocument and into a local variable, so the final notification
        ' below can use it.
        If params.Exists("CallBack") Then
            ParamsValue(oParams, "CallBack") = ParamsValue(params, "CallBack")
            CallBack = ParamsValue(params, "CallBack")
        End If

        ' With NoEnumerate set, GDocument is never created and only the counters shown above
        ' change.
        If CBool(ParamsValue(params, "NoEnumerate")) Then GoTo SkipToSetProps
        oISAFObject = mSAFConnect.Parent.NewObject("GDocument")
        oISAFObject.Execute("ChangeDocNumbers", oParams, 0)

SkipToSetProps:
        ' Sends notification code 2000 with the set-caption kind and empty text, and only when a
        ' callback was passed in.
        If Not CallBack Is Nothing Then CallBack.Notify(2000, enuSAFNotifies.saNotifysetCaption, "", Nothing)

' Reached on success as well as on error. Err.Number is nonzero only when an error jumped here.
Cleanup:
        oISAFObject = Nothing
        oParams = Nothing
        ' Raises the error again with its original number, source and description, so the caller
        ' sees it as if it came from here.
        If Err.Number Then Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function
    ''' <summary>
    ''' Runs the inner object's structure update first and returns its result, then applies one data
    ''' change specific to this class.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef params As ISAFParams) As Object
        Dim LastStrucChange As Integer

        'automatic updating of structural changes for current object
        UpdateTableStruc = mData.Execute("UpdateTableStruc", params, 0)

        ' Set after the delegated call, so errors from the delegated call still reach the caller.
        ' Errors in the extra step below are swallowed, and the return value already assigned is
        ' kept.
        On Error GoTo ExitFunction


        ' With Option Compare Text, "update_table" in any letter case matches.
        If CStr(ParamsValue(params, "Action")) = "Update_Table" Then

            LastStrucChange = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False))

            ' Runs only when the stored LastStrucChange option is nonzero and below 36552, and
            ' copies Code into DocNoBegin on every row. A zero option value skips the copy.
            If (LastStrucChange <> 0) And (LastStrucChange < 36552) Then
                mSAFConnect.ExecuteSQL("UPDATE GRDocSeries SET DocNoBegin=Code", SQLExecuteEnum.saSQLExecDefault)
            End If

        End If

ExitFunction:
    End Function

    ''' <summary>
    ''' Merges every listed source record into the current data, then logs the result against the
    ''' target when the audit level is 4. If any merge fails, it exits early and returns Nothing
    ''' instead of True.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As ISAFParams) As Object
        Dim oISAFObject As ISAFObject
        Dim oParams As ISAFParams
        Dim SourceID As Integer
        Dim Success As Boolean
        Dim sTargetID As String

        Success = True
        ' Each child of the "ID" group holds one source ID as its unnamed value. Every source is
        ' attempted even after an earlier one fails.
        For Each oParams In ParamsObject(params, "ID")
            SourceID = CInt(ParamsValue(oParams, ""))
            ' A zero or missing ID converts to 0 and is skipped.
            If SourceID Then
                If Not SAFServFunctions.AggrRec(mData, SourceID, params) Then
                    Success = False
                End If
            End If
        Next
        ' Logging is skipped after a failed merge, although the merges that succeeded stay in
        ' place.
        If Not Success Then Exit Function
        If mSAFConnect.GetAudit(0, "REGISTER", Me.ISAFObject_SAFType, 0, 4) = 4 Then
            sTargetID = CStr(ParamsValue(params, "TargetID"))
            ' A non-numeric TargetID becomes "0", so only a number is joined into the SELECT text.
            If Not IsNumeric(sTargetID) Then sTargetID = "0"
            oISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.ISAFObject_SAFType & " WHERE ID=" & sTargetID, "", "", "", SAFRecordSetType.saRTForwardOnly)
            ' Writes the log entry only when the target row exists, and uses its Code as the entry
            ' detail.
            If Not oISAFObject.EOF Then
                mSAFConnect.WriteLog(LogActionEnum.saLogUpdate, Me.ISAFObject_SAFType, CInt(ParamsValue(params, "TargetID")), Me.ISAFObject_SAFType & " Aggregated/Updated", CStr(oISAFObject.Field("Code")), 0)
            End If
            oISAFObject = Nothing
        End If
        AggregateRecords = True
    End Function
    ''' <summary>
    ''' Dispatches commands by name. Three of them are handled in this class, and every other name
    ''' goes to the inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' When no params are given, a new set is built. A nonzero pID is stored as entry "1" of
        ' the "ID" group, which is the group AggregateRecords enumerates.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Names match without regard to case because of Option Compare Text.
        Select Case name
            Case "AggregateRecords"
                Return Me.AggregateRecords(params)
            Case "ChangeFiscalYear"
                Return Me.ChangeFiscalYear(params)
            Case "UpdateTableStruc"
                Return Me.UpdateTableStruc(params)
            Case Else
                ' The inner Execute always receives 0 as the ID, so a pID reaches it only through
                ' the params built above.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the complete field list of the inner object and sets its base query. It is called
    ''' once, when SAFConnect first creates the inner object.
    ''' </summary>
    Private Sub InitFields()
        Dim Field As SAFTypeLibNET.ISAFField
        Dim Fields As SAFTypeLibNET.ISAFFields
        Fields = mData.Fields()
        ' Clearing first means that a second call would replace the list instead of adding
        ' duplicate fields.
        Fields.Clear()

        ' ID is a read-only service field and carries the clustered index.
        Field = Fields.newField()
        With Field
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsReadOnly) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsServiceField) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.saIdxClustered
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.saInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsServiceField) = True
        End With
        Fields.Add(Field)

        ' RECORD_STATE holds a single character.
        Field = Fields.newField()
        With Field
            .Name = "RECORD_STATE"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "TS"
            .FType = SAFTypeLibNET.SAFDataType.saDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsServiceField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "SDLASTNOPREV"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "SDLASTNONOW"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "SDLASTNONEXT"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        ' Fields marked saAttribIsCalculate here are all 127-character text fields: SAFINDEX,
        ' NAME_ENG, NAME, DXCODE, DOCNOBEGIN, CODE_ENG and CODE.
        Field = Fields.newField()
        With Field
            .Name = "SAFINDEX"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsCalculate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsServiceField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "NAME_ENG"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsCalculate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "NAME"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsCalculate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
            ' NAME is declared with the primary index type in this list. The virtual-keys
            ' attribute below lists NAME under a plain index and ID as primary.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.saIdxPrimary
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "FORMULA"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 255
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "ENDPERIOD"
            .FType = SAFTypeLibNET.SAFDataType.saDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "ENDNUM"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DXCODE"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsCalculate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
            ' DXCODE and CODE both carry unique indexes, which matches the two unique keys
            ' reported by the virtual-keys attribute.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.saIdxUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 20
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DOCNOBEGIN"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsCalculate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DLASTNOPREV"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DLASTNONOW"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "DLASTNONEXT"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "CODE_ENG"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsCalculate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "CODE"
            .FType = SAFTypeLibNET.SAFDataType.saText
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsCalculate) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.saIdxUnique
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "BEGINPERIOD"
            .FType = SAFTypeLibNET.SAFDataType.saDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        Field = Fields.newField()
        With Field
            .Name = "BEGINNUM"
            .FType = SAFTypeLibNET.SAFDataType.saLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.saAttribIsUserField) = True
        End With
        Fields.Add(Field)

        ' Child collection of GDOCUMENT rows. The <?> in the link query is filled from the ID of
        ' this record through the link property, which maps the child's IDGRDOCSERIES to this
        ' record's ID.
        Field = Fields.newField()
        With Field
            .Name = "GDOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.saArrayOfObjects
            .LinkObject = "GDOCUMENT"
            ' The saNoDelCascade link attribute applies to the GDOCUMENT link.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.saNoDelCascade
            .LinkQuery = "IDGRDOCSERIES=<?>"
            With .LinkProperty
                .Name = "IDGRDOCSERIES"
                .Value = "ID"
            End With
        End With
        Fields.Add(Field)

        ' The base query reads every column of the table, and the field list above describes those
        ' columns.
        mData.Query() = "SELECT * FROM GRDOCSERIES"
    End Sub



    ''' <summary>
    ''' This name is also used as the table name in the SQL in AggregateRecords and as the object
    ''' type in its audit and log calls.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GRDocSeries"
        End Get
    End Property

    ''' <summary>
    ''' Init through GetRows pass straight through to the inner object and add no logic of their
    ''' own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Both the offset and the optional start bookmark go to the inner object unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.saFindDefault) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The setter picks one of three paths: object values, dotted member paths, and plain scalar
    ''' values.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also True for strings, so strings are excluded here and take the
            ' scalar path instead.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Sets the service-field attribute on the inner object before the nested
                ' assignment.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saAttribIsServiceField, True)
                Dim nIndex As Integer
                Dim Obj As SAFTypeLibNET.ISAFObject
                ' For "Parent.Code", nIndex is 7, so the object field is Left(…, 6) = "Parent" and
                ' the member set on it is Mid(…, 8) = "Code". Only the first dot splits the name,
                ' and anything after it goes whole to the nested object.
                nIndex = InStr(1, pIndex, ".", CompareMethod.Binary)
                Obj = mData.Field(Left(pIndex, nIndex - 1))
                Obj.Field(Mid(pIndex, nIndex + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Several attributes are answered here with fixed or locally built values. Any other index
    ''' goes to the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim NewParams As SAFParamsTypeLib.ISAFParams

            Select Case index
                ' Builds a fresh params set on each read, describing the clustered and primary
                ' keys on ID, a plain index on NAME and unique keys on DXCODE and CODE.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saAttribVirtualKeys
                    NewParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(NewParams, "Clustered") = "ID"
                    ParamsValue(NewParams, "Primary") = "ID"
                    ParamsValue(NewParams, "I_GRDocSeries_NAME", "Field_1") = "NAME"
                    ParamsValue(NewParams, "U_GRDocSeries_DXCODE", "Unique") = True
                    ParamsValue(NewParams, "U_GRDocSeries_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(NewParams, "U_GRDocSeries_CODE", "Unique") = True
                    ParamsValue(NewParams, "U_GRDocSeries_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = NewParams

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saAttribDBRelations
                    ' The bounds are inclusive, so this gives 9 rows of 3 columns: the referencing
                    ' object, its property that holds this ID, and a presence flag. VRCashDesk and
                    ' GRBankAccount each appear twice, once for the IN property and once for the
                    ' OUT property.
                    Dim Arr(8, 2)
                    Arr(0, 0) = "GDocument"        'ObjectName
                    Arr(0, 1) = "IDGRDOCSERIES"    'Property
                    Arr(0, 2) = True              'IsPresent
                    Arr(1, 0) = "MOOrder"
                    Arr(1, 1) = "IDGRDOCSERIES"
                    Arr(1, 2) = True
                    Arr(2, 0) = "MOWorkOrder"
                    Arr(2, 1) = "IDGRDOCSERIES"
                    Arr(2, 2) = True
                    Arr(3, 0) = "GDContract"
                    Arr(3, 1) = "IDGRDOCSERIES"
                    Arr(3, 2) = True
                    Arr(4, 0) = "WDocument"
                    Arr(4, 1) = "IDPAYOUTDOCSERIES"
                    Arr(4, 2) = True
                    Arr(5, 0) = "VRCashDesk"
                    Arr(5, 1) = "IDGRDOCSERIESIN"
                    Arr(5, 2) = True
                    Arr(6, 0) = "VRCashDesk"
                    Arr(6, 1) = "IDGRDOCSERIESOUT"
                    Arr(6, 2) = True
                    Arr(7, 0) = "GRBankAccount"
                    Arr(7, 1) = "IDGRDOCSERIESIN"
                    Arr(7, 2) = True
                    Arr(8, 0) = "GRBankAccount"
                    Arr(8, 1) = "IDGRDOCSERIESOUT"
                    Arr(8, 2) = True
                    ISAFObject_Attributes = Arr

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saAttribErrorDesc
                    ' This returns the text set by IsValid or by a failed Update in this class.
                    ISAFObject_Attributes = mErrorDescription

                ' These three attributes always return fixed values from this class and never
                ' consult the inner object.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saAttribUnknownMember
                    ISAFObject_Attributes = False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saAttribMayBeCopied
                    ISAFObject_Attributes = False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.saAttribNumberOfVersion
                    ISAFObject_Attributes = 34

                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal Value As Object)
            ' The setter makes the same split as the Field setter: non-string references are
            ' assigned as they are, and everything else goes through let_Attributes. No index is
            ' handled here locally.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this is the required first step, because it is what creates and prepares the inner
    ''' object.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates the inner object. A later assignment replaces
            ' mSAFConnect, but the inner object keeps the connection it was given the first time.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Makes this wrapper the parent of the inner object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Fields are built only after Parent and SAFConnect are set on the inner object,
                ' because the later steps depend on both being in place.
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned as is. The code shown in this file never reads it.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
