' Rebuilds the column and link schema held in mData. It empties mData.Fields(), appends one
' ISAFField definition per entry, then stores two strings in mData.Attributes and sets the base
' Query. Entries are either plain columns, including the ID-prefixed key columns, or FType 1000
' link entries, and every link's LinkProperty names a field that was added earlier in the same
' list. Each definition uses the same call sequence: newField, a With block setting Name, FType
' and flags, then Add. mData is the only state touched, so the method's whole effect is what it
' leaves in that object.
Imports Microsoft.VisualBasic
Imports System
Imports Mellaria
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class GDDraft
	Implements ISAFObject, ISAFCallback

	'// Initialization of GDDraft special fields
	Private Sub InitFields()
		'// Initialization of ISAFFields
		'Here is object fields initialization
		Dim field as ISAFField

		' Every definition below goes into this one collection; apart from it, only mData's own
		' attributes and Query change, at the very end.
		Dim fields As ISAFFields = mData.Fields()

		' Clear runs before any Add, so afterwards the collection holds exactly the entries added
		' below, in this order, whatever it held before the call.
		fields.Clear

		' Each entry repeats newField, With, Add. The fresh object from newField matters because
		' the single variable field is reused throughout: without a newField line, the next With
		' block would write into the object already passed to Add.
		field = fields.newField
		with field
			.Name = "ID"
			.FType = 4
			' Every non-link field sets exactly one of Attributes(3) and Attributes(5), never
			' both. ID is in the Attributes(3) group, together with SYS_FLAGS, DOCGUID, TS,
			' REXCHANGERATE, REXCHANGERATEREF, REFTYPE and all ID-prefixed keys.
			.Attributes(3) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		' CHANGEDATE through TAXREFUND set Attributes(5) but none of them sets Attributes(8). From
		' SYS_FLAGS onward nearly every column sets Attributes(8), except the ten keys
		' IDGRTERMDELIVERY through IDREF.
		field = fields.newField
		with field
			.Name = "CHANGEDATE"
			.FType = 8
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "COMPANYADDR"
			' Every FType 10 field sets size, and no field of another FType does. The sizes used
			' are 1, 2, 20, 30, 127 and 512, so a new FType 10 entry should carry a size too.
			.FType = 10
			.size = 127
			' Attributes(1) is set on exactly the fields sized 127, this one included; wider or
			' narrower text fields such as FILESOURCE, DOCNAME or DEALSTATE leave it unset.
			.Attributes(1) = True
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "COMPANYNAME"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "COUNTRY"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DELIVERYDATE"
			.FType = 8
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DELIVERYLOCATION"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "FILESOURCE"
			.FType = 10
			' At 512, FILESOURCE is the widest text field in the list, and it is the only FType 10
			' field of the first group without Attributes(1).
			.size = 512
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IMPORTEDTS"
			.FType = 8
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "INREGIONFLOW"
			.FType = 10
			.size = 1
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "KMDINF"
			' KMDINF and TAXREFUND are FType 1 without Attributes(8); the later FType 1 fields
			' GROSS_NET, ISAPPROXIMATED, ISCERTIFIED and ISCHANGED add it.
			.FType = 1
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PARTNERADDR"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PARTNERNAME"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PRICECUT"
			' PRICECUT and PENALTYPERCENT are the only FType 20 fields, but only PENALTYPERCENT
			' also sets Attributes(8).
			.FType = 20
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PRICELIST"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TAXREFUND"
			.FType = 1
			.Attributes(5) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "SYS_FLAGS"
			' SYS_FLAGS is the only FType 3 field, and it sets the same Attributes(3) and (8) pair
			' as ID.
			.FType = 3
			.Attributes(3) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "APPROXDIFFERENCE"
			' APPROXDIFFERENCE, TAXAMOUNT and TOTALAMOUNT each come as a triple of plain, BASE and
			' REF entries, all FType 5 with identical flags. A change to one member of a triple is
			' not carried to the other two automatically.
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "APPROXDIFFERENCEBASE"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "APPROXDIFFERENCEREF"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "BOOKSTATE"
			.FType = 10
			.size = 2
			' BOOKSTATE is the only field given a DefaultValue; the one-character "N" fits inside
			' its size of 2.
			.DefaultValue = "N"
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DEALDATE"
			.FType = 8
			.Attributes(5) = True
			.Attributes(8) = True
			' IndexType is set to 1 on twelve fields: DEALDATE, DOCDATE, DOCGUID, DOCNAME,
			' REFERENCENO, SOURCEDOCNO, IDCREATEDDOC1, IDCREATEDDOC2, IDPARTNER, IDGRCOMPANY,
			' IDBRACCOUNT and REFTYPE. Only IDREF gets 2. Fields that skip it keep whatever
			' newField gives them.
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DEALSTATE"
			.FType = 10
			.size = 1
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DESCRIPTION"
			.FType = 12
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOCDATE"
			.FType = 8
			.Attributes(5) = True
			.Attributes(8) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOCGUID"
			' DOCGUID is the only FType 15 field. Unlike the neighbouring document columns, it
			' sits in the Attributes(3) group, with ID and TS.
			.FType = 15
			.Attributes(3) = True
			.Attributes(8) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOCNAME"
			.FType = 10
			.size = 20
			.Attributes(5) = True
			.Attributes(8) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOCNO"
			.FType = 4
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOCSTATE"
			.FType = 10
			.size = 1
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "EXCHANGERATE"
			.FType = 6
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "EXCHANGERATEREF"
			.FType = 6
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "EXPLANATION"
			.FType = 12
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "EXTERNALID"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GROSS_NET"
			.FType = 1
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "ISAPPROXIMATED"
			.FType = 1
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "ISCERTIFIED"
			' ISCERTIFIED alone sets Attributes(12), and this is the only block that sets an
			' attribute before FType.
			.Attributes(12) = True
			.FType = 1
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "ISCHANGED"
			.FType = 1
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PENALTYPERCENT"
			.FType = 20
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PROMPTDATE"
			.FType = 8
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "REFERENCENO"
			.FType = 10
			.size = 20
			.Attributes(5) = True
			.Attributes(8) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "REXCHANGERATE"
			.FType = 6
			' REXCHANGERATE and REXCHANGERATEREF share FType 6 and the plain/REF naming with
			' EXCHANGERATE and EXCHANGERATEREF. They take Attributes(3) where that pair takes
			' Attributes(5).
			.Attributes(3) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "REXCHANGERATEREF"
			.FType = 6
			.Attributes(3) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "SOURCEDOCNO"
			.FType = 10
			.size = 127
			.Attributes(1) = True
			.Attributes(5) = True
			.Attributes(8) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TAXAMOUNT"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TAXAMOUNTBASE"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TAXAMOUNTREF"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TOTALAMOUNT"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TOTALAMOUNTBASE"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TOTALAMOUNTREF"
			.FType = 5
			.Attributes(5) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' TS has FType 8 like the date columns, but it carries the Attributes(3) and (8) pair
			' used by ID rather than Attributes(5).
			.Name = "TS"
			.FType = 8
			.Attributes(3) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' Each ID-prefixed column from here on is FType 4 with Attributes(3) and (4), and each
			' has a FType 1000 entry further down whose LinkProperty Value names it. This first
			' batch of ten omits Attributes(8).
			.Name = "IDGRTERMDELIVERY"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRTERMPAYMENT"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRPRICELIST"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRCOMPCONTPERSON"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDDRINTRCUSTOMSPROC"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDDRINTRTERMDELIVERY"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDDRINTRTRANSPORT"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDCREATEDDOC1"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDCREATEDDOC2"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDREF"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			' IDREF is the only field with IndexType 2. It is the Value of four links (GDOCUMENT,
			' GDDRAFTROW, DOCDRAFTROW and GDPROMPTDATE), and it is the column joined in the query
			' stored in mData.Attributes(21).
			.IndexType = 2
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GDOCUMENT"
			' FType 1000 marks a link entry, which sets LinkObject, LinkQuery and one LinkProperty
			' instead of a size. In every link, LinkProperty.Name repeats the column written
			' before "=<?>", and Value names a field of this object, so renaming either side means
			' editing both strings. GDOCUMENT alone sets Attributes(6) and LinkAttributes 4099.
			.FType = 1000
			.Attributes(6) = True
			.LinkAttributes = 4099
			.LinkQuery = "ID=<?>"
			.LinkObject = "GDOCUMENT"
			with .LinkProperty()
				.Name = "ID"
				' For example, a record whose IDREF is 7 pairs ID=<?> with 7, which is the same
				' IDREF-to-GDOCUMENT.ID match the joined query uses.
				.Value = "IDREF"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' This link runs in the other direction: a column of the linked object (IDGDDRAFT) is
			' matched against this object's IDREF. GDDRAFTROW, DOCDRAFTROW and GDPROMPTDATE draw
			' on IDREF, while every back-reference after them draws on ID, so the two keys are not
			' interchangeable here.
			.Name = "GDDRAFTROW"
			.FType = 1000
			.LinkObject = "GDDRAFTROW"
			.LinkAttributes = 8195
			.LinkQuery = "IDGDDRAFT=<?>"
			with .LinkProperty()
				.Name = "IDGDDRAFT"
				.Value = "IDREF"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOCDRAFTROW"
			.FType = 1000
			' This link targets the same GDDRAFTROW object as the entry above, but through its
			' IDDOC column and with LinkAttributes 8192 instead of 8195.
			.LinkObject = "GDDRAFTROW"
			.LinkAttributes = 8192
			.LinkQuery = "IDDOC=<?>"
			with .LinkProperty()
				.Name = "IDDOC"
				.Value = "IDREF"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GDPROMPTDATE"
			.FType = 1000
			.LinkObject = "GDPROMPTDATE"
			.LinkAttributes = 8193
			.LinkQuery = "IDGDDRAFT=<?>"
			with .LinkProperty()
				.Name = "IDGDDRAFT"
				.Value = "IDREF"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRTERMDELIVERY"
			.FType = 1000
			.LinkObject = "GRTERMDELIVERY"
			' Every link that resolves one of this object's own ID-prefixed columns uses LinkQuery
			' "ID=<?>" with LinkAttributes 16384. GDOCUMENT, fed by IDREF with 4099, is the only
			' "ID=<?>" link with a different value.
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDGRTERMDELIVERY"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRTERMPAYMENT"
			.FType = 1000
			.LinkObject = "GRTERMPAYMENT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDGRTERMPAYMENT"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRPRICELIST"
			.FType = 1000
			.LinkObject = "GRPRICELIST"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDGRPRICELIST"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRCOMPCONTPERSON"
			.FType = 1000
			.LinkObject = "GRCOMPCONTPERSON"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDGRCOMPCONTPERSON"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DRINTRCUSTOMSPROC"
			.FType = 1000
			.LinkObject = "DRINTRCUSTOMSPROC"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDDRINTRCUSTOMSPROC"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DRINTRTERMDELIVERY"
			.FType = 1000
			.LinkObject = "DRINTRTERMDELIVERY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDDRINTRTERMDELIVERY"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DRINTRTRANSPORT"
			.FType = 1000
			.LinkObject = "DRINTRTRANSPORT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDDRINTRTRANSPORT"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "CREATEDDOC1"
			.FType = 1000
			' CREATEDDOC1 and CREATEDDOC2 both point at GDOCUMENT, distinguished only by the
			' column in Value. DOC1DRAFT and DOC2DRAFT near the end read the same two columns from
			' the other side.
			.LinkObject = "GDOCUMENT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDCREATEDDOC1"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "CREATEDDOC2"
			.FType = 1000
			.LinkObject = "GDOCUMENT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			with .LinkProperty()
				.Name = "ID"
				.Value = "IDCREATEDDOC2"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' From IDPARTNERBACC on, the key columns add Attributes(8) to the Attributes(3)/(4)
			' pair. That flag is the only difference between them and the batch of ten above.
			.Name = "IDPARTNERBACC"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDOWNERBACC"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRDOCSERIES"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRDOCTYPE"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGAREGISTER1"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGAREGISTER2"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGAREGISTER3"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGAREGISTER4"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGAREGISTER5"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGBREGISTER1"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGBREGISTER2"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGBREGISTER3"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGBREGISTER4"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGBREGISTER5"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDDRSTORE"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRDEPARTMENT"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRPROJECT"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRTAX"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRCURRENCY"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDSAFUSER"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDOWNER"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDPARTNER"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
			' IDPARTNER, IDGRCOMPANY and IDBRACCOUNT are the only keys in this batch with
			' IndexType 1.
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGRCOMPANY"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDWORKER"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDEREMPLOYEE"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDGDCONTRACT"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDSAFFILE"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "IDBRACCOUNT"
			.FType = 4
			.Attributes(3) = True
			.Attributes(4) = True
			.Attributes(8) = True
			.IndexType = 1
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' REFTYPE is the only FType 10 column in the Attributes(3)/(4) group, and unlike every
			' ID-prefixed key, no link entry below names it as its Value.
			.Name = "REFTYPE"
			.FType = 10
			.size = 30
			.Attributes(3) = True
			.Attributes(4) = True
			.IndexType = 1
			.Attributes(8) = True
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' From this entry to the end, every link sets Attributes(8), which none of the link
			' entries above do. Here VDVOUCHERROW's IDSOURCEDOC is paired with this object's ID,
			' so a record with ID 42 gives IDSOURCEDOC=42.
			.Name = "SOURCEDOCVDVROW"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "VDVOUCHERROW"
			.LinkAttributes = 8192
			.LinkQuery = "IDSOURCEDOC=<?>"
			With .LinkProperty()
				.Name = "IDSOURCEDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PARTNERBACC"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRBANKACCOUNT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDPARTNERBACC"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "OWNERBACC"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRBANKACCOUNT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDOWNERBACC"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRDOCSERIES"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRDOCSERIES"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGRDOCSERIES"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRDOCTYPE"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRDOCTYPE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGRDOCTYPE"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRCOMMENT"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRCOMMENT"
			' GRCOMMENT, GDTAX, DDSTOREDROW, SAFBTRANSACTION and SAFNOTEROW all match an
			' IDGDOCUMENT column against this object's ID, not against IDREF.
			.LinkAttributes = 8193
			.LinkQuery = "IDGDOCUMENT=<?>"
			With .LinkProperty()
				.Name = "IDGDOCUMENT"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' PREVDOCREL and NEXTDOCREL both target GDOCREL; only the column matched to ID,
			' IDPREVDOC or IDNEXTDOC, tells them apart.
			.Name = "PREVDOCREL"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GDOCREL"
			.LinkAttributes = 8193
			.LinkQuery = "IDPREVDOC=<?>"
			With .LinkProperty()
				.Name = "IDPREVDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "NEXTDOCREL"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GDOCREL"
			.LinkAttributes = 8193
			.LinkQuery = "IDNEXTDOC=<?>"
			With .LinkProperty()
				.Name = "IDNEXTDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GDTAX"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GDTAX"
			.LinkAttributes = 8193
			.LinkQuery = "IDGDOCUMENT=<?>"
			With .LinkProperty()
				.Name = "IDGDOCUMENT"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "JOURNALENTRY"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "BBOOKING"
			' JOURNALENTRY is the only link with LinkAttributes 4097. The similar TJOURNALENTRY
			' below, on BTBOOKING, uses 8193.
			.LinkAttributes = 4097
			.LinkQuery = "IDDOC=<?>"
			With .LinkProperty()
				.Name = "IDDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GAREGISTER1"
			.FType = 1000
			.Attributes(8) = True
			' The ten GAREGISTER and GBREGISTER entries are identical apart from their suffix,
			' which appears in Name, LinkObject and Value. Adding or copying one means changing
			' all three strings together.
			.LinkObject = "GAREGISTER1"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGAREGISTER1"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GAREGISTER2"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GAREGISTER2"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGAREGISTER2"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GAREGISTER3"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GAREGISTER3"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGAREGISTER3"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GAREGISTER4"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GAREGISTER4"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGAREGISTER4"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GAREGISTER5"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GAREGISTER5"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGAREGISTER5"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GBREGISTER1"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GBREGISTER1"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGBREGISTER1"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GBREGISTER2"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GBREGISTER2"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGBREGISTER2"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GBREGISTER3"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GBREGISTER3"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGBREGISTER3"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GBREGISTER4"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GBREGISTER4"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGBREGISTER4"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GBREGISTER5"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GBREGISTER5"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGBREGISTER5"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DRSTORE"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "DRSTORE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDDRSTORE"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRDEPARTMENT"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRDEPARTMENT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGRDEPARTMENT"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRPROJECT"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRPROJECT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGRPROJECT"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRTAX"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRTAX"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGRTAX"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRCURRENCY"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRCURRENCY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGRCURRENCY"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "SAFUSER"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "SAFUSER"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDSAFUSER"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "OWNER"
			.FType = 1000
			.Attributes(8) = True
			' OWNER, PARTNER and GRCOMPANY all target GRCOMPANY and differ only in the column
			' read: IDOWNER, IDPARTNER or IDGRCOMPANY.
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDOWNER"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "PARTNER"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDPARTNER"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GRCOMPANY"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "WORKER"
			.FType = 1000
			.Attributes(8) = True
			' WORKER and EREMPLOYEE both target EREMPLOYEE, through IDWORKER and IDEREMPLOYEE
			' respectively.
			.LinkObject = "EREMPLOYEE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDWORKER"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "EREMPLOYEE"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "EREMPLOYEE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDEREMPLOYEE"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "BDBOOKINGORDER"
			.FType = 1000
			.Attributes(8) = True
			' Here the entry's Name, BDBOOKINGORDER, differs from its LinkObject string
			' "BDBOOKINGO", so the two cannot be derived from each other.
			.LinkObject = "BDBOOKINGO"
			.LinkAttributes = 8192
			.LinkQuery = "IDSOURCEDOC=<?>"
			With .LinkProperty()
				.Name = "IDSOURCEDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "TJOURNALENTRY"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "BTBOOKING"
			.LinkAttributes = 8193
			.LinkQuery = "IDDOC=<?>"
			With .LinkProperty()
				.Name = "IDDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' SOURCEDOCSAFBT and SAFBTRANSACTION both target SAFBTRANSACTION, one via IDSOURCEDOC
			' and the other via IDGDOCUMENT, each matched to ID.
			.Name = "SOURCEDOCSAFBT"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "SAFBTRANSACTION"
			.LinkAttributes = 8192
			.LinkQuery = "IDSOURCEDOC=<?>"
			With .LinkProperty()
				.Name = "IDSOURCEDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "SAFBTRANSACTION"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "SAFBTRANSACTION"
			.LinkAttributes = 8192
			.LinkQuery = "IDGDOCUMENT=<?>"
			With .LinkProperty()
				.Name = "IDGDOCUMENT"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "GDCONTRACT"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GDCONTRACT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDGDCONTRACT"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DDSTOREDROW"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "DDSTOREDROW"
			' DDSTOREDROW shares LinkAttributes 8195 with GDDRAFTROW, while DOCDDSDROW, on the
			' same object but through IDDOC, uses 8192.
			.LinkAttributes = 8195
			.LinkQuery = "IDGDOCUMENT=<?>"
			With .LinkProperty()
				.Name = "IDGDOCUMENT"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOCDDSDROW"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "DDSTOREDROW"
			.LinkAttributes = 8192
			.LinkQuery = "IDDOC=<?>"
			With .LinkProperty()
				.Name = "IDDOC"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "SAFFILE"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "SAFFILE"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDSAFFILE"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "SAFNOTEROW"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "SAFNOTEROW"
			.LinkAttributes = 8192
			.LinkQuery = "IDGDOCUMENT=<?>"
			With .LinkProperty()
				.Name = "IDGDOCUMENT"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOC1DRAFT"
			.FType = 1000
			.Attributes(8) = True
			' This is a self-link to GDDRAFT: for a record with ID 42, it pairs IDCREATEDDOC1=<?>
			' with 42, reaching drafts whose IDCREATEDDOC1 holds this record's ID. CREATEDDOC1
			' above follows the same column forward.
			.LinkObject = "GDDRAFT"
			.LinkAttributes = 8192
			.LinkQuery = "IDCREATEDDOC1=<?>"
			With .LinkProperty()
				.Name = "IDCREATEDDOC1"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			.Name = "DOC2DRAFT"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "GDDRAFT"
			.LinkAttributes = 8192
			.LinkQuery = "IDCREATEDDOC2=<?>"
			With .LinkProperty()
				.Name = "IDCREATEDDOC2"
				.Value = "ID"
			end with
		end with
		fields.Add(field)
		field = fields.newField
		with field
			' BRACCOUNT is the last entry; like every other link, its Value field IDBRACCOUNT is
			' declared earlier in the list.
			.Name = "BRACCOUNT"
			.FType = 1000
			.Attributes(8) = True
			.LinkObject = "BRACCOUNT"
			.LinkAttributes = 16384
			.LinkQuery = "ID=<?>"
			With .LinkProperty()
				.Name = "ID"
				.Value = "IDBRACCOUNT"
			end with
		end with
		fields.Add(field)

		' These strings are set only after every field is added. The table name stored here is the
		' one the joined query on the next line selects from, so the two must change together.
		mData.Attributes(20) = "L_GDDRAFT"
		' This inner join keeps only L_GDDRAFT rows whose IDREF matches some GDOCUMENT.ID. For
		' example, a row with IDREF 7 is paired with GDOCUMENT ID 7, and a row whose IDREF matches
		' no ID is dropped.
		mData.Attributes(21) = "SELECT * FROM L_GDDRAFT INNER JOIN GDOCUMENT ON L_GDDRAFT.IDREF = GDOCUMENT.ID"
		' The base Query reads GDDRAFT, a different table name from the L_GDDRAFT used in the two
		' attribute strings above.
		mData.Query = "SELECT * FROM GDDRAFT"
	End Sub
End Class
