' Implements a COM-visible business object for the GRDocType table by wrapping a generic
' ISAFObject implementation (mData) from the connection, which does most navigation, field access
' and persistence. Setting SAFConnect must come first: it creates mData, points mData's Parent
' back to this object and builds the field list and base query in InitFields. Update and Delete
' add checks before handing off to mData. Rows whose SAFIndex starts with "SAF" are protected
' unless the server ignores DB type, and Update fills DXCode and checks unique fields. Execute
' routes four action names to local methods and passes all others to mData, and error text is kept
' in mErrorDescription for the ErrorDescription attribute.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Microsoft.VisualBasic
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports SAFDataTypes
Imports System.Runtime.InteropServices


''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients see only
''' ISAFObject members, and the ProgId lets them create the object by name.
''' </summary>
<ComVisible(True), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ProgId("GRDocType_NET.GRDocType")> _
Public Class GRDocType
    Implements ISAFObject


    ''' <summary>
    ''' Connection supplied through the SAFConnect property; every translation, new object, SQL
    ''' statement, audit lookup and log write in this class goes through it or its Parent.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the recordset and does the real work; it stays Nothing until
    ''' SAFConnect is first assigned, so no other member can be used before that.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Owner reference, stored and returned by the Parent property and read nowhere else in this
    ''' class.
    ''' </summary>
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Last validation or uniqueness message; each failure overwrites it, success does not clear
    ''' it, and it is read back through the ErrorDescription attribute.
    ''' </summary>
    Dim mErrorDescription As String = ""

    Private Sub OnUpdate()
        
    End Sub

    ''' <summary>
    ''' Blocks deletion of system rows by raising an error, so Delete never reaches mData.Delete for
    ''' them. Because of Option Compare Text the prefix test is case-insensitive: a SAFIndex of "
    ''' saf01" trims to "saf01" and its first three characters match "SAF".
    ''' </summary>
    Private Sub OnDelete()
        If Left(Trim(mData.Field("SAFIndex")), 3) = "SAF" Then
            If Not mSAFConnect.parent.Attributes(SAFServerAttributeEnum.SAFServerIgnoreDBType) Then
                ' Clearing first keeps stale Err values from an earlier failure out of the raised
                ' error; the message comes from Translate with the default language and the
                ' English language value as arguments.
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = mSAFConnect.parent.Translate("Err_SysRecordDelete", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageEnglish)
                Err.Raise(-2147220892)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validation runs in a fixed order and stops at the first failure: the inner object's own
    ''' validity (its error text is copied), then the empty-position case, then the required Code,
    ''' then the system-row rule.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If mData.IsValid = False Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_ErrorDescription)
                ISAFObject_IsValid = False
                Exit Property
            End If
            ' With no current record there are no field values to check, so the object counts as
            ' valid.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If

            'Common Properties
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageEnglish) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageEnglish)
                Return False
            End If

            'System Common Functions
            If Left(Trim(mData.Field("SAFIndex")), 3) = "SAF" Then
                If Not mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServerIgnoreDBType) Then
                    mErrorDescription = mSAFConnect.parent.Translate("Err_SysRecordChange", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageEnglish)
                    Return False
                End If
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Writes IDTable = "GRDocType" into the caller's params object, so the caller sees that entry
    ''' afterwards, then runs EnterDocuments on a new GDocument object.
    ''' </summary>
    Public Function EnterDocuments(ByRef params As ISAFParams)

        Dim objGDocument As ISAFObject = mSAFConnect.Parent.NewObject("GDocument")
        SAFServFunctions.ParamsValue(params, "IDTable") = "GRDocType"
        objGDocument.Execute("EnterDocuments", params)
        objGDocument = Nothing
    End Function

    ''' <summary>
    ''' Treats each entry under "ID" as a record to aggregate and calls AggrRec with mData, that ID
    ''' and the full params; a zero ID is skipped, and any False result marks the whole run as
    ''' failed. Only a fully successful run returns True and may write an audit log.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As ISAFParams)
        Dim vIDGRDocType As Integer
        Dim objTarget As ISAFObject
        Dim vResultAggregated As Boolean = True
        For Each objParams As ISAFParams In SAFServFunctions.ParamsObject(params, "ID")
            vIDGRDocType = SAFServFunctions.ParamsValue(objParams, "")
            If vIDGRDocType Then
                If Not SAFServFunctions.AggrRec(mData, vIDGRDocType, params) Then vResultAggregated = False
            End If
        Next objParams
        If vResultAggregated Then   'all records merged: if the Register audit is on, log the update
            If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType) = SAFAuditEnum.SAFAuditRegister Then
                ' Val then CLng ensure a number goes into the SQL: "12abc" becomes 12 and "abc"
                ' becomes 0. The table name comes from SAFType, and the log entry is written only
                ' when the target row exists, carrying its Code.
                objTarget = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CLng(Val(SAFServFunctions.ParamsValue(params, "TargetID"))))
                If Not objTarget.EOF Then mSAFConnect.WriteLog(LogActionEnum.LogActionAggregateUpdate, ISAFObject_SAFType, SAFServFunctions.ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", objTarget.Field("Code"), 0)
                objTarget = Nothing
            End If
            AggregateRecords = True
        Else
            AggregateRecords = vbNullString
        End If
    End Function

    ''' <summary>
    ''' Only for Action "Update_View" on an OraOCI connection, this first backfills empty localized
    ''' columns and reparses booking queries. In every case it then runs the inner UpdateTableStruc
    ''' with the same params and returns that result.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        Dim objDocTypes, objBrAccRows, objBrAccInf As ISAFObject, objParamsBrAccInf As ISAFParams

        If ParamsValue(pParams, "Action") = "Update_View" And mSAFConnect.DBType = DBTypeEnum.OraOCI Then
            ' Empty ENG columns fall back to the base column and empty LAT columns fall back to
            ' ENG, then to the base. Because SQL reads the row as it was before the update, the
            ' LAT case repeats the ENG fallback instead of reading the new Code_ENG. For example,
            ' Code='A1' with empty Code_ENG and Code_LAT gives 'A1' in both.
            mSAFConnect.ExecuteSQL("update GRDocType set Code_ENG=case Code_ENG when '' then Code else Code_ENG end, Name_ENG=case Name_ENG when '' then Name else Name_ENG end, Code_LAT=case Code_LAT when '' then (case Code_ENG when '' then Code else Code_ENG end) else Code_LAT end, Name_LAT=case Name_LAT when '' then (case Name_ENG when '' then Name else Name_ENG end) else Name_LAT end")
            ' One params object is reused for every call; only its ID entry under key "1" is
            ' overwritten on each pass.
            objParamsBrAccInf = mSAFConnect.Parent.newISAFParams()

            objBrAccInf = mSAFConnect.Parent.NewObject("BRAccInf")
            ' The outer loop over every doc type and the inner loop over its BRAccInf rows
            ' together reparse booking queries for every BRAccInf row tied to an existing doc
            ' type.
            objDocTypes = mSAFConnect.Parent.InitObject("select ID from GRDocType with (nolock)")
            Do While Not objDocTypes.EOF
                objBrAccRows = mSAFConnect.Parent.InitObject("select ID from BRAccInf with (nolock) where IDGRDocType=" & objDocTypes.Field("ID"))
                Do While Not objBrAccRows.EOF
                    ParamsValue(objParamsBrAccInf, "ID", "1") = objBrAccRows.Field("ID")
                    objBrAccInf.Execute("ParseBookingQueries", objParamsBrAccInf)
                    objBrAccRows.NextRec()
                Loop
                objDocTypes.NextRec()
            Loop
            objParamsBrAccInf = Nothing

        End If

        UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams)

    End Function


    ''' <summary>
    ''' Does the same reparse as UpdateTableStruc but for one doc type: the one whose ID is in
    ''' params under "ID"/"1", which is where Execute puts pID.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        Dim objParamsBrAccInf As ISAFParams = mSAFConnect.Parent.newISAFParams()

        Dim objBrAccInf, objBrAccRows As ISAFObject

        objBrAccInf = mSAFConnect.Parent.NewObject("BRAccInf")
        ' A missing or non-numeric ID becomes 0 through Val and CLng, so the query then looks for
        ' IDGRDocType=0.
        objBrAccRows = mSAFConnect.Parent.InitObject("select ID from BRAccInf with (nolock) where IDGRDocType=" & CLng(Val(ParamsValue(pParams, "ID", "1"))))
        Do While Not objBrAccRows.EOF
            ParamsValue(objParamsBrAccInf, "ID", "1") = objBrAccRows.Field("ID")
            objBrAccInf.Execute("ParseBookingQueries", objParamsBrAccInf)
            objBrAccRows.NextRec()
        Loop
        objParamsBrAccInf = Nothing

    End Function

    ''' <summary>
    ''' Dispatches named actions. Select Case follows Option Compare Text, so "afterupdate" also
    ''' matches. When no params object is given, a new one is built so the called method always
    ''' receives one.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID defaults to 0, and zero is treated as False, so an ID is stored only when a
            ' nonzero pID is passed, in the "ID"/"1" slot that AfterUpdate reads.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "AggregateRecords" : Return AggregateRecords(params)
            Case "EnterDocuments" : Return EnterDocuments(params)
            Case "UpdateTableStruc" : Return UpdateTableStruc(params)
            ' Every other action, including unknown names, is handled by the inner object with the
            ' same params.
            Case Else : Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the schema from an empty list; the order of Add calls sets the field order, with
    ''' plain columns first and linked child objects last. Only the SAFConnect setter calls it, when
    ''' mData is first created.
    ''' </summary>
    Private Sub InitFields()
        Dim ff As ISAFFields = mData.Fields
        Dim f As ISAFField

        ff.Clear()

        ' ID is the key, is read-only and carries the primary index, matching Primary and
        ' Clustered in AdvancedProperties.
        f = ff.newField
        With f
            .Name = "ID"
            .FType = SAFDataTypeEnum.SAFInteger
            .Attributes(SAFFieldAttributeEnum.SAFFieldKey) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldReadOnly) = True
            .IndexType = IndexTypeEnum.IndexPrimary
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "SYS_FLAGS"
            .FType = SAFDataTypeEnum.SAFLongInteger
            .Attributes(SAFFieldAttributeEnum.SAFFieldReadOnly) = True
        End With
        ff.Add(f)

        ' RECORD_STATE and TYPE hold a single character each.
        f = ff.newField
        With f
            .Name = "RECORD_STATE"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 1
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "TYPE"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 1
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "TS"
            .FType = SAFDataTypeEnum.SAFDateTime
            .Attributes(SAFFieldAttributeEnum.SAFFieldReadOnly) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "SAFTYPE"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 20
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        ' Read-only SAFINDEX is the column that IsValid and OnDelete test for the "SAF" prefix.
        f = ff.newField
        With f
            .Name = "SAFINDEX"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldReadOnly) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "NAME_LAT"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "NAME_ENG"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "NAME"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
            .IndexType = IndexTypeEnum.IndexSecondary
        End With
        ff.Add(f)

        ' DXCODE has a unique index, matching U_GRDocType_DXCODE in AdvancedProperties; Update
        ' fills it when empty.
        f = ff.newField
        With f
            .Name = "DXCODE"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
            .IndexType = IndexTypeEnum.IndexUnique
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "DOCTYPE"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 20
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "DOCNAME"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 20
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "CODE_LAT"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        f = ff.newField
        With f
            .Name = "CODE_ENG"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
        End With
        ff.Add(f)

        ' CODE is unique, matching U_GRDocType_CODE, and IsValid requires it to be non-empty.
        f = ff.newField
        With f
            .Name = "CODE"
            .FType = SAFDataTypeEnum.SAFString
            .Size = 127
            .Attributes(SAFFieldAttributeEnum.SAFFieldLocked) = True
            .Attributes(SAFFieldAttributeEnum.SAFFieldStorable) = True
            .IndexType = IndexTypeEnum.IndexUnique
        End With
        ff.Add(f)

        '//// docType
        f = ff.newField
        ' Each object field links a child type through the query IDGRDOCTYPE=<?>; its LinkProperty
        ' pairs the child's IDGRDOCTYPE column with this record's ID. The link flags are combined
        ' with +.
        With f
            .Name = "GDOCUMENT"
            .FType = SAFDataTypeEnum.SAFObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.LinkFieldSetLocal + LinkAttributeEnum.LinkFieldGetDeep
            .LinkQuery = "IDGRDOCTYPE=<?>"
            With .LinkProperty
                .Name = "IDGRDOCTYPE"
                .Value = "ID"
            End With
        End With
        ff.Add(f)
        f = ff.newField
        With f
            .Name = "GRREPORT"
            .FType = SAFDataTypeEnum.SAFObject
            .LinkObject = "GRREPORT"
            .LinkAttributes = LinkAttributeEnum.LinkFieldSetLocal + LinkAttributeEnum.LinkFieldGetDeep
            .LinkQuery = "IDGRDOCTYPE=<?>"
            With .LinkProperty
                .Name = "IDGRDOCTYPE"
                .Value = "ID"
            End With
        End With
        ff.Add(f)
        f = ff.newField
        With f
            .Name = "BRACCINF"
            .FType = SAFDataTypeEnum.SAFObject
            .LinkObject = "BRACCINF"
            ' BRACCINF is the only link that also carries LinkFieldAddNew.
            .LinkAttributes = LinkAttributeEnum.LinkFieldAddNew + LinkAttributeEnum.LinkFieldSetLocal + LinkAttributeEnum.LinkFieldGetDeep
            .LinkQuery = "IDGRDOCTYPE=<?>"
            With .LinkProperty
                .Name = "IDGRDOCTYPE"
                .Value = "ID"
            End With
        End With
        ff.Add(f)
        f = ff.newField
        With f
            .Name = "BBOOKING"
            .FType = SAFDataTypeEnum.SAFObject
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.LinkFieldSetLocal + LinkAttributeEnum.LinkFieldGetDeep
            .LinkQuery = "IDGRDOCTYPE=<?>"
            With .LinkProperty
                .Name = "IDGRDOCTYPE"
                .Value = "ID"
            End With
        End With
        ff.Add(f)
        f = ff.newField
        With f
            .Name = "GRFILTER"
            .FType = SAFDataTypeEnum.SAFObject
            .LinkObject = "GRFILTER"
            .LinkAttributes = LinkAttributeEnum.LinkFieldSetLocal + LinkAttributeEnum.LinkFieldGetDeep
            .LinkQuery = "IDGRDOCTYPE=<?>"
            With .LinkProperty
                .Name = "IDGRDOCTYPE"
                .Value = "ID"
            End With
        End With
        ff.Add(f)

        ' The base query loads every GRDOCTYPE row; Order, Filter and Query can change it later
        ' through the pass-through properties.
        mData.Query = "SELECT * FROM GRDOCTYPE"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRDocType"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Steps run in a fixed order, and all of them finish before the unique check: DXCode fill,
    ''' timestamp, flag change. A failed check therefore cancels those edits together with the
    ''' caller's.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        OnUpdate()
        ' An empty DXCode is generated by GetDXCode. Otherwise, when the user option
        ' UpdateRegisterXML is set (default 0), DXCode is overwritten from Code: DXCode "X" with
        ' Code "A1" becomes "A1".
        If mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = GetDXCode(mData)
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' And Not 256 clears only the bit with value 256 and keeps the rest: 257 becomes 1, and 6
        ' stays 6.
        mData.Field("SYS_FLAGS") = (mData.Field("SYS_FLAGS") And Not 256)
        ' An empty result means the unique fields pass. Otherwise the pending edit is cancelled,
        ' the inner error flag is reset, the message is kept here and mData.Update is never
        ' called.
        Dim vCheckUnique As String = CheckUniqueFields(mData)
        If vCheckUnique <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_Error) = False
            mErrorDescription = vCheckUnique
            Return False
        End If
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' OnDelete raises for protected rows, which stops the method before the inner delete runs.
        OnDelete()
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData. Writes take one of three paths: object references are assigned
    ''' as they are, dotted names write into a linked child, and everything else is a plain value
    ''' assignment.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types in .NET, so they are excluded here to be handled as
            ' values.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                'LET on a sub-recordset
                mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_RollBack) = True
                ' For "BRACCINF.NAME", vInd is 9, Left gives "BRACCINF" as the link field and Mid
                ' from position 10 gives "NAME" as the child field. The RollBack attribute is set
                ' on mData before the child is changed.
                Dim vInd As Integer = InStr(1, pIndex, ".")
                Dim linked As ISAFObject = mData.Field(Left(pIndex, vInd - 1))
                linked.Field(Mid(pIndex, vInd + 1)) = Value
            Else
                'LET
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order

        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter

        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' A few attributes get class-specific answers; every other index is read from mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index

                Case ISAFObjectAttributeEnum.SAFObjectAttribute_AdvancedProperties
                    ' Describes the indexes as params: clustered and primary on ID, a NAME index,
                    ' and unique indexes on DXCODE and CODE, matching the index types set in
                    ' InitFields.
                    Dim vParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(vParams, "Clustered") = "ID"
                    ParamsValue(vParams, "Primary") = "ID"
                    ParamsValue(vParams, "I_GRDocType_NAME", "Field_1") = "NAME"
                    ParamsValue(vParams, "U_GRDocType_DXCODE", "Unique") = True
                    ParamsValue(vParams, "U_GRDocType_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(vParams, "U_GRDocType_CODE", "Unique") = True
                    ParamsValue(vParams, "U_GRDocType_CODE", "Field_1") = "CODE"
                    Return vParams

                Case ISAFObjectAttributeEnum.SAFObjectAttribute_ChildObjectList
                    ' Bounds 7 and 2 give 8 rows of 3 columns each: child type, its column
                    ' pointing at this table, and a flag. WDocument refers here through
                    ' IDPAYOUTDOCTYPE, and BTBooking and BPBookingRow appear here but not among
                    ' the link fields.
                    Dim ret(7, 2) As Object
                    ret(0, 0) = "GDocument" : ret(0, 1) = "IDGRDOCTYPE" : ret(0, 2) = True
                    ret(1, 0) = "GRReport" : ret(1, 1) = "IDGRDOCTYPE" : ret(1, 2) = True
                    ret(2, 0) = "BRAccInf" : ret(2, 1) = "IDGRDOCTYPE" : ret(2, 2) = False
                    ret(3, 0) = "BBooking" : ret(3, 1) = "IDGRDOCTYPE" : ret(3, 2) = True
                    ret(4, 0) = "BTBooking" : ret(4, 1) = "IDGRDOCTYPE" : ret(4, 2) = False
                    ret(5, 0) = "BPBookingRow" : ret(5, 1) = "IDGRDOCTYPE" : ret(5, 2) = False
                    ret(6, 0) = "WDocument" : ret(6, 1) = "IDPAYOUTDOCTYPE" : ret(6, 2) = True
                    ret(7, 0) = "GRFilter" : ret(7, 1) = "IDGRDOCTYPE" : ret(7, 2) = True
                    Return ret

                Case ISAFObjectAttributeEnum.SAFObjectAttribute_ErrorDescription
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.SAFObjectAttribute_Deleting
                    Return False

                Case ISAFObjectAttributeEnum.SAFObjectAttribute_SYS_NOUPDATE_SYSTEM_FIELD
                    Return False

                Case ISAFObjectAttributeEnum.SAFObjectAttribute_IsSynchronizable
                    Return 56

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: object references are assigned directly, and strings
            ' and other values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag

        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Only the first assignment creates mData and builds the fields. Later assignments
            ' replace mSAFConnect here, while mData keeps the connection it was given first.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent

        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value

        End Set
    End Property

End Class
