' Defines the ERPERSONSANCTION record type as a COM object that wraps an inner ISAFObject taken
' from the connection, and passes almost every ISAFObject member straight to it. Assigning
' SAFConnect creates the inner object, makes this wrapper its parent and builds the field list
' with InitFields, so it must happen before any other member is used, because they all dereference
' mData. Execute, the Field setter, IsValid and the Attributes getter add their own logic before
' or instead of delegating. With Option Compare Text, string comparisons and InStr in this file
' ignore case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ComVisible(True), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject)), _
ProgId("ERPersonSanction_NET.ERPersonSanction")> _
Public Class ERPersonSanction
	Implements ISAFObject

	''' <summary>
	''' Connection that supplies the inner object and new parameter sets. It is replaced on every
	''' SAFConnect assignment.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that holds the schema, cursor and data. It is created once, on the first
	''' SAFConnect assignment, and stays Nothing until then.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Parent seen by callers. It is kept only here and never passed down, because mData's own
	''' Parent is always this wrapper.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Last validation failure text cached by IsValid. It starts empty and is only overwritten on a
	''' later failure.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' Fills in a parameter set when none is given, then forwards the call. Because params is
	''' ByRef, a caller that passed Nothing gets the new set back. A non-zero pID is stored at the
	''' path ID/1; pID is ignored when the caller supplies its own params, and 0 stores nothing.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID <> 0 Then SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
		End If

		Select Case name
		End Select
		Return mData.Execute(name, params)
	End Function

	''' <summary>
	''' Rebuilds the schema from scratch, clearing first, so running it again gives no duplicate
	''' fields. Each field is fully configured before Add, and the link fields rely on the key
	''' fields named in their LinkProperty values.
	''' </summary>
	Private Sub InitFields()
		Dim f As ISAFField

		With mData.Fields

			.Clear()

			f = .newField

			With f
				.Name = "ID"
				.FType = SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				' SAFObjectAttributeIndexes names ID as the clustered and primary key.
				.IndexType = IndexTypeEnum.IndexPrimary
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAFLongInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "FILELINK"
				.FType = SAFDataType.SAFText
				' FILELINK holds at most 255 characters, DOCNO at most 127.
				.Size = 255
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "EXPLANATION"
				.FType = SAFDataType.SAFLongText
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "ENDDATE"
				.FType = SAFDataType.SAFDate
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "DOCNO"
				.FType = SAFDataType.SAFText
				.Size = 127
				' DOCNO is the only field marked Required.
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "IDWRPERSON"
				.FType = SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
				.IndexType = IndexTypeEnum.IndexNonUnique
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "IDERSANCTION"
				.FType = SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
				.IndexType = IndexTypeEnum.IndexNonUnique
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "IDEREMPLOYEE"
				.FType = SAFDataType.SAFInteger
				' IDEREMPLOYEE and IDSAFFILE are foreign keys but get no IndexType, unlike
				' IDWRPERSON and IDERSANCTION.
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "IDSAFFILE"
				.FType = SAFDataType.SAFInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "WRPERSON"
				' Each link field pairs the linked object's ID with the local key field named in
				' LinkProperty.Value through the query ID=<?>. WRPERSON, for example, resolves
				' through this row's IDWRPERSON.
				.FType = SAFDataType.SAFLinkObject
				.LinkObject = "WRPERSON"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWRPERSON"
				End With
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "ERPERSON"
				.FType = SAFDataType.SAFLinkObject
				' ERPERSON uses the same IDWRPERSON key as WRPERSON, and it is marked RetrieveOnly.
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
				.LinkObject = "ERPERSON"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWRPERSON"
				End With
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "ERSANCTION"
				.FType = SAFDataType.SAFLinkObject
				.LinkObject = "ERSANCTION"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDERSANCTION"
				End With
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "EREMPLOYEE"
				.FType = SAFDataType.SAFLinkObject
				.LinkObject = "EREMPLOYEE"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDEREMPLOYEE"
				End With
			End With

			.Add(f)

			f = .newField

			With f
				.Name = "SAFFILE"
				.FType = SAFDataType.SAFLinkObject
				.LinkObject = "SAFFILE"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDSAFFILE"
				End With
			End With

			.Add(f)

		End With

		' The query is set after the fields exist and reads every column of the table.
		mData.Query = "SELECT * FROM ERPERSONSANCTION"

	End Sub

	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			' Fixed type name, independent of the ProgId.
			Return "ERPersonSanction"
		End Get
	End Property

	''' <summary>
	''' Init and the record operations below return the inner object's Boolean result unchanged.
	''' </summary>
	Private Function Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function

	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		Dim f As Boolean
		f = mData.AddNew
		Return f
	End Function

	Private Function Update() As Boolean Implements ISAFObject.Update
		Dim f As Boolean
		f = mData.Update
		Return f
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate()
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete()
	End Function

	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec()
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec()
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec()
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec()
	End Function

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	''' <summary>
	''' The defaults mean a plain Requery() refreshes members and is neither deep nor local.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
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

	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	''' <summary>
	''' Reads pass any name, dotted or not, straight to mData. Writes take one of three routes.
	''' </summary>
	Private Property Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			' Non-string reference values go through the property Set, and dotted names are never
			' split for them. Strings and value types use the Let form.
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				' SAFObjectAttributeSubPropertyAccess is switched on for this object before the value is written into
				' the linked object.
				mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
				' Splits at the first dot only. For "ERSANCTION.NAME" the dot is at 11, so Left
				' gives "ERSANCTION" and Mid from 12 gives "NAME". Any further dots stay in the
				' remainder for the linked object to handle.
				Dim i As Integer = InStr(1, pIndex, ".")
				' The part before the dot must name a link field that currently resolves to an
				' object.
				Dim obj As ISAFObject = mData.Field(Left(pIndex, i - 1))
				obj.Field(Mid(pIndex, i + 1)) = value
			Else
				mData.let_Field(pIndex, value)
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
	''' A failure is reported as False. When mData is valid the result is True, whether or not the
	''' cursor is at EOF.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim f As Boolean = mData.IsValid
			' The failure text is copied so that Attributes(SAFObjectAttributeErrorDescription) can return it. It
			' is not cleared when a later check passes.
			If Not f Then
				mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				Return False
			ElseIf mData.EOF() Then
				Return True
			Else
				Return f
			End If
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
	''' Some attributes are answered here and never reach mData. Every other index falls through to
	''' the inner object.
	''' </summary>
	Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
					Dim p As ISAFParams
					' A new parameter set is built on each read, so changing the returned value
					' does not affect later reads.
					p = mSAFConnect.Parent.newISAFParams()
					' Single-element paths name the clustered and primary keys. The index entries
					' use a two-level path made of index name and Field_1.
					SAFServFunctions.ParamsValue(p, New String() {"Clustered"}) = "ID"
					SAFServFunctions.ParamsValue(p, New String() {"Primary"}) = "ID"
					' These index names pair with the two fields that InitFields marks IndexNonUnique.
					SAFServFunctions.ParamsValue(p, New String() {"I_ERPersonSanction_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
					SAFServFunctions.ParamsValue(p, New String() {"I_ERPersonSanction_IDERSANCTION", "Field_1"}) = "IDERSANCTION"
					Return p
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeChildren
					Dim a(,) As Object

					' One child entry, stored as a 1x3 array holding an object name, a field name
					' and False.
					a = New Object(0, 2) {}
					a(0, 0) = "EPPersonRow"
					a(0, 1) = "IDERPERSONSANCTION"
					a(0, 2) = False

					Return a
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription

					' Returns only the text cached by IsValid, or an empty string if no validation
					' has failed yet.
					Return mErrorDescription

				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFIsChild
					Return False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFIsHidden
					Return False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClassID
					' Fixed class identifier for this object type.
					Return 3094
			End Select
			' Fallback for every attribute not handled above.
			Return mData.Attributes(index)
		End Get
		Set(ByVal value As Object)
			' Writes always go to mData, including ErrorDescription, so a written error text is
			' not returned by the getter, which reads mErrorDescription.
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


	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal value As ISAFConnect)
			' The connection is replaced each time, but mData and its schema are built only on the
			' first assignment. Later connections are not passed to the existing inner object.
			mSAFConnect = value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' Setting Parent to Me lets the inner object reach this wrapper, and its
				' overrides, as its parent.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				' Must run after mData exists and has its connection, because it writes
				' mData.Fields and mData.Query.
				InitFields()
			End If
		End Set
	End Property


	Private Property Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal value As ISAFObject)
			mParent = value
		End Set
	End Property

End Class
