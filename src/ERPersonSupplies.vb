' Wraps a framework data object as a COM-visible record class and describes its record layout for
' the table ERPERSONSUPPLIES. Setting the SAFConnect property must come first: on its first
' assignment it asks the connection for an inner data object, points that object back at this
' wrapper and builds the field list and base query. After that, navigation, editing, querying and
' field access are mostly handed straight to the inner object. The Attributes getter answers a few
' requests itself, such as index layout, child objects, class ID and the last validation error,
' and passes every other request on. The Field setter also accepts dotted names that reach through
' link fields.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' COM clients see ISAFObject as the default interface, and no class interface is generated. All
''' implementing members are Private, so callers reach them only through that interface.
''' </summary>
<System.Runtime.InteropServices.ProgId("ERPersonSupplies_NET.ERPersonSupplies")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class ERPersonSupplies
    Implements ISAFObject


#Region " Class Members "

    ''' <summary>
    ''' The connection supplied through the SAFConnect property. Execute and the Indexes attribute
    ''' call its Parent to create parameter collections, so both depend on it being set.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that holds the records, cursor and field list; nearly every member here
    ''' forwards to it. It is Nothing until SAFConnect is first assigned, so any member that touches
    ''' it needs that assignment to have happened.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' The owner stored and returned by the Parent property; no other member of this class reads
    ''' it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts empty, so the ErrorDescription attribute returns an empty string until IsValid has
    ''' failed at least once.
    ''' </summary>
    Private mErrorDescription As String = ""

#End Region


