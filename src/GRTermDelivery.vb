' Implements the GRTermDelivery register as a COM-visible ISAFObject that hands almost every
' member to an inner generic object (mData) taken from the connection. SAFConnect must be assigned
' first: that setter creates mData, points its Parent back at this wrapper, and builds the field
' layout and base query through InitFields. Update and IsValid add the register's own rules
' (filling DXCode, stamping TS, clearing a flag bit, checking unique fields, requiring Code) and
' leave failure text in mErrorDescription, which Attributes returns as ERRDESCR. Execute sends
' "AggregateRecords" to the local method and passes any other command to mData. Attributes also
' answers the index definitions, the linked-table list and a few fixed flags without asking mData.
Option Compare Text
Option Explicit On
Option Strict Off
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports VB = Microsoft.VisualBasic
<System.Runtime.InteropServices.ProgId("GRTermDelivery_NET.GRTermDelivery"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> Public Class GRTermDelivery
Implements ISAFObject

    'Local variables
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object behind navigation, field access and saving; it stays Nothing until SAFConnect
    ''' is first set, so that property must be assigned before any other member is used.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Message set by IsValid or Update and returned by Attributes(SAF_ATTR_ERRDESCR); a later
    ''' success does not clear it, so it holds the last failure text until overwritten.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' When the inner object is invalid, its error text is copied here so callers reading
            ' this object's ERRDESCR see the same message.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERRDESCR)
                ISAFObject_IsValid = False
                Exit Property
            End If

            ' An empty or past-the-end recordset has no current row to check, so it counts as
            ' valid.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If

            ' Code is the only field checked here; DBNull and an empty string both fail, and the
            ' message is the translated field name followed by the translated "must have a value"
            ' text.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAF_SRVLANGAUTO, SAFLanguageEnum.SAF_SRVLANGDEFAULT) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAF_SRVLANGAUTO, SAFLanguageEnum.SAF_SRVLANGDEFAULT)
                ISAFObject_IsValid = False
                Exit Property
            End If
            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Each entry of the "ID" collection in params holds one record ID under an empty key; every
    ''' nonzero ID goes to AggrRec with mData and the full params. The result is True only when
    ''' every call succeeded, and Nothing rather than False otherwise; an empty ID list also gives
    ''' True.
    ''' </summary>
    Public Function AggregateRecords(ByRef params As ISAFParams) As Object
        Dim result As Object = Nothing

        Dim vID As Integer

        Dim allRecsAggregated As Boolean

        allRecsAggregated = True

        ' Every ID is attempted even after a failure; the flag only remembers that one failed.
        For Each subParams As ISAFParams In SAFServFunctions.ParamsObject(params, "ID")
            vID = SAFServFunctions.ParamsValue(subParams, "")
            If vID <> 0 Then
                If Not SAFServFunctions.AggrRec(mData, vID, params) Then
                    allRecsAggregated = False
                End If
            End If
        Next

        If allRecsAggregated Then
            'Audit - only when it is on
            If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, 4) = 4 Then
                Dim rs As ISAFObject

                ' TargetID passes through Val then CLng before joining the SQL, so only a number
                ' reaches the query: "12abc" becomes 12 and non-numeric text becomes 0.
                rs = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CLng(Val(SAFServFunctions.ParamsValue(params, "TargetID"))), "", "", "", SAFRecordSetType.SAF_RST_TABLE)
                ' When the target row is not found no log entry is written, but the result is
                ' still True.
                If Not rs.EOF Then
                    mSAFConnect.WriteLog(LogActionEnum.SAF_LG_OBJECT, ISAFObject_SAFType, SAFServFunctions.ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", rs.Field("Code"), 0)
                End If
                rs = Nothing
            End If

            result = True
        End If

        AggregateRecords = result
    End Function

    ''' <summary>
    ''' When no params object is given, a fresh one is built and pID is stored as ID at sub-index 1,
    ''' but only when pID is nonzero; other commands reach mData with 0 because the ID already
    ''' travels inside params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' params is ByRef, so a caller that passed a variable holding Nothing gets the newly
            ' built object back.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", 1) = pID
        End If

        Select Case name
            Case "AggregateRecords"
                ISAFObject_Execute = AggregateRecords(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds mData's column list in a fixed order and sets the base query; called from the
    ''' SAFConnect setter only when mData has just been created.
    ''' </summary>
    Private Sub InitFields()
        Dim newfield As ISAFField

        With mData.Fields
            ' Clearing first keeps a repeated call from adding the same fields twice.
            .Clear()
            newfield = .newField

            With newfield
                .Name = "ID"
                .FType = SAFDataType.SAF_ID
                ' ID is the primary key and may not be null; the clustered and primary index
                ' entries in Attributes also name it.
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_PRIMARY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NOTNULL) = True
                .IndexType = IndexTypeEnum.SAF_INDEX_ALLOWED
            End With
            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAF_NUMBER
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NOTNULL) = True
            End With

            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAF_STRING
                ' RECORD_STATE holds a single character.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
            End With
            .Add(newfield)

            'Timestamp
            newfield = .newField
            With newfield
                .Name = "TS"
                .FType = SAFDataType.SAF_TIMESTAMP
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NOTNULL) = True
            End With

            .Add(newfield)

            'User fields
            newfield = .newField
            With newfield
                .Name = "TRANSPORTER"
                .FType = SAFDataType.SAF_STRING
                .Size = 127
                ' The user string fields all carry the TRANSL and REQUIRED attributes and a size
                ' of 127.
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSL) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
            End With
            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "NAME_ENG"
                .FType = SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSL) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
            End With
            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "NAME"
                .FType = SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSL) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
            End With

            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "DXCODE"
                .FType = SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSL) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
                ' DXCODE and CODE are the two unique fields; Attributes(SAF_ATTR_CLUSTERED) names
                ' the matching unique indexes, and Update runs CheckUniqueFields before saving.
                .IndexType = IndexTypeEnum.SAF_INDEX_UNIQUE
            End With
            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "DELIVERYTIME"
                .FType = SAFDataType.SAF_NUMBER
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
            End With
            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "CODE_ENG"
                .FType = SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSL) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
            End With
            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "CODE"
                .FType = SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSL) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_REQUIRED) = True
                .IndexType = IndexTypeEnum.SAF_INDEX_UNIQUE
            End With
            .Add(newfield)

            newfield = .newField
            With newfield
                .Name = "GRCOMMENT"
                ' The virtual field has no column of its own and lists GRCOMMENT objects;
                ' LinkProperty pairs their IDGRTERMDELIVERY column with this record's ID field,
                ' matching the <?> in LinkQuery.
                .FType = SAFDataType.SAF_VIRTUAL
                .LinkObject = "GRCOMMENT"
                .LinkAttributes = LinkAttributeEnum.SAF_LNK_LIST Or LinkAttributeEnum.SAF_LNK_SHOW
                .LinkQuery = "IDGRTERMDELIVERY=<?>"
                With .LinkProperty
                    .Name = "IDGRTERMDELIVERY"
                    .Value = "ID"
                End With
            End With
            .Add(newfield)

        End With
        ' Base query over all columns; the Query, Order and Filter properties can change it later.
        mData.Query = "SELECT * FROM GRTERMDELIVERY"
    End Sub

    ''' <summary>
    ''' Also used as the table name in the SQL built by AggregateRecords and as the object name in
    ''' its log entry.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GRTermDelivery"
        End Get
    End Property

    ''' <summary>
    ''' Init and the members from here through Find forward unchanged to mData and add no rules of
    ''' their own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Fills DXCode, stamps TS, clears one flag bit, checks unique fields, and only then asks mData
    ''' to save.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim unique As String

        ' An empty DXCode gets a generated value from GetDXCode; when DXCode is already set and
        ' the UpdateRegisterXML user option is on, it is overwritten with Code on every save.
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            'with the UpdateRegisterXML option ticked, the register field DXCODE
            '               (if it is given in DefaultXML) changes
            '               in every case
            mData.Field("DXCode") = mData.Field("Code")
        End If

        'check values in unique fields
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears bit 256 and keeps the other bits: for 260 (256+4), 260 Xor 256
        ' = 4 and 260 And 4 = 4; for 5, 5 Xor 256 = 261 and 5 And 261 = 5, unchanged.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)
        ' CheckUniqueFields returns an empty string when there is no conflict; any other value is
        ' the message to report.
        unique = SAFServFunctions.CheckUniqueFields(mData)

        If unique <> "" Then
            ' On a conflict the pending edit is cancelled first and the EDIT attribute is then
            ' turned off, so the edited values are dropped and the row leaves edit mode before the
            ' message is stored.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_EDIT) = False
            ' The message becomes this object's ERRDESCR.
            mErrorDescription = unique
            ISAFObject_Update = False
            Exit Function
        End If
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAF_FIND_FIRST) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1; all four arguments pass to mData unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Getter forwards to mData; the setter also accepts dotted names that write into a linked
    ''' object's field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types in .NET, so they are excluded here; otherwise a string
            ' value set under a dotted name would skip the split below.
            If IsReference(value) AndAlso Not (TypeOf (value) Is String) Then
                mData.Field(pIndex) = value
            ElseIf VB.InStr(1, pIndex, ".", CompareMethod.Binary) Then
                ' DIRATTACH is set on mData before the linked object is read through the prefix
                ' field.
                mData.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_DIRATTACH) = True
                Dim position As Integer = VB.InStr(1, pIndex, ".", CompareMethod.Binary)
                ' Only the first dot splits: "A.B.C" gives prefix "A" and postfix "B.C", and the
                ' linked object's own Field setter receives "B.C".
                Dim prefix As String = VB.Left(pIndex, position - 1)
                Dim postfix As String = VB.Mid(pIndex, position + 1)
                Dim linked As ISAFObject

                linked = mData.Field(prefix)
                linked.Field(postfix) = value
            Else
                mData.Field(pIndex) = value
            End If

        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_ATTR_CLUSTERED
                    Dim params As ISAFParams

                    ' Describes the clustered and primary index on ID and one unique index each
                    ' for DXCODE and CODE, matching the IndexType values set in InitFields.
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_GRTermDelivery_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GRTermDelivery_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_GRTermDelivery_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GRTermDelivery_CODE", "Field_1") = "CODE"

                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.SAF_ATTR_LINKEDTABLES
                    'tables where this object is in LinkIDXXX
                    Dim linkedTables As Object(,)

                    ' Upper bounds are inclusive, so this gives 14 rows by 3 columns: object type
                    ' name, the column holding this record's ID, and a Boolean flag.
                    ReDim linkedTables(13, 2)
                    ' GRCompany appears twice, once for IDGRTERMDELIVERY and once for
                    ' IDGRTERMDELIVERYP.
                    linkedTables(0, 0) = "GRCompany"
                    linkedTables(0, 1) = "IDGRTERMDELIVERY"
                    linkedTables(0, 2) = True

                    linkedTables(1, 0) = "GRCompany"
                    linkedTables(1, 1) = "IDGRTERMDELIVERYP"
                    linkedTables(1, 2) = True

                    linkedTables(2, 0) = "CADocument"
                    linkedTables(2, 1) = "IDGRTERMDELIVERY"
                    linkedTables(2, 2) = True

                    linkedTables(3, 0) = "GDDraft"
                    linkedTables(3, 1) = "IDGRTERMDELIVERY"
                    linkedTables(3, 2) = True

                    linkedTables(4, 0) = "GRComment"
                    linkedTables(4, 1) = "IDGRTERMDELIVERY"
                    ' GRComment is the only row with the flag set to False.
                    linkedTables(4, 2) = False

                    linkedTables(5, 0) = "GUDocument"
                    linkedTables(5, 1) = "IDGRTERMDELIVERY"
                    linkedTables(5, 2) = True

                    linkedTables(6, 0) = "PDInvoice"
                    linkedTables(6, 1) = "IDGRTERMDELIVERY"
                    linkedTables(6, 2) = True

                    linkedTables(7, 0) = "PDOrder"
                    linkedTables(7, 1) = "IDGRTERMDELIVERY"
                    linkedTables(7, 2) = True

                    linkedTables(8, 0) = "SDInvoice"
                    linkedTables(8, 1) = "IDGRTERMDELIVERY"
                    linkedTables(8, 2) = True

                    linkedTables(9, 0) = "SDOrder"
                    linkedTables(9, 1) = "IDGRTERMDELIVERY"
                    linkedTables(9, 2) = True

                    linkedTables(10, 0) = "SDSupply"
                    linkedTables(10, 1) = "IDGRTERMDELIVERY"
                    linkedTables(10, 2) = True


                    linkedTables(11, 0) = "GDContract"
                    linkedTables(11, 1) = "IDGRTERMDELIVERY"
                    linkedTables(11, 2) = True

                    linkedTables(12, 0) = "SDConsignmD"
                    linkedTables(12, 1) = "IDGRTERMDELIVERY"
                    linkedTables(12, 2) = True

                    linkedTables(13, 0) = "PDReceiptD"
                    linkedTables(13, 1) = "IDGRTERMDELIVERY"
                    linkedTables(13, 2) = True

                    ISAFObject_Attributes = linkedTables
                Case ISAFObjectAttributeEnum.SAF_ATTR_ERRDESCR
                    ' Returns this wrapper's own message rather than mData's.
                    ISAFObject_Attributes = mErrorDescription

                Case ISAFObjectAttributeEnum.SAF_ATTR_INFORMCHANGE
                    ' INFORMCHANGE, REPVECTOR and XMLVERSION return fixed values without asking
                    ' mData.
                    Return False
                Case ISAFObjectAttributeEnum.SAF_ATTR_REPVECTOR
                    Return True
                Case ISAFObjectAttributeEnum.SAF_ATTR_XMLVERSION
                    Return 28
                Case Else
                    ' Any other attribute is read from mData.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Every value, whether object or plain, is stored on mData's attributes.
            If IsReference(value) AndAlso Not (TypeOf (value) Is String) Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag lives on mData, so it is reached only after SAFConnect has been set.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The first assignment creates mData, sets its Parent to this wrapper and gives it the
            ' same connection; later assignments replace only mSAFConnect, and mData keeps the
            ' connection it was created with.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                ' Fields are built only here, after mData has its Parent and connection.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stored for the Parent property only; mData.Parent points at this wrapper, not at
            ' this value.
            mParent = value
        End Set
    End Property

End Class
