' Option Compare Text makes the `=` test in UpdateTableStruc and the Select Case in Execute
' case-insensitive, so "update_view" and "updatetablestruc" also match. GDTax is a COM-visible
' ISAFObject that hands nearly every call to an inner data object, mData. Assigning SAFConnect is
' what creates mData, makes this wrapper its parent, hands it the connection and builds its field
' list through InitFields; until then any member that touches mData or mSAFConnect fails. Execute
' sends "UpdateTableStruc" to a local method that can first create a per-document summary view,
' and passes every other command straight to mData. Attributes supplies index layout, stored error
' text and fixed flags before falling back to mData.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ProgId("GDTax_NET.GDTax")>
Public Class GDTax
    Implements ISAFObject

    ''' <summary>
    ''' Connection assigned through SAFConnect; it supplies the params factory used by Execute,
    ''' UpdateTableStruc and Attributes, and the inner object.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that almost every member delegates to. It is created only on the first
    ''' SAFConnect assignment and keeps the connection it was given then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Set by IsValid when the inner object fails validation and returned by
    ''' Attributes(sdoErrorDescription); a later successful validation leaves the old text in place.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Always returns Nothing. When Action is "Update_View", it first asks the connection to create
    ''' the C_GDTax view. In every case it then forwards the caller's params unchanged to mData's
    ''' UpdateTableStruc with ID 0, so the view step always runs before the table update.
    ''' </summary>
    Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        UpdateTableStruc = Nothing
        Dim paramsView As ISAFParams
        If CStr(ParamsValue(pParams, "Action")) = "Update_View" Then
            paramsView = mSAFConnect.Parent.newISAFParams
            ParamsValue(paramsView, "Name") = "C_GDTax"
            ' The view has one row per IDGDocument with the six amount columns summed; two tax
            ' rows for document 7 with TaxAmount 10 and 5 give a single row for 7 with TaxAmount
            ' 15.
            ParamsValue(paramsView, "Select") = "SELECT A.IDGDocument, SUM(A.Amount) AS Amount, SUM(A.AmountBase) AS AmountBase, SUM(A.AmountRef) AS AmountRef, SUM(A.TaxAmount) AS TaxAmount, SUM(A.TaxAmountBase) AS TaxAmountBase, SUM(A.TaxAmountRef) AS TaxAmountRef FROM GDTax A GROUP BY A.IDGDocument"
            mSAFConnect.Execute("CreateView", paramsView)
            paramsView = Nothing
        End If
        mData.Execute("UpdateTableStruc", pParams, 0)
    End Function

    ''' <summary>
    ''' A missing params is replaced by a fresh set, and because the argument is ByRef the caller
    ''' receives it. A nonzero pID is stored as "ID" inside that set rather than passed on, and the
    ''' inner object always gets pID 0. When the caller supplies params, pID is ignored entirely.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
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
    ''' Rebuilds the inner field list and then sets the base query; it runs once, right after mData
    ''' is created in the SAFConnect setter. The list holds ID as primary key, six numeric amount
    ''' columns flagged for busy access, four required long key fields and four member fields that
    ''' resolve those keys.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            ' Clearing first means the list holds only the fields added below, whatever the inner
            ' object started with.
            .Clear()

            fld = .newField
            With fld
                .Name = "ID"
                .FType = SAFDataType.sdtLong
                .Attributes(ISAFFieldAttributeEnum.sdfDerivedAccess) = True
                .Attributes(ISAFFieldAttributeEnum.sdfUpdateAccess) = True
                .IndexType = IndexTypeEnum.itPrimary
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.sdfUpdateAccess) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.sdtNumber
                .Attributes(ISAFFieldAttributeEnum.sdfBusyAccess) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.sdtNumber
                .Attributes(ISAFFieldAttributeEnum.sdfBusyAccess) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.sdtNumber
                .Attributes(ISAFFieldAttributeEnum.sdfBusyAccess) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AMOUNT"
                .FType = SAFDataType.sdtNumber
                .Attributes(ISAFFieldAttributeEnum.sdfBusyAccess) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.sdtNumber
                .Attributes(ISAFFieldAttributeEnum.sdfBusyAccess) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "AMOUNTREF"
                .FType = SAFDataType.sdtNumber
                .Attributes(ISAFFieldAttributeEnum.sdfBusyAccess) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDGDOCUMENT"
                .FType = SAFDataType.sdtLong
                .Attributes(ISAFFieldAttributeEnum.sdfUpdateAccess) = True
                .Attributes(ISAFFieldAttributeEnum.sdfRequired) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDGRTAX"
                .FType = SAFDataType.sdtLong
                .Attributes(ISAFFieldAttributeEnum.sdfUpdateAccess) = True
                .Attributes(ISAFFieldAttributeEnum.sdfRequired) = True
                ' This secondary index matches the I_GDTax_IDGRTAX entry that Attributes reports
                ' under sdoClusters.
                .IndexType = IndexTypeEnum.itSecondary
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDREALEXPENSEACCOUNT"
                .FType = SAFDataType.sdtLong
                .Attributes(ISAFFieldAttributeEnum.sdfUpdateAccess) = True
                .Attributes(ISAFFieldAttributeEnum.sdfRequired) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDREALINCOMEACCOUNT"
                .FType = SAFDataType.sdtLong
                .Attributes(ISAFFieldAttributeEnum.sdfUpdateAccess) = True
                .Attributes(ISAFFieldAttributeEnum.sdfRequired) = True
            End With
            .Add(fld)

            ' Each member field names a linked object type, follows the value and uses
            ' LinkProperty to pair the linked object's ID with a local key field. Here GDOCUMENT
            ' is paired with IDGDOCUMENT; the three members below repeat this shape.
            fld = .newField
            With fld
                .Name = "GDOCUMENT"
                .FType = SAFDataType.sdtMember
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.sdfFollowValue
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDOCUMENT"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "GRTAX"
                .FType = SAFDataType.sdtMember
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.sdfFollowValue
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "REALEXPENSEACCOUNT"
                .FType = SAFDataType.sdtMember
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sdfFollowValue
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREALEXPENSEACCOUNT"
                End With
            End With
            .Add(fld)

            ' Both account members link to BRACCOUNT and differ only in their local key field.
            fld = .newField
            With fld
                .Name = "REALINCOMEACCOUNT"
                .FType = SAFDataType.sdtMember
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sdfFollowValue
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREALINCOMEACCOUNT"
                End With
            End With
            .Add(fld)

        End With
        ' The query is set only after the field list is complete.
        mData.Query = "SELECT * FROM GDTAX"
    End Sub

    ''' <summary>
    ''' Fixed type name, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "GDTax"
        End Get
    End Property
    ''' <summary>
    ''' This method and the record, navigation and property members below pass straight to mData, so
    ''' SAFConnect must be assigned first.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function
    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Setter: a non-string object value is assigned to the inner field directly. Every other value
    ''' goes through let_Field, or, for a dotted name, is passed to a member object.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also true for strings, so strings are excluded here and follow the
            ' value path.
            If IsReference(Value) Then
                If Not TypeOf Value Is String Then
                    mData.Field(pIndex) = Value
                    Exit Property
                End If
            End If
            ' For a dotted name, the name is split at the first dot and path mode is turned on for
            ' the inner object, where it stays. The left part then selects a member object that
            ' receives the rest: "GRTAX.NAME" sets NAME on the object held in the GRTAX field, and
            ' any further dots are left for that object.
            If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.sdoSAFPath, True)
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject).Field(Mid(pIndex, pos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order()
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' Reports the inner object's validity. On failure it also copies the inner error description
    ''' into mErrorDescription so callers can read it back through Attributes.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim res As Boolean = mData.IsValid
            If Not res Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.sdoErrorDescription))
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return res
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    ''' <summary>
    ''' Getter: sdoClusters builds a new params set on every call. It describes clustering on
    ''' IDGDocument, the primary key ID and the IDGRTAX secondary index declared in InitFields.
    ''' Audit and dictionary flags are always False here, the display mask is the constant 61, and
    ''' every other index is answered by mData.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim res As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.sdoClusters
                    res = mSAFConnect.Parent.newISAFParams
                    ParamsValue(res, "Clustered") = "IDGDocument"
                    ParamsValue(res, "Primary") = "ID"
                    ParamsValue(res, "I_GDTax_IDGRTAX", "Field_1") = "IDGRTAX"

                    Attributes = res
                Case ISAFObjectAttributeEnum.sdoErrorDescription
                    Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.sdoAudit
                    Attributes = False
                Case ISAFObjectAttributeEnum.sdoIsDictionary
                    Attributes = False
                Case ISAFObjectAttributeEnum.sdoDisplayMask
                    Attributes = 61
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string objects are assigned directly, and
            ' strings and plain values go through let_Attributes.
            If IsReference(Value) Then
                If Not TypeOf Value Is String Then
                    mData.Attributes(index) = Value
                    Exit Property
                End If
            End If
            mData.let_Attributes(index, Value)
        End Set
    End Property
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    ''' <summary>
    ''' Setter: only the first assignment, while mData is Nothing, creates the inner object. It sets
    ''' this wrapper as the inner object's Parent, gives it the connection and then builds the
    ''' fields. Later assignments replace only mSAFConnect.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only stored and returned; it does not affect the inner object's own Parent.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
