' Defines the record layout for person vacation entries and exposes it over COM as an ISAFObject,
' handing almost every interface call to an inner ISAFObject that it gets from the connection.
' SAFConnect must be assigned first. On the first assignment it creates that inner object, points
' the inner object's Parent back at this wrapper and builds the field list in InitFields. Until
' then mData is Nothing, and every forwarding member would fail. Attributes answers a few queries
' itself: indexes, child links, error text, class id, and the audit and delete flags. IsValid
' stores the inner error text so that Attributes can return it later.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface means COM clients see only the ISAFObject
''' interface, and they create the class through the given ProgId.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ProgId("ERPersonVacation_NET.ERPersonVacation")> _
Public Class ERPersonVacation
	Implements ISAFObject
	
	'SAF data 
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' This is the inner object that holds and navigates the records. It is created only once, in
	''' the SAFConnect setter.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' The value is only stored and returned by Parent. Nothing else in this class reads it.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Only IsValid writes this, and only when validation fails. It starts empty and is not cleared
	''' by a later successful validation.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' If the caller passes params, they are forwarded unchanged and pID is ignored. Otherwise a
	''' new params set is built. Because params is ByRef, the caller gets that new set back.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			' The Integer is converted to Boolean, so any nonzero pID adds the ID and the default
			' 0 adds nothing. For example, Execute("X", , 42) forwards a new set whose "ID"/"1"
			' entry is 42.
			If pID Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If
		Execute = mData.Execute(name, params)
	End Function
	
	''' <summary>
	''' Clearing first means a repeat call rebuilds the list rather than appending duplicates. Each
	''' field is created with newField, configured, and then added.
	''' </summary>
	Private Sub InitFields()
		Dim fields As ISAFFields, field As ISAFField
		fields = mData.Fields
		fields.Clear()
		
		'Creating fields for internal data table
		field = fields.newField
		' ID is the auto-increment primary key. It is marked as a system field, while the columns
		' that follow are mostly marked as user data.
		With field
			.Name = "ID"
			.FType = SAFDataType.sdtInteger
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.IndexType = IndexTypeEnum.IndexPrimary
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFSmallInt
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "YEARNUM"
			.FType = SAFDataType.SAFSmallInt
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		' TYPE holds at most two characters.
		field = fields.newField
		With field
			.Name = "TYPE"
			.FType = SAFDataType.sdtString
			.Size = 2
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		' NAME, METHOD and DOCNO are the only fields flagged as required.
		field = fields.newField
		With field
			.Name = "NAME"
			.FType = SAFDataType.sdtString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "METHOD"
			.FType = SAFDataType.sdtString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "HOLIDAYSTAKEN"
			.FType = SAFDataType.SAFBoolean
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "FILELINK"
			.FType = SAFDataType.sdtString
			.Size = 255
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "EXPLANATION"
			.FType = SAFDataType.sdtMemo
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "ENDDATE"
			.FType = SAFDataType.sdtDate
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "DOCNO"
			.FType = SAFDataType.sdtString
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "DOCDATE"
			.FType = SAFDataType.sdtDate
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "DAYCOUNT"
			.FType = SAFDataType.sdtDouble
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "BEGINDATE"
			.FType = SAFDataType.sdtDate
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "ADDTOWORKINGYEAR"
			.FType = SAFDataType.SAFBoolean
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "ACCOUNTBEGDATE"
			.FType = SAFDataType.sdtDate
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)
		
		' IDWRPERSON and IDWRPAYACCOUNT are foreign keys with non-unique indexes. The index list
		' returned by Attributes names them again.
		field = fields.newField
		With field
			.Name = "IDWRPERSON"
			.FType = SAFDataType.sdtInteger
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			.IndexType = IndexTypeEnum.IndexNonUnique
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "IDWRPAYACCOUNT"
			.FType = SAFDataType.sdtInteger
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			.IndexType = IndexTypeEnum.IndexNonUnique
		End With
		fields.Add(field)
		
		' This is a forward link to a WRPERSON object. Its query ID=<?> and the link property
		' (name ID, value IDWRPERSON) tie that object to this record's IDWRPERSON column.
		field = fields.newField
		With field
			.Name = "WRPERSON"
			.FType = SAFDataType.sdtByRef
			.LinkObject = "WRPERSON"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPERSON"
			End With
		End With
		fields.Add(field)
		
		field = fields.newField
		With field
			.Name = "WRPAYACCOUNT"
			.FType = SAFDataType.sdtByRef
			.LinkObject = "WRPAYACCOUNT"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPAYACCOUNT"
			End With
		End With
		fields.Add(field)
		
		' This link runs the other way. It reaches the WDOCUMENTROW records whose
		' IDWRPERSONVACATION matches this record's ID. WDocumentRow also appears first in the
		' child list built by Attributes.
		field = fields.newField
		With field
			.Name = "WDOCUMENTROW"
			.FType = SAFDataType.sdtByRef
			.LinkObject = "WDOCUMENTROW"
			.LinkAttributes = LinkAttributeEnum.LinkReverse
			.LinkQuery = "IDWRPERSONVACATION=<?>"
			With .LinkProperty
				.Name = "IDWRPERSONVACATION"
				.Value = "ID"
			End With
		End With
		fields.Add(field)
		
		' This uses the same key as WRPERSON, IDWRPERSON, but is marked retrieve-only.
		field = fields.newField
		With field
			.Name = "ERPERSON"
			.FType = SAFDataType.sdtByRef
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSON"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPERSON"
			End With
		End With
		fields.Add(field)
		
		
		'Setting the storage query
		mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = "SELECT * FROM WRPersonVacation"
		' The read query names ERPERSONVACATION, while the storage query set just above names
		' WRPersonVacation. The two are set separately and differ.
		mData.Query = "SELECT * FROM ERPERSONVACATION"
	End Sub

	
	''' <summary>
	''' The value is a fixed type name that does not depend on the data.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "ERPersonVacation"
		End Get
	End Property
	
	''' <summary>
	''' This member and the edit and navigation members after it forward straight to mData and
	''' return its result unchanged.
	''' </summary>
	Private Function Init() As Boolean Implements ISAFObject.Init
		Init = mData.Init
	End Function
	
	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew
	End Function
	
	Private Function Update() As Boolean Implements ISAFObject.Update
		Update = mData.Update
	End Function
	
	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate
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
	
	''' <summary>
	''' All three flags are passed through, including their defaults.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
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
	
	Private Function GetRows(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' The getter hands pIndex to mData as it stands, dotted names included. Only the setter splits
	''' on a dot.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Field = mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			' A non-string object is assigned by reference. A dotted name such as "WRPERSON.NAME"
			' (first dot at 9) sets "NAME" on the linked object returned by field "WRPERSON", with
			' any further dots left to that object. All other values go through let_Field.
			If IsReference(value) AndAlso (TypeOf value Is String = False) Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) Then
				' Sub-property access on the inner object is switched on before the dotted
				' assignment and is not switched back here.
				mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
				Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
				' The field named before the dot must hold an ISAFObject, or CType throws.
				With CType(mData.Field(Left(pIndex, i - 1)), ISAFObject)
					.Field(Mid(pIndex, i + 1)) = value
				End With
			Else
				' Strings and other values are assigned by value through let_Field.
				mData.let_Field(pIndex, value)
			End If
		End Set
	End Property
	
	Private Property Order() As String Implements ISAFObject.Order
		Get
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
			mData.Query = value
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
	
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			' Only the inner validation result is used, so mErrorDescription is overwritten on
			' each failure and left unchanged on success.
			Dim ret As Boolean = mData.IsValid
			If ret = False Then
				' Kept so that Attributes(SAFObjectAttributeErrorDescription) returns the reason after
				' validation fails.
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
				Return False
			End If
			If mData.EOF Then
				Return True
			End If
			Return ret
		End Get
	End Property
	
	Private Property Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Bookmark = mData.Bookmark
		End Get
		Set(ByVal value As Object)
			mData.Bookmark = value
		End Set
	End Property
	
	Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			' Only the cases listed here are answered by this class. Every other index falls
			' through to mData.
			Select Case index
				Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
					Dim params As ISAFParams
					params = mSAFConnect.Parent.newISAFParams
					' Both the clustered and the primary index are on ID. Each foreign key gets a
					' named index whose Field_1 entry holds its column.
					ParamsValue(params, "Clustered") = "ID"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_ERPersonVacation_IDWRPERSON", "Field_1") = "IDWRPERSON"
					ParamsValue(params, "I_ERPersonVacation_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
					Attributes = params
				Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
					' The bounds are inclusive, so this is a 3x3 array. Each row holds a child
					' type name, that child's key column, and a Boolean that is True only for
					' WDocumentRow.
					Dim links(2, 2) As Object
					links(0, 0) = "WDocumentRow"
					links(0, 1) = "IDWRPERSONVACATION"
					links(0, 2) = True
					links(1, 0) = "WPVacationRow"
					links(1, 1) = "IDWRPERSONVACATION"
					links(1, 2) = False
					links(2, 0) = "WPVacationAmount"
					links(2, 1) = "IDWRPERSONVACATION"
					links(2, 2) = False
					Attributes = links
				Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					Attributes = mErrorDescription
				' The audit and delete attributes always read False, whatever the inner object
				' holds.
				Case ISAFObjectAttributeEnum.eAudit
					Attributes = False
				Case ISAFObjectAttributeEnum.eDelete
					Attributes = False
				Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
					' Fixed for every instance; not read from any field of the current
					' record.
					Attributes = 3096
				Case Else
					' Every index not listed above is forwarded to the inner object.
					Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal value As Object)
			' Objects other than strings are assigned by reference, everything else by value
			' through let_Attributes.
			If IsReference(value) AndAlso (TypeOf value Is String = False) Then
				mData.Attributes(index) = value
			Else
				mData.let_Attributes(index, value)
			End If
		End Set
	End Property
	
	Private Property Tag() As Object Implements ISAFObject.Tag
		Get
			Tag = mData.Tag
		End Get
		Set(ByVal value As Object)
			mData.Tag = value
		End Set
	End Property
	
	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			' Only the first assignment creates mData. A later assignment changes mSAFConnect here
			' but does not pass the new connection on to the existing inner object.
			If mData Is Nothing Then
				'SAFObject
				mData = mSAFConnect.GetISAFObjectImpl
				' The inner object gets this wrapper as its Parent and shares its connection, and
				' then InitFields defines its fields and queries.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				
				'Initialize fields collection and set the storage query
				InitFields
			End If
		End Set
	End Property
	
	''' <summary>
	''' This only stores and returns the value. It does not reach mData.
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
