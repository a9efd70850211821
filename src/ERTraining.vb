' Wraps an inner record object (mData) taken from the connection and forwards most ISAFObject
' members to it, adding this table's own behaviour: its field layout, the Code check in IsValid,
' DXCode handling and a uniqueness check on Update, index and child-link metadata, and record
' aggregation with an audit log entry. The SAFConnect setter must run before any other member,
' because it creates mData and defines its fields. Option Compare Text makes the string
' comparisons here, including the Select Case in Execute and the checks against "", ignore case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' With ClassInterfaceType.None, COM clients see no generated class interface and reach the object
''' through ISAFObject, named as the default interface, or create it late-bound through the ProgId.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("ERTraining_NET.ERTraining"), ComDefaultInterface(GetType(ISAFObject))>
Public Class ERTraining
	Implements ISAFObject

	''' <summary>
	''' Assigned through the SAFConnect property; its Parent supplies translations and new parameter
	''' objects, and it also serves audit settings, user options and log writes.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Created the first time SAFConnect is set; navigation, data access and persistence calls are
	''' handed on to it.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Written only when IsValid fails, so it keeps the last failure text until the next failure;
	''' read back through the ErrorDescription attribute.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' The checks run in order: inner validity first, then an empty position (EOF) counts as valid,
	''' and only a current record is checked for a non-null, non-empty Code.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
		Get
			If Not mData.IsValid Then
				' Copy the inner error so the SAFObjectAttributeErrorDescription attribute, which returns mErrorDescription,
				' reports it.
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				Return False
			ElseIf mData.EOF Then
				Return True
			ElseIf IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
				' The translated field label and the translated message are joined with no
				' separator between them.
				mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
				Return False
			End If
			Return True
		End Get
	End Property

	''' <summary>
	''' Merges each non-zero source ID listed under "ID" into the current data through AggrRec. It
	''' returns True if any merge reports success and otherwise stays Nothing rather than False,
	''' then writes an audit entry for the target record when aggregation auditing is on.
	''' </summary>
	Public Function AggregateRecords(ByRef pParams As ISAFParams) As Object
		AggregateRecords = Nothing
		Dim lSourceID As Integer

		Dim tryGetParameter As ISAFParams
		For Each tryGetParameter In ParamsObject(pParams, "ID")
			lSourceID = ParamsValue(tryGetParameter, "")
			' A source ID of zero converts to False here and is skipped.
			If lSourceID Then
				If AggrRec(mData, lSourceID, pParams) Then AggregateRecords = True
			End If
		Next
		' The log entry is written only when the audit setting returned for this type equals the
		' aggregate activity value.
		If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
			Dim lTrainingRecord As ISAFObject
			' TargetID goes through CStr, Val and CLng before being joined into the SQL, so only a
			' number reaches the query: "12abc" becomes 12 and "abc" becomes 0.
			lTrainingRecord = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CLng(Val(CStr(ParamsValue(pParams, "TargetID")))), "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
			If Not lTrainingRecord.EOF Then
				' The log is keyed by the raw TargetID parameter, while the converted number is
				' used only for the lookup.
				mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, SAFType, ParamsValue(pParams, "TargetID"), SAFType & " Aggregated/Updated", lTrainingRecord.Field("code"), 0)
			End If
			lTrainingRecord = Nothing
		End If
	End Function

	''' <summary>
	''' When no params are given, a new set is made (and returned to the caller through ByRef) and a
	''' non-zero pID is stored as the first "ID" entry, which AggregateRecords then iterates. When
	''' params are supplied, pID is ignored, and forwarded calls always receive 0 because any ID
	''' already sits in params.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If
		Select Case name
			Case "AggregateRecords"
				Return AggregateRecords(params)
			Case Else
				Return mData.Execute(name, params, 0)
		End Select
	End Function

	''' <summary>
	''' Clears and rebuilds the field list each time it runs, then points the query at the whole
	''' table; it is called only from the SAFConnect setter, right after mData is created.
	''' </summary>
	Private Sub InitFields()
		Dim lField As ISAFField
		With mData.Fields
			.Clear()
			lField = .newField
			With lField
				.Name = "ID"
				.FType = SAFDataType.sfInteger
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				' ID is auto-incremented, system-maintained and the primary key, matching the
				' Primary and Clustered entries in the Indexes attribute.
				.IndexType = IndexTypeEnum.IndexPrimary
			End With
			.Add(lField)

			lField = .newField
			With lField
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAFSmallInt
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			End With
			.Add(lField)

			lField = .newField
			With lField
				.Name = "RECORD_STATE"
				.FType = SAFDataType.sfStrings
				' RECORD_STATE holds a single character.
				.Size = 1
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(lField)

			lField = .newField
			With lField
				.Name = "TS"
				.FType = SAFDataType.sfDate
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			End With
			.Add(lField)

			lField = .newField
			With lField
				.Name = "NAME"
				.FType = SAFDataType.sfStrings
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(lField)

			lField = .newField
			With lField
				.Name = "DXCODE"
				.FType = SAFDataType.sfStrings
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
				' DXCODE and CODE are both required and unique; the U_ERTraining_* entries in the
				' Indexes attribute describe the same two constraints.
				.IndexType = IndexTypeEnum.IndexUnique
			End With
			.Add(lField)

			lField = .newField
			With lField
				.Name = "CODE"
				.FType = SAFDataType.sfStrings
				.Size = 127
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
				.IndexType = IndexTypeEnum.IndexUnique
			End With
			.Add(lField)
		End With
		mData.Query = "SELECT * FROM ERTRAINING"
	End Sub

	''' <summary>
	''' Also serves as the table name in the AggregateRecords lookup and as the log type.
	''' </summary>
	Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
		Get
			Return "ERTraining"
		End Get
	End Property

	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew

	End Function

	''' <summary>
	''' An empty DXCode is generated by GetDXCode; otherwise, when the UpdateRegisterXML user option
	''' is on, DXCode is overwritten with Code. The timestamp and flags are set next, and a
	''' duplicate found by CheckUniqueFields stops the save before mData.Update is called.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
			mData.Field("DXCode") = GetDXCode(mData, "")
		ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
			mData.Field("DXCode") = mData.Field("Code")
		End If
		mData.Field("TS") = Now()
		' x And (x Xor 256) clears bit 256 and leaves the other bits: 260 gives 260 Xor 256 = 4,
		' then 260 And 4 = 4; with the bit already clear, 4 Xor 256 = 260 and 4 And 260 = 4.
		mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)
		Dim lMsg As String
		lMsg = CheckUniqueFields(mData)
		If lMsg <> "" Then
			' Cancelling discards the pending edit, including the DXCode, TS and SYS_FLAGS values
			' set above, before the inner object is marked invalid and given the message.
			ISAFObject_CancelUpdate()
			mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
			mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = lMsg
			Return False
		End If
		ISAFObject_Update = mData.Update

	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function

	''' <summary>
	''' This and the navigation, count, requery, find and structure members below pass their
	''' arguments to mData unchanged.
	''' </summary>
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function

	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec
	End Function

	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec
	End Function

	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec
	End Function

	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec
	End Function

	Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields()
		End Get
	End Property

	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(value As Object)
			' Object values other than strings are stored directly, even when the name contains a
			' dot.
			If IsReference(value) AndAlso Not (TypeOf value Is String) Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess) = True
				Dim lIndex As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
				Dim pList As ISAFObject
				pList = mData.Field(Left(pIndex, lIndex - 1))
				pList.Field(Mid(pIndex, lIndex + 1)) = value
			Else
				mData.Field(pIndex) = value
			End If
		End Set
	End Property

	Private Property ISAFObject_Order As String Implements ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(value As String)
			mData.Order = value
		End Set
	End Property

	Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(value As String)
			mData.Filter = value
		End Set
	End Property

	Private Property ISAFObject_Query As String Implements ISAFObject.Query
		Get
			Return mData.Query
		End Get
		Set(value As String)
			mData.Query = value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
		Get
			Return mData.EOF
		End Get
	End Property

	Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(value As Object)
			mData.Bookmark = value
		End Set
	End Property

	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			' Six attributes are answered here and all others come from mData; ErrorDescription
			' returns this wrapper's own text, not the inner object's.
			Select Case index
				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
					'Custom defined unique fields
					Dim lParams As SAFParamsTypeLib.ISAFParams
					lParams = mSAFConnect.Parent.newISAFParams()
					ParamsValue(lParams, "Clustered") = "ID"
					ParamsValue(lParams, "Primary") = "ID"
					' Each named index gets a Unique flag and its column as Field_1.
					ParamsValue(lParams, "U_ERTraining_DXCODE", "Unique") = True
					ParamsValue(lParams, "U_ERTraining_DXCODE", "Field_1") = "DXCODE"
					ParamsValue(lParams, "U_ERTraining_CODE", "Unique") = True
					ParamsValue(lParams, "U_ERTraining_CODE", "Field_1") = "CODE"
					Return lParams

				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeChildren
					' A 2x3 array with one row per child type, giving the child type name, the
					' field that links it to this record, and a Boolean flag.
					Dim lListList(1, 2) As Object
					lListList(0, 0) = "ERPersonTraining"
					lListList(0, 1) = "IDERTRAINING"
					lListList(0, 2) = True
					lListList(1, 0) = "EPPersonRow"
					lListList(1, 1) = "IDERTRAINING"
					lListList(1, 2) = False
					Return lListList

				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					Return mErrorDescription

				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sbjIsREADONLY
					Return False

				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sbjInTransaction
					Return False

				Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClassID
					Return 3100

				Case Else
					Return mData.Attributes(index)

			End Select

		End Get
		Set(value As Object)
			If IsReference(value) AndAlso Not (TypeOf value Is String) Then
				mData.Attributes(index) = value
			Else
				mData.Attributes(index) = value
			End If
		End Set
	End Property

	Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(value As Object)
			mData.Tag = value
		End Set
	End Property

	Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(Value As ISAFConnect)
			mSAFConnect = Value
			' mData is created only on the first assignment; a later assignment changes
			' mSAFConnect while mData keeps the connection it was given first. Parent and
			' SAFConnect are set on mData before InitFields builds the fields on it.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(Value As ISAFObject)
			' Kept only in this wrapper; mData's parent is this wrapper itself.
			mParent = Value
		End Set
	End Property
End Class
