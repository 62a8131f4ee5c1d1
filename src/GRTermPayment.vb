' Implements a COM-visible payment-terms business object by wrapping a generic storage object
' obtained from the connection and passing most ISAFObject members straight to it. SAFConnect must
' be set before anything else: the first assignment creates mData, points it back at this wrapper,
' defines the field layout and sets the base query through InitFields, and until then every
' forwarding member would hit a null mData. Code of its own covers validation (Code is required),
' saving (codes are filled in, TS is stamped, a flag bit is cleared and unique fields are
' checked), record aggregation with logging, and attributes describing indexes and referencing
' objects. Failure text from validation and saving is kept in mErrorDescription and read back
' through the saValidationMessage attribute.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("GRTermPayment_NET.GRTermPayment")>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Partial Public Class GRTermPayment
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property and used for translation, audit checks, logging,
    ''' user options and creating parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Null until SAFConnect is first assigned and never replaced after that; navigation, field
    ''' values and persistence all delegate to it.
    ''' </summary>
    Private mData As ISAFObject ' Storage Object
    ''' <summary>
    ''' Only stored and returned by Parent; it is separate from mData.Parent, which is always this
    ''' wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    'Returns the error description. Set when IsValid = false.
    Private mErrorDescription As String = ""

    'Checks the validity of the object attributes before updating. 
    'Returns or sets the error description
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The storage's own validation runs first, and its message replaces mErrorDescription
            ' so that saValidationMessage reports that reason.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saValidationMessage)
                Return False
            End If
            ' With no current record there is nothing to check, so the object counts as valid.
            If mData.EOF Then
                Return True
            End If
            ' OrElse keeps CStr from being applied to DBNull; the message is the two translated
            ' texts joined with no separator.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & _
                mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If
            Return True
        End Get
    End Property


    'Aggregate records into this object
    Public Function AggregateRecords(ByRef params As ISAFParams) As Object

        ' The result stays Nothing, not False, when any source record fails to aggregate; True is
        ' returned only when all of them succeed.
        AggregateRecords = Nothing

        Dim allRecsAggregated As Boolean = True
        Dim sourceID As Integer
        ' Each child entry under "ID" names one source record; a failed AggrRec marks the overall
        ' result but the loop still goes on to the remaining sources.
        For Each lParams As ISAFParams In ParamsObject(params, New String() {"ID"})
            ' The entry's own value is converted to Integer, and an ID of 0 means no record is
            ' aggregated for that entry.
            sourceID = ParamsValue(lParams, New String() {""})
            If sourceID <> 0 Then
                If Not AggrRec(mData, sourceID, params) Then allRecsAggregated = False
            End If
        Next
        If allRecsAggregated Then
            ' The log entry is written only when the audit setting for REGISTER on this type
            ' returns 4.
            If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, 4) = 4 Then
                ' Val keeps only the numeric prefix of TargetID, so "12x" becomes 12 and
                ' non-numeric text becomes 0, which leaves the lookup empty.
                Dim lRS As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & _
                    " WHERE ID=" & Val(CStr(ParamsValue(params, New String() {"TargetID"}))), , , , SAFRecordSetType.stStatic)
                ' The log is skipped when no row with that ID exists, and True is still returned.
                If Not lRS.EOF Then
                    mSAFConnect.WriteLog(2, Me.SAFType, ParamsValue(params, New String() {"TargetID"}), Me.SAFType & " Aggregated/Updated", lRS.Field("Code"))
                End If
                lRS = Nothing
            End If
            Return True
        End If
    End Function


    ''' <summary>
    ''' Because params is ByRef, a caller passing Nothing gets back the newly created params; pID
    ''' defaults to 0, so If pID stores it under "ID","1" for any nonzero value, negatives included.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        'Initialize the SAFParams if necessary
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then ParamsValue(params, New String() {"ID", "1"}) = pID
        End If

        'Execute a method
        Select Case name
            ' Option Compare Text makes this match case-insensitive, so "aggregaterecords" also
            ' routes here.
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Any other method name is handed to the storage object unchanged, with the same
                ' params.
                Return mData.Execute(name, params)
        End Select

    End Function

    ''' <summary>
    ''' Clears and rebuilds the storage field list, so the order of the Add calls is the field
    ''' order; it is called only from the SAFConnect setter, once per instance.
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As ISAFFields
        Dim lField As ISAFField

        lFields = mData.Fields
        lFields.Clear()

        'ID
        lField = lFields.newField
        With lField
            .Name = "ID"
            .FType = SAFDataType.sdtLong
            ' ID is the primary key and the same column that saUniqueFieldName reports as both
            ' clustered and primary index.
            .Attributes(ISAFFieldAttributeEnum.saIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.saIsKey) = True
            .IndexType = IndexTypeEnum.itPrimary
        End With
        lFields.Add(lField)

        'SYS_FLAGS
        lField = lFields.newField
        With lField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.sdtInteger
            ' Update clears bit 256 of this value before each save.
            .Attributes(ISAFFieldAttributeEnum.saIsKey) = True
        End With
        lFields.Add(lField)

        'Record state
        lField = lFields.newField()
        With lField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.sdtChar
            .Size = 1
            ' A one-character hidden column that nothing in this class reads or writes.
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
        End With
        lFields.Add(lField)

        'TS
        lField = lFields.newField
        With lField
            .Name = "TS"
            .FType = SAFDataType.sdtTimestamp
            .Attributes(ISAFFieldAttributeEnum.saIsKey) = True
        End With
        lFields.Add(lField)

        'SAFINDEX
        lField = lFields.newField
        With lField
            .Name = "SAFINDEX"
            .FType = SAFDataType.sdtChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saIsDenormalised) = True
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
        End With
        lFields.Add(lField)

        'NAME_ENG
        lField = lFields.newField
        With lField
            .Name = "NAME_ENG"
            .FType = SAFDataType.sdtChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saIsDenormalised) = True
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
        End With
        lFields.Add(lField)


        'NAME
        lField = lFields.newField
        With lField
            .Name = "NAME"
            .FType = SAFDataType.sdtChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saIsDenormalised) = True
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
        End With
        lFields.Add(lField)

     
        'EXPORTCODE
        lField = lFields.newField
        With lField
            .Name = "EXPORTCODE"
            .FType = SAFDataType.sdtChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saIsDenormalised) = True
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
        End With
        lFields.Add(lField)

        'DXCODE
        lField = lFields.newField
        With lField
            .Name = "DXCODE"
            .FType = SAFDataType.sdtChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saIsDenormalised) = True
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
            ' The unique index matches U_GRTermPayment_DXCODE in saUniqueFieldName, and Update
            ' fills the value when it is empty.
            .IndexType = IndexTypeEnum.itUnique
        End With
        lFields.Add(lField)

        'CODE_ENG
        lField = lFields.newField
        With lField
            .Name = "CODE_ENG"
            .FType = SAFDataType.sdtChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saIsDenormalised) = True
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
        End With
        lFields.Add(lField)

        'CODE
        lField = lFields.newField
        With lField
            .Name = "CODE"
            .FType = SAFDataType.sdtChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saIsDenormalised) = True
            .Attributes(ISAFFieldAttributeEnum.saIsHidden) = True
            ' The unique index matches U_GRTermPayment_CODE, and IsValid refuses an empty value.
            .IndexType = IndexTypeEnum.itUnique
        End With
        lFields.Add(lField)

       

        'GRTERMPAYMENTROW
        lField = lFields.newField
        With lField
            .Name = "GRTERMPAYMENTROW"
            ' Child rows are loaded by the query IDGRTERMPAYMENT=<?>, and the link property ties
            ' the child column IDGRTERMPAYMENT to this record's ID.
            .FType = SAFDataType.sdtComplete
            .LinkObject = "GRTERMPAYMENTROW"
            .LinkAttributes = LinkAttributeEnum.laIsComposition Or LinkAttributeEnum.laInstantiate
            .LinkQuery = "IDGRTERMPAYMENT=<?>"
            With .LinkProperty
                .Name = "IDGRTERMPAYMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)


        'GRCOMMENT
        lField = lFields.newField
        With lField
            .Name = "GRCOMMENT"
            .FType = SAFDataType.sdtComplete
            .LinkObject = "GRCOMMENT"
            ' Set up the same way as GRTERMPAYMENTROW except that it uses laPreserve where the
            ' rows use laInstantiate.
            .LinkAttributes = LinkAttributeEnum.laIsComposition Or LinkAttributeEnum.laPreserve
            .LinkQuery = "IDGRTERMPAYMENT=<?>"
            With .LinkProperty
                .Name = "IDGRTERMPAYMENT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

    

        ' The base query is set only after the field list is complete.
        mData.Query = "SELECT * FROM GRTERMPAYMENT"
    End Sub


    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Also used as the table name in the AggregateRecords lookup and as the type passed to
            ' the audit and log calls.
            Return "GRTermPayment"
        End Get
    End Property

    ''' <summary>
    ''' Init, AddNew, CancelUpdate, Delete and the navigation members below only forward to mData,
    ''' so each of them needs SAFConnect to have been set.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update

        ' An empty DXCode is generated; a filled one is overwritten with Code on every save only
        ' while the UpdateRegisterXML user option is on.
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData)
        Else
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If

        ' Stamped with local time on every save attempt, before the unique check runs.
        mData.Field("TS") = Now()
        'Resets the SYS_FLAGS field when updating the field. Avoids Version checking
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' Unlike DXCode, ExportCode is generated only when it is empty and is never overwritten.
        If CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = GetDXCode(mData)
        End If

        ' Runs after the codes are generated so that those values are checked too; on a clash the
        ' edit is cancelled, the object is marked not updated, and False is returned without
        ' calling the storage Update.
        Dim lErrorMessage As String = SAFServFunctions.CheckUniqueFields(mData)
        If lErrorMessage <> "" Then
            CancelUpdate()
            ' The message is what this object's saValidationMessage getter returns.
            mData.Attributes(ISAFObjectAttributeEnum.saIsUpdated) = False
            mErrorDescription = lErrorMessage
            Return False
        End If


        ' Returns the storage result as is; mErrorDescription is left unchanged here.
        Update = mData.Update

    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, _
                            Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings go through property Set assignment, while
            ' scalars and strings use value assignment.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            Else
                ' Only the first dot splits the name: "A.B.C" reads linked object A and passes
                ' "B.C" on to its own Field setter.
                Dim lPos As Integer = InStr(1, pIndex, ".")
                If lPos > 0 Then
                    Dim lObject As ISAFObject
                    ' Lookup mode is switched on before the linked field is read so that the read
                    ' returns the linked object; it is not switched off again here.
                    mData.let_Attributes(ISAFObjectAttributeEnum.saValueToLookup, True)
                    lObject = mData.Field(Left(pIndex, lPos - 1))
                    lObject.Field(Mid(pIndex, lPos + 1)) = Value
                Else
                    ' Plain names without a dot are stored directly through let_Field.
                    mData.let_Field(pIndex, Value)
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
        Set(ByVal value As String)
            mData.Query = value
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
            ' Object collection
            Select Case index
                ' Describes the ID clustered and primary index plus two single-column unique
                ' indexes on DXCODE and CODE, which match the itUnique fields in InitFields.
                Case ISAFObjectAttributeEnum.saUniqueFieldName
                    Dim lParams As ISAFParams
                    lParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, New String() {"Clustered"}) = "ID"
                    ParamsValue(lParams, New String() {"Primary"}) = "ID"
                    ParamsValue(lParams, New String() {"U_GRTermPayment_DXCODE", "Unique"}) = True
                    ParamsValue(lParams, New String() {"U_GRTermPayment_DXCODE", "Field_1"}) = "DXCODE"
                    ParamsValue(lParams, New String() {"U_GRTermPayment_CODE", "Unique"}) = True
                    ParamsValue(lParams, New String() {"U_GRTermPayment_CODE", "Field_1"}) = "CODE"
                    Return lParams
                Case ISAFObjectAttributeEnum.saLinkInfo
                    'saLinkInfo returns an Array of Structures containing the object 
                    'name, the key that links to Me and whether the link is a composition.
                    Dim lInfo(15, 2)
                    lInfo(0, 0) = "GRCompany"
                    lInfo(0, 1) = "IDGRTERMPAYMENT"
                    lInfo(0, 2) = True

                    ' GRCompany is listed twice because it refers to this object through two
                    ' different columns.
                    lInfo(1, 0) = "GRCompany"
                    lInfo(1, 1) = "IDGRTERMPAYMENTP"
                    lInfo(1, 2) = True

                    lInfo(2, 0) = "GRCompanyPriceCat"
                    lInfo(2, 1) = "IDGRTERMPAYMENT"
                    lInfo(2, 2) = True

                    lInfo(3, 0) = "CADocument"
                    lInfo(3, 1) = "IDGRTERMPAYMENT"
                    lInfo(3, 2) = True

                    lInfo(4, 0) = "GDDraft"
                    lInfo(4, 1) = "IDGRTERMPAYMENT"
                    lInfo(4, 2) = True

                    ' This row and the next are the two child links defined in InitFields, and
                    ' they are the only rows with False.
                    lInfo(5, 0) = "GRTermPaymentRow"
                    lInfo(5, 1) = "IDGRTERMPAYMENT"
                    lInfo(5, 2) = False

                    lInfo(6, 0) = "GRComment"
                    lInfo(6, 1) = "IDGRTERMPAYMENT"
                    lInfo(6, 2) = False

                    lInfo(7, 0) = "GUDocument"
                    lInfo(7, 1) = "IDGRTERMPAYMENT"
                    lInfo(7, 2) = True

                    lInfo(8, 0) = "PDInvoice"
                    lInfo(8, 1) = "IDGRTERMPAYMENT"
                    lInfo(8, 2) = True

                    lInfo(9, 0) = "PDOrder"
                    lInfo(9, 1) = "IDGRTERMPAYMENT"
                    lInfo(9, 2) = True

                    lInfo(10, 0) = "SDInvoice"
                    lInfo(10, 1) = "IDGRTERMPAYMENT"
                    lInfo(10, 2) = True

                    lInfo(11, 0) = "SDOrder"
                    lInfo(11, 1) = "IDGRTERMPAYMENT"
                    lInfo(11, 2) = True

                    lInfo(12, 0) = "SDSupply"
                    lInfo(12, 1) = "IDGRTERMPAYMENT"
                    lInfo(12, 2) = True

                    lInfo(13, 0) = "GDContract"
                    lInfo(13, 1) = "IDGRTERMPAYMENT"
                    lInfo(13, 2) = True


                    lInfo(14, 0) = "SDConsignmD"
                    lInfo(14, 1) = "IDGRTERMPAYMENT"
                    lInfo(14, 2) = True


                    lInfo(15, 0) = "PDReceiptD"
                    lInfo(15, 1) = "IDGRTERMPAYMENT"
                    lInfo(15, 2) = True


                    Return lInfo

                    ' Boolean attribbutes
                Case ISAFObjectAttributeEnum.saValidationMessage
                    ' Holds the most recent failure text from IsValid or Update; successful checks
                    ' don't change it.
                    Return mErrorDescription
                ' These fixed answers don't depend on the storage state; every other attribute is
                ' read from mData.
                Case ISAFObjectAttributeEnum.saReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.saCanSample
                    Return True
                Case ISAFObjectAttributeEnum.saMaxSample
                    Return 26
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same reference-versus-value split as the Field setter.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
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
            ' The connection is replaced on every assignment, but mData is created and the fields
            ' are defined only the first time; later assignments leave mData with the connection
            ' it was given at creation.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The storage object's parent is this wrapper, not mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property


End Class
