' Wraps a generic SAF data object so that it behaves as the GRComment business object exposed to
' COM. Setting SAFConnect creates the inner object, links it back to this wrapper, and defines the
' comment table's fields and query; almost every interface member then forwards to that inner
' object. Init orders rows by SortNo then ID when no order is set, AddNew numbers each new row
' after the last one, and Update deletes file-type comments that point to neither a file nor a
' link. Several attributes are answered here instead of by the inner object: index definitions,
' the error text saved by IsValid, and previous/next moves routed through MoveRow. SAFConnect must
' be set before any other member, because nearly all of them use mData or mSAFConnect. Option
' Compare Text makes string comparisons here, such as the empty Filelink tests and the Select Case
' on Name, ignore case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients reach the class only through its ISAFObject interface, since no class interface is
''' generated; the ProgId is the name used to create it late-bound.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ProgId("GRComment_NET.GRComment")>
Public Class GRComment : Implements ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property. Its Parent supplies the parameter sets and
    ''' lookup objects used by Update, Execute and Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object created once from the connection; it holds the rows, fields and cursor
    ''' that nearly every member forwards to. It stays Nothing until SAFConnect is first set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text copied from mData when IsValid fails, and returned by the aERRORDESCRIPTION
    ''' attribute. It starts empty and is not cleared by a later successful check.
    ''' </summary>
    Private mErrorDescription As String

    Public Sub New()
        mErrorDescription = ""
    End Sub

    ''' <summary>
    ''' Before saving, a comment whose type is marked IsFile is deleted instead if it no longer
    ''' points to a file or a link. Both delete paths return the result of the delete.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        'If File and Filelink is empty then delete row
        If CLng(mData.Field("IDGRCommentType")) Then
            ' A nonzero comment type ID counts as True, so comments without a type skip every
            ' check below and are saved normally. This lookup fetches the IsFile flag of the
            ' comment's type.
            Dim ldata As ISAFObject = mSAFConnect.Parent.InitObject("SELECT IsFile FROM GRCommentType WHERE ID = " & CLng(mData.Field("IDGRCommentType")), "", "", "", 1)
            'If not a File then update
            If ldata.Field("IsFile") Then
                'First check if IDSAFFile has been deleted
                ldata = mSAFConnect.Parent.InitObject("SELECT Name FROM SAFFile WHERE ID = " & CInt(mData.Field("IDSAFFile")), "", "", "", 1)
                ' The SAFFile lookup above runs before this test even when IDSAFFile is 0, and
                ' only the ElseIf branch uses its result. For example, IDSAFFile 0 with an empty
                ' Filelink is deleted here, while IDSAFFile 0 with a link set fails both branches
                ' and reaches the normal update.
                If CInt(mData.Field("IDSAFFile")) = 0 AndAlso CStr(mData.Field("Filelink")) = "" Then
                    'Delete record according to SAF
                    ISAFObject_Update = mData.Delete()
                    ' Leaving here keeps the deleted row from also being passed to mData.Update at
                    ' the end.
                    Exit Function
                ElseIf CInt(mData.Field("IDSAFFile")) Then
                    ' A missing SAFFile row (EOF) or one with an empty Name deletes the comment when
                    ' Filelink is empty. EOF is tested first, so Name is never read past the end.
                    If CStr(mData.Field("Filelink")) = "" AndAlso (ldata.EOF OrElse CStr(ldata.Field("Name")) = "") Then
                        'Delete record according to SAF
                        ISAFObject_Update = mData.Delete()
                        Exit Function
                    End If
                End If
            End If
        End If
        ' Reached by every row not deleted above: a row with no type, a type without IsFile, a row
        ' with a link set, or a file row whose SAFFile record still has a name.
        ISAFObject_Update = mData.Update
    End Function

    ''' <summary>
    ''' Applies the default order only when the caller left Order empty, so an order set before Init
    ''' is kept. The return value is the result of mData.Init; the cursor moves that follow do not
    ''' change it.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        If mData.Order = "" Then
            mData.Order = "SortNo, ID"
        End If
        ISAFObject_Init = mData.Init
        ' The results of both moves are discarded; after Init the cursor sits on the first row.
        mData.LastRec()
        mData.FirstRec()
    End Function

    ''' <summary>
    ''' Numbers the new row one past the SortNo of the current last row. For example, if the last
    ''' row has SortNo 7, the new row gets 8. The result of AddNew is returned, even though the
    ''' SortNo assignment happens after it.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim SortNo As Integer
        With mData
            .LastRec()
            ' Read before AddNew, while the cursor is still on the last existing row; the
            ' assignment after AddNew writes to the row that AddNew creates.
            SortNo = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew
            .Field("SortNo") = SortNo
        End With
    End Function

    ''' <summary>
    ''' Public, so it can be called directly as well as through Execute and the previous/next
    ''' attributes. All row moving is done by the shared MoveRecord service, which receives the
    ''' parameters exactly as passed.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As ISAFParams) As Object
        MoveRow = SAFServFunctions.MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' Handles MoveRow itself and forwards every other name, with the same parameters, to
    ''' mData.Execute. When the caller supplies params, pID is ignored and the set is passed on as
    ''' given.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal Name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of 0, the default, adds no ID entry. Because params is ByRef, a newly built
            ' set also becomes visible to the caller.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Under Option Compare Text, a name matches MoveRow regardless of case.
        Select Case Name
            Case "MoveRow"
                ISAFObject_Execute = MoveRow(params)
            Case Else
                ISAFObject_Execute = mData.Execute(Name, params)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds mData's field list and sets the base query; it runs once, when the inner object is
    ''' created. The fields fall into three groups: the comment's own columns, hidden ID columns
    ''' marked with IndexType 1, and object fields that each link to another SAF object through one
    ''' of those ID columns.
    ''' </summary>
    Private Sub InitFields()
        Dim oField As ISAFField
        With mData.Fields
            ' Clearing first means that a repeated call replaces the definitions instead of
            ' appending duplicates.
            .Clear()
            'ID
            oField = .newField
            With oField
                ' ID is read-only, excluded from updates, and the only field with IndexType 2.
                .Name = "ID"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faREADONLY) = True
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .IndexType = 2
            End With
            .Add(oField)
            'SYS_FLAGS
            oField = .newField
            With oField
                ' SYS_FLAGS is excluded from updates but, unlike ID, is not marked read-only.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.dtINTEGER
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
            End With
            .Add(oField)
            'SORTNO
            oField = .newField
            With oField
                ' Init and AddNew read and write this column as SortNo; it sets the default row
                ' order and the numbering of new rows.
                .Name = "SORTNO"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faDISPLAY) = True
            End With
            .Add(oField)
            'FILELINK
            oField = .newField
            With oField
                .Name = "FILELINK"
                .FType = SAFDataType.dtSTRING
                ' Holds up to 255 characters. Update treats an empty value as having no link.
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.faDISPLAY) = True
            End With
            .Add(oField)
            'DESCRIPTION
            oField = .newField
            With oField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.dtMEMO
                .Attributes(ISAFFieldAttributeEnum.faDISPLAY) = True
            End With
            .Add(oField)
            'COMMENTDATE
            oField = .newField
            With oField
                .Name = "COMMENTDATE"
                .FType = SAFDataType.dtDATE
                .Attributes(ISAFFieldAttributeEnum.faDISPLAY) = True
            End With
            .Add(oField)
            'ACTION
            oField = .newField
            With oField
                .Name = "ACTION"
                .FType = SAFDataType.dtSTRING
                .Size = 127
                ' ACTION is the only field marked mandatory.
                .Attributes(ISAFFieldAttributeEnum.faMANDATORY) = True
                .Attributes(ISAFFieldAttributeEnum.faDISPLAY) = True
            End With
            .Add(oField)
            oField = .newField
            'IDGRCOMPCONTPERSON
            With oField
                ' This and each following ID column are hidden, excluded from updates and given
                ' IndexType 1. Each also has an index entry reported by the aDEFAULTQUERYMEMBERS
                ' attribute, and the two lists must stay in step.
                .Name = "IDGRCOMPCONTPERSON"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDGRCOMPANY
            oField = .newField
            With oField
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDGRARTICLE
            oField = .newField
            With oField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDGRTERMPAYMENT
            oField = .newField
            With oField
                .Name = "IDGRTERMPAYMENT"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDGRTERMDELIVERY
            oField = .newField
            With oField
                .Name = "IDGRTERMDELIVERY"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDGRCOMMENTTYPE
            oField = .newField
            With oField
                ' Update reads this column to look up whether the comment's type is a file type.
                .Name = "IDGRCOMMENTTYPE"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDGDOCUMENT
            oField = .newField
            With oField
                .Name = "IDGDOCUMENT"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDEREMPLOYEE
            oField = .newField
            With oField
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDGRPROJECT
            oField = .newField
            With oField
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDDRSTORE
            oField = .newField
            With oField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'IDSAFFILE
            oField = .newField
            With oField
                ' Update reads this column to find the linked SAFFile row; 0 means no file.
                .Name = "IDSAFFILE"
                .FType = SAFDataType.dtLONG
                .Attributes(ISAFFieldAttributeEnum.faNOUPDATE) = True
                .Attributes(ISAFFieldAttributeEnum.faINVISIBLE) = True
                .IndexType = 1
            End With
            .Add(oField)
            'GRCOMPCONTPERSON
            oField = .newField
            With oField
                ' Each object field links manually to the object named in LinkObject. Its link
                ' query compares the linked object's ID with a placeholder, and LinkProperty pairs
                ' ID with the hidden column named in Value.
                .Name = "GRCOMPCONTPERSON"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GRCOMPCONTPERSON"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPCONTPERSON"
                End With
            End With
            .Add(oField)
            'GRCOMPANY
            oField = .newField
            With oField
                .Name = "GRCOMPANY"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(oField)
            'GRARTICLE
            oField = .newField
            With oField
                .Name = "GRARTICLE"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(oField)
            'GRTERMPAYMENT
            oField = .newField
            With oField
                .Name = "GRTERMPAYMENT"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GRTERMPAYMENT"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTERMPAYMENT"
                End With
            End With
            .Add(oField)
            'GRTERMDELIVERY
            oField = .newField
            With oField
                .Name = "GRTERMDELIVERY"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GRTERMDELIVERY"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTERMDELIVERY"
                End With
            End With
            .Add(oField)
            'GRCOMMENTTYPE
            oField = .newField
            With oField
                .Name = "GRCOMMENTTYPE"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GRCOMMENTTYPE"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMMENTTYPE"
                End With
            End With
            .Add(oField)
            'GDOCUMENT
            oField = .newField
            With oField
                .Name = "GDOCUMENT"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDOCUMENT"
                End With
            End With
            .Add(oField)
            'EREMPLOYEE
            oField = .newField
            With oField
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(oField)
            'GRPROJECT
            oField = .newField
            With oField
                .Name = "GRPROJECT"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(oField)
            'DRSTORE
            oField = .newField
            With oField
                .Name = "DRSTORE"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(oField)
            'SAFFILE
            oField = .newField
            With oField
                ' Links the SAFFile record whose Name Update checks when deciding whether to
                ' delete a file comment.
                .Name = "SAFFILE"
                .FType = SAFDataType.dtOBJECT
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.laMANUAL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(oField)
            ' Set after the fields are defined; Init later supplies the default order if none is
            ' given.
            mData.Query = "SELECT * FROM GRCOMMENT"
        End With
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Type name reported to the framework; the index names in the attributes use the same
            ' GRComment prefix.
            ISAFObject_SAFType = "GRComment"
        End Get
    End Property

    ''' <summary>
    ''' This member and the navigation, count, requery, find, structure and row members below
    ''' forward unchanged to mData, so they share the cursor used by Update, AddNew and IsValid.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' Deletes directly, without the file checks that Update applies.
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sffdFIRST) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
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
    ''' Reads forward directly to mData. Writes take one of three paths: object values other than
    ''' strings use the reference setter, a dotted name writes into a linked object, and any other
    ''' value uses let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also True for strings, so strings are excluded here and reach the
            ' value setter instead.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Force evaluation
                    mData.let_Attributes(ISAFObjectAttributeEnum.aFORCEEVALUATE, True)
                    ' InStr is 1-based. For GRCOMPANY.NAME the dot is at 10, so Left takes the 9
                    ' characters GRCOMPANY and Mid from 11 gives NAME.
                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim obj As ISAFObject
                    ' Only the first dot splits the name. For A.B.C, field A is read as an object,
                    ' and B.C is passed to that object's Field setter.
                    obj = mData.Field(Left(pIndex, pos - 1))
                    obj.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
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

    ''' <summary>
    ''' On failure, copies mData's error text into mErrorDescription so that the aERRORDESCRIPTION
    ''' attribute can return it. On success, both branches return True, whether or not the cursor is
    ''' past the end.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim lValid As Boolean = mData.IsValid
            If lValid = False Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.aERRORDESCRIPTION))
                Return False
            Else
                ' Even though EOF may be true, dont interpret as invalid.
                If mData.EOF Then
                    Return True
                End If
            End If
            Return lValid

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

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Describes the table's keys and indexes: ID is clustered and primary, and each
                ' hidden ID column gets an index named I_GRComment_ plus its column name. This
                ' list must match the fields that InitFields gives IndexType 1.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.aDEFAULTQUERYMEMBERS
                    Dim lparams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lparams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(lparams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGRCOMPCONTPERSON", "Field_1") = "IDGRCOMPCONTPERSON"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGRTERMPAYMENT", "Field_1") = "IDGRTERMPAYMENT"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGRTERMDELIVERY", "Field_1") = "IDGRTERMDELIVERY"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGRCOMMENTTYPE", "Field_1") = "IDGRCOMMENTTYPE"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDEREMPLOYEE", "Field_1") = "IDEREMPLOYEE"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDDRSTORE", "Field_1") = "IDDRSTORE"
                    SAFServFunctions.ParamsValue(lparams, "I_GRComment_IDSAFFILE", "Field_1") = "IDSAFFILE"
                    Return lparams

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.aERRORDESCRIPTION
                    ' Returns the text saved by the last failed IsValid, not a value fetched from
                    ' mData.
                    Return mErrorDescription

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.aMODIFIED
                    'do not pass modified status. Hidden fields may trigger modified state.
                    Return False

                ' Reports the object as not updateable, whatever mData's own value is.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.aUPDATEABLE
                    Return False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.aMAXLISTCOUNT
                    ' Reports 1 here instead of mData's own value.
                    Return 1

                ' Previous and next requests are routed to MoveRow. OB carries mData, not this
                ' wrapper, and Direction carries the requested attribute itself, so the move
                ' service can tell the two cases apart.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.aPREVRECINDEX, SAFTypeLibNET.ISAFObjectAttributeEnum.aNEXTRECINDEX
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "OB") = mData
                    SAFServFunctions.ParamsValue(params, "Direction") = index
                    Return MoveRow(params)

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.aRELATIONQUERYENABLED
                    Return True

                Case Else
                    ' Every other attribute is read from mData unchanged.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: objects other than strings use the
            ' reference setter, and everything else uses let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The first set creates mData, gives it this wrapper as Parent and the same connection, then
    ''' defines its fields. Later sets replace only mSAFConnect, so mData keeps the connection it
    ''' was created with.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' This guard ensures the inner object and its field list are built only once.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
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
        Set(ByVal Parent As ISAFObject)
            mParent = Parent
        End Set
    End Property

End Class
