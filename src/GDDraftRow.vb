Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' A COM-visible line-item object for a goods draft. With ClassInterfaceType.None and
''' ISAFObject as the default interface, COM clients reach it through ISAFObject. Most members
''' forward to mData, which is created on the first SAFConnect assignment.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
    System.Runtime.InteropServices.ProgId("GDDraftRow_NET.GDDraftRow"), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class GDDraftRow
    Implements ISAFObject

    ''' <summary>
    ''' The connection handed in through SAFConnect. Apart from creating the backing object, it
    ''' supplies parameter sets through Parent.newISAFParams and the translated error text in
    ''' IsValid, so those paths need it to be set.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The backing object that stores rows, fields and cursor state. It stays Nothing until the
    ''' first SAFConnect assignment, and nearly every member here reads it without a null check.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Holds whatever was assigned through Parent and returns it unchanged. Nothing else in this
    ''' class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid and read back through Attributes(OBJ_ATTR_ERRORDESC). A passing
    ''' validation does not clear it, so it keeps the last message until a later failure overwrites
    ''' it.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private Sub OnAddNew()

    End Sub

    Private Function Init() As Boolean Implements ISAFObject.Init
        ' The default order applies only when none was set. It is also the order AddNew relies
        ' on to find the highest SortNo.
        If mData.Order = "" Then
            ' SortNo comes first and ID breaks ties. For example, two rows with SortNo 3 come out
            ' in ID order.
            mData.Order = "SortNo, ID"
        End If

        ' The Boolean result is the backing object's own Init result. The cursor moves that follow
        ' do not change it.
        Init = mData.Init
        ' After Init the cursor is left on the first row.
        mData.LastRec()
        ' The cursor goes to the last row and then back to the first. Their return values are
        ' discarded, so an empty set still returns whatever Init reported.
        mData.FirstRec()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        ' The next number is computed from the current last row before the new row exists.
        Dim NextSortNo As Integer

        With mData
            ' Going to the last row gives the highest SortNo only while the order is the default
            ' "SortNo, ID" from Init. If a caller changes Order, the last row may not hold the
            ' maximum.
            .LastRec()
            ' The value is read before .AddNew, because afterwards the cursor sits on the new,
            ' empty row. For example, a last row with SortNo 7 gives NextSortNo 8.
            NextSortNo = CInt(.Field("SortNo")) + 1
            ' The result is the backing object's AddNew result.
            AddNew = .AddNew
            ' SortNo is written to the new row whatever AddNew returned.
            .Field("SortNo") = NextSortNo
        End With
    End Function

    ''' <summary>
    ''' The base checks run first, and a failure there copies the base object's error text. With
    ''' no current row (EOF) there is nothing left to check, so the set counts as valid.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The backing object's own checks decide first. The article checks below run only when
            ' they pass.
            IsValid = mData.IsValid

            If Not IsValid Then
                ' The base object's message replaces any earlier text here, so ERRORDESC reports
                ' the base failure.
                mErrorDescription = mData.Attributes(OBJ_ATTR_ERRORDESC)
            Else
                If mData.EOF Then
                    ' An empty set, or a cursor past the last row, has no row to inspect, so the
                    ' result stays True.
                    IsValid = True
                Else
                    With mData
                        ' Every row must name an article, and ID 0 means none. The message is
                        ' looked up with LANG_CURRENT and LANG_DEFAULT.
                        If CInt(.Field("IDGRArticle")) = 0 Then
                            ' The message key is resolved through the connection's parent. This
                            ' needs mSAFConnect and its Parent to be set.
                            mErrorDescription = mSAFConnect.Parent.Translate("Err_ArticleIDNeeded", LANG_CURRENT, LANG_DEFAULT)
                            ' This is the only place where the wrapper itself turns a passing base
                            ' result into False.
                            IsValid = False
                        Else
                            ' Validation also writes. An empty ArticleType is copied from the
                            ' linked article, so checking validity can change the current row.
                            If CStr(.Field("ArticleType")) = "" Then
                                ' The linked value is read through a dotted path on the backing
                                ' object, following the GRARTICLE reference field defined in
                                ' InitFields. Because the write goes straight to mData, it skips
                                ' this class's Field setter.
                                .Field("ArticleType") = .Field("GRArticle.ArticleType")
                            End If
                        End If
                    End With
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' This is the only public member beyond the interface. Execute "MoveRow" and the PREV and
    ''' PREVROWS attributes all route here.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As ISAFParams) As Object
        ' The params pass through unchanged, and the result of SAFServFunctions.MoveRecord is
        ' returned as is. Both Execute and the PREV/PREVROWS attribute reads arrive here with
        ' their own params.
        MoveRow = SAFServFunctions.MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' When no params are passed, a new set is made. For a nonzero pID, its "ID"/"1" entry is
    ''' set to pID. Because params is ByRef, the caller receives that new set. A pID given
    ''' together with params is not applied.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Only a missing params object triggers a new set. An empty set that was passed in is used
        ' as given.
        If params Is Nothing Then
            ' The new set comes from the connection's parent, so mSAFConnect must already be
            ' assigned.
            params = mSAFConnect.Parent.newISAFParams()
            ' For example, Execute("X", , 42) builds a set whose "ID"/"1" entry is 42. With pID 0
            ' the new set stays empty.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
        End If
        ' Option Compare Text makes this match case-insensitive, so "moverow" also reaches
        ' MoveRow. Any other name goes to the backing object with the same params.
        Select Case name
            ' MoveRow receives the same params that were passed in, or the set just built.
            Case "MoveRow" : Return MoveRow(params)
            ' The call forwards only name and params. pID has already been turned into params or
            ' dropped.
            Case Else : Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds the column list of GDDRAFTROW. The list is cleared first, so a repeated call does
    ''' not add fields twice. Only the SAFConnect setter calls this, once, when the backing
    ''' object is made.
    ''' </summary>
    Private Sub InitFields()
        ' Every field below is created by this collection's newField, configured, and then added.
        ' The order of Add calls is the order of the column list.
        With mData.Fields
            ' One variable is reused for every field. Each newField call gives it a new field
            ' object before it is configured.
            Dim xF As ISAFField

            .Clear()

            ' ID is the unique, read-only key that the clustered attribute names as Primary.
            xF = .newField
            ' The key field is both read-only and system, and it is the only field here with
            ' IDXT_UNIQU.
            With xF
                .Name = "ID"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISREADONLY) = True
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .IndexType = IDXT_UNIQU
            End With
            ' Adding ID first makes it the first column in the list.
            .Add(xF)

            xF = .newField
            With xF
                ' SYS_FLAGS is a system field but, unlike ID, it is not marked read-only.
                .Name = "SYS_FLAGS"
                .FType = SAF_TINTEGER
                .Attributes(FLD_ATTR_ISSYSTEM) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                ' UNITPRICE is stored as SAF_TMONEY, while the tax and amount columns below use
                ' SAF_TDOUBLE.
                .Name = "UNITPRICE"
                .FType = SAF_TMONEY
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "TSDCODE"
                .FType = SAF_TSTRING
                ' Text columns like this one are capped at 127 characters and flagged Unicode. The
                ' one-character fields below omit the Unicode flag.
                .Size = 127
                .Attributes(FLD_ATTR_ISUNICODE) = True
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "TAXAMOUNT"
                ' TAXAMOUNT, TAXAMOUNTBASE and TAXAMOUNTREF form a triple with the same type and
                ' print flag. The RETAIL and AMOUNT groups below repeat that pattern.
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "TAXAMOUNTBASE"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "TAXAMOUNTREF"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "STATAMOUNT"
                ' STATAMOUNT is a single double value with no BASE or REF companion.
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            ' The fields marked IDXT_MAIN (SOURCEIDFIRST, SOURCEDOCNO, IDDOC, IDGRARTICLE,
            ' IDGRCOMPANY, IDBRACCOUNT, IDFIRST) are listed again as indexes under
            ' OBJ_ATTR_CLUSTERED.
            xF = .newField
            With xF
                .Name = "SOURCEIDFIRST"
                ' SOURCEIDFIRST is a system object id with a main index. Unlike the ID link
                ' columns further down, it does not carry FLD_ATTR_NOCOPY.
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .IndexType = IDXT_MAIN
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "SOURCEDOCNO"
                .FType = SAF_TSTRING
                .Size = 127
                .Attributes(FLD_ATTR_ISUNICODE) = True
                .Attributes(FLD_ATTR_ISPRINT) = True
                ' SOURCEDOCNO is the only string column with a main index. It is also listed under
                ' OBJ_ATTR_CLUSTERED.
                .IndexType = IDXT_MAIN
            End With
            .Add(xF)

            ' SORTNO holds the line's place in the default order, and AddNew sets it to one
            ' more than the last row's value.
            xF = .newField
            With xF
                .Name = "SORTNO"
                ' SORTNO is typed as an object id even though it holds a position. AddNew writes
                ' an Integer into it.
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "RETAILTAXAMOUNT"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "RETAILTAXAMOUNTBASE"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "RETAILTAXAMOUNTREF"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "RETAILAMOUNT"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "RETAILAMOUNTBASE"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "RETAILAMOUNTREF"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "QUANTITY"
                ' QUANTITY and the other quantity and mass columns use SAF_TMONEY rather than
                ' SAF_TDOUBLE.
                .FType = SAF_TMONEY
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "PRICECUT"
                .FType = SAF_TMONEY
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "NETMASS"
                .FType = SAF_TMONEY
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "NAME"
                .FType = SAF_TSTRING
                .Size = 127
                .Attributes(FLD_ATTR_ISUNICODE) = True
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "EXPLANATION"
                ' EXPLANATION uses SAF_TTEXT with no Size, unlike the sized SAF_TSTRING columns.
                .FType = SAF_TTEXT
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "DOCDATE"
                ' DOCDATE and DELIVERYDATE are the only date columns.
                .FType = SAF_TDATE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "DELIVERYDATE"
                .FType = SAF_TDATE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "COUNTRY"
                .FType = SAF_TSTRING
                .Size = 127
                .Attributes(FLD_ATTR_ISUNICODE) = True
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "COMPLETIONTYPE"
                .FType = SAF_TSTRING
                ' COMPLETIONTYPE, like ARTICLETYPE, is limited to one character.
                .Size = 1
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "CNQUANTITY"
                .FType = SAF_TMONEY
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "BASEQUANTITY"
                .FType = SAF_TMONEY
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            ' ARTICLETYPE holds one character, and IsValid fills it from the linked article
            ' when it is left empty.
            xF = .newField
            With xF
                .Name = "ARTICLETYPE"
                .FType = SAF_TSTRING
                .Size = 1
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "AMOUNT"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "AMOUNTBASE"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "AMOUNTREF"
                .FType = SAF_TDOUBLE
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "ALTUNIT"
                .FType = SAF_TSTRING
                .Size = 127
                .Attributes(FLD_ATTR_ISUNICODE) = True
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "ALTQUANTITY"
                .FType = SAF_TMONEY
                .Attributes(FLD_ATTR_ISPRINT) = True
            End With
            .Add(xF)

            ' IDGDDRAFT is the field named as the clustering key under OBJ_ATTR_CLUSTERED.
            xF = .newField
            With xF
                .Name = "IDGDDRAFT"
                ' IDGDDRAFT has no IndexType of its own. Its role as a key comes only from the
                ' "Clustered" entry in Attributes.
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                ' FLD_ATTR_NOCOPY is set on every ID link column from here through IDFIRST.
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDDOC"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
                ' IDDOC holds the value that the DOC reference below matches against GDDRAFT's
                ' IDREF.
                .IndexType = IDXT_MAIN
            End With
            .Add(xF)

            xF = .newField
            With xF
                ' The five IDGAREGISTER and five IDGBREGISTER columns each feed the reference
                ' field of the same name without the ID prefix.
                .Name = "IDGAREGISTER1"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGAREGISTER2"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGAREGISTER3"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGAREGISTER4"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGAREGISTER5"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGBREGISTER1"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGBREGISTER2"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGBREGISTER3"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGBREGISTER4"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGBREGISTER5"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRARTICLE"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
                ' IDGRARTICLE is the column IsValid requires to be nonzero. It is indexed and also
                ' drives the GRARTICLE reference.
                .IndexType = IDXT_MAIN
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRCOMPANY"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
                ' IDGRCOMPANY and IDBRACCOUNT carry main indexes, while the other ID link columns
                ' in this run do not.
                .IndexType = IDXT_MAIN
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDBRACCOUNT"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
                .IndexType = IDXT_MAIN
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDSTATCURRENCY"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                ' IDSTATCURRENCY is the source value for the STATCURRENCY reference further down.
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDWORKER"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRTAX"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDRETAILTAX"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                ' IDGRTAX and IDRETAILTAX both point into GRTAX through two separate reference
                ' fields.
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRARTICLECAT"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRDEPARTMENT"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRPROJECT"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDDRSTORE"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRBARCODE"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDGRUNIT"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "IDFIRST"
                .FType = SAF_TOBJECTID
                .Attributes(FLD_ATTR_ISSYSTEM) = True
                .Attributes(FLD_ATTR_NOCOPY) = True
                ' IDFIRST is the last indexed column. It serves both the NEXT and FIRST
                ' self-references and the record-lock entry in Attributes.
                .IndexType = IDXT_MAIN
            End With
            .Add(xF)

            ' Each reference below names the linked object, the column it is matched on
            ' (LinkProperty.Name), and the local field whose value it uses
            ' (LinkProperty.Value). GDDRAFT and DOC both link to the GDDRAFT object, matched
            ' on its IDREF column rather than ID.
            xF = .newField
            With xF
                .Name = "GDDRAFT"
                ' A reference field holds no stored value of its own. It resolves through
                ' LinkObject, LinkQuery and LinkProperty.
                .FType = SAF_TREFERENCE
                .LinkObject = "GDDRAFT"
                ' Every single-row reference in this list uses LNKATR_ONEIDREFSELF. Only NEXT uses
                ' a different combination.
                .LinkAttributes = LNKATR_ONEIDREFSELF
                ' The <?> placeholder is the spot in the query that the local field named in
                ' LinkProperty.Value fills.
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDGDDRAFT"
                End With
            End With
            ' GDDRAFT resolves through IDGDDRAFT, the same column that Attributes names as the
            ' clustering key.
            .Add(xF)

            xF = .newField
            With xF
                .Name = "DOC"
                .FType = SAF_TREFERENCE
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDDOC"
                End With
            End With
            ' DOC has the same target and match column as GDDRAFT but a different source column.
            ' The two can therefore point to different GDDRAFT rows.
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GAREGISTER1"
                .FType = SAF_TREFERENCE
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                ' From here on, each link is matched on the target's ID column rather than IDREF.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            ' Each register reference pairs with the column of the same number. A renamed ID
            ' column needs the matching Value string changed here.
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GAREGISTER2"
                .FType = SAF_TREFERENCE
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GAREGISTER3"
                .FType = SAF_TREFERENCE
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GAREGISTER4"
                .FType = SAF_TREFERENCE
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GAREGISTER5"
                .FType = SAF_TREFERENCE
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GBREGISTER1"
                .FType = SAF_TREFERENCE
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GBREGISTER2"
                .FType = SAF_TREFERENCE
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GBREGISTER3"
                .FType = SAF_TREFERENCE
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GBREGISTER4"
                .FType = SAF_TREFERENCE
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GBREGISTER5"
                .FType = SAF_TREFERENCE
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRARTICLE"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            ' GRARTICLE is the path used by IsValid's "GRArticle.ArticleType" read and by dotted
            ' writes through the Field setter.
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRCOMPANY"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            ' GRCOMPANY and BRACCOUNT follow the same pattern: the link object matches the field
            ' name, and the ID column carries the ID prefix.
            .Add(xF)

            xF = .newField
            With xF
                .Name = "BRACCOUNT"
                .FType = SAF_TREFERENCE
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(xF)

            ' The link object here differs from the field name: STATCURRENCY resolves against
            ' GRCURRENCY.
            xF = .newField
            With xF
                .Name = "STATCURRENCY"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSTATCURRENCY"
                End With
            End With
            .Add(xF)

            ' WORKER resolves against EREMPLOYEE.
            xF = .newField
            With xF
                .Name = "WORKER"
                .FType = SAF_TREFERENCE
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRTAX"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRTAX"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            ' GRTAX reads the tax row through IDGRTAX.
            .Add(xF)

            ' RETAILTAX reads the same GRTAX object as the GRTAX field, but through
            ' IDRETAILTAX.
            xF = .newField
            With xF
                .Name = "RETAILTAX"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRTAX"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDRETAILTAX"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRARTICLECAT"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRARTICLECAT"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLECAT"
                End With
            End With
            ' The links from GRARTICLECAT down to GRUNIT all follow the plain pattern: the target
            ' object has the field's own name and is matched on ID.
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRDEPARTMENT"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRPROJECT"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "DRSTORE"
                .FType = SAF_TREFERENCE
                .LinkObject = "DRSTORE"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRBARCODE"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRBARCODE"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRBARCODE"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "GRUNIT"
                .FType = SAF_TREFERENCE
                .LinkObject = "GRUNIT"
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"
                End With
            End With
            .Add(xF)

            ' NEXT is a multi-row link to rows of this same table whose IDFIRST equals this
            ' row's ID. FIRST below is the reverse: a single row found through this row's
            ' IDFIRST.
            xF = .newField
            With xF
                .Name = "NEXT"
                .FType = SAF_TREFERENCE
                .LinkObject = "GDDRAFTROW"
                ' This link combines two flags, marking a multi-row link matched from the target
                ' side.
                .LinkAttributes = LNKATR_MULTYREFFROMRIGHT Or LNKATR_ONEIDREF
                .LinkQuery = "IDFIRST=<?>"
                With .LinkProperty
                    .Name = "IDFIRST"
                    ' The local value fed into the query is this row's ID, not one of the ID link
                    ' columns.
                    .Value = "ID"
                End With
            End With
            .Add(xF)

            xF = .newField
            With xF
                .Name = "FIRST"
                .FType = SAF_TREFERENCE
                .LinkObject = "GDDRAFTROW"
                ' FIRST is a single-row self-link. A row whose IDFIRST holds its own ID resolves
                ' FIRST to itself.
                .LinkAttributes = LNKATR_ONEIDREFSELF
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            End With
            ' NEXT and FIRST are the last columns, so they come after every field they depend on.
            .Add(xF)
        End With
        ' The query is set only after the field list is complete.
        mData.Query = "SELECT * FROM GDDRAFTROW"
    End Sub

    ''' <summary>
    ''' The same name "GDDraftRow" also appears as the object name in the record-lock entry.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The string is fixed, so every instance reports the same type no matter what
            ' connection it has.
            Return "GDDraftRow"
        End Get
    End Property

    Private Function Update() As Boolean Implements ISAFObject.Update
        ' Update, CancelUpdate and Delete forward directly to the backing object. This wrapper
        ' runs no checks of its own before forwarding.
        Update = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' The offset and optional start position pass through unchanged.
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        ' The four navigation calls return the backing object's result and move its cursor. Fields
        ' read afterwards come from the new row.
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
            ' The count comes from the backing object.
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The three flags keep the same defaults the interface declares and are forwarded as
        ' given.
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FIND_NORMAL) As Boolean Implements ISAFObject.Find
        ' Find forwards the search text and direction. FIND_NORMAL is used when no direction is
        ' given.
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' ChangeStructure replaces the field set on the backing object. The reference fields built
        ' in InitFields are not rebuilt here.
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ' This returns the backing object's LinkProperty, not any field's link property.
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' GetRows forwards all four arguments. The default rows value is -1.
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private Overloads ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' This is the same collection InitFields filled, so changes to it show up directly in
            ' the backing object.
            Fields = mData.Fields
        End Get
    End Property

    Private Overloads Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reads are never split on a dot. A dotted name goes whole to the backing object.
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned as objects. Strings and plain
            ' values go through let_Field.
            If IsReference(value) AndAlso Not (TypeOf (value) Is String) Then
                ' Field objects and other COM references are stored by reference assignment.
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' This sets the system attribute on the backing object before the nested
                ' write, and it is not reset here.
                mData.let_Attributes(OBJ_ATTR_ISSYSTEM, True)
                ' Only the first dot splits the name. For "GRArticle.ArticleType", i is 10, the
                ' reference part is "GRArticle", and "ArticleType" is set on the linked object.
                Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The part before the dot must name a reference field whose value is an
                ' ISAFObject. Any other value fails the cast.
                With CType(mData.Field(Left(pIndex, i - 1)), ISAFObject)
                    .Field(Mid(pIndex, i + 1)) = value
                End With
            Else
                ' Plain values and strings without a dot take the let_Field path on the backing
                ' object.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            ' Order, Filter and Query read and write the backing object directly. Setting Order to
            ' "" before Init brings back the default from Init.
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            ' Assigning Query replaces the "SELECT * FROM GDDRAFTROW" set at the end of
            ' InitFields.
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            ' BOF and EOF come from the backing object. IsValid relies on EOF to skip the row
            ' checks.
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ' The bookmark is passed through in both directions without being inspected.
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Several attributes are answered here rather than by the backing object, and the
            ' rest pass through unchanged.
            Select Case index
                ' This describes the storage layout: rows are clustered on IDGDDraft, the
                ' primary key is ID, and there is one single-field index for each field marked
                ' IDXT_MAIN in InitFields. Keep this list and those field definitions in step
                ' when a main index is added or removed.
                Case ISAFObjectAttributeEnum.OBJ_ATTR_CLUSTERED
                    ' A new parameter set is built on each read. Callers get their own copy, and
                    ' changing it does not change the layout.
                    Dim result As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ' The clustering value is spelled "IDGDDraft", while InitFields defines
                    ' "IDGDDRAFT". The two differ only in letter case.
                    SAFServFunctions.ParamsValue(result, New String() {"Clustered"}) = "IDGDDraft"
                    SAFServFunctions.ParamsValue(result, New String() {"Primary"}) = "ID"

                    ' Every index name follows "I_GDDraftRow_" plus the field name, with that
                    ' field under "Field_1".
                    SAFServFunctions.ParamsValue(result, New String() {"I_GDDraftRow_SOURCEIDFIRST", "Field_1"}) = "SOURCEIDFIRST"
                    SAFServFunctions.ParamsValue(result, New String() {"I_GDDraftRow_SOURCEDOCNO", "Field_1"}) = "SOURCEDOCNO"
                    SAFServFunctions.ParamsValue(result, New String() {"I_GDDraftRow_IDDOC", "Field_1"}) = "IDDOC"
                    SAFServFunctions.ParamsValue(result, New String() {"I_GDDraftRow_IDGRARTICLE", "Field_1"}) = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(result, New String() {"I_GDDraftRow_IDGRCOMPANY", "Field_1"}) = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(result, New String() {"I_GDDraftRow_IDBRACCOUNT", "Field_1"}) = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(result, New String() {"I_GDDraftRow_IDFIRST", "Field_1"}) = "IDFIRST"

                    Return result

                Case OBJ_ATTR_RECORDLOCKS
                    ' There is one lock entry with three columns: the object name, the field
                    ' IDFIRST, and False.
                    Dim Locks(0 To 0, 0 To 2) As Object
                    ' The name in the lock entry is the same string that SAFType returns.
                    Locks(0, 0) = "GDDraftRow"
                    Locks(0, 1) = "IDFIRST"
                    Locks(0, 2) = False
                    ' The result is a two-dimensional array with one row and three columns, built
                    ' fresh on each read.
                    Return Locks
                Case OBJ_ATTR_ERRORDESC
                    ' This returns the text IsValid stored, or "" if validation has never failed.
                    Return mErrorDescription
                Case OBJ_ATTR_DELIMITED
                    ' DELIMITED and CURSORTYPE are fixed at False whatever the backing object
                    ' holds.
                    Return False
                Case OBJ_ATTR_CURSORTYPE
                    Return False
                ' Reading PREV or PREVROWS is not a plain read. It passes the backing object
                ' as "OB" and the requested attribute as "Direction" to MoveRow, and returns
                ' whatever MoveRow returns.
                Case OBJ_ATTR_PREV, OBJ_ATTR_PREVROWS
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ' The backing object is passed, not this wrapper, so the move works on mData
                    ' directly.
                    SAFServFunctions.ParamsValue(params, New String() {"OB"}) = mData
                    ' The direction is the attribute enum value itself, either OBJ_ATTR_PREV or
                    ' OBJ_ATTR_PREVROWS.
                    SAFServFunctions.ParamsValue(params, New String() {"Direction"}) = index
                    Return MoveRow(params)
                ' NEXT always reports True without consulting the backing object.
                Case ISAFObjectAttributeEnum.OBJ_ATTR_NEXT
                    Return True
                Case Else
                    ' Any attribute not listed above is read from the backing object.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' This is the same split as in the Field setter: object references are assigned as
            ' objects, and everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not (TypeOf (value) Is String) Then
                ' Writes always reach the backing object, including attributes the getter answers
                ' itself. Setting OBJ_ATTR_ERRORDESC, for example, does not change what a read
                ' returns.
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on the backing object, not in this wrapper.
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' This returns the latest assigned connection, which may differ from the one mData was
            ' built with.
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The backing object is built only on the first assignment. A later assignment
            ' replaces mSAFConnect, but mData keeps the connection it was given first. Every
            ' other member dereferences mData, so SAFConnect must be set before anything else
            ' is called.
            mSAFConnect = value
            If mData Is Nothing Then
                ' The connection provides the backing implementation, so mData cannot exist before
                ' a connection is given.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Setting Parent to this wrapper lets the backing object reach this class's
                ' members rather than its own.
                mData.Parent = Me
                ' The backing object gets the same connection before InitFields runs.
                mData.SAFConnect = mSAFConnect
                ' The field list is built once, after Parent and SAFConnect are set on the backing
                ' object.
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' This returns the stored value, which may still be Nothing. It is unrelated to
            ' mData.Parent, which is this wrapper.
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' The value is only stored. The backing object's own Parent is this wrapper.
            mParent = value
        End Set
    End Property
End Class