#Region " ISAFObject Methods "

    ''' <summary>
    ''' Hands a named command to the inner object. A fresh parameter collection is built only when
    ''' params is Nothing, and then a nonzero pID is written as value "ID" in section "1". For
    ''' example, pID 42 with no params sends a collection holding ID=42, while the inner call's own
    ''' ID argument is always 0. Because params is ByRef, a caller that passed a Nothing variable
    ''' gets the new collection back in it.
    ''' </summary>
    Private Function Func(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Dim s As String
        s = name
        Return mData.Execute(name, params, 0)
    End Function

#End Region


#Region " Private Methods "

    ''' <summary>
    ''' Builds the record layout in the order system columns, user columns, foreign-key columns,
    ''' link fields, then sets the base query. Each field follows the same cycle of newField,
    ''' setting properties inside With, then Add. A field joins the list only at Add, so a field
    ''' configured but not added would not exist.
    ''' </summary>
    Private Sub InitFields()

        Dim f As ISAFField
        Dim fields As ISAFFields
        fields = mData.Fields
        ' Clearing first means the list ends up holding exactly the columns added below, whatever
        ' the inner object held before.
        fields.Clear()

        f = fields.newField
        With f
            .Name = "ID"
            .FType = SAFDataType.ATPostgreLong
            ' ID is an auto-increment system column; its value comes from the data
            ' layer.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.IndexPrimary
        End With
        fields.Add(f)

        ' Like ID, SYS_FLAGS is marked System rather than UserData. Every column from YEARNUM
        ' through BASICCOST is marked UserData instead.
        f = fields.newField
        With f
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFSmallInt
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        fields.Add(f)


        f = fields.newField
        With f
            .Name = "YEARNUM"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)

        ' Among the user columns only TYPE, RECEIVEDOCNO and DELIVERYDOCNO are marked Required,
        ' and each is a VarChar capped at 127.
        f = fields.newField
        With f
            .Name = "TYPE"
            .FType = SAFDataType.ATVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        f = fields.newField
        With f
            .Name = "RECEIVEDOCNO"
            .FType = SAFDataType.ATVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        f = fields.newField
        With f
            .Name = "RECEIVEDATE"
            .FType = SAFDataType.ATDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        ' IQUANTITY and FQUANTITY use Decimal, while the two money columns, DEPRECIATEDCOST and
        ' BASICCOST, use Currency.
        f = fields.newField
        With f
            .Name = "IQUANTITY"
            .FType = SAFDataType.ATDecimal
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        f = fields.newField
        With f
            .Name = "FQUANTITY"
            .FType = SAFDataType.ATDecimal
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        ' FILELINK, at 255, is the widest sized text column; the two description columns below set
        ' no Size at all.
        f = fields.newField
        With f
            .Name = "FILELINK"
            .FType = SAFDataType.ATVarChar
            .Size = 255
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        f = fields.newField
        With f
            .Name = "ENDDATE"
            .FType = SAFDataType.ATDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        ' DESCRIPTION2 and DESCRIPTION are LongVarChar, so they carry no length limit here.
        f = fields.newField
        With f
            .Name = "DESCRIPTION2"
            .FType = SAFDataType.ATLongVarChar
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        f = fields.newField
        With f
            .Name = "DESCRIPTION"
            .FType = SAFDataType.ATLongVarChar
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)


        f = fields.newField
        With f
            .Name = "DEPRECIATEDCOST"
            .FType = SAFDataType.ATCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "DELIVERYDOCNO"
            .FType = SAFDataType.ATVarChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "DAYCOUNT"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "BEGINDATE"
            .FType = SAFDataType.ATDateTime
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "BASICCOST"
            .FType = SAFDataType.ATCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(f)

        ' IDWRPERSON is read by two link fields below, WRPERSON and ERPERSON.
        f = fields.newField
        With f
            .Name = "IDWRPERSON"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            ' Like this column, every ID* column below is marked both System and ForeignKey.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            ' This non-unique index type matches the "I_ERPersonSupplies_IDWRPERSON" entry returned
            ' for SAFObjectAttributeIndexes.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.IndexNonUnique
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "IDRECEIVER"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "IDDELIVERER"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "IDSENDERSTORE"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "IDRECEIVERSTORE"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            ' This non-unique index type matches the "I_ERPersonSupplies_IDGRARTICLE" entry returned
            ' for SAFObjectAttributeIndexes.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.IndexNonUnique
        End With
        fields.Add(f)

        f = fields.newField
        With f
            .Name = "IDSAFFILE"
            .FType = SAFDataType.ATPostgreLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(f)


        ' Each link field is a forward link with LinkQuery "ID=<?>" and a LinkProperty named ID.
        ' Its Value names the local foreign-key column, here IDWRPERSON, which ties the linked
        ' WRPERSON object to that column's value. These link fields set no System or UserData
        ' attributes.
        f = fields.newField
        With f
            .Name = "WRPERSON"
            .FType = SAFDataType.ATLink
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With

        fields.Add(f)


        ' RECEIVER and DELIVERER both target EREMPLOYEE but read separate columns, IDRECEIVER and
        ' IDDELIVERER, so the two can point at different employees.
        f = fields.newField
        With f
            .Name = "RECEIVER"
            .FType = SAFDataType.ATLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVER"
            End With
        End With

        fields.Add(f)


        f = fields.newField
        With f
            .Name = "DELIVERER"
            .FType = SAFDataType.ATLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDELIVERER"
            End With
        End With

        fields.Add(f)


        ' SENDERSTORE and RECEIVERSTORE both target DRSTORE through their own columns, in the same
        ' way as the two employee links.
        f = fields.newField
        With f
            .Name = "SENDERSTORE"
            .FType = SAFDataType.ATLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERSTORE"
            End With
        End With

        fields.Add(f)


        f = fields.newField
        With f
            .Name = "RECEIVERSTORE"
            .FType = SAFDataType.ATLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDRECEIVERSTORE"
            End With
        End With

        fields.Add(f)

        f = fields.newField
        With f
            .Name = "GRARTICLE"
            .FType = SAFDataType.ATLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With

        fields.Add(f)


        f = fields.newField
        With f
            ' ERPERSON reads the same IDWRPERSON column as WRPERSON, so both links always point at
            ' the same ID. As the second link over that column it is marked RetrieveOnly.
            .Name = "ERPERSON"
            .FType = SAFDataType.ATLink
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
            .LinkObject = "ERPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With

        fields.Add(f)

        ' SAFFILE, like the other link fields, is what a dotted name in the Field setter reaches
        ' through. For example, "SAFFILE.X" reads this field as an object and sets X on it.
        f = fields.newField
        With f
            .Name = "SAFFILE"
            .FType = SAFDataType.ATLink
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With

        fields.Add(f)


        ' Set after all fields are added. It selects every column of ERPERSONSUPPLIES, and the
        ' Query property can replace it later.
        mData.Query = "SELECT * FROM ERPERSONSUPPLIES"

    End Sub

#End Region


#Region " ISAFObject Properties "

    ''' <summary>
    ''' Returns a fixed type name regardless of the data loaded.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "ERPersonSupplies"
        End Get
    End Property

    ''' <summary>
    ''' By the time callers reach Init, the SAFConnect setter has already built the fields, so the
    ''' inner object initialises with the layout defined above.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' The inner object's success flag is returned unchanged. The same holds for Update,
    ''' CancelUpdate and Delete below.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim result As Boolean
        result = mData.AddNew()
        Return result
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim result As Boolean
        result = mData.Update()
        Return result
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Move and the record navigation members below keep no cursor of their own; position, BOF and
    ''' EOF all live in the inner object.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags pass through unchanged, with the same defaults the interface declares.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' The defaults, rows -1 and bookmarks included, are handed to the inner object as is.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go straight to the inner object. Writes take one of three paths depending on
    ''' the value's type and on whether the name contains a dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings are stored under the name as given, even when the
            ' name contains a dot.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' For a dotted name, everything before the first dot names a field on this record
                ' and the rest is set on that field's object. For example, "RECEIVER.NAME" has its
                ' dot at position 9, giving "RECEIVER" and "NAME".
                If InStr(1, pIndex, ".") > 0 Then
                    ' SAFObjectAttributeSubPropertyAccess is set before the link field is read and
                    ' stays set after this call.
                    mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess) = True
                    Dim p As Integer
                    p = InStr(1, pIndex, ".")
                    Dim obj As ISAFObject
                    ' The part before the dot must name a link field whose value is an ISAFObject,
                    ' since it is assigned to obj and then written through obj.Field. The
                    ' remainder may still contain dots and is left to that object's own setter.
                    obj = mData.Field(Left(pIndex, p - 1))
                    obj.Field(Mid(pIndex, p + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are stored only on the inner object. Setting Query replaces the base
    ''' query set in InitFields.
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

    ''' <summary>
    ''' BOF and EOF report the inner object's cursor state directly.
    ''' </summary>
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

    ''' <summary>
    ''' On failure, the data framework's error text is copied so that SAFObjectAttributeErrorDescription can
    ''' return it. It is never cleared on success, so it keeps the text of the last failure.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim result As Boolean
            result = mData.IsValid
            If Not result Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return result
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

    ''' <summary>
    ''' A handful of attribute requests are answered here; every other index falls through to the
    ''' inner object's Attributes.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' The index names and columns here must agree with the IndexType settings in
                ' InitFields: ID is clustered and primary, IDWRPERSON and IDGRARTICLE non-unique.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_ERPersonSupplies_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    SAFServFunctions.ParamsValue(params, "I_ERPersonSupplies_IDGRARTICLE", "Field_1") = "IDGRARTICLE"

                    Return params

                ' A 1-by-3 array holding a single child entry: the object type EPPersonRow, the
                ' column IDERPERSONSUPPLIES, and the flag False.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    Dim children(,) As Object = New Object(0, 2) {}
                    children(0, 0) = "EPPersonRow" : children(0, 1) = "IDERPERSONSUPPLIES" : children(0, 2) = False
                    Return children

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Both of these attributes read as False here, whatever the inner object holds.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.OBJATTR_FILLINHERITANCE
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.OBJATTR_MODIFIED
                    Return False
                ' The class ID is a fixed value and does not come from the inner object.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    Return 1038
            End Select

            Return mData.Attributes(index)

        End Get
        Set(ByVal Value As Object)
            ' Both branches store the value on the inner object, so any attribute set lands there.
            ' Reads of the attributes overridden above still return this class's own values, so
            ' setting ErrorDescription, for instance, does not change what the getter returns.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is kept on the inner object only.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this property is the required first step, because it creates and configures the
    ''' inner object.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment builds the inner object. Later assignments replace
            ' mSAFConnect, but the inner object keeps the connection it was given first, and the
            ' fields are not rebuilt.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The parent and connection are set on the inner object before InitFields runs, so
                ' the layout is built on an object that is already wired to this wrapper and its
                ' connection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parent is stored on this wrapper only and is not passed to the inner object, whose own
    ''' parent stays this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
