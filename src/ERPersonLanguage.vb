' Presents one record type as a COM-visible ISAFObject by wrapping a framework-supplied object
' held in mData and forwarding nearly every member to it. Assigning SAFConnect is the required
' first call: it creates mData, makes this wrapper its Parent and runs InitFields to define the
' columns, links and base query. Until then, every forwarding member dereferences a null mData.
' Attributes answers a few queries itself (index layout, class id, selectable and deletable flags,
' cached error text) and passes the rest on. The Field setter routes dotted names into linked
' objects.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("ERPersonLanguage_NET.ERPersonLanguage"), ComDefaultInterfaceAttribute(GetType(ISAFObject))> _
Public Class ERPersonLanguage
	Implements ISAFObject

	''' <summary>
	''' Connection assigned through SAFConnect; Execute and the Attributes getter also use its
	''' Parent to create new parameter sets.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that holds the data and does the real work; it stays Nothing until SAFConnect
	''' is first assigned.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Error text from the last failed IsValid check; starts empty and is not cleared when a later
	''' check succeeds.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' With no params given, a fresh set is built and a nonzero pID is stored under "ID"/"1".
	''' Because pID defaults to 0, omitting it adds no ID. As params is ByRef, a caller who passed a
	''' Nothing variable receives the created set back. The name reaches mData.Execute unchanged.
	''' </summary>
	Private Overloads Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If

		Dim methodName As String = name

		Execute = mData.Execute(name, params)
	End Function

	''' <summary>
	''' Clears mData.Fields and rebuilds the schema from scratch, so existing definitions never
	''' survive. It runs only once, from the SAFConnect setter, when mData is created.
	''' </summary>
	Private Sub InitFields()

		Dim fields As ISAFFields
		Dim field As ISAFField

		fields = mData.Fields
		fields.Clear()

		' ID is the auto-incremented system primary key; the Attributes getter reports it as both
		' the clustered and the primary index.
		field = fields.newField
		With field
			.Name = "ID"
			.FType = SAFDataType.SAFInt4Type
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.IndexType = IndexTypeEnum.IndexPrimary
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFInt2Type
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		fields.Add(field)

		' LEVEL and DOCNO are the only required columns, each holding up to 127 characters.
		field = fields.newField
		With field
			.Name = "LEVEL"
			.FType = SAFDataType.SAFStringType
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "FILELINK"
			.FType = SAFDataType.SAFStringType
			.Size = 255
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "DOCNO"
			.FType = SAFDataType.SAFStringType
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "BEGINDATE"
			.FType = SAFDataType.SAFDateType
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fields.Add(field)

		' IDWRPERSON and IDERLANGUAGE are indexed foreign keys, matching the two named indexes in
		' the Attributes getter. IDSAFFILE below is a foreign key without an index.
		field = fields.newField
		With field
			.Name = "IDWRPERSON"
			.FType = SAFDataType.SAFInt4Type
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			.IndexType = IndexTypeEnum.IndexNonUnique
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "IDERLANGUAGE"
			.FType = SAFDataType.SAFInt4Type
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			.IndexType = IndexTypeEnum.IndexNonUnique
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "IDSAFFILE"
			.FType = SAFDataType.SAFInt4Type
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
		End With
		fields.Add(field)

		' Each object-typed field links forward to another object through the query "ID=<?>".
		' LinkProperty pairs the target's ID with the local integer column named in its Value.
		field = fields.newField
		With field
			' WRPERSON and ERPERSON both resolve through IDWRPERSON.
			.Name = "WRPERSON"
			.FType = SAFDataType.SAFObjectType
			.LinkObject = "WRPERSON"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDWRPERSON"
		End With
		fields.Add(field)

		field = fields.newField
		With field
			' Unlike WRPERSON, this link is also flagged as user data, though both read
			' IDWRPERSON.
			.Name = "ERPERSON"
			.FType = SAFDataType.SAFObjectType
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			.LinkObject = "ERPERSON"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDWRPERSON"
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "ERLANGUAGE"
			.FType = SAFDataType.SAFObjectType
			.LinkObject = "ERLANGUAGE"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDERLANGUAGE"
		End With
		fields.Add(field)

		field = fields.newField
		With field
			.Name = "SAFFILE"
			.FType = SAFDataType.SAFObjectType
			.LinkObject = "SAFFILE"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDSAFFILE"
		End With
		fields.Add(field)

		' Base query, set after all fields exist; callers can replace it later through the Query
		' property.
		mData.Query = "SELECT * FROM ERPERSONLANGUAGE"

	End Sub

	''' <summary>
	''' Fixed type name, independent of mData.
	''' </summary>
	Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
		Get
			SAFType = "ERPersonLanguage"
		End Get
	End Property

	Private Function Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function

	''' <summary>
	''' AddNew and Update return mData's result unchanged; no checks are added here.
	''' </summary>
	Private Function AddNew() As Boolean Implements ISAFObject.AddNew

		Dim h_Return As Boolean = mData.AddNew
		Return h_Return

	End Function
	Private Function Update() As Boolean Implements ISAFObject.Update

		Dim h_Return As Boolean = mData.Update
		Return h_Return

	End Function
	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function

	''' <summary>
	''' Moves by off records relative to start, with both handled by mData.
	''' </summary>
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function
	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec
	End Function

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	''' <summary>
	''' All three flags are forwarded as given, so the defaults (member query on, deep and local
	''' off) apply whenever the caller omits them.
	''' </summary>
	Private Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function

	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function
	Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	Private ReadOnly Property Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	''' <summary>
	''' Reads go straight to mData. Writes split by value kind, so object references are assigned
	''' while strings and value types go through let_Field.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			' Non-string objects always take this branch, even under a dotted name, so no
			' splitting happens for them.
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			Else
				If InStr(1, pIndex, ".") > 0 Then
					' This is set before a write through a dotted name into a linked object. Nothing
					' here resets the attribute afterwards.
					mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
					' The name is split at its first dot. For example, "ERPERSON.X.Y" has Pos = 9,
					' so the linked field "ERPERSON" is fetched and "X.Y" is assigned on it; any
					' further dots are handled by that object's own Field.
					Dim Pos = InStr(1, pIndex, ".")
					Dim dummy As ISAFObject = mData.Field(Left(pIndex, Pos - 1))
					dummy.Field(Mid(pIndex, Pos + 1)) = value
				Else
					mData.let_Field(pIndex, value)
				End If

			End If
		End Set
	End Property

	Private Property Order() As String Implements ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(ByVal value As String)
			mData.Order = value
		End Set
	End Property

	Private Property Filter() As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(ByVal value As String)
			mData.Filter = value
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

	''' <summary>
	''' When mData is valid, True is returned whether or not it is at EOF. Only a failure updates
	''' mErrorDescription.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim ret As Boolean = mData.IsValid
			If Not ret Then
				' The framework's error text is copied here so that
				' Attributes(SAFObjectAttributeErrorDescription) can return it.
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
				Return False
			ElseIf mData.EOF Then
				Return True
			End If
			Return ret
		End Get
	End Property

	Private Property Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal value As Object)
			mData.Bookmark = value
		End Set
	End Property

	''' <summary>
	''' The getter answers fixed attributes locally and forwards all others to mData.
	''' </summary>
	Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim indexParams As ISAFParams
			Select Case index
				' The index list has the clustered and primary index on ID plus two single-field
				' indexes, matching the IndexType values set in InitFields.
				Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
					indexParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(indexParams, "Clustered") = "ID"
					ParamsValue(indexParams, "Primary") = "ID"
					ParamsValue(indexParams, "I_ERPersonLanguage_IDWRPERSON", "Field_1") = "IDWRPERSON"
					ParamsValue(indexParams, "I_ERPersonLanguage_IDERLANGUAGE", "Field_1") = "IDERLANGUAGE"
					Return indexParams
				Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					Return mErrorDescription
				' Selectable and Deletable always report False, whatever mData would say.
				Case ISAFObjectAttributeEnum.SAFSelectable
					Return False
				Case ISAFObjectAttributeEnum.SAFDeletable
					Return False
				' Fixed class id returned without consulting mData.
				Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
					Return 3093
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal value As Object)
			' Like the Field setter, object references are assigned while strings and value types
			' go through let_Attributes.
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Attributes(index) = value
			Else
				mData.let_Attributes(index, value)
			End If
		End Set
	End Property

	Private Property Tag() As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal value As Object)
			mData.Tag = value
		End Set
	End Property
	''' <summary>
	''' The setter must run before any forwarding member. mData is created only on the first
	''' assignment, and its Parent and SAFConnect are set before InitFields runs. A later assignment
	''' replaces mSAFConnect only; mData keeps the connection it received first.
	''' </summary>
	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal value As ISAFConnect)
			mSAFConnect = value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Stored locally and not passed to mData, whose Parent stays this wrapper.
	''' </summary>
	Private Property Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
			mParent = value
		End Set
	End Property


End Class
