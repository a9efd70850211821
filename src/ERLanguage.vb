' Wraps an inner ISAFObject and exposes it over COM as a language register object, passing most
' record operations through to it and adding its own validation, save preparation, metadata and a
' record-merge command. Setting SAFConnect creates the inner object and defines its field layout
' and query, so it must be assigned before any other member is used. Update fills DXCode, stamps
' TS, clears one SYS_FLAGS bit and rejects duplicate unique values before saving. Attributes
' answers index, child, error and type metadata itself. Execute routes "AggregateRecords" to the
' local merge method, which can write an audit entry. Under Option Compare Text, string
' comparisons and Select Case ignore case, so Execute matches "aggregaterecords" too.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
<ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True), ProgId("ERLanguage_NET.ERLanguage")> _
Public Class ERLanguage
   Implements ISAFObject
 '- Personnel Module - DBType is Static - Member of core object  ERNId -
   Private mSAFConnect As ISAFConnect '- Application connection object
   ''' <summary>
   ''' Stays Nothing until SAFConnect is first assigned; every delegating member below dereferences
   ''' it.
   ''' </summary>
   Private mData As ISAFObject '- contains the real object
   Private mParent As ISAFObject '- Parent object
   ''' <summary>
   ''' Written only by IsValid and read back through the ErrorDescription attribute; Update reports
   ''' its own errors on the inner object instead.
   ''' </summary>
   Private mErrorDescription As String = "" '- AggregateRecords and Save Error description

   '- This function is called from each child of this object in order to validate data
   '- returns TRUE if no validation errors were encountered
   '- returns FALSE and fills the error description if validation errors were encountered
   Private ReadOnly Property myIsValid() As Boolean Implements ISAFObject.IsValid
      Get
         ' Generic validation of the inner object runs first, and its error text is copied here so
         ' that this object's ErrorDescription attribute returns it.
         If Not mData.IsValid Then
            mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) '- generic errors are handled here
            Return False
         End If
         ' With no current record there is no Code to check, so the object counts as valid.
         If mData.EOF Then
            Return True
         End If
         If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
            ' The two translated strings are joined with no separator between them.
            mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue") '- throw an error if no code has been given
            Return False
         End If

         Return True
      End Get
   End Property

   Public Function AggregateRecords(ByRef pParams As ISAFParams) As Object
      '- Use this method in order to aggregate two or more registry records
      '- Parameters should be set in order to identify records to be aggregated
      Dim id As Integer
      ' Stays Nothing unless at least one merge succeeds, so callers get True or Nothing, never
      ' False.
      AggregateRecords = Nothing
      For Each locParams As ISAFParams In ParamsObject(pParams, "ID")
         ' Entries whose ID value is 0 are skipped without calling AggrRec.
         id = ParamsValue(locParams, "")
         If id <> 0 Then
            ' A single success is enough for True; later failures do not reset the result.
            If AggrRec(mData, id, pParams) Then
               AggregateRecords = True
            End If
         End If
      Next
      ' The log entry is written only when the audit lookup returns the aggregate activity value.
      If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
         ' Val then CLng keeps the query numeric: a TargetID of "12abc" becomes 12, and a
         ' non-numeric value becomes 0.
         Dim l_Data As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CStr(CLng(Val(ParamsValue(pParams, "TargetID")))), "", "", "")
         If Not l_Data.EOF Then
            mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, Me.SAFType, ParamsValue(pParams, "TargetID"), Me.SAFType & " Aggregated/Updated", CStr(l_Data.Field("code")), 0)
         End If
         l_Data = Nothing
      End If
   End Function

   ''' <summary>
   ''' params is ByRef, so a params object created here is handed back to the caller.
   ''' </summary>
   Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
      If params Is Nothing Then
         params = mSAFConnect.Parent.newISAFParams
         ' Any nonzero pID counts as True; the ID is stored under the same "ID" key that
         ' AggregateRecords walks.
         If pID Then ParamsValue(params, "ID", "1") = pID
      End If

      Select Case name
         Case "AggregateRecords"
            Return AggregateRecords(params)
         Case Else
            ' pID is passed as 0 because any ID has already been placed in params.
            Return mData.Execute(name, params, 0)
      End Select
   End Function

   Private Sub InitFields()
      '- Setup and load fields for later use
      '- Define needed fields
      Dim l_Fields As ISAFFields = mData.Fields
      Dim l_field As ISAFField
      ' Clearing first leaves the layout as exactly the seven fields defined below.
      l_Fields.Clear()
      l_field = l_Fields.newField
      With l_field
         .Name = "ID"
         .FType = SAFDataType.SAFDataTypeLong
         ' ID is auto-numbered and is the primary index, which matches the clustered and primary
         ' entries in Attributes.
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
         .IndexType = IndexTypeEnum.IndexPrimary
      End With
      l_Fields.Add(l_field)

      l_field = l_Fields.newField
      With l_field
         .Name = "SYS_FLAGS"
         .FType = SAFDataType.SAFDataTypeInteger
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
      End With
      l_Fields.Add(l_field)

      l_field = l_Fields.newField
      With l_field
         .Name = "RECORD_STATE"
         .FType = SAFDataType.SAFDataTypeString
         ' RECORD_STATE holds a single character.
         .Size = 1
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      l_Fields.Add(l_field)

      l_field = l_Fields.newField
      With l_field
         .Name = "TS"
         .FType = SAFDataType.SAFDate
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
      End With
      l_Fields.Add(l_field)

      l_field = l_Fields.newField
      With l_field
         .Name = "NAME"
         .FType = SAFDataType.SAFDataTypeString
         .Size = 127
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      l_Fields.Add(l_field)

      l_field = l_Fields.newField
      With l_field
         .Name = "DXCODE"
         .FType = SAFDataType.SAFDataTypeString
         .Size = 127
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
         ' DXCODE and CODE are unique. This matches CheckUniqueFields in Update and the
         ' unique indexes declared in Attributes.
         .IndexType = IndexTypeEnum.IndexUnique
      End With
      l_Fields.Add(l_field)

      l_field = l_Fields.newField
      With l_field
         .Name = "CODE"
         .FType = SAFDataType.SAFDataTypeString
         .Size = 127
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
         .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
         ' CODE has the same uniqueness as DXCODE, and IsValid also requires it to be non-empty.
         .IndexType = IndexTypeEnum.IndexUnique
      End With
      l_Fields.Add(l_field)

      ' The record set is read from the ERLANGUAGE table with every column.
      mData.Query = "SELECT * FROM ERLANGUAGE"
   End Sub

   '- Define vb specific methods
   Private ReadOnly Property safType() As String Implements ISAFObject.SAFType
      Get
         ' This type name also serves as the table name in the AggregateRecords query and in its
         ' log entry.
         safType = "ERLanguage"
      End Get
   End Property

   Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
      ' Init is passed straight to the inner object. InitFields has already run when SAFConnect
      ' was first assigned.
      Return mData.Init()
   End Function

   Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
      Dim l_ret As Boolean = mData.AddNew
      Return l_ret
   End Function

   Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

      ' An empty DXCode is generated by GetDXCode. Only a non-empty DXCode is overwritten with
      ' Code, and only when the UpdateRegisterXML user option is on.
      If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
         mData.Field("DXCode") = GetDXCode(mData, "")
      ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
         mData.Field("DXCode") = mData.Field("Code")
      End If

      ' TS is set on every save. The next line clears the 256 bit of SYS_FLAGS: for 260, 260 Xor
      ' 256 is 4 and 260 And 4 is 4.
      mData.Field("TS") = Now

      '- Remove fusion flag before updating value
      mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

      ' A non-empty message means a duplicate unique value was found.
      Dim locErr As String = CheckUniqueFields(mData)
      If locErr <> "" Then
         ' Pending edits are cancelled before the object is marked invalid, so a rejected save
         ' leaves nothing half-written.
         Call ISAFObject_CancelUpdate()
         mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
         mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = locErr
         Return False
      Else
         ' The save result comes from the inner object only when the uniqueness check passed.
         Return mData.Update()
      End If

   End Function

   Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
      Return mData.CancelUpdate()
   End Function

   Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
      Return mData.Delete()
   End Function

   ''' <summary>
   ''' Navigation, counting, searching and structure changes below pass straight to the inner
   ''' object.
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

   Private ReadOnly Property count() As System.Int32 Implements ISAFObject.Count
      Get
         Return mData.Count
      End Get
   End Property

   ''' <summary>
   ''' The three flags are forwarded unchanged to the inner object's Requery.
   ''' </summary>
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
   ''' Reads pass straight to the inner object. Writes choose between reference assignment and value
   ''' assignment.
   ''' </summary>
   Private Property field(ByVal pIndex As String) As Object Implements ISAFObject.Field
      Get
         field = mData.Field(pIndex)
      End Get
      Set(ByVal Value As Object)
         ' Objects other than strings are assigned by reference. Strings and plain values go
         ' through let_Field.
         If IsReference(Value) AndAlso Not TypeOf Value Is String Then
            mData.Field(pIndex) = Value
         Else
            ' A dotted name points into a field that holds an object. Only the text before the
            ' first dot selects that object.
            If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
               ' subField assignment. Only update the subfield object
               mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
               Dim p As Integer
               p = InStr(1, pIndex, ".", CompareMethod.Binary) '- find dot symbol index
               Dim l_SubObject As ISAFObject
               ' For "Parent.Code", p is 7, so "Parent" is read from the inner object and "Code"
               ' is set on it.
               l_SubObject = mData.Field(Left(pIndex, p - 1))
               l_SubObject.Field(Mid(pIndex, p + 1)) = Value
            Else
               mData.let_Field(pIndex, Value)
            End If
         End If
      End Set
   End Property

   ''' <summary>
   ''' Order, Filter, Query, BOF, EOF, Bookmark and Tag are plain pass-throughs to the inner object.
   ''' </summary>
   Private Property ISAFObject_Order() As String Implements ISAFObject.Order
      Get
         Return mData.Order
      End Get
      Set(ByVal Value As String)
         mData.Order = Value
      End Set
   End Property

   Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
      Get
         Return mData.Filter
      End Get
      Set(ByVal Value As String)
         mData.Filter = Value
      End Set
   End Property


   Private Property ISAFObject_Query() As String Implements ISAFObject.Query
      Get
         Return mData.Query
      End Get
      Set(ByVal Value As String)
         mData.Query = Value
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
      Set(ByVal Value As Object)
         mData.Bookmark = Value
      End Set
   End Property

   Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
      Get
         Select Case index
            ' A new params object is built on every read. It describes the clustered and primary
            ' index on ID and one unique index each on DXCODE and CODE.
            Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
               '- Managing Clustered Index
               Dim l_Params As ISAFParams = mSAFConnect.Parent.newISAFParams
               ParamsValue(l_Params, "Clustered") = "ID"
               ParamsValue(l_Params, "Primary") = "ID"
               ParamsValue(l_Params, "U_ERLanguage_DXCODE", "Unique") = True
               ParamsValue(l_Params, "U_ERLanguage_DXCODE", "Field_1") = "DXCODE"
               ParamsValue(l_Params, "U_ERLanguage_CODE", "Unique") = True
               ParamsValue(l_Params, "U_ERLanguage_CODE", "Field_1") = "CODE"
               Return l_Params

            Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
               ' A one-row array gives the child type, the child column that holds this record's
               ' ID, and a flag.
               Dim l_ret(0 To 0, 0 To 2) As Object
               l_ret(0, 0) = "ERPersonLanguage" '- Child Type
               l_ret(0, 1) = "IDERLANGUAGE" '- Child parent ID
               l_ret(0, 2) = True
               Return l_ret
            Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
               ' Returns the text saved by IsValid, not the inner object's error description.
               Return mErrorDescription
            Case ISAFObjectAttributeEnum.SAFObjectAttributeDBType
               Return False '- Static
            Case ISAFObjectAttributeEnum.SAFObjectAttributeAggregate
               Return False '- NO
            Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
               ' A fixed class id is returned here and is not read from the inner object.
               Return 3088
            Case Else
               ' Any other attribute is answered by the inner object.
               Return mData.Attributes(index)
         End Select

      End Get
      Set(ByVal Value As Object)
         ' Uses the same reference-or-value split as the Field setter.
         If IsReference(Value) AndAlso Not TypeOf Value Is String Then
            mData.Attributes(index) = Value
         Else
            mData.let_Attributes(index, Value)
         End If
      End Set
   End Property

   Private Property ISAFObject_tag() As Object Implements ISAFObject.Tag
      Get
         Return mData.Tag
      End Get
      Set(ByVal Value As Object)
         mData.Tag = Value
      End Set
   End Property

   Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
      Get
         Return mSAFConnect
      End Get
      Set(ByVal Value As ISAFConnect)
         mSAFConnect = Value
         ' Only the first assignment creates and sets up the inner object. Later assignments
         ' replace mSAFConnect, while the inner object keeps the connection it was given.
         If mData Is Nothing Then
            mData = mSAFConnect.GetISAFObjectImpl
            ' The inner object's parent is this wrapper, while the inner object is kept as mData.
            mData.Parent = Me
            mData.SAFConnect = mSAFConnect
            InitFields()
         End If
      End Set
   End Property

   ''' <summary>
   ''' mParent is only stored and returned here. It is not passed to the inner object.
   ''' </summary>
   Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
      Get
         Return mParent
      End Get
      Set(ByVal Value As ISAFObject)
         mParent = Value
      End Set
   End Property
End Class
