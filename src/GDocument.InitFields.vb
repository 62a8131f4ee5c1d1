''' <summary>
''' The general design of the documents rests on the following:
''' Document: an object that one or more parties are responsible for.
''' A document has one object: its entry in the first journal. </summary>
Partial Public Class GDocument
    Implements SAFTypeLibNET.ISAFObject, SAFTypeLibNET.ISAFCallback

#Region " PRIVATE METHODS "

    ''' <summary>
    ''' Builds mData.Fields in two parts: the plain columns first, then the sdtObject link fields.
    ''' Many links name a column of the first part in LinkProperty.Value, so any column rename or
    ''' removal must be matched in the link that reads it. The load query is assigned only after
    ''' every field exists, and SELECT * returns whatever columns GDOCUMENT holds, not just this
    ''' list.
    ''' </summary>
    Private Sub InitFields()
        ' fields is a local reference to the collection taken once from mData.Fields. Clear, every
        ' newField and every Add go through it, so mData.Fields itself is read only that one time
        ' in this method.
        Dim fields As SAFTypeLibNET.ISAFFields
        ' field holds whichever definition is being built. Each block reassigns it with newField
        ' before its With, so a block's settings reach only the object created for that block. If
        ' a newField line were dropped, the next block would edit the field that was just added
        ' and pass that same object to Add again.
        Dim field As SAFTypeLibNET.ISAFField

        ' This reference is taken before Clear, so Clear empties the same collection that the Add
        ' calls below fill: 64 plain columns first, then 57 sdtObject link fields.
        fields = mData.Fields
        ' Clear runs first, so a second call to InitFields replaces the definitions instead of
        ' adding another copy of each name.
        fields.Clear()

        ' The same variable is reused for every column. Each block starts with newField, so its
        ' With settings go to a fresh field before Add.
        field = fields.newField
        ' ID is the column that most links depend on. Of the 57 link fields, 29 put "ID" in
        ' LinkProperty.Value: every laManySimple link and every laManyOwner link. The other 28 are
        ' all laLinkAttachToObject, and each reads one of the 28 ID-prefixed key columns instead.
        With field
            .Name = "ID"
            ' ID, DOCNO and the 28 key columns are the only sdtInteger columns. A type change to
            ' ID affects every link that passes its value to a column of a target object.
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            ' ID is the value every owner link below passes to the target's key column
            ' (IDGDOCUMENT, IDDOC, IDSOURCEDOC, IDPREVDOC, IDNEXTDOC, IDCREATEDDOC1/2, IDREF). The
            ' laManySimple links compare it to the target's ID. The primary key and unique index
            ' behind it carry all of those links.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaPrimaryKey) = True
            ' ID is NotNull but does not carry isfaDontAllowUpdate, unlike the 28 key columns and
            ' REFTYPE.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            ' This is the only iteUnique index. The ten other indexed columns all use
            ' iteNonUnique: SOURCEDOCNO, REFERENCENO, DOCNAME, DOCGUID, DOCDATE, DEALDATE,
            ' IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteUnique
        End With
        ' In every block, Add follows End With, so each field enters the collection with all of
        ' its settings already made.
        fields.Add(field)

        field = fields.newField
        With field
            ' SYS_FLAGS is the only sdtShortInteger column. No column in this method sets both
            ' isfaNotNull and isfaDefaultValue. The NotNull columns (ID, SYS_FLAGS, TS,
            ' REXCHANGERATEREF, REXCHANGERATE, DOCGUID, the keys and REFTYPE) have no default
            ' flag. The two columns that pair a not-null rule with a default use isfaNotAllowNull
            ' instead.
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.sdtShortInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TS"
            .FType = SAFTypeLibNET.SAFDataType.sdtTimeStamp
            ' TS is NotNull and, unlike PROMPTDATE, DOCDATE and DEALDATE, has no default
            ' attribute.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' TOTALAMOUNT, TAXAMOUNT and APPROXDIFFERENCE each appear as a triple: a plain, a BASE
            ' and a REF column. All nine are sdtCurrency with only isfaDefaultValue set, and they
            ' are the only currency columns. A change made to one member of a triple leaves it out
            ' of step with the other two unless it is made to all three.
            .Name = "TOTALAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TOTALAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' The TAXAMOUNT triple repeats the TOTALAMOUNT triple's settings exactly. Neither
            ' triple is indexed or read by any link field below.
            .Name = "TAXAMOUNT"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TAXAMOUNTBASE"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TAXAMOUNTREF"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SOURCEDOCNO"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            ' 127 is the largest VarChar size here and is shared only with EXTERNALID. The other
            ' sizes are 20 for REFERENCENO and DOCNAME, 30 for REFTYPE, 2 for BOOKSTATE, and 1 for
            ' DOCSTATE and DEALSTATE.
            .Size = 127
            ' SOURCEDOCNO combines isfaNotAllowNull with a default, while the key columns use
            ' isfaNotNull. These are two different flags; keep them apart when copying a block.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotAllowNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
            ' SOURCEDOCNO is indexed, but no link field below names it in LinkProperty.Value. The
            ' links that concern a source document match an IDSOURCEDOC column on their target
            ' against ID instead.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "REXCHANGERATEREF"
            ' The four exchange-rate columns are the only sdtDouble columns. Amounts use
            ' sdtCurrency and PENALTYPERCENT uses sdtNumeric.
            .FType = SAFTypeLibNET.SAFDataType.sdtDouble
            ' REXCHANGERATEREF and REXCHANGERATE are NotNull and have no default attribute.
            ' EXCHANGERATEREF and EXCHANGERATE further down have a default and no NotNull. The two
            ' pairs are set up differently and should stay that way when edited.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "REXCHANGERATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtDouble
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' REFERENCENO and DOCNAME are defined identically: VarChar of size 20,
            ' isfaDefaultValue and a non-unique index.
            .Name = "REFERENCENO"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 20
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' PROMPTDATE is one of four sdtTimeStamp columns and the only one with a default but
            ' no index. TS has neither a default nor an index, while DOCDATE and DEALDATE have
            ' both.
            .Name = "PROMPTDATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtTimeStamp
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "PENALTYPERCENT"
            ' PENALTYPERCENT is the only sdtNumeric column, and no Size or other precision is set
            ' for it here.
            .FType = SAFTypeLibNET.SAFDataType.sdtNumeric
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' ISCHANGED, ISCERTIFIED, ISAPPROXIMATED and GROSS_NET are the four sdtBoolean
            ' columns. All four carry isfaDefaultValue, and none is NotNull or indexed.
            .Name = "ISCHANGED"
            .FType = SAFTypeLibNET.SAFDataType.sdtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ISCERTIFIED"
            ' ISCERTIFIED is the only boolean that sets isfaDefaultFalse in addition to
            ' isfaDefaultValue.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultFalse) = True
            ' ISCERTIFIED is the only block that assigns FType after one of its attributes. Every
            ' other block sets FType directly after Name.
            .FType = SAFTypeLibNET.SAFDataType.sdtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ISAPPROXIMATED"
            .FType = SAFTypeLibNET.SAFDataType.sdtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GROSS_NET"
            .FType = SAFTypeLibNET.SAFDataType.sdtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "EXTERNALID"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 127
            ' EXTERNALID uses the same isfaNotAllowNull plus default pair as SOURCEDOCNO, but
            ' unlike SOURCEDOCNO it has no index.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotAllowNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "EXPLANATION"
            ' EXPLANATION and DESCRIPTION are sdtBinary rather than VarChar, so no Size limit is
            ' set for them here.
            .FType = SAFTypeLibNET.SAFDataType.sdtBinary
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "EXCHANGERATEREF"
            .FType = SAFTypeLibNET.SAFDataType.sdtDouble
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "EXCHANGERATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtDouble
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DOCSTATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            ' DOCSTATE and DEALSTATE hold a single character, while BOOKSTATE below allows two.
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' DOCNO is the only sdtInteger column with a default; ID and the 28 keys are NotNull
            ' with no default. DOCNO also has no index, while DOCNAME next to it has one.
            .Name = "DOCNO"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DOCNAME"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 20
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DOCGUID"
            ' DOCGUID is the only sdtGUID column.
            .FType = SAFTypeLibNET.SAFDataType.sdtGUID
            ' DOCGUID is NotNull, but its index is non-unique, so the index itself does not reject
            ' two documents with the same GUID.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DOCDATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtTimeStamp
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
            ' DOCDATE and DEALDATE are the only indexed timestamp columns. They share the same
            ' definition: sdtTimeStamp, isfaDefaultValue and iteNonUnique.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DESCRIPTION"
            .FType = SAFTypeLibNET.SAFDataType.sdtBinary
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DEALSTATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DEALDATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtTimeStamp
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "BOOKSTATE"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 2
            ' BOOKSTATE is the only column given an explicit DefaultValue. "N" fits within its
            ' two-character size.
            .DefaultValue = "N"
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' The APPROXDIFFERENCE triple closes the run of value columns. Every column after it,
            ' up to the link part, is a NotNull column carrying isfaDontAllowUpdate.
            .Name = "APPROXDIFFERENCE"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFTypeLibNET.SAFDataType.sdtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDefaultValue) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' Each integer key from here through IDBRACCOUNT is NotNull and carries
            ' isfaDontAllowUpdate. Each is read by an sdtObject link below whose
            ' LinkProperty.Value names it; for example, PARTNERBACC reads IDPARTNERBACC. Renaming
            ' a key means renaming that Value too.
            .Name = "IDPARTNERBACC"
            ' The 28 key columns run unbroken from IDPARTNERBACC to IDBRACCOUNT. Each is read by
            ' exactly one of the 28 laLinkAttachToObject links below, and no two links share a
            ' key. Each link's field name is its key without the ID prefix, for example
            ' IDGRDOCSERIES to GRDOCSERIES. The target object has that same name except in five
            ' cases: PARTNERBACC and OWNERBACC (GRBANKACCOUNT), OWNER and PARTNER (GRCOMPANY), and
            ' WORKER (EREMPLOYEE).
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' The attach links below appear in the same relative order as these key columns, with
            ' owner and simple links placed between them. Each key can therefore be paired with
            ' its link by position as well as by name.
            .Name = "IDOWNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRDOCSERIES"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRDOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' The five IDGAREGISTERn and five IDGBREGISTERn keys each feed the link with the same
            ' number, GAREGISTERn or GBREGISTERn. Column and link numbering must stay aligned.
            .Name = "IDGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' The five GB keys repeat the five GA keys with only the letter changed, and none of
            ' the ten is indexed.
            .Name = "IDGBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRTAX"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDSAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' IDOWNER, IDPARTNER and IDGRCOMPANY are three keys into the same GRCOMPANY object.
            ' Only IDPARTNER and IDGRCOMPANY get an index, so lookups by IDOWNER have none from
            ' this definition.
            .Name = "IDOWNER"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDPARTNER"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
            ' Among the link keys, only IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE get an
            ' index. Lookups by the other keys have no index from this definition.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDWORKER"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDEREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGDCONTRACT"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDSAFFILE"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' IDBRACCOUNT ends the integer keys. REFTYPE after it is a VarChar, yet it carries the
            ' same NotNull and isfaDontAllowUpdate pair plus an index. It is read by DOCUMENT
            ' rather than by an attach link.
            .Name = "IDBRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "REFTYPE"
            .FType = SAFTypeLibNET.SAFDataType.sdtVarChar
            .Size = 30
            ' REFTYPE is read by the DOCUMENT link below through "Field->REFTYPE". It is NotNull
            ' and carries isfaDontAllowUpdate, so the kind of object DOCUMENT reaches is set when
            ' the record is created. Its index serves lookups by that kind.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaNotNull) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDontAllowUpdate) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.iteNonUnique
        End With
        fields.Add(field)

        'Link Fields
        field = fields.newField
        With field
            ' Every link field below is sdtObject and follows one shape. LinkQuery is a single
            ' "column=<?>" test, LinkProperty.Name repeats that column, and LinkProperty.Value
            ' names a column of this record, either ID or a key column. In all 57 links the
            ' LinkQuery column and LinkProperty.Name agree, so changing one without the other
            ' breaks that pattern.
            .Name = "DOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            ' The target of this link is not a fixed object. LinkObject points at the REFTYPE
            ' field and isfaDynamicLink is set, so the object that is linked depends on each
            ' record's REFTYPE value. IDREF on that object is matched against this record's ID.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask Or SAFTypeLibNET.LinkAttributeEnum.laManySimple Or SAFTypeLibNET.LinkAttributeEnum.laOneBased
            ' For a row with ID 15, DOCUMENT queries the object named by that row's REFTYPE for
            ' rows whose IDREF is 15. Two documents with IDs 15 and 16 and different REFTYPE
            ' values therefore search different objects, each for its own ID.
            .LinkQuery = "IDREF=<?>"
            .LinkObject = "Field->REFTYPE"
            ' isfaDynamicLink is the only field attribute set on any link field. The other 56
            ' links set LinkAttributes only.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isfaDynamicLink) = True
            With .LinkProperty
                .Name = "IDREF"
                ' Value is ID rather than REFTYPE, so REFTYPE only picks which object is searched.
                ' The value compared with IDREF is always this record's ID.
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' Each laManySimple link from here through VDVoucher matches the target's own ID
            ' against this record's ID. Those objects are therefore found by sharing the
            ' document's key, not through a foreign-key column of their own.
            .Name = "BDBookingO"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            ' In each of the thirteen laManySimple ID links, the field Name and LinkObject are the
            ' same string, and the blocks differ in nothing else. When a block is copied to make a
            ' new link of this kind, both names must be changed together.
            .LinkObject = "BDBookingO"
            ' These thirteen use laManySimple alone, without laUseAbsoluteObjectNameMask. The
            ' other two laManySimple links, DOCUMENT and JOURNALENTRY, add that flag.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                ' Name and Value are both ID, so the target's ID and this record's ID are compared
                ' directly, with no key column on either side. For ID 8, each of the thirteen
                ' links selects target rows whose ID is 8, so one document can be matched in
                ' several of these objects at once.
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "CADocument"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "CADocument"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DDCostInvD"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "DDCostInvD"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DDMovement"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "DDMovement"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GUDocument"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GUDocument"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "PDInvoice"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "PDInvoice"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "PDOrder"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "PDOrder"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "PDReceiptD"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "PDReceiptD"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SDConsignmD"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SDConsignmD"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SDInvoice"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SDInvoice"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SDOrder"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SDOrder"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WDocument"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "WDocument"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' VDVoucher closes the run of laManySimple ID links. SOURCEDOCVDVROW, next, reaches
            ' VDVOUCHERROW rows through IDSOURCEDOC rather than through the shared ID.
            .Name = "VDVoucher"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "VDVoucher"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' SOURCEDOCVDVROW, BDBOOKINGORDER and SOURCEDOCSAFBT all find their rows through an
            ' IDSOURCEDOC column that holds this document's ID.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "VDVOUCHERROW"
            ' Every laManyOwner link matches a column of the target other than ID against this
            ' record's ID. Across the fourteen such links, the columns used are IDSOURCEDOC,
            ' IDGDOCUMENT, IDPREVDOC, IDNEXTDOC, IDDOC, IDCREATEDDOC1 and IDCREATEDDOC2.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "PARTNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRBANKACCOUNT"
            ' laLinkAttachToObject links run the other way from the owner links. The target's ID
            ' is matched against a key column of this record, here IDPARTNERBACC, rather than this
            ' ID against a column of the target.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            ' Every laLinkAttachToObject link queries the target's ID, so the only per-link
            ' differences are LinkObject and the key column in Value. For a row with IDPARTNERBACC
            ' 42 and IDOWNERBACC 7, PARTNERBACC resolves GRBANKACCOUNT row 42 and OWNERBACC
            ' resolves row 7.
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' This reads the same GRBANKACCOUNT object as PARTNERBACC and is told apart only by
            ' reading IDOWNERBACC.
            .Name = "OWNERBACC"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GRDOCSERIES"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GRDOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' GRCOMMENT, GDTAX, SAFNOTEROW and the first DDSTOREDROW link all collect rows whose
            ' IDGDOCUMENT equals this ID.
            .Name = "GRCOMMENT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRCOMMENT"
            ' Six of the fourteen laManyOwner links add laUseAbsoluteObjectNameMask: this one,
            ' PREVDOCREL, NEXTDOCREL, GDTAX, TJOURNALENTRY and DDSTOREDROW. The other eight use
            ' laManyOwner alone.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask Or SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' PREVDOCREL and NEXTDOCREL read the same GDOCREL object from opposite columns,
            ' IDPREVDOC and IDNEXTDOC, so one document can sit on either side of a relation.
            ' Exchanging the two queries would swap the meaning of the two fields.
            .Name = "PREVDOCREL"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GDOCREL"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask Or SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            ' Take documents 10 and 11 joined by one GDOCREL row with IDPREVDOC 10 and IDNEXTDOC
            ' 11. Document 10 finds that row through PREVDOCREL and document 11 finds it through
            ' NEXTDOCREL; neither finds it through the other field.
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "NEXTDOCREL"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GDOCREL"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask Or SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' GDTAX and GRTAX run in opposite directions. GDTAX collects GDTAX rows whose
            ' IDGDOCUMENT equals this ID, while GRTAX below attaches the GRTAX row whose ID equals
            ' this record's IDGRTAX.
            .Name = "GDTAX"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GDTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask Or SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' JOURNALENTRY is laManySimple yet matches IDDOC rather than ID. It is the only simple
            ' link here that is not keyed on the target's ID.
            .Name = "JOURNALENTRY"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "BBOOKING"
            ' JOURNALENTRY and TJOURNALENTRY list laUseAbsoluteObjectNameMask second, while the
            ' other links that use it list it first. Or is commutative, so the operand order does
            ' not change the combined value.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManySimple Or SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask
            ' For ID 5, JOURNALENTRY selects BBOOKING rows with IDDOC 5. TJOURNALENTRY below
            ' selects BTBOOKING rows with the same IDDOC 5.
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' Each register number links to its own object name, GAREGISTER1 through GBREGISTER5,
            ' rather than to one shared object.
            .Name = "GAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' GBREGISTER1 to GBREGISTER5 mirror GAREGISTER1 to GAREGISTER5 block for block, each
            ' reading the key with the same letter and number. A letter or number changed in only
            ' one of Name, LinkObject or Value would pair a key with the wrong register.
            .Name = "GBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GRTAX"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' OWNER, PARTNER and GRCOMPANY all link to GRCOMPANY. They are distinguished only by
            ' the key they read: IDOWNER, IDPARTNER and IDGRCOMPANY respectively.
            .Name = "OWNER"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' For a row with IDOWNER 1, IDPARTNER 2 and IDGRCOMPANY 1, OWNER and GRCOMPANY both
            ' resolve GRCOMPANY row 1, while PARTNER resolves row 2.
            .Name = "PARTNER"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        fields.Add(field)

        ' This link field has the same name as its target object. OWNER and PARTNER above read the
        ' same object through other keys.
        field = fields.newField
        With field
            .Name = "GRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' WORKER and EREMPLOYEE both reach EREMPLOYEE, through IDWORKER and IDEREMPLOYEE
            ' respectively. The field name WORKER does not match its object name.
            .Name = "WORKER"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                ' For IDWORKER 3 and IDEREMPLOYEE 9, WORKER resolves EREMPLOYEE row 3 and
                ' EREMPLOYEE resolves row 9. When the two keys are equal, both fields reach the
                ' same row.
                .Value = "IDWORKER"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "EREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' This is not the same relation as the BDBookingO field above. That field matches
            ' BDBookingO rows sharing this record's ID through laManySimple. This one collects
            ' BDBOOKINGO rows whose IDSOURCEDOC points at this document, as laManyOwner.
            .Name = "BDBOOKINGORDER"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            ' For ID 8, BDBookingO above matches BDBookingO rows whose ID is 8, while this link
            ' matches BDBOOKINGO rows whose IDSOURCEDOC is 8. A given row can satisfy either test,
            ' both or neither.
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' TJOURNALENTRY and JOURNALENTRY both match IDDOC against this ID. They differ in
            ' object, BTBOOKING versus BBOOKING, and in kind: laManyOwner here, laManySimple
            ' there.
            .Name = "TJOURNALENTRY"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "BTBOOKING"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner Or SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' SAFBTRANSACTION is reached twice from this document: here through IDSOURCEDOC, and
            ' in the next field through IDGDOCUMENT. Each column must keep pairing with its own
            ' field name.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            ' Three links are queried on IDSOURCEDOC: SOURCEDOCVDVROW, BDBOOKINGORDER and this
            ' one. All three use laManyOwner without laUseAbsoluteObjectNameMask.
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' This is matched on IDGDOCUMENT, while SOURCEDOCSAFBT above reads the same object
            ' through IDSOURCEDOC.
            .Name = "SAFBTRANSACTION"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GDCONTRACT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            ' GDCONTRACT is attached through IDGDCONTRACT, which has no index, and it sits among
            ' the owner links rather than next to the other attach links.
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DDSTOREDROW"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "DDSTOREDROW"
            ' Only this link and DOCUMENT carry laOneBased. DOCDDSDROW, which reads the same
            ' object, does not.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laUseAbsoluteObjectNameMask Or SAFTypeLibNET.LinkAttributeEnum.laManyOwner Or SAFTypeLibNET.LinkAttributeEnum.laOneBased
            ' For ID 20, this link collects DDSTOREDROW rows whose IDGDOCUMENT is 20, and
            ' DOCDDSDROW below collects rows whose IDDOC is 20. A row with IDGDOCUMENT 20 and
            ' IDDOC 21 appears only here.
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' This reads the same DDSTOREDROW object as the field above, but joins on IDDOC
            ' instead of IDGDOCUMENT. It also lacks laOneBased and laUseAbsoluteObjectNameMask, so
            ' the two fields can return different row sets.
            .Name = "DOCDDSDROW"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            ' DOCDDSDROW, JOURNALENTRY and TJOURNALENTRY are the three links queried on IDDOC.
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With

        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SAFFILE"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SAFFILE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SAFNOTEROW"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            ' Five links are queried on IDGDOCUMENT: GRCOMMENT, GDTAX, SAFBTRANSACTION,
            ' DDSTOREDROW and this one. Of these, only GRCOMMENT, GDTAX and DDSTOREDROW add
            ' laUseAbsoluteObjectNameMask.
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' DOC1DRAFT and DOC2DRAFT both read GDDRAFT and differ only in the column matched to
            ' this ID: IDCREATEDDOC1 or IDCREATEDDOC2.
            .Name = "DOC1DRAFT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GDDRAFT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            ' For ID 30, a GDDRAFT row with IDCREATEDDOC1 30 shows up under DOC1DRAFT, and one
            ' with IDCREATEDDOC2 30 shows up under DOC2DRAFT. A single draft row with both columns
            ' set to 30 appears under both.
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DOC2DRAFT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "GDDRAFT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laManyOwner
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            ' BRACCOUNT is the last of the 57 link fields. Together with the 64 plain columns
            ' before them, 121 fields are added after the Clear, and the query is assigned only
            ' after this last Add.
            .Name = "BRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.sdtObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLinkAttachToObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        fields.Add(field)

        'Set Query
        mData.Query = "SELECT * FROM GDOCUMENT"

    End Sub

#End Region

End Class
