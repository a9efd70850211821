' Presents vacation balance records as a COM-visible ISAFObject by wrapping a generic data object
' that the connection supplies. Almost every interface member forwards to mData. The class itself
' sets the field layout, the storage and read queries, a fixed index description, the class ID,
' error capture and writes through dotted field names. SAFConnect must be assigned before anything
' else, because that setter creates mData and builds its fields. Until then, every member that
' touches mData has no object to work on, and Execute also reads mSAFConnect.Parent.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients reach this
''' class only through ISAFObject members, and the ProgId lets them create it by name.
''' </summary>
<ComVisible(True)>  _
<ProgId("ERPersonVBalance_NET.ERPersonVBalance")>  _
<ComDefaultInterface(GetType(ISAFObject))>  _
<ClassInterface(ClassInterfaceType.None)>  _
Public Class ERPersonVBalance
    Implements ISAFObject

    ''' <summary>
    ''' Connection assigned through the SAFConnect property; it supplies the inner data object and
    ''' the factory for new parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object holding records, fields and queries; it is created once, on the first
    ''' SAFConnect assignment, and its Parent is this wrapper.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; mData gets this wrapper as its parent, not
    ''' this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text captured by IsValid. It stays empty until a validation fails and is returned
    ''' by Attributes(SAFObjectAttributeErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' params is ByRef, so when the caller passes nothing, the parameter set created here is handed
    ''' back to the caller after the call.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        Dim vFind As String
        If params Is Nothing Then
            params = mSAFConnect.Parent.NewISAFParams
            ' pID is recorded under "ID" only when it is nonzero; with pID = 0 the new parameter
            ' set goes on empty.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        vFind = name
        ' The inner Execute always receives 0 as its ID argument, so a caller's pID reaches it
        ' only inside params, and only when params was Nothing.
        ISAFObject_Execute = mData.Execute(name, params, 0)
    End Function
    ''' <summary>
    ''' Clears and rebuilds the whole field list, so the order of the Add calls is the field order.
    ''' It runs only from the SAFConnect setter, right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim vNewField As ISAFField
        With mData.Fields
            .Clear()
            vNewField = .NewField
            With vNewField
                ' ID is the auto-incrementing system primary key; the Indexes attribute also
                ' reports it as the clustered key.
                .Name = "ID"
                .FType = SAFDataType.saLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                ' The vacation amounts, method, explanation and begin date are flagged as user
                ' data, unlike the system ID, flags and foreign keys.
                .Name = "VACATIONRESERVE"
                .FType = SAFDataType.saNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "VACATIONBALANCE"
                .FType = SAFDataType.saNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "TARIFFVACATION"
                .FType = SAFDataType.saNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "METHOD"
                .FType = SAFDataType.saString
                .Size = 127

                ' METHOD is the only field marked required, and its size is limited to 127.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "EXPLANATION"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "BEGINDATE"
                .FType = SAFDataType.saDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "ADDVACATIONBALANCE"
                .FType = SAFDataType.saNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "ADDVACATION"
                .FType = SAFDataType.saNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "IDWRPERSON"
                .FType = SAFDataType.saLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                ' IDWRPERSON and IDWRPAYHOLDBACK are foreign keys. The
                ' duplicate-allowing index permits many balances per person or holdback.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "IDWRPAYHOLDBACK"
                .FType = SAFDataType.saLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "WRPERSON"
                ' Each link field stores no value of its own. Its link property pairs the target's
                ' ID with this record's key field, and that pairing fills the ID=<?> query, so
                ' WRPERSON follows IDWRPERSON.
                .FType = SAFDataType.saLink
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "WRPAYHOLDBACK"
                .FType = SAFDataType.saLink
                ' Same pattern as WRPERSON: a forward link whose ID comes from IDWRPAYHOLDBACK.
                .LinkObject = "WRPAYHOLDBACK"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYHOLDBACK"
                End With
            End With
            .Add(vNewField)
            vNewField = .NewField
            With vNewField
                .Name = "ERPERSON"
                .FType = SAFDataType.saLink
                ' This second link reuses IDWRPERSON to reach ERPERSON and is marked retrieve-only.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(vNewField)
        End With
        ' The storage query and the default query name different tables. The storage query
        ' points at WRPersonVBalance, while reads use ERPERSONVBALANCE.
        mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = "SELECT * FROM WRPersonVBalance"
        mData.Query = "SELECT * FROM ERPERSONVBALANCE"
    End Sub
    ''' <summary>
    ''' Fixed type name for this object, independent of mData.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "ERPersonVBalance"
        End Get
    End Property
    ''' <summary>
    ''' Record-level operations from here on pass straight to mData, and their Boolean results come
    ''' unchanged from it.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function
    ''' <summary>
    ''' The offset and optional start position go to mData as given.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property
    ''' <summary>
    ''' The three query flags are passed through in the same order and with the same defaults the
    ''' interface declares.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' rows = -1 is the default handed through to mData; start, fields and includeBookmarks pass on
    ''' untouched.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Reads go straight to mData, including dotted names; only the setter splits names itself.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string objects are assigned by reference with the default setter, even when the
            ' name contains a dot. Strings and value types take one of the two paths below.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The sub-property flag is raised before a write through a dotted name into a
                ' linked object.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                ' The name is split at its first dot only. For "WRPERSON.ID" the dot is at 9, Left
                ' gives "WRPERSON" and Mid gives "ID". With "A.B.C" the remainder "B.C" goes whole
                ' to the sub-object.
                Dim vPos As Integer = InStr(1, pIndex, ".")
                Dim vSubObject As ISAFObject = mData.Field(Left(pIndex, vPos - 1))
                vSubObject.Field(Mid(pIndex, vPos + 1)) = Value
            Else
                ' Plain value write for names without a dot.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Order, Filter and Query are stored only on mData; changing Query here replaces the read
    ''' query set in InitFields.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' The result equals mData.IsValid. When it is false the current error text is copied, and a
    ''' later successful check does not clear that copy, so it keeps the text from the last failure.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                ' The error text is copied here so it can still be read through
                ' Attributes(SAFObjectAttributeErrorDescription) after mData changes.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                ISAFObject_IsValid = False
            ElseIf mData.EOF Then
                ISAFObject_IsValid = True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Bookmark values are opaque to this class and pass both ways unchanged.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    ''' <summary>
    ''' Five attributes are answered here instead of by mData. All other indexes fall through to
    ''' mData.Attributes.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' A new parameter set is built on every read. It names ID as clustered and
                    ' primary, plus two indexes with one field each, matching the non-unique
                    ' foreign keys in InitFields.
                    Dim vParams As ISAFParams = mSAFConnect.Parent.NewISAFParams()
                    ParamsValue(vParams, "Clustered") = "ID"
                    ParamsValue(vParams, "Primary") = "ID"
                    ParamsValue(vParams, "I_ERPersonVBalance_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    ParamsValue(vParams, "I_ERPersonVBalance_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
                    ISAFObject_Attributes = vParams
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Returns the copy saved by IsValid, not mData's current error text.
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.saLocalQuery
                    ' saLocalQuery and saUseCursor always read as False here, even after the
                    ' setter has passed a different value to mData.
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saUseCursor
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ' Fixed class ID reported for this type.
                    ISAFObject_Attributes = 3097
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string objects go by reference, everything else
            ' through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    ''' <summary>
    ''' A later assignment replaces the stored connection, but mData keeps the connection it was
    ''' given when it was created.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                ' The inner object gets its parent and connection before InitFields builds its
                ' fields, so all three steps run together, only once.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Kept only on this wrapper; nothing here passes it on to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
