' Builds the field list that describes an EPPerson record and exposes the record through
' ISAFObject by handing each call to the shared mData object. InitFields clears mData.Fields and
' adds definitions in a fixed order: the ID key and SYS_FLAGS, then user-data columns, then
' integer key columns, then Object-typed link fields, and finally sets mData.Query. Links come in
' two shapes. Reverse links reach the child lists EPPERSONROW, EPPERSONVACATION and EPPERSONVYEAR
' through their IDEPPERSON column. Forward links reach WRPAYACCOUNTCAT and SAFUSER records through
' this record's ID* columns. SAFType, Init and AddNew pass straight through to mData, while Update
' runs SAFServFunctions.CheckIDFields on mData before saving.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class EPPerson
	Implements ISAFObject

	''' <summary>
	''' Every definition follows the same three steps: take an object from .newField, set its
	''' properties inside a With block, then pass it to .Add. A block that skips .Add leaves its
	''' field out of the list, and the order of the .Add calls is the order of the fields in the
	''' collection.
	''' </summary>
	Private Sub InitFields()

		' One variable holds each definition in turn. Every block starts by assigning it a fresh
		' value from .newField, so the settings in one block are not written onto the field added
		' by the block before.
		Dim newField As ISAFField
		With mData.Fields

			' Clear empties the collection first, so the list holds only the definitions added
			' below.
			.Clear
			newField = .newField
			With newField
				.Name = "ID"
			.FType = SAFDataType.Integer
			' ID is the only auto-increment field. The link keys below are system columns too.
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			' The primary index on ID matters because the three child lists find their rows through
			' this value.
			.IndexType = IndexTypeEnum.IndexPrimary
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "SYS_FLAGS"
			' SYS_FLAGS is a system column with neither a user-data flag nor an index.
			.FType = SAFDataType.SAFSmallInt
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ACTIVITYCODES"
			' All *CODES and *IDS columns use the SAFMemo type and set no Size. Only the three
			' SAFText fields (HOLIDAYSTAKEN, TYPE, CurrencyMode) carry a length.
			.FType = SAFDataType.SAFMemo
			' The fields from here through WRPERSONIDS are all user data columns.
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ARTICLECODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "BEGINDATE"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "BEGINDURATIONBEGIN"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "BEGINDURATIONEND"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "BEGINPERIOD"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "BEGINYEAR"
			.FType = SAFDataType.Integer
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "BIRTHDATEBEGIN"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "BIRTHDATEEND"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "COUNTBALANCEBEGIN"
			' COUNTBALANCEBEGIN, EXTRAWORK and VACATIONFROMBALANCE are the only SAFBoolean columns
			' in the list.
			.FType = SAFDataType.SAFBoolean
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "DISABILITYCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "DIVISIONCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "DOCUMENTCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EDUCATIONCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ENDDATE"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ENDDURATIONBEGIN"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ENDDURATIONEND"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ENDPERIOD"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERACTIVITYIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERDISABILITYIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERDIVISIONIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERDOCUMENTIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EREMPLOYEECATIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERPOSITIONIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERSANCTIONIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERTRAININGIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "ERWORKIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EXTRAPACCOUNTCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EXTRAPACCOUNTIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EXTRAWORK"
			.FType = SAFDataType.SAFBoolean
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "GRARTICLEIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "HOLIDAYSTAKEN"
			' HOLIDAYSTAKEN is text with Size 1, so it holds a single character, compared with 127
			' for TYPE and 10 for CurrencyMode.
			.FType = SAFDataType.SAFText
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "PAYACCOUNTCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "PDEPENDENTCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "POSITIONCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "SANCTIONCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "SOCIALPACCOUNTCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "SOCIALPACCOUNTIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "TRAININGCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "TYPE"
			.FType = SAFDataType.SAFText
			' TYPE is required user data, limited to 127 characters.
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "VACATIONFROMBALANCE"
			.FType = SAFDataType.SAFBoolean
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WORKBEGINEND"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WORKBEGINSTART"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WORKCODES"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WORKENDDATE"
			.FType = SAFDataType.Date
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WREDUCATIONIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WRPAYACCOUNTIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WRPDEPENDENTIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WRPERSONIDS"
			.FType = SAFDataType.SAFMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "IDWRPAYACCOUNTCAT"
			' Each of the next six integer columns is both System and ForeignKey. Four of them are
			' read by a forward link field further down: IDWRPAYACCOUNTCAT by WRPAYACCOUNTCAT,
			' IDEXTRAPACAT by EXTRAPACAT, IDSOCIALPACAT by SOCIALPACAT, and IDSAFUSER by SAFUSER.
			' Renaming one of these columns means changing the matching LinkProperty.Value as
			' well.
			.FType = SAFDataType.Integer
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "IDEXTRAPACAT"
			.FType = SAFDataType.Integer
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "IDSOCIALPACAT"
			.FType = SAFDataType.Integer
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "IDSAFUSER"
			.FType = SAFDataType.Integer
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "IDSAFShortCut"
			.FType = SAFDataType.Integer
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			' IDSAFShortCut and IDSAFForms are the only key columns given a non-unique index, so
			' many persons may share one value. No Object field in this list names either of them
			' in its LinkProperty.
			.IndexType = IndexTypeEnum.IndexNonUnique
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "IDSAFForms"
			.FType = SAFDataType.Integer
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			.IndexType = IndexTypeEnum.IndexNonUnique
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "CurrencyMode"
			.FType = SAFDataType.SAFText
			.Size = 10
			' CurrencyMode is user data, limited to 10 characters.
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EPPERSONROW"
			' An Object-typed field carries no stored value of its own. LinkObject names the kind
			' of record it reaches, and LinkQuery with LinkProperty say which of those records
			' belong to this one.
			.FType = SAFDataType.Object
			.LinkObject = "EPPERSONROW"
			' LinkCascadeDelete ties the child rows to this record, so deleting a person also deletes its
			' EPPERSONROW rows. The LinkProperty pairs the child column IDEPPERSON with this
			' record's ID field: for a person with ID 42, the children are the rows whose
			' IDEPPERSON is 42.
			.LinkAttributes = LinkAttributeEnum.LinkCascadeDelete + LinkAttributeEnum.LinkReverse
			' The <?> marker in LinkQuery stands for the value matched against the column that
			' LinkProperty.Name gives. In the reverse links, Name is the child's column
			' (IDEPPERSON) and Value is this record's field (ID). Because the query and the
			' LinkProperty both spell IDEPPERSON, they must change together.
			.LinkQuery = "IDEPPERSON=<?>" 
			With .LinkProperty
				.Name = "IDEPPERSON"
			.Value = "ID"
			End With
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EPPERSONVACATION"
			.FType = SAFDataType.Object
			' EPPERSONVACATION and EPPERSONVYEAR repeat the EPPERSONROW definition exactly, apart
			' from the field name and LinkObject. A further child list would follow the same
			' shape, with cascade delete, the reverse flag, and IDEPPERSON matched to ID.
			.LinkObject = "EPPERSONVACATION"
			.LinkAttributes = LinkAttributeEnum.LinkCascadeDelete + LinkAttributeEnum.LinkReverse
			.LinkQuery = "IDEPPERSON=<?>" 
			With .LinkProperty
				.Name = "IDEPPERSON"
			.Value = "ID"
			End With
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EPPERSONVYEAR"
			.FType = SAFDataType.Object
			.LinkObject = "EPPERSONVYEAR"
			.LinkAttributes = LinkAttributeEnum.LinkCascadeDelete + LinkAttributeEnum.LinkReverse
			.LinkQuery = "IDEPPERSON=<?>" 
			With .LinkProperty
				.Name = "IDEPPERSON"
			.Value = "ID"
			End With
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "WRPAYACCOUNTCAT"
			.FType = SAFDataType.Object
			.LinkObject = "WRPAYACCOUNTCAT"
			' Only LinkForward is set, without LinkCascadeDelete, so deleting a person leaves the category row
			' in place. The category is found by matching its ID to this record's
			' IDWRPAYACCOUNTCAT.
			.LinkAttributes = LinkAttributeEnum.LinkForward
			' In forward links the roles of the two LinkProperty parts swap: Name "ID" is the
			' column on the linked record, and Value is the key column on this record.
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
			.Value = "IDWRPAYACCOUNTCAT"
			End With
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "EXTRAPACAT"
			.FType = SAFDataType.Object
			' EXTRAPACAT and SOCIALPACAT point at the same LinkObject, WRPAYACCOUNTCAT, as the
			' WRPAYACCOUNTCAT field. The field name differs from the LinkObject here, and only the
			' key column in LinkProperty.Value tells the three links apart.
			.LinkObject = "WRPAYACCOUNTCAT"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
			.Value = "IDEXTRAPACAT"
			End With
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "SOCIALPACAT"
			.FType = SAFDataType.Object
			.LinkObject = "WRPAYACCOUNTCAT"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
			.Value = "IDSOCIALPACAT"
			End With
			End With
			.Add(newField)
 
			newField = .newField
			With newField
				.Name = "SAFUSER"
			.FType = SAFDataType.Object
			.LinkObject = "SAFUSER"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			' For a person whose IDSAFUSER is 15, this link selects the SAFUSER record whose ID is
			' 15. Like the category links, it carries no cascade flag.
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
			.Value = "IDSAFUSER"
			End With
			End With
			.Add(newField)
 
		End With

            ' The query is set after the field list is complete. It selects every column of
            ' EPPERSON and has no WHERE clause.
            mData.Query = "SELECT * FROM EPPERSON"

	End Sub
 
    ''' <summary>
    ''' This member and the three after it are Private but implement ISAFObject, so callers reach
    ''' them only through an ISAFObject reference. The returned name "EPPerson" is mixed case, while
    ''' the table and LinkObject names above are upper case.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "EPPerson"
        End Get
    End Property
 
    ''' <summary>
    ''' Init forwards to mData.Init and returns its result unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
 
    ''' <summary>
    ''' AddNew returns whatever mData.AddNew reports. Unlike Update, it does not call CheckIDFields.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim retValue As Boolean
        retValue = mData.AddNew

        Return retValue
    End Function
 
    ''' <summary>
    ''' CheckIDFields runs on mData before every save, and any value it returns is discarded by
    ''' Call. Update's result therefore comes only from mData.Update.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Call SAFServFunctions.CheckIDFields(mData)
        Dim retValue As Boolean
        retValue = mData.Update

        Return retValue
    End Function
End Class
