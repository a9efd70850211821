' Wraps an inner engine object as a COM-visible record set for person education entries,
' forwarding nearly every ISAFObject member to it. The first assignment to SAFConnect creates the
' inner object through the connection, makes this wrapper its parent and builds the column and
' link layout; until then mData is Nothing and any forwarding member throws. A few members add
' their own logic. The Field and Attributes setters choose between reference and value assignment,
' and Field also routes dotted names into linked objects. IsValid keeps the engine's error text,
' the Attributes getter answers some attributes itself, and Execute supplies a parameter object
' when none is given.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

<ProgId("WRPersonEducation_NET.WRPersonEducation")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))>
<ComVisible(True)>
Public Class WRPersonEducation
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Set through SAFConnect. Besides supplying the inner object, its Parent creates the parameter
	''' objects used by ExecuteMethod and by the index list in Attributes.
	''' </summary>
	Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Holds the fields, records and cursor that every forwarding member uses. It is created only
	''' once, on the first SAFConnect assignment.
	''' </summary>
	Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Only stored and returned by Parent. The inner object is given this wrapper as its parent,
	''' not this value.
	''' </summary>
	Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Once a validation failure writes text here, the text stays until a later failure overwrites
	''' it, because a successful check does not reset it.
	''' </summary>
	Private mErrorDescription As String = ""
	''' <summary>
	''' Parameters passed by the caller go to the engine untouched, even when pID is nonzero. Only a
	''' missing parameter object is created here, and it is written back through ByRef. For example,
	''' Execute("X", Nothing, 42) builds params with ID/1 = 42. The engine always receives 0 as its
	''' own ID argument, so pID reaches it only through params.
	''' </summary>
	Private Function ExecuteMethod(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then ParamsValue(params, New String() {"ID", "1"}) = pID
		End If
		Return mData.Execute(name, params, 0)
	End Function
	''' <summary>
	''' Clears the field collection and rebuilds it, so a second call discards any layout set
	''' earlier, including one set through ChangeStructure. Scalar columns come first, then the link
	''' fields that read those columns.
	''' </summary>
	Private Sub InitFields()
		Dim mFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields
		Dim mField As Mellaria.SAF.SAFTypeLibNET.ISAFField

		mFields = mData.Fields
		mFields.Clear()

		' The auto-increment system key. It agrees with the Clustered and Primary entries that the
		' Attributes getter reports.
		mField = mFields.newField
		With mField
			.Name = "ID"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saInt
			' ID is the primary key and the clustered index, and the Attributes index list declares
			' the same.
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.IndexPrimary
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "SYS_FLAGS"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saInteger
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			' This column, SCHOOL and DIPLOMANO are the only ones marked Required, each with a
			' varchar size of 127.
			.Name = "SPECIALITY"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saVarchar
			.Size = 127
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "SCHOOL"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saVarchar
			.Size = 127
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "GRADUATIONDATE"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saDate
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			' The only user column with a size of 255. The stored-file reference itself is held
			' separately in IDSAFFILE.
			.Name = "FILELINK"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saVarchar
			.Size = 255
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "DIPLOMANO"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saVarchar
			.Size = 127
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "DIPLOMADATE"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saDate
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			' Foreign key column that both the WRPERSON and ERPERSON link fields read.
			.Name = "IDWRPERSON"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saInt
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			' This index matches I_WRPersonEducation_IDWRPERSON in the Attributes index list.
			.IndexType = SAFTypeLibNET.IndexTypeEnum.IndexNonUnique
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "IDWREDUCATION"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saInt
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.IndexNonUnique
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			.Name = "IDSAFFILE"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.saInt
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			' The link pairs the linked object's ID with this record's IDWRPERSON column, matching
			' the ID=<?> query.
			.Name = "WRPERSON"
			.FType = SAFTypeLibNET.SAFDataType.saLinkObject
			.LinkObject = "WRPERSON"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPERSON"
			End With
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			' Set up the same way as WRPERSON, but keyed on IDWREDUCATION.
			.Name = "WREDUCATION"
			.FType = SAFTypeLibNET.SAFDataType.saLinkObject
			.LinkObject = "WREDUCATION"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWREDUCATION"
			End With
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			' Uses the same IDWRPERSON column as WRPERSON, but is marked retrieve-only.
			.Name = "ERPERSON"
			.FType = SAFTypeLibNET.SAFDataType.saLinkObject
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSON"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPERSON"
			End With
		End With
		mFields.Add(mField)
		mField = mFields.newField
		With mField
			' Resolves the attached stored file through IDSAFFILE. That column has no index in
			' the Attributes index list.
			.Name = "SAFFILE"
			.FType = SAFTypeLibNET.SAFDataType.saLinkObject
			.LinkObject = "SAFFILE"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFFILE"
			End With
		End With
		mFields.Add(mField)
		' The base query has no WHERE clause. The Query property can replace it later.
		mData.Query = "SELECT * FROM WRPERSONEDUCATION"
	End Sub
	Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
		Get
			' A fixed type name that does not depend on the data.
			SAFType = "WRPersonEducation"
		End Get
	End Property
	Private Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
		Init = mData.Init()
	End Function
	''' <summary>
	''' This and the following edit, navigation, search and structure members forward to mData and
	''' return its result unchanged.
	''' </summary>
	Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		AddNew = mData.AddNew()
	End Function
	Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		Update = mData.Update()
	End Function
	Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate()
	End Function
	Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		Delete = mData.Delete()
	End Function
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		Move = mData.Move(off, start)
	End Function
	Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		FirstRec = mData.FirstRec
	End Function
	Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		LastRec = mData.LastRec
	End Function
	Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		PrevRec = mData.PrevRec
	End Function
	Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		NextRec = mData.NextRec
	End Function
	Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
		Get
			Count = mData.Count
		End Get
	End Property
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		Find = mData.Find(vFind, direction)
	End Function
	Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty
		End Get
	End Property
	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property
	''' <summary>
	''' The getter forwards the name as given, dotted or not. Only the setter splits dotted names.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Object references other than String are assigned by reference, even when the name
			' contains a dot. Strings and value types go to let_Field, unless the name is dotted.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				' This is set before a write through a dotted name into a linked object.
				mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
				' Splitting happens at the first dot only. For "WRPERSON.X", dotPos is 9, Left
				' gives "WRPERSON" and Mid gives "X". Any further dots are passed on to the linked
				' object's own Field.
				Dim dotPos As Integer = InStr(1, pIndex, ".")
				Dim mObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject
				' If the named field does not hold an ISAFObject, this cast fails.
				mObject = CType(mData.Field(Left(pIndex, dotPos - 1)), Mellaria.SAF.SAFTypeLibNET.ISAFObject)
				mObject.Field(Mid(pIndex, dotPos + 1)) = Value
			Else
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property
	Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
		Get
			Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
		Get
			BOF = mData.BOF
		End Get
	End Property
	Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			EOF = mData.EOF
		End Get
	End Property
	Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
			' An engine failure returns False and keeps its error text.
			Dim ret As Boolean
			ret = mData.IsValid
			If Not ret Then
				' The engine's error text is kept here so that
				' Attributes(SAFObjectAttributeErrorDescription) can return it. It stays empty until
				' validation fails.
				mErrorDescription = CType(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription), String)
				IsValid = False
				Exit Property
			End If
			' Once past the failure branch, ret is True, so both branches return True and the EOF
			' test does not change the result.
			If mData.EOF Then
				IsValid = True
			Else
				IsValid = ret
			End If
		End Get
	End Property
	Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	Private Property Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			' The Indexes, ErrorDescription, NoCreate, NoDelete and ClassID attributes are
			' answered here, and any other attribute is read from mData.
			Dim SAFParams As SAFParamsTypeLib.ISAFParams
			Select Case index
				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
					' A new parameter object is built on every read. It holds the Clustered and
					' Primary entries on ID and two named indexes, each listing one column under
					' Field_1.
					SAFParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(SAFParams, New String() {"Clustered"}) = "ID"
					ParamsValue(SAFParams, New String() {"Primary"}) = "ID"
					ParamsValue(SAFParams, New String() {"I_WRPersonEducation_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
					ParamsValue(SAFParams, New String() {"I_WRPersonEducation_IDWREDUCATION", "Field_1"}) = "IDWREDUCATION"
					Attributes = SAFParams
				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					' The text cached by IsValid, not the engine's current value.
					Attributes = mErrorDescription
				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saObjAttrNoCreate
					' Both flags return False, so this wrapper blocks neither creating nor
					' deleting records.
					Attributes = False
				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saObjAttrNoDelete
					Attributes = False
				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClassID
					' A fixed number returned for every instance.
					Attributes = 3157
				Case Else
					Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' This uses the same reference-or-value split as the Field setter. Values written here
			' for the five locally answered attributes reach mData, but reads of those attributes
			' still return the local answers.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property
	Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	''' <summary>
	''' The getter returns whatever was last assigned.
	''' </summary>
	Private Property SAFConnect As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(value As SAFTypeLibNET.ISAFConnect)
			mSAFConnect = value
			' Only the first assignment builds the inner object. Later assignments replace
			' mSAFConnect, but mData keeps the connection it was given first. The inner object's
			' Parent and SAFConnect are set before InitFields defines its fields. Assigning
			' Nothing first fails at GetISAFObjectImpl.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				Call InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Stored and returned only. Nothing else in this class reads it.
	''' </summary>
	Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Parent = mParent
		End Get
		Set(ByVal value As SAFTypeLibNET.ISAFObject)
			mParent = value
		End Set
	End Property
End Class
