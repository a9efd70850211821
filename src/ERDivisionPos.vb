' Implements a COM-visible business object for rows that pair a division with a position. It wraps
' an inner engine object, taken from the connection, and forwards nearly every ISAFObject member
' to it. Setting SAFConnect is the step that creates that inner object, connects it and gives it
' its field layout and base query, so it must come before any other member is used. Only a few
' members add their own behaviour: Execute builds parameters, the Field setter resolves dotted
' names, IsValid keeps error text, and Attributes answers some values itself.
Option Explicit On
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface means COM clients reach this class only through
''' ISAFObject, not through a generated class interface.
''' </summary>
<System.Runtime.InteropServices.ProgId("ERDivisionPos_NET.ERDivisionPos")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class ERDivisionPos
	Implements ISAFObject
	
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner engine object that does the real data work; it stays Nothing until SAFConnect is first
	''' assigned, and every forwarding member depends on it.
	''' </summary>
	Private mData As ISAFObject
	
	''' <summary>
	''' Held only for the Parent property; the inner object's Parent is this instance, not this
	''' value.
	''' </summary>
	Private mParent As ISAFObject
	
	''' <summary>
	''' Filled only when IsValid fails, so a later successful check leaves the previous text in
	''' place.
	''' </summary>
	Private mErrorDescription As String = ""
	
	
	''' <summary>
	''' When the caller passes no params, a new set is made from the connection's parent and, for a
	''' nonzero pID, its ID is set; because params is ByRef, the caller receives that new set. A pID
	''' given together with existing params is not used, and 0 is always forwarded in its place.
	''' </summary>
	Private Function _Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then ParamsValue(params, "ID", 1) = pID
		End If
		Dim s As String = name
		Return mData.Execute(s, params, 0)
	End Function
	
	''' <summary>
	''' Clears the field list first, so running it again rebuilds the layout without duplicating
	''' columns; it is called from the SAFConnect setter after the inner object is connected.
	''' </summary>
	Private Sub InitFields()
		Dim fds As ISAFFields = mData.Fields
		fds.Clear()
		Dim fd As ISAFField
		fd = fds.newField
		With fd
			.Name = "ID"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.IndexType = IndexTypeEnum.IndexPrimary
		End With
		fds.Add(fd)
		fd = fds.newField
		With fd
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFSmallInt
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		fds.Add(fd)
		fd = fds.newField
		With fd
			.Name = "WORKLOAD"
			.FType = SAFDataType.SAFSingle
			' WORKLOAD is the only non-key column. It is optional.
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fds.Add(fd)
		' Non-unique indexes on both foreign keys let many rows point at the same division or
		' position.
		fd = fds.newField
		With fd
			.Name = "IDERDIVISION"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			.IndexType = IndexTypeEnum.IndexNonUnique
		End With
		fds.Add(fd)
		fd = fds.newField
		With fd
			.Name = "IDERPOSITION"
			.FType = SAFDataType.SAFInteger
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			.IndexType = IndexTypeEnum.IndexNonUnique
		End With
		fds.Add(fd)
		fd = fds.newField
		With fd
			' Forward link to an ERDIVISION object, queried with ID=<?>; its link property pairs
			' ID with the column name IDERDIVISION.
			.Name = "ERDIVISION"
			.FType = SAFDataType.SAFExtObject
			.LinkObject = "ERDIVISION"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			Dim prp As ISAFProperty
			prp = .LinkProperty
			prp.Name = "ID"
			prp.Value = "IDERDIVISION"
		End With
		fds.Add(fd)
		fd = fds.newField
		' Same link pattern as ERDIVISION, built on the IDERPOSITION column.
		With fd
			.Name = "ERPOSITION"
			.FType = SAFDataType.SAFExtObject
			.LinkObject = "ERPOSITION"
			.LinkAttributes = LinkAttributeEnum.LinkForward
			.LinkQuery = "ID=<?>"
			Dim prp As ISAFProperty
			prp = .LinkProperty
			prp.Name = "ID"
			prp.Value = "IDERPOSITION"
		End With
		fds.Add(fd)
		
		' Base query over the whole table; the Query property can replace it later.
		mData.Query = "SELECT * FROM ERDIVISIONPOS"
	End Sub
	
	
	''' <summary>
	''' Constant, so it can be read before a connection is set.
	''' </summary>
	ReadOnly Property _SAFType() As String Implements ISAFObject.SAFType
		Get
			Return "ERDivisionPos"
		End Get
	End Property
	
	Private Function _Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function
	
	Private Function _AddNew() As Boolean Implements ISAFObject.AddNew
		Dim ret As Boolean
		ret = mData.AddNew
		Return ret
	End Function
	
	Private Function _Update() As Boolean Implements ISAFObject.Update
		Dim ret As Boolean
		ret = mData.Update
		Return ret
	End Function
	
	Private Function _CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function
	
	Private Function _Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function
	
	Private Function _Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function
	
	Private Function _FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec
	End Function
	
	Private Function _LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec
	End Function
	
	Private Function _PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec
	End Function
	
	Private Function _NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec
	End Function
	
	Private ReadOnly Property _Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property
	
	Private Function _Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function _Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function
	
	Private Function _ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property _LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property
	
	Private Function _GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	ReadOnly Property _Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property
	
	Private Property _Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Object values other than strings are written as they are, even when the name
			' contains a dot. For scalars and strings, a name such as "ERDIVISION.CODE" is split
			' at its first dot: p = 11, the linked object "ERDIVISION" is read and "CODE" is set
			' on it. The getter passes dotted names through unchanged.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				If InStr(1, pIndex, ".") > 0 Then
					' Sub-property access is switched on in the inner object and is not switched
					' off after the write.
					mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess) = True
					Dim p As Integer = InStr(1, pIndex, ".")
					Dim o As ISAFObject = mData.Field(Left(pIndex, p - 1))
					o.Field(Mid(pIndex, p + 1)) = Value
				Else
					mData.Field(pIndex) = Value
				End If
			End If
		End Set
	End Property
	
	Private Property _Order() As String Implements ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property _Filter() As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property _Query() As String Implements ISAFObject.Query
		Get
			Return mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property _BOF() As Boolean Implements ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property _EOF() As Boolean Implements ISAFObject.EOF
		Get
			Return mData.EOF
		End Get
	End Property
	
	Private ReadOnly Property _IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim v As Boolean = mData.IsValid
			' Copies the engine's error text before returning False.
			If Not v Then
				' The engine's error text is kept here so that
				' Attributes(SAFObjectAttributeErrorDescription) can return it later.
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				Return False
			End If
			If mData.EOF Then
				Return True
			End If
			Return v
		End Get
	End Property
	
	Property _Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	Property _Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				' Built fresh on each call: clustered and primary on ID, plus one named index for
				' each foreign-key column, matching the index types in InitFields.
				Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
					Dim pr As ISAFParams
					pr = mSAFConnect.Parent.newISAFParams
					ParamsValue(pr, "Clustered") = "ID"
					ParamsValue(pr, "Primary") = "ID"
					ParamsValue(pr, "I_ERDivisionPos_IDERDIVISION,Field_1") = "IDERDIVISION"
					ParamsValue(pr, "I_ERDivisionPos_IDERPOSITION,Field_1") = "IDERPOSITION"
					Return pr
				Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					Return mErrorDescription
				' These two attributes are always answered False, whatever the
				' engine holds.
				Case ISAFObjectAttributeEnum.SAFObjectReadOnly
					Return False
				Case ISAFObjectAttributeEnum.SAFObjectForeign
					Return False
				' Every other attribute comes from the inner object.
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Every write goes to the inner object, but reads of Indexes, ErrorDescription,
			' ReadOnly and Foreign are still answered here, so writes to those do not show through
			' the getter.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.Attributes(index) = Value
			End If
		End Set
	End Property
	
	Property _Tag() As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	Private Property _SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			' The inner object is built only on the first assignment; later assignments replace
			' only mSAFConnect. Parent and SAFConnect are set on it before InitFields, which reads
			' its Fields.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	''' <summary>
	''' Stored and returned only; nothing else in this class reads it.
	''' </summary>
	Private Property _Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property
End Class
