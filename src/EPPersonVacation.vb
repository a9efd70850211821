' Exposes a person-vacation record set through ISAFObject by wrapping a generic data object that
' the connection supplies. Setting SAFConnect is the first required step: it gets that inner
' object, makes this instance its parent, and builds the field layout and base query in
' InitFields. Before that, mData is Nothing, so the members that use it fail. Most navigation,
' editing and query members pass straight through to the inner object. The class adds its own
' behavior only in Execute (default parameters), the Field setter (dotted paths into linked
' objects), IsValid and the Attributes getter, which share the cached error text in
' mErrorDescription.
Imports Microsoft.VisualBasic
Imports System
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' With ClassInterfaceType.None plus ComDefaultInterface, COM clients see ISAFObject as the default
''' interface and no generated class interface, and the ProgId is the name used to create the class
''' by name through COM.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("EPPersonVacation_NET.EPPersonVacation")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class EPPersonVacation
  Implements ISAFObject
  '============================================================================
  'Simple data class
  'Class ID = EPPersonVacation
  '32
  'Class id definition
  '40
  'Class version info
  '41
  'Class author info
  '42
  'Class create date
  '9,11,1,2008
  'Class modify date
  '5,3,2,2009
  '============================================================================
  'Private member data
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Stays Nothing until SAFConnect is set for the first time; after that it is never replaced, so
  ''' InitFields runs at most once per instance.
  ''' </summary>
  Private mData As ISAFObject ' The encapsulated simmple data object
  ''' <summary>
  ''' Kept only for the Parent property; the inner object's Parent is this instance, not this value.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Written by IsValid when a check fails and read by the Attributes getter for
  ''' SAFObjectAttributeErrorDescription; it stays empty until the first failed check.
  ''' </summary>
  Private mErrorDescription As String = ""
  '============================================================================
  'Private members
  '----------------------------------------------------------------------------
  Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    'ID
    If params Is Nothing Then
      ' If no params are given, a new set is made from the connection's parent, and because params
      ' is ByRef the caller's variable receives that set; this needs SAFConnect already set.
      params = mSAFConnect.Parent.newISAFParams()
      ' A nonzero pID is stored as the ID parameter of the new set; zero adds nothing, and pID is
      ' ignored whenever the caller supplied params.
      If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
    End If
    'Execute the called method of the field data object
    Select Case name
      ' No name has its own branch, so every method name, known or not, is sent to the inner
      ' object with the params prepared above; a name this class should handle itself needs a Case
      ' placed before this one.
      Case Else
        Return mData.Execute(name, params)
    End Select
  End Function
  '----------------------------------------------------------------------------
  Private Sub InitFields()
    ' Called only from the SAFConnect setter, after the inner object has its parent and
    ' connection. The one myField variable is reused: each block takes a new field from newField,
    ' sets it up and adds it, in the order written here.
    Dim myField As ISAFField
    With mData.Fields
      ' Clearing first means the collection ends up holding exactly the fields defined below,
      ' whatever the inner object held before.
      .Clear()
      '---------------------------------------------------------------------------
      'ID
      myField = .newField
      With myField
        .Name = "ID"
        ' ID is a system long filled by auto-increment; the Attributes getter still reports
        ' SAFAttrAutoIncrement as False, and that answer applies to the object as a whole.
        .FType = SAFDataType.SAFLongDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        ' ID is the only primary index. The SAFObjectAttributeIndexes entry also reports it as clustered.
        .IndexType = IndexTypeEnum.IndexPrimary
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'SYS_FLAGS
      myField = .newField
      With myField
        .Name = "SYS_FLAGS"
        ' SYS_FLAGS is a system integer with no index and no entry in the index params.
        .FType = SAFDataType.SAFIntegerDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'VACATIONRESERVE
      myField = .newField
      ' The amount fields from VACATIONRESERVE to ADDVACATION are all SAFDecimal user data.
      ' BEGINDATE is the only date among them.
      With myField
        .Name = "VACATIONRESERVE"
        .FType = SAFDataType.SAFDecimal
        ' The user-data attribute is what sets these value fields apart from the system-marked ID,
        ' SYS_FLAGS and foreign-key fields.
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'VACATIONEXCEPTION
      myField = .newField
      With myField
        .Name = "VACATIONEXCEPTION"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'VACATIONDAYS
      myField = .newField
      With myField
        .Name = "VACATIONDAYS"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'VACATIONBALANCE
      myField = .newField
      With myField
        .Name = "VACATIONBALANCE"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'TARIFFVACATION
      myField = .newField
      With myField
        .Name = "TARIFFVACATION"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'TARIFFADDVACATION
      myField = .newField
      With myField
        .Name = "TARIFFADDVACATION"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'SOCIALVACATION
      myField = .newField
      With myField
        .Name = "SOCIALVACATION"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'BEGINDATE
      myField = .newField
      With myField
        .Name = "BEGINDATE"
        .FType = SAFDataType.SAFDateDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'ADDVACATIONRESERVE
      myField = .newField
      With myField
        .Name = "ADDVACATIONRESERVE"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'ADDVACATIONBALANCE
      myField = .newField
      With myField
        .Name = "ADDVACATIONBALANCE"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'ADDVACATION
      myField = .newField
      With myField
        .Name = "ADDVACATION"
        .FType = SAFDataType.SAFDecimal
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'IDEPPERSON
      myField = .newField
      With myField
        .Name = "IDEPPERSON"
        ' Non-unique index, so many vacation rows may carry the same person ID; in the Attributes
        ' getter's index params this index is named I_EPPersonVacation_IDEPPERSON.
        .FType = SAFDataType.SAFLongDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        .IndexType = IndexTypeEnum.IndexNonUnique
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'IDWRPERSON
      myField = .newField
      With myField
        .Name = "IDWRPERSON"
        ' IDWRPERSON is the key that two link fields read, WRPERSON and ERPERSON; its non-unique
        ' index appears in the index params as I_EPPersonVacation_IDWRPERSON.
        .FType = SAFDataType.SAFLongDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        .IndexType = IndexTypeEnum.IndexNonUnique
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'IDERDIVISION
      myField = .newField
      With myField
        .Name = "IDERDIVISION"
        .FType = SAFDataType.SAFLongDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        ' This foreign key has no index, unlike IDEPPERSON and IDWRPERSON. Adding one
        ' means adding an entry to the SAFObjectAttributeIndexes params too.
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'IDERPOSITION
      myField = .newField
      With myField
        .Name = "IDERPOSITION"
        ' Like IDERDIVISION and IDSAFUSER, this foreign key has no IndexType and no entry in the
        ' index params.
        .FType = SAFDataType.SAFLongDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'IDSAFUSER
      myField = .newField
      With myField
        .Name = "IDSAFUSER"
        .FType = SAFDataType.SAFLongDT
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'EPPERSON
      myField = .newField
      With myField
        .Name = "EPPERSON"
        ' An object-type field that links forward to EPPERSON: LinkProperty pairs the linked
        ' record's ID with this row's IDEPPERSON field, and all six link fields use the same
        ' ID=<?> query form.
        .FType = SAFDataType.SAFObjectDT
        .LinkObject = "EPPERSON"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDEPPERSON"
        End With
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'WRPERSON
      myField = .newField
      With myField
        .Name = "WRPERSON"
        .FType = SAFDataType.SAFObjectDT
        ' WRPERSON is the only writable link that reads IDWRPERSON; ERPERSON below reads the same
        ' key but is retrieve-only.
        .LinkObject = "WRPERSON"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRPERSON"
        End With
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'ERPERSON
      myField = .newField
      With myField
        .Name = "ERPERSON"
        .FType = SAFDataType.SAFObjectDT
        ' This retrieve-only link resolves through IDWRPERSON, the same key as WRPERSON, so both fields
        ' read from one stored ID. ERPERSON has no ID column of its own.
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
        .LinkObject = "ERPERSON"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRPERSON"
        End With
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'ERDIVISION
      myField = .newField
      With myField
        .Name = "ERDIVISION"
        .FType = SAFDataType.SAFObjectDT
        ' ERDIVISION resolves through IDERDIVISION, which has no index of its own.
        .LinkObject = "ERDIVISION"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDERDIVISION"
        End With
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'ERPOSITION
      myField = .newField
      With myField
        .Name = "ERPOSITION"
        .FType = SAFDataType.SAFObjectDT
        .LinkObject = "ERPOSITION"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDERPOSITION"
        End With
      End With
      .Add(myField)
      '---------------------------------------------------------------------------
      'SAFUSER
      myField = .newField
      With myField
        .Name = "SAFUSER"
        .FType = SAFDataType.SAFObjectDT
        ' SAFUSER is the last field added; the field order in the collection follows the order of
        ' the Add calls.
        .LinkObject = "SAFUSER"
        .LinkAttributes = LinkAttributeEnum.LinkForward
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFUSER"
        End With
      End With
      ' After this last Add, the base query over EPPERSONVACATION is set on the inner object; the
      ' Query property reads and replaces this same value.
      .Add(myField)
    End With
    'Set teh query
    mData.Query = "SELECT * FROM EPPERSONVACATION"
  End Sub
  '============================================================================
  'Public members
  '----------------------------------------------------------------------------
  Public ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
    Get
      ' A fixed type name, the same as the class part of the ProgId.
      Return "EPPersonVacation"
    End Get
  End Property
  '----------------------------------------------------------------------------
  Public Function Init() As Boolean Implements ISAFObject.Init
    ' Must come after SAFConnect is set, since mData is Nothing until then.
    Return mData.Init
  End Function
  '----------------------------------------------------------------------------
  Public Function AddNew() As Boolean Implements ISAFObject.AddNew
    ' AddNew, Update, CancelUpdate and Delete all return the inner object's result unchanged; this
    ' class adds no checks of its own around edits.
    AddNew = mData.AddNew()
  End Function
  '----------------------------------------------------------------------------
  Public Function Update() As Boolean Implements ISAFObject.Update
    Update = mData.Update()
  End Function
  '----------------------------------------------------------------------------
  Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    CancelUpdate = mData.CancelUpdate()
  End Function
  '----------------------------------------------------------------------------
  Public Function Delete() As Boolean Implements ISAFObject.Delete
    Delete = mData.Delete
  End Function
  '----------------------------------------------------------------------------
  Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    ' start defaults to Nothing and is passed on as given, so the inner object decides what a
    ' missing start means.
    Move = mData.Move(off, start)
  End Function
  '----------------------------------------------------------------------------
  Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
    ' FirstRec, LastRec, PrevRec and NextRec move the inner object's cursor; BOF, EOF and Bookmark
    ' below read that same cursor.
    FirstRec = mData.FirstRec
  End Function
  '----------------------------------------------------------------------------
  Public Function LastRec() As Boolean Implements ISAFObject.LastRec
    LastRec = mData.LastRec()
  End Function
  '----------------------------------------------------------------------------
  Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
    PrevRec = mData.PrevRec()
  End Function
  '----------------------------------------------------------------------------
  Public Function NextRec() As Boolean Implements ISAFObject.NextRec
    NextRec = mData.NextRec()
  End Function
  '----------------------------------------------------------------------------
  Public ReadOnly Property Count() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property
  '----------------------------------------------------------------------------
  Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    ' All three flags keep their defaults here (member query on, deep and local off) and are
    ' handed on unchanged.
    Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function
  '----------------------------------------------------------------------------
  Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
    Find = mData.Find(vFind, direction)
  End Function
  '----------------------------------------------------------------------------
  Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    ' Acts on the inner object directly, and InitFields is not run again, so the layout it built
    ' can be changed at run time through this call.
    ChangeStructure = mData.ChangeStructure(newFields)
  End Function
  '----------------------------------------------------------------------------
  Public ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property
  '----------------------------------------------------------------------------
  Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    ' rows defaults to -1 and is passed through; this class does not read or check any of the four
    ' arguments.
    GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function
  '----------------------------------------------------------------------------------------
  Public ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      ' Returns the inner object's Fields, the collection InitFields filled.
      Return mData.Fields
    End Get
  End Property
  '------------------------------------------------------------------------------
  Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      ' Reads pass straight through, so a dotted name on read is left to the inner object, unlike
      ' in the setter below.
      Return mData.Field(pIndex)
    End Get
    Set(ByVal Value As Object)
      ' Strings are reference types too, so the String test is what sends text values on to the
      ' path handling below; any other object is assigned directly, even when pIndex contains a
      ' dot.
      If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
        mData.Field(pIndex) = Value
      Else
        ' Example: for "EPPERSON.NAME" InStr finds the dot at 9, Left takes the first 8
        ' characters, "EPPERSON", and Mid from 10 gives "NAME".
        If InStr(1, pIndex, ".") > 0 Then
          ' Sub-property access is switched on before the linked object is read, and it stays on
          ' afterwards.
          mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess) = True
          Dim curpoint As Integer = InStr(1, pIndex, ".")
          Dim linkedObject As ISAFObject = mData.Field(Left(pIndex, curpoint - 1))
          ' Only the first dot splits the name: with "EPPERSON.A.B" the linked EPPERSON object
          ' receives "A.B" as its own field name.
          linkedObject.Field(Mid(pIndex, curpoint + 1)) = Value
        Else
          mData.Field(pIndex) = Value
        End If
      End If
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public Property Order() As String Implements ISAFObject.Order
    Get
      ' Order, Filter and Query all pass through; the Query value starts as the one set at the end
      ' of InitFields.
      Return mData.Order
    End Get
    Set(ByVal Value As String)
      mData.Order = Value
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public Property Filter() As String Implements ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public Property Query() As String Implements ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(ByVal Value As String)
      mData.Query = Value
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
    Get
      ' BOF and EOF report the inner object's cursor position.
      Return mData.BOF
    End Get
  End Property
  '----------------------------------------------------------------------------
  Public ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property
  '----------------------------------------------------------------------------
  Public ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ' When the check fails, the inner object's error text is copied before returning False; when
      ' it passes, the result is True whether or not the cursor is at EOF.
      IsValid = mData.IsValid
      If Not IsValid Then
        ' The error text is kept for SAFObjectAttributeErrorDescription. It is not cleared by a later valid check, so
        ' it holds the last failure until the next one.
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
        Return False
      ElseIf mData.EOF Then
        Return True
      End If
      Return IsValid
    End Get
  End Property
  '----------------------------------------------------------------------------
  Public Property Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      ' Bookmarks are the inner object's own values and are passed through in both directions.
      Return mData.Bookmark
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark = Value
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        ' Built anew on each read and never stored, and it needs SAFConnect set. It names ID as
        ' both clustered and primary and lists the two non-unique indexes that match the fields
        ' given an IndexType in InitFields.
        Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
          Dim utPar As ISAFParams
          utPar = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(utPar, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(utPar, "Primary") = "ID"
          SAFServFunctions.ParamsValue(utPar, "I_EPPersonVacation_IDEPPERSON", "Field_1") = "IDEPPERSON"
          SAFServFunctions.ParamsValue(utPar, "I_EPPersonVacation_IDWRPERSON", "Field_1") = "IDWRPERSON"
          Return utPar
        Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
          ' Answered from the copy that IsValid keeps, not from the inner object.
          Return mErrorDescription
        Case ISAFObjectAttributeEnum.SAFAttrAutoIncrement
          ' These two attributes are answered False for the whole object and never reach the inner
          ' object.
          Return False
        Case ISAFObjectAttributeEnum.SAFAttrCalculated
          Return False
      End Select
      ' Every other attribute, including the sub-property access flag set by the Field setter, is
      ' read from the inner object.
      Return mData.Attributes(index)
    End Get
    Set(ByVal Value As Object)
      ' Either branch stores the value on the inner object; a set does not change the fixed
      ' answers the getter gives above.
      If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
        mData.Attributes(index) = Value
      Else
        mData.Attributes(index) = Value
      End If
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public Property Tag() As Object Implements ISAFObject.Tag
    Get
      ' Tag is stored on the inner object, not on this wrapper.
      Return mData.Tag
    End Get
    Set(ByVal value As Object)
      mData.Tag = value
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal Value As ISAFConnect)
      ' The connection is replaced on every set, but the inner object is created only on the first
      ' set, so later sets neither reach mData.SAFConnect nor rebuild the fields.
      mSAFConnect = Value
      If mData Is Nothing Then
        ' The order matters: the inner object gets its parent and connection before InitFields
        ' fills its fields and query.
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        Call InitFields()
      End If
    End Set
  End Property
  '----------------------------------------------------------------------------
  Public Property Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      ' Stored only here; the inner object's Parent stays this instance whatever is set.
      Return mParent
    End Get
    Set(ByVal Value As ISAFObject)
      mParent = Value
    End Set
  End Property
End Class
