' ERActivity wraps an inner ISAFObject, mData, and forwards nearly every navigation, field, query
' and property call to it, while adding its own field layout, validation, update preparation and
' an aggregation command. SAFConnect must be set first: its setter creates mData once, links mData
' back to this wrapper and builds the fields, and every other member uses mData or mSAFConnect.
' Attributes answers index definitions, child tables, error text and a few flags itself and passes
' every other index to mData. Update stamps DXCODE, TS and SYS_FLAGS and checks unique fields
' before the write is delegated. Option Compare Text makes string comparisons here
' case-insensitive, so Execute("aggregaterecords") and Field comparisons with "" behave
' accordingly.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions


<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("ERActivity_NET.ERActivity"), ComDefaultInterface(GetType(ISAFObject))>
Public Class ERActivity
	Implements ISAFObject
	
	''' <summary>
	''' The connection given through SAFConnect, used for translation, new params, ad hoc queries,
	''' audit checks, logging and user options.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that holds the fields, recordset and stored attributes; Nothing until
	''' SAFConnect is first set.
	''' </summary>
	Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned; mData is given this wrapper as its parent instead.
    ''' </summary>
    Private mParent As ISAFObject
	
	''' <summary>
	''' Filled by IsValid and returned by Attributes(ErrorDescription). Update stores its message on
	''' mData, so that message shows here only after IsValid copies it.
	''' </summary>
	Private mErrorDescription As String = ""
	
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			
			' The message from the underlying object is copied to mErrorDescription, which
			' Attributes(SAFObjectAttributeErrorDescription) returns.
			If Not mData.IsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				Return False
			End If
			
			' At EOF there is no current record whose Code could be checked, so the object counts
			' as valid.
			If mData.EOF Then Return True
			
			If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
				' The translated field name and error text are joined directly, with no separator
				' added. A successful check never clears mErrorDescription, so an older message
				' stays readable.
				mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
				Return False
			End If
			
			ISAFObject_IsValid = True
			
		End Get
	End Property


    ''' <summary>
    ''' Each child under "ID" in pParams is one source record ID. A zero ID is skipped, so IDs 5, 0
    ''' and 7 call AggrRec for 5 and 7 only.
    ''' </summary>
    Public Function AggregateRecords(ByRef pParams As ISAFParams) As Object
		
		' The result stays Nothing unless at least one AggrRec call returns True. It is never set
		' to False.
		AggregateRecords = Nothing
		
		Dim Rec As ISAFParams
		Dim SourceID As Integer
		For Each Rec In ParamsObject(pParams, "ID")
			SourceID = ParamsValue(Rec, "")
			If SourceID Then
				If AggrRec(mData, SourceID, pParams) Then AggregateRecords = True
			End If
		Next Rec
		
		' The log entry is written only when GetAudit returns LogActivityAggregate for this register.
		If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_Type, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
			Dim rs As ISAFObject
			' Val then CLng turns TargetID into a number before it goes into the SQL text, so
			' "12abc" becomes 12 and non-numeric text becomes 0.
			rs = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_Type & " WHERE ID=" & CLng(Val(ParamsValue(pParams, "TargetID"))), "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
			' With no matching row nothing is logged. The log entry uses the unconverted TargetID
			' value and the target's code.
			If Not rs.EOF Then mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, ISAFObject_Type, ParamsValue(pParams, "TargetID"), ISAFObject_Type & " Aggregated/Updated", rs.Field("code"), 0)
			rs = Nothing
		End If
		
	End Function


    ''' <summary>
    ''' Without params a new set is created, and a nonzero pID is stored under "ID"/"1". Because
    ''' params is ByRef, the caller gets that set back. Execute("AggregateRecords", , 42) therefore
    ''' aggregates source 42.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)

            Case Else
                ' Any other command goes to mData with pID 0, because the ID, if any, was already
                ' put into params.
                Return mData.Execute(name, params, 0)
        End Select
    End Function


    ''' <summary>
    ''' Rebuilds the field list from scratch. It is called only when mData is first created. The
    ''' unique flags on DXCODE and CODE must stay in step with the index list in
    ''' Attributes(Indexes).
    ''' </summary>
    Private Sub InitFields()
		Dim fFields As ISAFFields
		Dim fField As ISAFField
		
		fFields = mData.Fields
		fFields.Clear()
		
		fField = fFields.newField
		With fField
			.Name = "ID"
			.FType = SAFDataType.SAFField_LONG
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.IndexType = IndexTypeEnum.IndexPrimary
		End With
		fFields.Add(fField)
		
		fField = fFields.newField
		With fField
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFField_INTEGER
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		fFields.Add(fField)
		
		fField = fFields.newField
		With fField
			.Name = "RECORD_STATE"
			.FType = SAFDataType.SAFField_STRING
			.Size = 1
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fFields.Add(fField)
		
		fField = fFields.newField
		With fField
			.Name = "TS"
			.FType = SAFDataType.SAFField_DATE
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		fFields.Add(fField)
		
		fField = fFields.newField
		With fField
			.Name = "NAME"
			.FType = SAFDataType.SAFField_STRING
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
		End With
		fFields.Add(fField)
		
		fField = fFields.newField
		With fField
			.Name = "DXCODE"
			.FType = SAFDataType.SAFField_STRING
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			.IndexType = IndexTypeEnum.IndexUnique
		End With
		fFields.Add(fField)
		
		fField = fFields.newField
		With fField
			.Name = "CODE"
			.FType = SAFDataType.SAFField_STRING
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			.IndexType = IndexTypeEnum.IndexUnique
		End With
		fFields.Add(fField)
		
		' The table name here is ERACTIVITY. The SAFType value "ERActivity" is used as the table
		' name in AggregateRecords.
		mData.Query = "SELECT * FROM ERACTIVITY"
		
	End Sub


    Private ReadOnly Property ISAFObject_Type() As String Implements ISAFObject.SAFType
		Get
			' Used as the table name in the AggregateRecords query and as the type in audit and
			' log calls.
			ISAFObject_Type = "ERActivity"
		End Get
	End Property
	
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew()
	End Function
	
	
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		
		'Set DXCode if new record
		If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
			mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
		ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then 
			mData.Field("DXCode") = mData.Field("Code")
		End If
		
		mData.Field("TS") = Now
		
		' x And (x Xor 256) clears only the 256 bit and keeps the others. For example, 257 becomes
		' 257 And 1 = 1, and 3 stays 3 And 259 = 3.
		mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
		
		Dim uniqueError As String
		' A duplicate in a unique field cancels the edit and clears the valid flag. The
		' message is stored on mData and nothing is written.
		uniqueError = CheckUniqueFields(mData)
		If Not uniqueError = "" Then
			' Cancelling also discards the DXCode, TS and SYS_FLAGS values just set above.
			ISAFObject_CancelUpdate()
			mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
			mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = uniqueError
			ISAFObject_Update = False
			Exit Function
		End If
		
		ISAFObject_Update = mData.Update()
	End Function


    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Navigation, counts and row fetching from here on are passed to mData unchanged, so cursor
    ''' state lives only in mData.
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

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function


    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property


    ''' <summary>
    ''' The setter takes three paths. An object other than a string is assigned by reference. A
    ''' dotted name writes into a sub-object. Any other value is set with let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The sub-property access attribute is switched on before the field is read and is
                ' not reset afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                ' Only the first dot splits the name. For "Parent.Code", pos is 7, so field
                ' "Parent" is read as an ISAFObject and its "Code" is set. Anything after the
                ' first dot is passed on whole.
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim obj As ISAFObject
                obj = mData.Field(Left(pIndex, pos - 1))
                obj.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property


    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property


    ''' <summary>
    ''' The getter answers six indexes locally and sends the rest to mData. The setter always writes
    ''' to mData, so setting a locally answered index, such as ErrorDescription, does not change
    ''' what the getter returns for it.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Dim aChildren(,) As Object
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    params = mSAFConnect.Parent.newISAFParams
                    ' ID is both the clustered and the primary index. Each unique index covers one
                    ' field, matching the IndexUnique fields in InitFields.
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "U_ERActivity_DXCODE", "Unique") = True
                    ParamsValue(params, "U_ERActivity_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(params, "U_ERActivity_CODE", "Unique") = True
                    ParamsValue(params, "U_ERActivity_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = params

                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' ReDim (1, 2) gives two rows of three columns: child type, linking field and
                    ' a Boolean.
                    ReDim aChildren(1, 2)
                    aChildren(0, 0) = "ERPersonActivity"
                    aChildren(0, 1) = "IDERACTIVITY"
                    aChildren(0, 2) = True
                    aChildren(1, 0) = "EPPersonRow"
                    aChildren(1, 1) = "IDERACTIVITY"
                    aChildren(1, 2) = False
                    ISAFObject_Attributes = aChildren

                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ISAFObject_Attributes = mErrorDescription

                Case Is = ISAFObjectAttributeEnum.SAFCalculated
                    ISAFObject_Attributes = False

                    'Don't save column-widths in layout
                Case Is = ISAFObjectAttributeEnum.SAFStoreColumnWidth
                    ISAFObject_Attributes = False


                Case Is = ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ISAFObject_Attributes = 3082


                    'Use mData as storage if not addressed here
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property


    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Every assignment replaces mSAFConnect, but mData keeps the connection it got when it was
    ''' created, because mData.SAFConnect is set only then.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value

            'mData needn't be created over and over again - therefore the "If Nothing"
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData is pointed back at this wrapper before InitFields runs, so the inner
                ' object refers to ERActivity rather than to itself.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is kept only on the wrapper and is not passed to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
