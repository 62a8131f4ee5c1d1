' A COM-visible business object for comment types that wraps an inner ISAFObject and forwards
' nearly every member to it. SAFConnect must be set first: on its first assignment it obtains the
' inner object from the connection, makes this wrapper that object's Parent, and builds the field
' layout and base query through InitFields. The wrapper's own logic sits in IsValid (a Code
' check), Execute (default parameters), the Field setter (dotted paths into linked objects) and
' the Attributes getter (fixed index, link and error answers). Validation messages are kept in
' mErrorDescription and read back through the last-error attribute. Option Compare Text makes this
' file's string comparisons and InStr calls ignore case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients see only
''' ISAFObject members, reached through late binding by this ProgId.
''' </summary>
<ComVisible(True), ProgId("GRCommentType_NET.GRCommentType"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None)>
Public Class GRCommentType
    Implements ISAFObject

    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work; it stays Nothing until SAFConnect is assigned, so any
    ''' member used before that fails on a null reference.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid and never reset, so after a later success the last-error attribute
    ''' still returns the previous message.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            ' A failure reported by the inner object wins, and its own error text is copied so the
            ' last-error attribute can report it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFATT_LASTERROR)
                Return False
            End If

            ' At EOF there is no current record to check, so the object counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' OrElse tests DBNull before the string comparison, so a null field is never compared
            ' with "".
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is the translated word for "Code" followed by the translated "must
                ' have a value" text.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLANG_NORMAL, SAFLanguageEnum.SAFLANG_IN_CLIPBOARD) & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLANG_NORMAL, SAFLanguageEnum.SAFLANG_IN_CLIPBOARD)
                Return False
            End If

            Return True
        End Get
    End Property


    ''' <summary>
    ''' Only when the caller passes no params is a fresh set built, and the ID is added only if pID
    ''' is not 0; caller-supplied params are sent unchanged and pID is ignored. Because params is
    ''' ByRef, a newly built set is handed back to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If IsNothing(params) Then
            params = mSAFConnect.Parent.newISAFParams()

            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears and rebuilds the seven field definitions in a fixed order, then sets the base query;
    ''' SAFConnect calls it once, right after the inner object is wired up.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            .Clear()

            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataType.SAFTYPE_ID
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_PRIMARY) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_NOT_NULL) = True
                .IndexType = IndexTypeEnum.SAFINDEXTYP_UNIQUE
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFTYPE_INTEGER
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_NOT_NULL) = True
            End With
            .Add(fld)

            ' CODE is required, unique and case-sensitively indexed, and IsValid enforces that it
            ' is not empty.
            fld = .newField
            With fld
                .Name = "CODE"
                .FType = SAFDataType.SAFTYPE_USTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_MUSTENTER) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_UNIQUE) = True
                .IndexType = IndexTypeEnum.SAFINDEXTYP_CASESENSITIVE
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "ISFILE"
                .FType = SAFDataType.SAFTYPE_BYTE
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_UNIQUE) = False
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME"
                .FType = SAFDataType.SAFTYPE_USTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_MUSTENTER) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_UNIQUE) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFTYPE_USTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_MUSTENTER) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFIELDATT_UNIQUE) = True
            End With
            .Add(fld)

            ' Object-typed field that links to GRCOMMENT rows by foreign key; the <?> in LinkQuery
            ' is the placeholder, and the link property pairs GRCOMMENT's IDGRCOMMENTTYPE column
            ' with this record's ID.
            fld = .newField
            With fld
                .Name = "GRCOMMENT"
                .FType = SAFDataType.SAFTYPE_OBJECT
                .LinkObject = "GRCOMMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLINK_FOREIGNKEY
                .LinkQuery = "IDGRCOMMENTTYPE=<?>"
                With .LinkProperty
                    .Name = "IDGRCOMMENTTYPE"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
        End With

        ' Set after the fields so the query matches the layout just defined.
        mData.Query = "SELECT * FROM GRCOMMENTTYPE"
    End Sub

    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return "GRCommentType"
        End Get
    End Property
    ''' <summary>
    ''' From here on the navigation, editing and state members pass straight to mData, so their
    ''' results and errors are those of the inner object.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function
    Private Function Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFIND_DEFAULT) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure

        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set
            ' Non-string object references are stored directly, so assigning an object is never
            ' parsed as a dotted path.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name addresses a field inside a linked object. The split is at the
                ' first dot only: with "GRCOMMENT.X" the dot is at position 10, Left gives
                ' "GRCOMMENT", and Mid from 11 gives "X"; any further dots go to the linked
                ' object's own Field.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Set before the linked object is read, and left on afterwards.
                    mData.Attributes(ISAFObjectAttributeEnum.SAFATT_FORCE_SERVER_LOAD) = True

                    Dim p As Integer = InStr(1, pIndex, ".")
                    ' The named field must hold an ISAFObject, or this conversion fails.
                    Dim o As ISAFObject = mData.Field(Left(pIndex, p - 1))
                    o.Field(Mid(pIndex, p + 1)) = value
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            ' Listed attributes are answered here, and every other index falls through to mData.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFATT_GET_QUERY_PARAMS
                    ' Describes the table's indexes: ID is clustered and primary, and a unique
                    ' index named U_GRCommentType_CODE covers CODE.
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_GRCommentType_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_GRCommentType_CODE", "Field_1") = "CODE"
                    Return params

                Case ISAFObjectAttributeEnum.SAFATT_LINK_QUERY_PARAMS
                    ' Bounds (0, 2) give one row of three columns: linked type, its foreign-key
                    ' column, and a True flag.
                    Dim lParams(0, 2) As Object
                    lParams(0, 0) = "GRComment"
                    lParams(0, 1) = "IDGRCOMMENTTYPE"
                    lParams(0, 2) = True
                    Return lParams

                Case ISAFObjectAttributeEnum.SAFATT_LASTERROR
                    ' Answers from this class's own field rather than mData, so an inner error
                    ' shows here only after IsValid has copied it.
                    Return mErrorDescription

                ' These two are always False for this type, whatever the inner object holds.
                Case ISAFObjectAttributeEnum.SAFATT_LOADING_DATA
                    Return False

                Case ISAFObjectAttributeEnum.SAFATT_ERROR_HAPPENED
                    Return False

                Case ISAFObjectAttributeEnum.SAFATT_MAX_ARRAY_SIZE_PK
                    Return 50

            End Select

            Return mData.Attributes(index)
        End Get
        Set
            ' Both branches forward the value to mData; the fixed cases in the getter still answer
            ' from this class whatever is set.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get

            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)

            mSAFConnect = Value

            ' The inner object is created only on the first assignment; later assignments replace
            ' mSAFConnect but leave mData on its first connection. Parent and SAFConnect are wired
            ' before InitFields, which needs mData.Fields.
            If IsNothing(mData) Then
                mData = mSAFConnect.GetISAFObjectImpl

                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property
    ''' <summary>
    ''' This is the wrapper's own parent, separate from mData.Parent, which always points back to
    ''' this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
