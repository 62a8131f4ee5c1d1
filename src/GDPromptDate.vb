' Wraps a generic data object handed out by the connection and gives it the fixed schema for
' prompt-date records, which hold a date, a penalty percentage and a paid percentage. The record
' can be tied to ten kinds of parent document, each by an ID column plus a read-only link that
' resolves that ID. Setting SAFConnect must come first: it creates the inner object, points its
' Parent back at this wrapper and builds the fields and query. Almost every other member just
' forwards to that inner object. Execute, field and attribute writes, validity checks and metadata
' requests get local handling.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' COM-visible with no class interface, so clients reach it only through ISAFObject, and every
''' member is a private explicit implementation. Any member that touches mData throws until
''' SAFConnect has been assigned.
''' </summary>
<ProgId("GDPromptDate_NET.GDPromptDate")> <ComVisible(True)> <ComDefaultInterface(GetType(ISAFObject))> <ClassInterface(ClassInterfaceType.None)> Public Class GDPromptDate
    Implements ISAFObject

    ''' <summary>
    ''' Connection that supplies the inner object and the parameter collections for Execute and
    ''' metadata. Replacing it later does not rebuild mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work. It is created once on the first SAFConnect
    ''' assignment and never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned only through the Parent property. It is separate from mData.Parent,
    ''' which always refers back to this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the message from the last IsValid call that failed and is read back through
    ''' Attributes(SAFErrorException). It is not cleared when a later check succeeds.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' Forwards a named command to the inner object and makes sure it always receives a parameter
    ''' collection. Because params is ByRef, a collection created here is handed back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' With no collection supplied, a fresh one is made from the connection's parent, so the
        ' command never sees Nothing.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The ID goes in only when it is non-zero. For example, pID = 42 stores 42 under the
            ' "ID"/"1" keys, while pID = 0 passes an empty collection. A caller-supplied
            ' collection is never changed here, even when pID is set.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Unlike the other forwarding members, this passes only the name and params and drops pID,
        ' which has already been folded into params.
        Return mData.Execute(name, params)
    End Function
    ''' <summary>
    ''' Builds the record layout on mData and sets its default query. It runs only from the
    ''' SAFConnect setter, after mData exists and has its connection.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first means the layout always starts from nothing, so nothing is duplicated
            ' or left over from a previous structure.
            .Clear()
            Dim xField As ISAFField
            ' Each field is created by the collection, set up inside a With block and then added.
            ' The same variable is reused for the next field once Add has been called.
            xField = .newField
            With xField
                .Name = "ID"
                .FType = SAFDataType.TLong
                ' ID is the only field flagged as SYSKey as well as a table key. It also carries
                ' the primary index, which matches the "Primary" and "Clustered" entries reported
                ' by SAFMeta.
                .Attributes(ISAFFieldAttributeEnum.SYSKey) = True
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.TShort
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "PROMPTDATE"
                .FType = SAFDataType.TDate
                ' The three fields marked SysDataKey are the record's own values. The percentages
                ' use the currency type, so they are fixed-point rather than floating.
                .Attributes(ISAFFieldAttributeEnum.SysDataKey) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "PENALTYPERCENT"
                .FType = SAFDataType.TCurrency
                .Attributes(ISAFFieldAttributeEnum.SysDataKey) = True
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "PAIDPERCENT"
                .FType = SAFDataType.TCurrency
                .Attributes(ISAFFieldAttributeEnum.SysDataKey) = True
            End With
            .Add(xField)
            ' This field and the nine after it follow one pattern: a Long ID marked SysTableKey
            ' and SYSDLKey with a secondary index. Each also has a matching
            ' "I_GDPromptDate_<name>" entry in SAFMeta, so adding or renaming one means changing
            ' both places.
            xField = .newField
            With xField
                .Name = "IDCADOCUMENT"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDGDDRAFT"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDGUDOCUMENT"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDPDINVOICE"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDPDORDER"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDSDINVOICE"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDSDORDER"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDSDSUPPLY"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDSDCONSIGNMD"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "IDPDRECEIPTD"
                .FType = SAFDataType.TLong
                .Attributes(ISAFFieldAttributeEnum.SysTableKey) = True
                .Attributes(ISAFFieldAttributeEnum.SYSDLKey) = True
                .IndexType = IndexTypeEnum.SAFSecondaryIndex
            End With
            .Add(xField)
            ' The ten link fields that follow each mirror one ID field. Each carries the same name
            ' without the "ID" prefix and points at the object of that name.
            xField = .newField
            With xField
                .Name = "CADOCUMENT"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "CADOCUMENT"
                ' Auxiliary and read-only, so these links display the related record but are not
                ' meant to be edited through this object.
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                ' "<?>" in the query is filled with the IDREF value. The LinkProperty below binds
                ' IDREF to the field name of the matching ID column, so the related record follows
                ' whatever ID is stored. For example, GDDRAFT resolves through IDGDDRAFT.
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDCADOCUMENT"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "GDDRAFT"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDGDDRAFT"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "GUDOCUMENT"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "GUDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDGUDOCUMENT"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "PDINVOICE"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "PDINVOICE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDPDINVOICE"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "PDORDER"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "PDORDER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDPDORDER"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "SDINVOICE"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "SDINVOICE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDSDINVOICE"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "SDORDER"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "SDORDER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDSDORDER"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "SDSUPPLY"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "SDSUPPLY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDSDSUPPLY"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "SDCONSIGNMD"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "SDCONSIGNMD"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDSDCONSIGNMD"
                End With
            End With
            .Add(xField)
            xField = .newField
            With xField
                .Name = "PDRECEIPTD"
                .FType = SAFDataType.TSAFLink
                .LinkObject = "PDRECEIPTD"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAux Or LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDPDRECEIPTD"
                End With
            End With
            .Add(xField)
        End With
        ' The default query is set only after the fields exist, so the inner object can map its
        ' columns onto this layout. It reads every column of GDPROMPTDATE.
        mData.Query = "SELECT * FROM GDPROMPTDATE"
    End Sub
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GDPromptDate"
        End Get
    End Property
    ''' <summary>
    ''' Init, navigation, editing and Count go straight to the inner object, and their results and
    ''' failures come back unchanged.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function
    ''' <summary>
    ''' off moves the cursor relative to start, which is passed through as given and may be Nothing.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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
    ''' <summary>
    ''' The three flags keep their defaults of member query on, deep off and local query off unless
    ''' the caller overrides them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Reads delegate directly. Writes are split between reference assignment, assignment into a
    ''' linked object through a dotted name, and plain value assignment.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned by reference. Strings, numbers, dates and
            ' Nothing go through the value paths below.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            Else
                ' A dot means the name reaches into a link field, so the write is sent to that
                ' linked object rather than stored on this record.
                If InStr(1, pIndex, ".") > 0 Then
                    ' The inner object is marked SAFLocked before the linked object is fetched and
                    ' written. This setter never clears the flag.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFLocked, True)
                    Dim ndotpos As Integer = InStr(1, pIndex, ".")
                    ' The split uses the first dot only. For example, "GDDRAFT.NAME" has its dot
                    ' at position 8, so Left(…, 7) gives "GDDRAFT" and Mid(…, 9) gives "NAME". A
                    ' name like "A.B.C" sends "B.C" on to A.
                    Dim xobj As ISAFObject = mData.Field(Left(pIndex, ndotpos - 1))
                    ' The value is assigned through the linked object's own Field property, so
                    ' that object's rules decide how the rest of the name is handled.
                    xobj.Field(Mid(pIndex, ndotpos + 1)) = value
                Else
                    ' A plain name with a value is stored through let_Field, the value-assignment
                    ' route, rather than the reference route used for objects.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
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
    ''' <summary>
    ''' The result matches mData.IsValid. A failure also copies the inner object's error text into
    ''' mErrorDescription, so Attributes(SAFErrorException) can report it.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim valid As Boolean = mData.IsValid
            If Not valid Then
                ' Reading the inner object's SAFErrorException attribute here means the wrapper
                ' keeps its own copy of the message. That copy does not change if the inner object
                ' later clears its message.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorException)
                Return False
            End If
            ' Being at EOF never turns a valid result into a failure. Both this branch and the
            ' final return give True once the first check has passed.
            If mData.EOF Then
                Return True
            End If
            Return valid
        End Get
    End Property
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    ''' <summary>
    ''' A few attributes are answered locally and all others are read from the inner object. The
    ''' setter uses the same reference/value split as Field.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim xpar As ISAFParams
            Select Case index
                ' Builds a new collection on every call that describes the indexes the storage
                ' layer should create. It holds the clustered and primary key on ID plus one
                ' single-column secondary index for each ID link field.
                Case ISAFObjectAttributeEnum.SAFMeta 'Returns the class metadata
                    xpar = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(xpar, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(xpar, "Primary") = "ID"
                    ' Each index entry is keyed by the name "I_GDPromptDate_<field>" with
                    ' "Field_1" as its first and only column. The list must stay in step with the
                    ' secondary-index fields in InitFields.
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDCADOCUMENT", "Field_1") = "IDCADOCUMENT"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDGDDRAFT", "Field_1") = "IDGDDRAFT"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDGUDOCUMENT", "Field_1") = "IDGUDOCUMENT"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDPDINVOICE", "Field_1") = "IDPDINVOICE"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDPDORDER", "Field_1") = "IDPDORDER"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDSDORDER", "Field_1") = "IDSDORDER"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDSDSUPPLY", "Field_1") = "IDSDSUPPLY"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDSDCONSIGNMD", "Field_1") = "IDSDCONSIGNMD"
                    SAFServFunctions.ParamsValue(xpar, "I_GDPromptDate_IDPDRECEIPTD", "Field_1") = "IDPDRECEIPTD"
                    Return xpar
                Case ISAFObjectAttributeEnum.SAFErrorException
                    Return mErrorDescription
                ' SAFEOF and SAFBOF are always reported as False here, whatever the cursor
                ' position. The actual position is available through the EOF and BOF properties.
                Case ISAFObjectAttributeEnum.SAFEOF
                    Return False
                Case ISAFObjectAttributeEnum.SAFBOF
                    Return False
                ' This attribute returns a constant for this class instead of asking the inner
                ' object.
                Case ISAFObjectAttributeEnum.SAFErrorNumber
                    Return 32
                ' Every other attribute, including SAFLocked, is read from the inner object.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Object values other than strings are set by reference, and everything else goes
            ' through let_Attributes as a value, just as in the Field setter.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning this property finishes construction. The first non-Nothing value creates and sets
    ''' up mData, while later values only replace mSAFConnect and leave mData on its original
    ''' connection.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Because of this guard, InitFields runs once, and a second assignment does not reset
            ' the fields or discard the loaded data.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object sees this wrapper as its parent, so it can reach the wrapper's
                ' SAFType and overridden members.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Fields are built only after the inner object has both its parent and its
                ' connection, which are the last two things set before this call.
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Plain storage for the caller-assigned parent. Nothing else in this class reads it, and
    ''' Execute uses the connection's parent instead.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
