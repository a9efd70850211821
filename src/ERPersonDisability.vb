' Exposes a disability record of a person to COM clients by wrapping a generic ISAFObject
' implementation. The wrapped object (mData) is obtained from the connection, and nearly every
' interface member forwards to it. Assigning SAFConnect is the required first call, because it
' creates mData and builds the field schema; every other member dereferences mData. Locally
' handled logic is limited to a few places: creating default parameters in Execute, splitting
' dotted names in the Field setter, keeping the last error text in IsValid, and answering several
' Attributes indexes without consulting mData.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients created
''' through the ProgId see only the ISAFObject members, which is why all implementations below can
''' be Private.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("ERPersonDisability_NET.ERPersonDisability")>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Public Class ERPersonDisability
  Implements ISAFObject
  ''' <summary>
  ''' Set through SAFConnect; its Parent is used as the factory for new params objects in Execute
  ''' and in the Indexes attribute.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Created on the first SAFConnect assignment and never replaced, so any member called before
  ''' that throws a NullReferenceException.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Kept only here and never passed to mData, whose own Parent is this wrapper.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Starts empty, so the ErrorDescription attribute returns an empty string until IsValid first
  ''' fails.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' Params is ByRef, so a params object created here is handed back to the caller. When params is
  ''' supplied, pID is ignored. When it is not, a nonzero pID is written into the new params under
  ''' "ID" and "1"; for example, Execute("X", Nothing, 42) forwards mData.Execute("X", params
  ''' holding 42, 0). The empty Select Case means every name reaches mData.
  ''' </summary>
  Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    If params Is Nothing Then
      params = mSAFConnect.Parent.NewISAFParams()
      If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
    End If
    Select Case name
    End Select
    Return mData.Execute(name, params, 0)
  End Function

  ''' <summary>
  ''' Runs once, from the SAFConnect setter. It clears the list and then adds each field only after
  ''' its With block has configured it, so the field order below is the order of mData.Fields.
  ''' </summary>
  Private Sub InitFields()
    With mData.Fields
      .Clear()
      Dim f As ISAFField
      ' ID is the auto-increment primary key and, like the other system fields, is not marked as
      ' user data.
      f = .newField : With f
        .Name = "ID"
        .FType = SAFDataType.SAFLongInteger
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .IndexType = IndexTypeEnum.IndexPrimary
      End With
      .Add(f)
      f = .newField : With f
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.SAFSmallInt
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "BEGINDATE"
        .FType = SAFDataType.SAFDate
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "DOCDATE"
        .FType = SAFDataType.SAFDate
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      ' DOCNO is the only field flagged as required; its text size is 127.
      f = .newField : With f
        .Name = "DOCNO"
        .FType = SAFDataType.SAFText
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "ENDDATE"
        .FType = SAFDataType.SAFDate
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "FILELINK"
        .FType = SAFDataType.SAFText
        .Size = 255
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "HOLIDAYSTAKEN"
        .FType = SAFDataType.SAFBoolean
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        ' The decimal fields set no Size, unlike the text fields.
        .Name = "REWARDEDDAYS"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "REWARDEDPERCENT"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "TVL_BEGINDATE"
        .FType = SAFDataType.SAFDate
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "TVL_ENDDATE"
        .FType = SAFDataType.SAFDate
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        ' TVL_ORDER holds a single character, while TYPER, TYPES and TYPEU below hold two each.
        .Name = "TVL_ORDER"
        .FType = SAFDataType.SAFText
        .Size = 1
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "TVL_STATUS"
        .FType = SAFDataType.SAFText
        .Size = 20
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "TVL_TS"
        .FType = SAFDataType.SAFDate
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "TYPER"
        .FType = SAFDataType.SAFText
        .Size = 2
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "TYPES"
        .FType = SAFDataType.SAFText
        .Size = 2
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "TYPEU"
        .FType = SAFDataType.SAFText
        .Size = 2
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        .Name = "UNREWARDEDDAYS"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(f)
      f = .newField : With f
        ' Both IDWRPERSON and IDWRDISABILITY get a non-unique index, and each matches one named
        ' entry in the Indexes attribute; IDSAFFILE is a foreign key without an index.
        .Name = "IDWRPERSON"
        .FType = SAFDataType.SAFLongInteger
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        .IndexType = IndexTypeEnum.IndexNonUnique
      End With
      .Add(f)
      f = .newField : With f
        .Name = "IDWRDISABILITY"
        .FType = SAFDataType.SAFLongInteger
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        .IndexType = IndexTypeEnum.IndexNonUnique
      End With
      .Add(f)
      f = .newField : With f
        .Name = "IDSAFFILE"
        .FType = SAFDataType.SAFLongInteger
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
      End With
      .Add(f)
      f = .newField : With f
        ' Forward link: LinkProperty pairs the linked object's ID with this record's IDWRPERSON
        ' column, which is what the query's placeholder refers to.
        .Name = "WRPERSON"
        .FType = SAFDataType.SAFLinkObject
        .LinkObject = "WRPERSON"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRPERSON"
        End With
      End With
      .Add(f)
      f = .newField : With f
        .Name = "WRDISABILITY"
        .FType = SAFDataType.SAFLinkObject
        .LinkObject = "WRDISABILITY"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRDISABILITY"
        End With
      End With
      .Add(f)
      f = .newField : With f
        ' Reverse link: the pairing is flipped, so the linked WDOCUMENTROW objects are those whose
        ' IDWRPERSONDISABILITY equals this record's ID. WDocumentRow is also the only child marked
        ' True in the Children attribute.
        .Name = "WDOCUMENTROW"
        .FType = SAFDataType.SAFLinkObject
        .LinkObject = "WDOCUMENTROW"
        .LinkAttributes = LinkAttributeEnum.LinkReverse
        .LinkQuery = "IDWRPERSONDISABILITY=<?>"
        With .LinkProperty
          .Name = "IDWRPERSONDISABILITY"
          .Value = "ID"
        End With
      End With
      .Add(f)
      f = .newField : With f
        .Name = "SAFFILE"
        .FType = SAFDataType.SAFLinkObject
        .LinkObject = "SAFFILE"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFFILE"
        End With
      End With
      .Add(f)
      f = .newField : With f
        ' ERPERSON and ERDISABILITY reuse the same key columns as WRPERSON and WRDISABILITY, but
        ' are marked retrieve-only.
        .Name = "ERPERSON"
        .FType = SAFDataType.SAFLinkObject
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
        .LinkObject = "ERPERSON"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRPERSON"
        End With
      End With
      .Add(f)
      f = .newField : With f
        .Name = "ERDISABILITY"
        .FType = SAFDataType.SAFLinkObject
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
        .LinkObject = "ERDISABILITY"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRDISABILITY"
        End With
      End With
      .Add(f)
    End With
    ' The storage query and Query hold different SELECT statements, and both are set after the fields
    ' are defined.
    mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = "SELECT * FROM WRPersonDisability"
    mData.Query = "SELECT * FROM ERPERSONDISABILITY"
  End Sub
  ''' <summary>
  ''' A constant type name that is independent of the ProgId.
  ''' </summary>
  Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
    Get
      Return "ERPersonDisability"
    End Get
  End Property
  ''' <summary>
  ''' Requires SAFConnect to have been set, since mData is created there.
  ''' </summary>
  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    Return mData.Init()
  End Function
  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    Dim r = mData.AddNew()
    Return r
  End Function
  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    Dim r = mData.Update()
    Return r
  End Function
  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate()
  End Function
  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete()
  End Function
  Private Function ISAFObject_Move(off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    ' Off and start are passed through unchanged, including a Nothing start.
    Return mData.Move(off, start)
  End Function
  Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec()
  End Function
  Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec()
  End Function
  Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec()
  End Function
  Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec()
  End Function
  Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
    Get
      Return mData.Count()
    End Get
  End Property
  ''' <summary>
  ''' The defaults (member query on, not deep, not local) are restated here, so callers omitting
  ''' arguments send these values to mData.
  ''' </summary>
  Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function
  Private Function ISAFObject_Find(vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function
  Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function
  Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property
  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function
  Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property
  ''' <summary>
  ''' The getter forwards directly. The setter has three paths. Non-string object references are
  ''' assigned with reference semantics, and this check runs first, so a dotted name with an object
  ''' value is never split. A dotted name such as "WRPERSON.DOCNO" is split at its first dot into
  ''' "WRPERSON" and "DOCNO". Anything else goes through let_Field.
  ''' </summary>
  Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(value As Object)
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
        ' Sub-property access is switched on before the linked object is written.
        mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
        Dim p = InStr(1, pIndex, ".", CompareMethod.Binary)
        ' The field before the dot must hold an ISAFObject, for example a link field, or this
        ' conversion throws. The remainder after the first dot, which may itself contain dots, is
        ' passed to that object as one name.
        Dim o As ISAFObject = mData.Field(Left(pIndex, p - 1))
        o.Field(Mid(pIndex, p + 1)) = value
      Else
        mData.let_Field(pIndex, value)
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
      Return mData.BOF()
    End Get
  End Property
  Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF()
    End Get
  End Property
  ''' <summary>
  ''' When mData is valid the result is True whether or not it is at EOF. Only the failing path
  ''' touches mErrorDescription.
  ''' </summary>
  Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
    Get
      Dim mValid = mData.IsValid
      ' The wrapped object's error text is kept so that Attributes(SAFObjectAttributeErrorDescription) can return it. It is
      ' overwritten only by the next failure and is not cleared on success.
      If Not mValid Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
        Return False
      ElseIf mData.EOF Then
        Return True
      Else : Return mValid
      End If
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
  ''' <summary>
  ''' The getter answers the Indexes, Children, ErrorDescription and ClassID attributes, plus the
  ''' raw indexes 3 and 6, locally; all others come from mData. Because the setter has no matching
  ''' cases, these answers cannot be changed through this property.
  ''' </summary>
  Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
          ' A fresh params object is built on each read. Clustered and Primary both name ID, and
          ' one named index per indexed foreign key mirrors the IndexType settings in InitFields.
          Dim p = mSAFConnect.Parent.NewISAFParams
          ParamsValue(p, "Clustered") = "ID"
          ParamsValue(p, "Primary") = "ID"
          ParamsValue(p, "I_ERPersonDisability_IDWRPERSON", "Field_1") = "IDWRPERSON"
          ParamsValue(p, "I_ERPersonDisability_IDWRDISABILITY", "Field_1") = "IDWRDISABILITY"
          Return p
        Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
          ' VB bounds are inclusive, so this is 4 rows by 3 columns. Each row holds a child type
          ' name, the child's column referring to this record's ID, and a Boolean flag.
          Dim res(3, 2) As Object
          res(0, 0) = "WPVacationRow" : res(0, 1) = "IDWRPERSONDISABILITY" : res(0, 2) = False
          res(1, 0) = "WPVacationAmount" : res(1, 1) = "IDWRPERSONDISABILITY" : res(1, 2) = False
          res(2, 0) = "WDocumentRow" : res(2, 1) = "IDWRPERSONDISABILITY" : res(2, 2) = True
          res(3, 0) = "EPPersonRow" : res(3, 1) = "IDWRPERSONDISABILITY" : res(3, 2) = False
          Return res
        Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
          Return mErrorDescription
        ' These integer cases are compared with the enum index and return False without reaching
        ' mData.
        Case 3
          Return False
        Case 6
          Return False
        Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
          Return 3091
        End Select
      Return mData.Attributes(index)
    End Get
    Set(value As Object)
      ' The setter has no local cases, so writing the error description, children or indexes
      ' reaches mData while the getter keeps returning the local values.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Attributes(index) = value
      Else
        mData.let_Attributes(index, value)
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
    Set(value As ISAFConnect)
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        ' The parent and connection are set on mData before InitFields, so the field definitions
        ' are built on a fully attached object.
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
    Set(value As ISAFObject)
      mParent = value
    End Set
  End Property
End Class
