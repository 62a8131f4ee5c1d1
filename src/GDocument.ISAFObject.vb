' Makes GDocument usable as an ISAFObject by forwarding nearly every record, navigation, query and
' metadata call to mData, an inner ISAFObject that the connection supplies. mData is created only
' when SAFConnect is first assigned, so SAFConnect must be set before any other member here is
' used. The class adds its own behaviour in a few places: the Field setter resolves dotted names
' and records REFTYPE, AddNew and Delete call the OnAddNew and OnDelete hooks, and the Attributes
' getter answers some attributes itself. Option Compare Text makes string tests such as pIndex =
' "DOCUMENT" case-insensitive, so "document" matches too.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class GDocument
    Implements ISAFObject, ISAFCallback

#Region " ISAFObject_ Interface "
    ''' <summary>
    ''' Returns a fixed type name without going to mData. The Field setter below reads this same
    ''' property from a linked object to fill REFTYPE.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            Return "GDocument"
        End Get
    End Property

    ''' <summary>
    ''' The getter passes the name to mData unchanged. Only the setter splits dotted names.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is True for objects and for Nothing, so Nothing also takes this branch.
            ' Strings are reference types but are routed with numbers and dates to the scalar
            ' path. Objects are stored through the Field property and scalars through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                ' The linked object's type goes into REFTYPE before DOCUMENT itself is stored, so
                ' the type is recorded even if the object is later read back only by ID. Nothing
                ' clears the link and leaves REFTYPE as it is.
                If pIndex = "DOCUMENT" AndAlso value IsNot Nothing Then mData.Field("REFTYPE") = CType(value, ISAFObject).SAFType
                mData.Field(pIndex) = value
            Else
                ' Only strings and scalars reach this split; an object with a dotted name was
                ' stored under the full name by the branch above. For "PARTNER.NAME" the dot is at
                ' 8, so Left gives "PARTNER" and Mid gives "NAME". Only the first dot splits the
                ' name, so "A.B.C" hands "B.C" on to member A.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The link-changed attribute is set before the nested write, so it stays set
                    ' even if that write throws.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFLINKOBJECTCHANGED, True)
                    Dim dotPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The field before the dot must hold an ISAFObject. Otherwise the cast fails
                    ' or member is Nothing and the write throws.
                    Dim member As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
                    member.Field(Mid(pIndex, dotPos + 1)) = value
                Else
                    ' A name without a dot is a plain field of this record and goes straight to
                    ' mData.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initialisation is done entirely by mData. It needs mData to exist already, which happens
    ''' only through the SAFConnect setter.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ' mData creates the new record before OnAddNew runs, so the hook sees the new row. The
        ' hook runs even when AddNew returns False, and the result it returns comes only from
        ' mData.
        Dim res = mData.AddNew
        OnAddNew()
        Return res
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' No hook runs around saving. Success or failure is exactly what mData reports.
        Dim res = mData.Update
        Return res
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' OnDelete runs first, while the current record still exists. It runs even if mData.Delete
        ' then fails.
        OnDelete()
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Move and the FirstRec, LastRec, PrevRec and NextRec calls below only change mData's
        ' current position. BOF, EOF and Bookmark read that same position.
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

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (member query on, not deep, not local) are passed to mData as they are.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.dirFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The default rows value of -1 is passed through unchanged, so its meaning is set by mData.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function


    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Order, Filter and Query are stored only on mData. Their effect on the rows depends on how
    ''' mData applies them.
    ''' </summary>
    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers six attributes itself and sends every other index to mData. The setter
    ''' always writes to mData, so setting one of those six never changes what this getter returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.oaSortFields
                    ' A new params object is built on every call. This uses mSAFConnect.Parent, so
                    ' SAFConnect must already be set. "Clustered" and "Primary" are both ID. Each
                    ' named index lists its columns in order as Field_1 to Field_n; for example,
                    ' I_GDocument_SourceDocNo_IDPartner_Ref has four columns: SourceDocNo,
                    ' IDPartner, RefType and DocState.
                    Dim res As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(res, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DocDate_RefType", "Field_1") = "DocDate"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DocDate_RefType", "Field_2") = "RefType"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_SourceDocNo_IDPartner_Ref", "Field_1") = "SourceDocNo"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_SourceDocNo_IDPartner_Ref", "Field_2") = "IDPartner"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_SourceDocNo_IDPartner_Ref", "Field_3") = "RefType"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_SourceDocNo_IDPartner_Ref", "Field_4") = "DocState"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DocDate_IDPartner", "Field_1") = "DocDate"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DocDate_IDPartner", "Field_2") = "IDPartner"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_IDGDContract_DocDate", "Field_1") = "IDGDContract"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_IDGDContract_DocDate", "Field_2") = "DocDate"

                    ' The entries from here on are single-column indexes, one for each listed
                    ' field.
                    SAFServFunctions.ParamsValue(res, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_SOURCEDOCNO", "Field_1") = "SOURCEDOCNO"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_REFERENCENO", "Field_1") = "REFERENCENO"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DOCNAME", "Field_1") = "DOCNAME"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DOCGUID", "Field_1") = "DOCGUID"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DOCDATE", "Field_1") = "DOCDATE"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_DEALDATE", "Field_1") = "DEALDATE"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_IDPARTNER", "Field_1") = "IDPARTNER"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(res, "I_GDocument_REFTYPE", "Field_1") = "REFTYPE"

                    Return res

                Case ISAFObjectAttributeEnum.oaDependetMembers
                    ' Each row holds a type name, a field name and a Boolean. A type can appear
                    ' more than once with different fields; GDocRel, for example, appears with
                    ' both IDPREVDOC and IDNEXTDOC. The 35-by-3 array is built fresh on each call,
                    ' so a caller that changes it does not affect later calls. Only three rows
                    ' carry True: VDVoucherRow, BDBookingO and DOPosition.
                    Dim res(,) As Object = {{"VDVoucherRow", "IDSOURCEDOC", True}, _
                                            {"GRComment", "IDGDOCUMENT", False}, _
                                            {"GDocRel", "IDPREVDOC", False}, _
                                            {"GDocRel", "IDNEXTDOC", False}, _
                                            {"GDTax", "IDGDOCUMENT", False}, _
                                            {"BBooking", "IDDOC", False}, _
                                            {"BDBookingO", "IDSOURCEDOC", True}, _
                                            {"BTBooking", "IDDOC", False}, _
                                            {"BPBookingRow", "IDDOC", False}, _
                                            {"BPDaybookRow", "IDGDOCUMENT", False}, _
                                            {"VPBalanceVoucher", "IDGDOCUMENT", False}, _
                                            {"VPBalanceDoc", "IDGDOCUMENT", False}, _
                                            {"VPIBalanceRow", "IDGDOCUMENT", False}, _
                                            {"VPIBalanceDoc", "IDGDOCUMENT", False}, _
                                            {"VPIBalanceDoc", "IDSOURCEDOC", False}, _
                                            {"VPIBalanceDoc", "IDSDINVOICE", False}, _
                                            {"VPIMadeOutVoucher", "IDGDOCUMENT", False}, _
                                            {"VPIMadeOutDoc", "IDGDOCUMENT", False}, _
                                            {"VPIMadeOutPenalty", "IDGDOCUMENT", False}, _
                                            {"VPFlowRow", "IDGDOCUMENT", False}, _
                                            {"VPFlowDoc", "IDGDOCUMENT", False}, _
                                            {"VPSettlVoucher", "IDGDOCUMENT", False}, _
                                            {"VPSettlDoc", "IDGDOCUMENT", False}, _
                                            {"SAFBTransaction", "IDSOURCEDOC", False}, _
                                            {"SAFBTransaction", "IDGDOCUMENT", False}, _
                                            {"VPTelebankRow", "IDGDOCUMENT", False}, _
                                            {"DOPosition", "IDGDOCUMENT", True}, _
                                            {"DDStoreDRow", "IDGDOCUMENT", False}, _
                                            {"DDStoreDRow", "IDDOC", False}, _
                                            {"SAFNoteRow", "IDGDOCUMENT", False}, _
                                            {"SAFNote", "IDGDOCUMENT", False}, _
                                            {"GDDraft", "IDCREATEDDOC1", False}, _
                                            {"GDDraft", "IDCREATEDDOC2", False}, _
                                            {"BPGLedgerRow", "IDGDOCUMENT", False}, _
                                            {"VPIKMDInf", "IDGDOCUMENT", False}}
                    Return res

                Case ISAFObjectAttributeEnum.oaErrorDescription
                    ' The message comes from this class's own field, not from mData.
                    Return Me.mErrorDescription

                Case ISAFObjectAttributeEnum.oaCacheData
                    ' Fixed at False whatever mData holds.
                    Return False

                Case ISAFObjectAttributeEnum.oaIsServerObject
                    Return False

                Case ISAFObjectAttributeEnum.oaCacheSessionNumberMode
                    ' A fixed value returned without reading mData.
                    Return 6

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same object-versus-scalar split as the Field setter: objects through the
            ' Attributes property, scalars through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' Every assignment replaces mSAFConnect, but mData is built only on the first one, and
            ' later connections are never passed on to an existing mData. If the first value is
            ' Nothing, the GetISAFObjectImpl call throws.
            mSAFConnect = value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData is linked back to this object and its connection before InitFields runs.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' The parent is kept only in this object and is not passed to mData, whose own Parent
            ' is always this document.
            mParent = value
        End Set
    End Property

#End Region
End Class
