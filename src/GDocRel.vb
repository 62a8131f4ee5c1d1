' Stores links between a previous and a next document, each identified by an integer ID. It does
' this as a COM object that forwards nearly every ISAFObject member to an inner generic object,
' mData. Setting SAFConnect must happen first: that setter creates mData once and builds its field
' layout and query, and almost every other member dereferences mData. Execute routes
' "UpdateTableStruc" to a migration step, which runs SQL backfills chosen by the stored structure
' build and then hands over to the inner object. The Attributes getter replaces a few inner values
' with fixed ones, with index hints and with this class's own error text.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ProgId("GDocRel_NET.GDocRel")> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> <System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> Public Class GDocRel
	Implements ISAFObject
	
	''' <summary>
	''' Connection supplied through the SAFConnect setter; used to read options, to run raw SQL and
	''' to create parameter objects.
	''' </summary>
	Dim mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that holds the fields, the cursor and the row data; it stays Nothing until
	''' SAFConnect is first set.
	''' </summary>
	Dim mData As ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property; no other member reads it.
	''' </summary>
	Dim mParent As ISAFObject
	''' <summary>
	''' Last validation error, copied from the inner object by IsValid and returned by
	''' Attributes(SAFERROR); a later successful check does not clear it.
	''' </summary>
	Dim mErrorDescription As String = ""
	
	
	''' <summary>
	''' The stored build number decides which one-time data migrations run. Both blocks also need
	''' Action to equal "Update_View", compared case-insensitively because of Option Compare Text.
	''' For example, a build of 36000 runs both blocks in order, 38000 runs only the second, and 0
	''' (nothing recorded) runs neither.
	''' </summary>
	Public Function UpdateTableStruc(ByRef params As ISAFParams) As Object
		Dim vOldBuild As Integer
		
		vOldBuild = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0)
		If vOldBuild <> 0 And vOldBuild < 37133 Then
			'Check Actions
			If SAFServFunctions.ParamsValue(params, "Action") = "Update_View" Then
				' Copies each linked document's RefType into the name columns by joining both IDs
				' to GDocument; relation rows whose documents are not found stay unchanged.
				mSAFConnect.ExecuteSQL("UPDATE REL SET PrevDocName=D1.RefType, NextDocName=D2.RefType FROM GDocRel REL, GDocument D1, GDocument D2 WHERE D1.ID=REL.IDPrevDoc AND D2.ID=REL.IDNextDoc")
			End If
		End If
		
		'Update the CDReceipts -> PDInvoice and CDConsumption -> SDInvoice relations
		If vOldBuild <> 0 And vOldBuild < 39415 Then
			'Check Actions
			If SAFServFunctions.ParamsValue(params, "Action") = "Update_View" Then
				' Adds a relation row with SessionID 0 for each CA document pointing at a purchase
				' invoice. NOT EXISTS checks only the ID pair, whatever the names, so running this
				' again adds no duplicates.
				mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) SELECT 0, 'CDReceipts', 'PDInvoice', A.IDRef, B.IDRef FROM L_CADocument A INNER JOIN L_PDInvoice B ON B.IDRef=A.IDPDInvoice WHERE NOT EXISTS(SELECT * FROM GDocRel X WHERE X.IDPrevDoc=A.IDRef AND X.IDNextDoc=B.IDRef)")
				' Runs after the insert so that every CA document with a purchase invoice has a
				' matching relation row, then writes that row's next-document ID back into the
				' column.
				mSAFConnect.ExecuteSQL("UPDATE A SET IDPDInvoice=REL.IDNextDoc FROM L_CADocument A, GDocRel REL WHERE A.IDRef=REL.IDPrevDoc AND REL.PrevDocName=N'CDReceipts' AND REL.NextDocName=N'PDInvoice'")
				' Same two-step pattern as the CDReceipts pair above, here for consumption
				' documents and sales invoices through IDSDInvoice.
				mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) SELECT 0, 'CDConsumption', 'SDInvoice', A.IDRef, B.IDRef FROM L_CADocument A INNER JOIN L_SDInvoice B ON B.IDRef=A.IDSDInvoice WHERE NOT EXISTS(SELECT * FROM GDocRel X WHERE X.IDPrevDoc=A.IDRef AND X.IDNextDoc=B.IDRef)")
				mSAFConnect.ExecuteSQL("UPDATE A SET IDSDInvoice=REL.IDNextDoc FROM L_CADocument A, GDocRel REL WHERE A.IDRef=REL.IDPrevDoc AND REL.PrevDocName=N'CDConsumption' AND REL.NextDocName=N'SDInvoice'")
			End If
		End If
		
		' Called whatever the build or the action, so the inner object always applies its own
		' structure update after the data fixes above.
		mData.Execute("UpdateTableStruc", params, 0)
		
		UpdateTableStruc = Nothing
	End Function
	
	
	
	''' <summary>
	''' When no params are passed, a new set is created and an ID is stored in it only if pID is
	''' nonzero. Because params is ByRef, a caller passing a Nothing variable gets the new object
	''' back. pID is ignored when params is supplied.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID <> 0 Then
				SAFServFunctions.ParamsValue(params, "ID") = pID
			End If
		End If
		
		' UCase makes the name match case-insensitive; every other name goes to the inner object
		' with the params but without pID.
		Select Case UCase(name)
			Case "UPDATETABLESTRUC"
				ISAFObject_Execute = UpdateTableStruc(params)
			Case Else
				ISAFObject_Execute = mData.Execute(name, params)
		End Select
		
	End Function
	
	''' <summary>
	''' Rebuilds the inner field list from scratch and sets the base query. It is called only from
	''' the SAFConnect setter, once, when mData is created.
	''' </summary>
	Private Sub InitFields()
		Dim f As ISAFField
		
		With mData.Fields
			.Clear()
			
			f = .newField
			With f
				.Name = "ID"
				.FType = SAFDataType.SAFInt32
				.Attributes(SAFFieldAttributeEnum.SAFREADONLY) = True
				.Attributes(SAFFieldAttributeEnum.SAFHIDDEN) = True
				' Unique index on ID; Attributes(SAFREQUERYFILTER) reports ID as the primary key.
				.IndexType = IndexTypeEnum.SAFUniqueIndex
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAFBoolean
				.Attributes(SAFFieldAttributeEnum.SAFHIDDEN) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "SORTNO"
				.FType = SAFDataType.SAFInt32
				.Attributes(SAFFieldAttributeEnum.SAFDEFAULT) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "SESSIONID"
				.FType = SAFDataType.SAFInt32
				.Attributes(SAFFieldAttributeEnum.SAFDEFAULT) = True
				' This index and the one on IDNEXTDOC must stay in step with the index names
				' listed under SAFREQUERYFILTER in Attributes.
				.IndexType = IndexTypeEnum.SAFNonUniqueIndex
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "PREVTARGETID"
				.FType = SAFDataType.SAFInt32
				.Attributes(SAFFieldAttributeEnum.SAFDEFAULT) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "PREVDOCNAME"
				.FType = SAFDataType.SafString
				' The previous and next document names are both mandatory strings limited to 127
				' characters.
				.Size = 127
				.Attributes(SAFFieldAttributeEnum.SAFMANDATORY) = True
				.Attributes(SAFFieldAttributeEnum.SAFDEFAULT) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "PREVCREATED"
				.FType = SAFDataType.SAFInt32
				.Attributes(SAFFieldAttributeEnum.SAFDEFAULT) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "OPPDIRECTION"
				.FType = SAFDataType.SAFChar
				.Attributes(SAFFieldAttributeEnum.SAFDEFAULT) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "NEXTDOCNAME"
				.FType = SAFDataType.SafString
				.Size = 127
				.Attributes(SAFFieldAttributeEnum.SAFMANDATORY) = True
				.Attributes(SAFFieldAttributeEnum.SAFDEFAULT) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDPREVDOC"
				.FType = SAFDataType.SAFInt32
				' The two document IDs are read-only system fields; the PREVDOC and NEXTDOC link
				' fields below read them.
				.Attributes(SAFFieldAttributeEnum.SAFREADONLY) = True
				.Attributes(SAFFieldAttributeEnum.SAFSYSTEM) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDNEXTDOC"
				.FType = SAFDataType.SAFInt32
				.Attributes(SAFFieldAttributeEnum.SAFREADONLY) = True
				.Attributes(SAFFieldAttributeEnum.SAFSYSTEM) = True
				.IndexType = IndexTypeEnum.SAFNonUniqueIndex
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "PREVDOC"
				.FType = SAFDataType.SAFObject
				' Object field linked to GDOCUMENT: the link property pairs the document's ID with
				' this row's IDPREVDOC field, and the link query carries a <?> placeholder for
				' that value.
				.LinkObject = "GDOCUMENT"
				.LinkAttributes = LinkAttributeEnum.SAFPROPERTY
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDPREVDOC"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "NEXTDOC"
				.FType = SAFDataType.SAFObject
				' Same link as PREVDOC but keyed by IDNEXTDOC.
				.LinkObject = "GDOCUMENT"
				.LinkAttributes = LinkAttributeEnum.SAFPROPERTY
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDNEXTDOC"
				End With
			End With
			.Add(f)
			
		End With
		
		' Base query over the whole table; Filter, Order and Requery act on the inner object built
		' from it.
		mData.Query = "SELECT * FROM GDOCREL"
		
	End Sub
	
	''' <summary>
	''' Fixed type name, not taken from the inner object.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "GDocRel"
		End Get
	End Property
	
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function
	
	''' <summary>
	''' AddNew and Update return the inner result unchanged; no field defaults or checks are added
	''' here.
	''' </summary>
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Dim vResult As Boolean
		vResult = mData.AddNew()
		
		ISAFObject_AddNew = vResult
	End Function
	
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim vResult As Boolean
		vResult = mData.Update()
		
		ISAFObject_Update = vResult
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
			ISAFObject_Count = mData.Count
		End Get
	End Property
	
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFForward) As Boolean Implements ISAFObject.Find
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
	''' Reference values other than strings, including Nothing (IsReference gives True for it), go
	''' straight to the inner field.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			If IsReference(value) And Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			Else
				Dim vIdx As Integer
				' A dotted name writes into a linked object and flags the link as changed first.
				' For example, "PREVDOC.X" gives vIdx 8, field "PREVDOC" and sub-field "X". Only
				' the first dot splits the name; any later dots stay in the sub-field name.
				If InStr(1, pIndex, ".") > 0 Then
					mData.Attributes(ISAFObjectAttributeEnum.SAFLINKOBJECTCHANGED) = True
					vIdx = InStr(1, pIndex, ".")
					With mData.Field(Left(pIndex, vIdx - 1))
						.Field(Mid(pIndex, vIdx + 1)) = value
					End With
				Else
					mData.Field(pIndex) = value
				End If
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
	
	''' <summary>
	''' An invalid inner object sets the error text and returns False. Otherwise either branch
	''' returns True, whether or not the cursor is at EOF.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim vResult As Boolean
			
			vResult = mData.IsValid
			If Not vResult Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFERROR)
				ISAFObject_IsValid = False
			Else
				If mData.EOF Then
					ISAFObject_IsValid = True
				Else
					ISAFObject_IsValid = vResult
				End If
			End If
			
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
	''' SAFCHANGED and SAFDELETED always read False and SAFAUTHREADONLY always reads True, whatever
	''' the inner object holds. All other attributes are read from mData.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim vParams As ISAFParams = Nothing
			
			Select Case index
				Case ISAFObjectAttributeEnum.SAFREQUERYFILTER
					' A fresh parameter set describing the clustered key, the primary key and the
					' two non-unique indexes is built on every read.
					vParams = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(vParams, "Clustered") = "IDPrevDoc"
					SAFServFunctions.ParamsValue(vParams, "Primary") = "ID"
					SAFServFunctions.ParamsValue(vParams, "I_GDocRel_SESSIONID\Field_1") = "SESSIONID"
					SAFServFunctions.ParamsValue(vParams, "I_GDocRel_IDNEXTDOC\Field_1") = "IDNEXTDOC"
					ISAFObject_Attributes = vParams
				Case ISAFObjectAttributeEnum.SAFERROR
					ISAFObject_Attributes = mErrorDescription
				Case ISAFObjectAttributeEnum.SAFCHANGED
					ISAFObject_Attributes = False
				Case ISAFObjectAttributeEnum.SAFDELETED
					ISAFObject_Attributes = False
				Case ISAFObjectAttributeEnum.SAFAUTHREADONLY
					ISAFObject_Attributes = True
				Case Else
					ISAFObject_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal value As Object)
			' Both branches forward to the inner object, so setting an overridden attribute such
			' as SAFERROR does not change what the getter returns.
			If IsReference(value) And Not TypeOf value Is String Then
				mData.Attributes(index) = value
			Else
				mData.Attributes(index) = value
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
			mSAFConnect = Value
			' The inner object is created only on the first assignment. A later assignment
			' replaces mSAFConnect here but leaves the connection already given to mData as it
			' was.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				' Parent is set to this wrapper before the fields are built, so the inner object
				' refers back to GDocRel.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				
				InitFields()
			End If
		End Set
	End Property
	
	''' <summary>
	''' Plain storage; it is separate from the inner object's Parent, which always points at this
	''' wrapper.
	''' </summary>
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property
End Class
