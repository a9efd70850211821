' Defines a COM-visible ISAFObject whose schema is the EPPERSONVYEAR table, and forwards almost
' every interface member to an inner implementation object taken from the connection. The
' SAFConnect setter must run first: it creates that inner object, makes this instance its parent,
' and builds the column list and base query through InitFields. Until then mData is Nothing and
' every delegating member fails. Only a few members add logic of their own: the Field setter
' resolves dotted link paths, IsValid keeps the failure text, Attributes answers index layout and
' two flags locally, and Execute builds a parameter set when none is given.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, and ComDefaultInterface
''' makes ISAFObject the default, so COM clients reach this object only through ISAFObject members.
''' </summary>
<ProgId("EPPersonVYear_NET.EPPersonVYear"), _
ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), _
ClassInterface(ClassInterfaceType.None), _
ComVisible(True)> _
Public Class EPPersonVYear
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Held from the SAFConnect setter; Attributes and Execute also use its Parent to create new
    ''' parameter sets, so both need it assigned first.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Created once, on the first SAFConnect assignment, and never replaced; every forwarding
    ''' member dereferences it.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned here; the inner object's Parent is set to this instance, not to
    ''' this value.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Starts empty and is written only by IsValid when a check fails.
    ''' </summary>
    Private mErrorDescription As String

    Public Sub New()
        mErrorDescription = ""
    End Sub

    ''' <summary>
    ''' Clears the inner field collection and rebuilds it, so the columns end up in exactly the
    ''' order they are added below. It is called only from the SAFConnect setter while mData is
    ''' still unset, so it runs once per instance.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim field As ISAFField

        fields = mData.Fields
        fields.Clear()

        ' ID is the auto-incremented primary key that the index list in Attributes refers to.
        field = fields.newField
        With field
            .Name = "ID"
            .FType = SAFDataType.dtLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = IndexTypeEnum.IndexPrimary
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.dtInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "YEARNUM"
            .FType = SAFDataType.dtLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONTYPE"
            .FType = SAFDataType.dtChar
            ' Size is set only for the char column, fixing VACATIONTYPE at one character.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "VACATIONDAYS"
            .FType = SAFDataType.dtDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "TVACATIONDAYS"
            .FType = SAFDataType.dtDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "EXPIREDDAYS"
            .FType = SAFDataType.dtDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ENDPERIOD"
            .FType = SAFDataType.dtDate
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ENDDATE"
            .FType = SAFDataType.dtDate
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "DAYCOUNT"
            .FType = SAFDataType.dtDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "BEGINPERIOD"
            .FType = SAFDataType.dtDate
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "BEGINDATE"
            .FType = SAFDataType.dtDate
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(field)

        ' IDEPPERSON, IDWRPERSON and IDSAFUSER are the foreign key columns that the link
        ' fields below resolve through.
        field = fields.newField
        With field
            .Name = "IDEPPERSON"
            .FType = SAFDataType.dtLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDWRPERSON"
            .FType = SAFDataType.dtLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.dtLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(field)

        ' Each link field pairs the target's ID (LinkProperty.Name) with this record's column
        ' named in LinkProperty.Value, matched through the query "ID=<?>"; here the target ID is
        ' matched against IDEPPERSON.
        field = fields.newField
        With field
            .Name = "EPPERSON"
            .FType = SAFDataType.dtLink
            .LinkObject = "EPPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEPPERSON"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "WRPERSON"
            .FType = SAFDataType.dtLink
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        fields.Add(field)

        ' ERPERSON is retrieve-only and keys on IDWRPERSON, the same column as the WRPERSON link.
        field = fields.newField
        With field
            .Name = "ERPERSON"
            .FType = SAFDataType.dtLink
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
            .LinkObject = "ERPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "SAFUSER"
            .FType = SAFDataType.dtLink
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(field)

        ' The base query is set only after every field has been added, and it selects all columns
        ' of EPPERSONVYEAR.
        mData.Query = "SELECT * FROM EPPERSONVYEAR"

    End Sub

    Private ReadOnly Property mISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            mISAFObject_SAFType = "EPPersonVYear"
        End Get
    End Property

    ''' <summary>
    ''' No setup happens here; the inner object and its fields already exist from the SAFConnect
    ''' setter.
    ''' </summary>
    Private Function mISAFObject_Init() As Boolean Implements ISAFObject.Init
        mISAFObject_Init = mData.Init()
    End Function

    Private Function mISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        mISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function mISAFObject_Update() As Boolean Implements ISAFObject.Update
        mISAFObject_Update = mData.Update()
    End Function

    Private Function mISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        mISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function mISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        mISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' The optional start value is passed through unchanged, Nothing included.
    ''' </summary>
    Private Function mISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        mISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function mISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        mISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function mISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        mISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function mISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        mISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function mISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        mISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property mISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            mISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (member query on, not deep, not local) are passed to the inner object as
    ''' written.
    ''' </summary>
    Private Function mISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        mISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function mISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        mISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function mISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        mISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property mISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            mISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function mISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        mISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property mISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            mISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter forwards any name, dotted or not, straight to the inner object; only the setter
    ''' splits dotted names.
    ''' </summary>
    Private Property mISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            mISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned through the ordinary property setter.
            ' Strings and value types go through the dotted-path branch or let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".") > 0 Then
                    ' The SAFObjectAttributeSubPropertyAccess attribute is set on this object before the linked field is
                    ' written, and is not reset afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                    ' Only the first dot splits the name. For "EPPERSON.NAME", pos is 9, so Left
                    ' gives "EPPERSON" and Mid from 10 gives "NAME". Any further dots stay in the
                    ' name handed to the linked object.
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    ' The named field's value must be an ISAFObject, such as a link field;
                    ' otherwise CType throws InvalidCastException.
                    With CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                        .Field(Mid(pIndex, pos + 1)) = value
                    End With
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property mISAFObject_Order() As String Implements ISAFObject.Order
        Get
            mISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property mISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            mISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property mISAFObject_Query() As String Implements ISAFObject.Query
        Get
            mISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property mISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            mISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property mISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            mISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' On a passing check the result is True whether or not the inner object is at EOF. On failure
    ''' the inner error text is copied before False is returned.
    ''' </summary>
    Private ReadOnly Property mISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim b As Boolean
            b = mData.IsValid
            ' The description is captured only on failure, so after a later passing check the
            ' SAFObjectAttributeErrorDescription attribute still returns the last failure text.
            If b = False Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
                Return False
            Else
                If mData.EOF Then Return True
            End If
            mISAFObject_IsValid = b
        End Get
    End Property

    Private Property mISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            mISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers four indexes itself and forwards all others. The setter forwards every
    ''' index, so setting ErrorDescription, isTransient or isUseFieldsCollection does not change
    ''' what this getter returns for them.
    ''' </summary>
    Private Property mISAFObject_Attributes(ByVal Index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case CInt(Index)
                ' The index names here match the IndexNonUnique flags on IDEPPERSON and IDWRPERSON in
                ' InitFields. ID is both the clustered and the primary key.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' A new parameter set is built on each read, so callers never share or alter a
                    ' stored index description.
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ' Each non-unique index gets one entry, Field_1, naming its single column.
                    ParamsValue(params, "I_EPPersonVYear_IDEPPERSON", "Field_1") = "IDEPPERSON"
                    ParamsValue(params, "I_EPPersonVYear_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    mISAFObject_Attributes = params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Returns the text kept by IsValid, not the inner object's own attribute.
                    mISAFObject_Attributes = mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.isTransient
                    mISAFObject_Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.isUseFieldsCollection
                    mISAFObject_Attributes = False
                Case Else
                    mISAFObject_Attributes = mData.Attributes(Index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string objects use the property setter, strings
            ' and value types use let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(Index) = value
            Else
                mData.let_Attributes(Index, value)
            End If
        End Set
    End Property

    Private Property mISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            mISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The setter always stores the new connection, but the inner object is created and the fields
    ''' are built only when mData is Nothing. A later assignment therefore leaves mData tied to the
    ''' connection it was first given and does not rebuild the fields.
    ''' </summary>
    Private Property mISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            mISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are set on the inner object before InitFields touches its
                ' Fields collection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property mISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            mISAFObject_Parent = mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

    ''' <summary>
    ''' When the caller passes no params, a new set is created and, if pID is nonzero, stored under
    ''' "ID"/"1". Because params is ByRef, the caller gets back the created set. When params is
    ''' supplied, pID is ignored. For example, Execute("X", , 42) sends a set holding ID/1 = 42.
    ''' </summary>
    Private Function mISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The third argument is always 0, so pID reaches the inner object only through the params
        ' entry.
        mISAFObject_Execute = mData.Execute(name, params, 0)
    End Function

End Class
