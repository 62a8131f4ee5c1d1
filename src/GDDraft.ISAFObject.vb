' GDDraft answers the ISAFObject interface by forwarding almost every member to the inner object
' mData, which the SAFConnect setter builds from the connection on first assignment. The
' forwarding members rely on that object, so SAFConnect has to be set before the rest are used.
' Only a few members add work of their own: AddNew runs OnAddNew after the inner call, the Field
' setter routes dotted names to a sub-object, and the Attributes getter answers several attribute
' kinds locally. Parent is held in this class's own field and is not passed on to mData.
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class GDDraft
	Implements ISAFObject
	Implements ISAFCallback
	
	
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			' The type name is a fixed literal, not read from mData.
			ISAFObject_SAFType = "GDDraft"
		End Get
	End Property
	
	
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		
		ISAFObject_Init = mData.Init()
		
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		
		ISAFObject_AddNew = mData.AddNew()
		
		' OnAddNew runs whatever mData.AddNew returned; the caller still receives the inner result
		' unchanged.
		OnAddNew()
		
	End Function
	
	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		
		ISAFObject_CancelUpdate = mData.CancelUpdate()
		
	End Function
	
	''' <summary>
	''' Offset and start position go to mData untouched; this class adds no bounds checks of its
	''' own.
	''' </summary>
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
			ISAFObject_Count = mData.Count
		End Get
	End Property
	
	''' <summary>
	''' All three query flags are passed through with the defaults declared here, so a caller
	''' omitting them gets memberQuery True, deep False and localQuery False.
	''' </summary>
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
		
	End Function
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
		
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
	
	''' <summary>
	''' The default of -1 rows and the other optional arguments are forwarded as given; the shape of
	''' the returned Object is whatever mData produces.
	''' </summary>
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
		
	End Function
	
	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property
	
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			' The getter passes pIndex whole, so a dotted name such as "A.B" is not split on read
			' the way the setter splits it.
			ISAFObject_Field = mData.[Field](pIndex)
		End Get
		Set(ByVal Value As Object)
			
			' Objects other than strings are assigned through the Field property; strings and
			' value types take the let_Field path or the dotted sub-object path below.
			If IsReference(Value) AndAlso TypeOf Value IsNot String Then
				mData.[Field](pIndex) = Value
			Else
				' Only the first dot splits the name: for "A.B.C", InStr gives j = 2, Left takes
				' "A" and Mid from position 3 passes "B.C" to the sub-object's own Field setter.
				If InStr(1, pIndex, ".") > 0 Then
					' The attribute is switched on before the sub-object is fetched, and nothing
					' in this setter switches it back, so it stays set on mData afterwards.
					mData.let_Attributes(ISAFObjectAttributeEnum.SAFFieldXMLLoadAsString, True)
					Dim j As Integer = InStr(1, pIndex, ".")
					' The part before the dot is read as a field of mData and treated as an
					' ISAFObject, which then receives the rest of the name and the value.
					Dim lSubObj As ISAFObject = mData.Field(Left(pIndex, j - 1))
					lSubObj.Field(Mid(pIndex, j + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
			
		End Set
	End Property
	
	''' <summary>
	''' Order, Filter and Query are plain pass-throughs; any effect on the records they select comes
	''' from mData.
	''' </summary>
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
	
	''' <summary>
	''' BOF and EOF reflect mData's cursor, since navigation is forwarded there too.
	''' </summary>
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
	
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			' Link definition, child list, last error, both update flags and object type are
			' answered here without asking mData; every other index falls through to mData.
			Select Case index
				Case ISAFObjectAttributeEnum.SAFLinkDefinition
					' The params object comes from the connection's Parent, so this branch needs
					' SAFConnect to have been set.
					Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
					' Each path array names a params entry; two entries map index names to the
					' IDCREATEDDOC1 and IDCREATEDDOC2 fields, and Clustered and Primary both name
					' IDREF.
					ServFunctions.SAFServFunctions.ParamsValue(params, New String(){"I_GDDraft_IDCREATEDDOC1", "Field_1"}) = "IDCREATEDDOC1"
					ServFunctions.SAFServFunctions.ParamsValue(params, New String(){"I_GDDraft_IDCREATEDDOC2", "Field_1"}) = "IDCREATEDDOC2"
					ServFunctions.SAFServFunctions.ParamsValue(params, New String(){"Clustered"}) = "IDREF"
					ServFunctions.SAFServFunctions.ParamsValue(params, New String(){"Primary"}) = "IDREF"
					
					Return params
					
				Case ISAFObjectAttributeEnum.SAFAllChildren
					' Each row holds a type name, the field in that type that points back here,
					' and a Boolean flag; the flag is True only in rows 3, 9 and 29.
					Dim children(, ) As Object
					' ReDim bounds are inclusive, so this gives 38 rows by 3 columns; adding an
					' entry means raising 37 as well as filling the new row.
					ReDim children(37, 2)
					children(0, 0) = "GDDraftRow"
					children(0, 1) = "IDGDDRAFT"
					children(0, 2) = False
					' A type may appear more than once with different key fields, as GDDraftRow
					' does here with IDGDRAFT and IDDOC.
					children(1, 0) = "GDDraftRow"
					children(1, 1) = "IDDOC"
					children(1, 2) = False
					children(2, 0) = "GDPromptDate"
					children(2, 1) = "IDGDDRAFT"
					children(2, 2) = False
					children(3, 0) = "VDVoucherRow"
					children(3, 1) = "IDSOURCEDOC"
					children(3, 2) = True
					children(4, 0) = "GRComment"
					children(4, 1) = "IDGDOCUMENT"
					children(4, 2) = False
					children(5, 0) = "GDocRel"
					children(5, 1) = "IDPREVDOC"
					children(5, 2) = False
					children(6, 0) = "GDocRel"
					children(6, 1) = "IDNEXTDOC"
					children(6, 2) = False
					children(7, 0) = "GDTax"
					children(7, 1) = "IDGDOCUMENT"
					children(7, 2) = False
					children(8, 0) = "BBooking"
					children(8, 1) = "IDDOC"
					children(8, 2) = False
					children(9, 0) = "BDBookingO"
					children(9, 1) = "IDSOURCEDOC"
					children(9, 2) = True
					children(10, 0) = "BTBooking"
					children(10, 1) = "IDDOC"
					children(10, 2) = False
					children(11, 0) = "BPBookingRow"
					children(11, 1) = "IDDOC"
					children(11, 2) = False
					children(12, 0) = "BPDaybookRow"
					children(12, 1) = "IDGDOCUMENT"
					children(12, 2) = False
					children(13, 0) = "VPBalanceVoucher"
					children(13, 1) = "IDGDOCUMENT"
					children(13, 2) = False
					children(14, 0) = "VPBalanceDoc"
					children(14, 1) = "IDGDOCUMENT"
					children(14, 2) = False
					children(15, 0) = "VPIBalanceRow"
					children(15, 1) = "IDGDOCUMENT"
					children(15, 2) = False
					children(16, 0) = "VPIBalanceDoc"
					children(16, 1) = "IDGDOCUMENT"
					children(16, 2) = False
					children(17, 0) = "VPIBalanceDoc"
					children(17, 1) = "IDSOURCEDOC"
					children(17, 2) = False
					children(18, 0) = "VPIBalanceDoc"
					children(18, 1) = "IDSDINVOICE"
					children(18, 2) = False
					children(19, 0) = "VPIMadeOutVoucher"
					children(19, 1) = "IDGDOCUMENT"
					children(19, 2) = False
					children(20, 0) = "VPIMadeOutDoc"
					children(20, 1) = "IDGDOCUMENT"
					children(20, 2) = False
					children(21, 0) = "VPIMadeOutPenalty"
					children(21, 1) = "IDGDOCUMENT"
					children(21, 2) = False
					children(22, 0) = "VPFlowRow"
					children(22, 1) = "IDGDOCUMENT"
					children(22, 2) = False
					children(23, 0) = "VPFlowDoc"
					children(23, 1) = "IDGDOCUMENT"
					children(23, 2) = False
					children(24, 0) = "VPSettlVoucher"
					children(24, 1) = "IDGDOCUMENT"
					children(24, 2) = False
					children(25, 0) = "VPSettlDoc"
					children(25, 1) = "IDGDOCUMENT"
					children(25, 2) = False
					children(26, 0) = "SAFBTransaction"
					children(26, 1) = "IDSOURCEDOC"
					children(26, 2) = False
					children(27, 0) = "SAFBTransaction"
					children(27, 1) = "IDGDOCUMENT"
					children(27, 2) = False
					children(28, 0) = "VPTelebankRow"
					children(28, 1) = "IDGDOCUMENT"
					children(28, 2) = False
					children(29, 0) = "DOPosition"
					children(29, 1) = "IDGDOCUMENT"
					children(29, 2) = True
					children(30, 0) = "DDStoreDRow"
					children(30, 1) = "IDGDOCUMENT"
					children(30, 2) = False
					children(31, 0) = "DDStoreDRow"
					children(31, 1) = "IDDOC"
					children(31, 2) = False
					children(32, 0) = "SAFNoteRow"
					children(32, 1) = "IDGDOCUMENT"
					children(32, 2) = False
					children(33, 0) = "SAFNote"
					children(33, 1) = "IDGDOCUMENT"
					children(33, 2) = False
					' GDDraft lists itself twice, once per IDCREATEDDOC field, matching the two
					' indexes in the link definition above.
					children(34, 0) = "GDDraft"
					children(34, 1) = "IDCREATEDDOC1"
					children(34, 2) = False
					children(35, 0) = "GDDraft"
					children(35, 1) = "IDCREATEDDOC2"
					children(35, 2) = False
					children(36, 0) = "BPGLedgerRow"
					children(36, 1) = "IDGDOCUMENT"
					children(36, 2) = False
					children(37, 0) = "VPIKMDInf"
					children(37, 1) = "IDGDOCUMENT"
					children(37, 2) = False
					Return children
					
				Case ISAFObjectAttributeEnum.SAFLastError
					' The last error comes from this class's mErrorDescription, not from mData.
					Return mErrorDescription
				Case ISAFObjectAttributeEnum.SAFInUpdate
					' Both update flags always read False from this class, whatever state mData is
					' in.
					Return False
				Case ISAFObjectAttributeEnum.SAFCustomInfoUpdate
					Return False
				Case ISAFObjectAttributeEnum.SAFObjectType
					' The object type is a fixed number returned for every instance.
					Return 6
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' The same object-versus-value split as the Field setter decides which mData member
			' receives the value, but there is no dotted-name handling here.
			If IsReference(Value) AndAlso TypeOf Value IsNot String Then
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
			
			' The connection field is replaced on every assignment, but mData is built only while
			' it is Nothing, so a later assignment leaves mData with the connection it was first
			' given.
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				' Parent and SAFConnect are given to mData before InitFields runs, so field setup
				' sees an inner object already linked to this class and its connection.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				
				InitFields
					
			End If
			
		End Set
	End Property
	
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			' Parent is kept only in mParent; mData's own Parent stays pointed at this instance.
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			
			mParent = Value
			
		End Set
	End Property
	
	
End Class
