' Wraps a data-layer object for the ERWORK register and exposes it through the ISAFObject
' interface as a COM-visible class. Assigning SAFConnect creates that inner object, makes this
' class its parent and defines its columns and query; until then any member that touches mData
' fails on Nothing. Most members forward to the inner object, but Update stamps DXCode, TS and
' SYS_FLAGS and checks unique fields before saving, IsValid checks the current record's Code, and
' Execute handles AggregateRecords here and passes other commands on. Option Compare Text makes
' the string comparisons here case-insensitive, including the Select Case on command names.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports SAFServFunctions = Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
System.Runtime.InteropServices.ProgId("ERWork_NET.ERWork"),
System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)),
System.Runtime.InteropServices.ComVisible(True)>
Public Class ERWork
    Implements ISAFObject
    ''' <summary>
    ''' Connection supplied by the host; its Parent provides translation, new parameter sets and
    ''' register objects, and it also answers audit and user-option queries and writes log entries.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner data-layer object that holds the records and does the real work; it is created once in
    ''' the SAFConnect setter and is Nothing before that.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property; the inner object's parent is this instance, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation message; IsValid overwrites it only on failure, so an older message stays
    ''' readable after a later check passes.
    ''' </summary>
    Private mErrorDescription As String = ""
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The data layer's own validity is checked first; only if that passes is the current
            ' record's Code examined.
            If mData.IsValid = False Then
                ' The text is copied into mErrorDescription because this object's own SAFObjectAttributeErrorDescription
                ' attribute returns that field, not the data layer's value.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                ISAFObject_IsValid = False
            Else
                ' With no current record there is nothing to check, so the object counts as valid.
                If mData.EOF Then
                    ISAFObject_IsValid = True
                Else
                    If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                        ' The message is the translated field name followed by the translated
                        ' Err_MustHaveAValue text, each obtained from Parent.Translate with the
                        ' current and default language arguments.
                        mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
                        ISAFObject_IsValid = False
                    Else
                        ISAFObject_IsValid = True
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns True when at least one AggrRec call reports success and Nothing otherwise, never
    ''' False; pParams must carry the ID list and a TargetID value.
    ''' </summary>
    Function AggregateRecords(ByRef pParams As ISAFParams) As Object
        AggregateRecords = Nothing
        Dim ID As Integer
        Dim rs As ISAFObject
        ' Each listed record is merged into TargetID; an ID of zero is skipped.
        For Each pParam As ISAFParams In SAFServFunctions.ParamsObject(pParams, "ID")
            ID = CInt(SAFServFunctions.ParamsValue(pParam, ""))
            ' The integer is tested as a Boolean, so any nonzero ID, negatives included, is handed
            ' to AggrRec.
            If ID Then
                If SAFServFunctions.AggrRec(mData, ID, pParams) Then AggregateRecords = True
            End If
        Next pParam
        ' The merge is logged against TargetID only when the audit level for this register is 4.
        If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
            ' The target is found by walking the register, so no value goes into the SQL.
            rs = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
            ' Val reads the leading number of the TargetID text, so "42" and "42 " both give 42
            ' and text with no leading digits gives 0; the expression is evaluated again on every
            ' pass of the loop.
            Do While Not rs.EOF AndAlso CInt(rs.Field("ID")) <> CInt(Val(CStr(SAFServFunctions.ParamsValue(pParams, "TargetID"))))
                rs.NextRec()
            Loop
            ' If the walk reaches EOF, no row has that ID and no log entry is written; otherwise
            ' the found row's code goes into the entry.
            If Not rs.EOF Then mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, ISAFObject_SAFType, SAFServFunctions.ParamsValue(pParams, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", rs.Field("code"), 0)
            rs = Nothing
        End If
    End Function
    ''' <summary>
    ''' Entry point for named commands; params is ByRef, so a parameter set created here is handed
    ''' back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A nonzero pID is stored under ID with index 1, the key whose entries
            ' AggregateRecords iterates; with pID zero the new set stays empty.
            If pID Then SAFServFunctions.ParamsValue(params, "ID", 1) = pID
        End If


        ' Because of Option Compare Text, "aggregaterecords" in any casing runs the local method;
        ' every other name goes to the data layer unchanged.
        Select Case name
            Case "AggregateRecords"
                ISAFObject_Execute = AggregateRecords(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function
    ''' <summary>
    ''' Defines the ten columns of the record, in order, and the query that loads them; Clear runs
    ''' first, so the field list is rebuilt rather than appended to.
    ''' </summary>
    Private Sub InitFields()
        Dim xField As ISAFField
        ' Objeto Field de propiedad ERWork.ID
        With mData.Fields
            .Clear()
            xField = .newField()
            With xField
                .Name = "ID"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                ' ID is the auto-increment primary key, matching the Clustered and Primary entries
                ' returned by the Indexes attribute.
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.SYS_FLAGS
            xField = .newField()
            With xField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.RECORD_STATE
            xField = .newField()
            With xField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.saftString
                ' RECORD_STATE holds a single character.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.TS
            xField = .newField()
            With xField
                .Name = "TS"
                .FType = SAFDataType.saftDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.SERIES
            xField = .newField()
            With xField
                .Name = "SERIES"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.NAME
            xField = .newField()
            With xField
                .Name = "NAME"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.ISCONTRACT
            xField = .newField()
            With xField
                .Name = "ISCONTRACT"
                .FType = SAFDataType.saftBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.DXCODE
            xField = .newField()
            With xField
                .Name = "DXCODE"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                ' DXCODE and CODE each carry a unique index here and a matching U_ERWork_ entry in
                ' the Indexes attribute; Update runs CheckUniqueFields so a clash is caught before
                ' the save.
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.DOCNO
            xField = .newField()
            With xField
                .Name = "DOCNO"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(xField)

            ' Objeto Field de propiedad ERWork.CODE
            xField = .newField()
            With xField
                .Name = "CODE"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(xField)
        End With
        ' The query names the table only; Order and Filter are set separately through their
        ' properties.
        mData.Query = "SELECT * FROM ERWORK"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "ERWork"
        End Get
    End Property

#Region "Interface ISAFObject"

    ''' <summary>
    ''' Init and most members that follow hand their arguments straight to the data layer and return
    ''' its result; Update, Field, Attributes, SAFConnect and Parent add their own handling.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' Prepares the current record before saving: fills or refreshes DXCode, stamps TS, clears one
    ''' flag bit, then refuses the save if a unique field would clash.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim xErr As String
        ' An empty or null DXCode is generated by GetDXCode; an existing one is replaced by Code
        ' only when the GDocument user option UpdateRegisterXML is on.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        Else
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears the 256 bit and keeps the rest: 260 gives 260 Xor 256 = 4, then
        ' 260 And 4 = 4; 4 gives 4 Xor 256 = 260, then 4 And 260 = 4.
        mData.Field("SYS_FLAGS") = (CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' On a duplicate, the pending edit is cancelled, which also discards the DXCode, TS and
        ' SYS_FLAGS values set above. The message is left in the data layer's SAFObjectAttributeErrorDescription attribute
        ' for IsValid to pick up.
        xErr = SAFServFunctions.CheckUniqueFields(mData)
        If xErr <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = xErr
            ISAFObject_Update = False
        Else
            ' Only when no unique field clashes does the data layer write the record.
            ISAFObject_Update = mData.Update
        End If
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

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

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True,
                                        Optional ByVal deep As Boolean = False,
                                        Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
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

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1,
                                        Optional ByVal start As Object = Nothing,
                                        Optional ByVal fields As Object = Nothing,
                                        Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are stored as they are; scalars and strings may instead
            ' address a sub-property through a dotted name.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".") > 0 Then
                    ' The flag is set on the data layer before the linked object is read and is
                    ' not reset afterwards.
                    mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess) = True
                    ' Only the first dot splits the name: "LINK.CODE" gives pos 5, Left 4 = "LINK"
                    ' and Mid from 6 = "CODE"; for "A.B.C" the part "B.C" goes to the object in
                    ' field A, which may split it again.
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    ' The field's value has to be an ISAFObject for the next assignment to work.
                    Dim pObj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    pObj.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Dim m(,) As Object
            Select Case index
                ' Describes the indexes as a parameter set: ID as clustered and primary, and one
                ' unique single-field index each for DXCODE and CODE.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_ERWork_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_ERWork_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_ERWork_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_ERWork_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = params

                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' Two rows of three columns: the dependent type name, the linking field
                    ' IDERWORK and a Boolean flag, True for WRPersonWork and False for
                    ' EPPersonRow.
                    m = New Object(1, 2) {}
                    m(0, 0) = "WRPersonWork" : m(0, 1) = "IDERWORK" : m(0, 2) = True
                    m(1, 0) = "EPPersonRow" : m(1, 1) = "IDERWORK" : m(1, 2) = False
                    ISAFObject_Attributes = m

                ' Returns the message kept by IsValid, not the data layer's own attribute.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ISAFObject_Attributes = mErrorDescription

                ' Both cursor-edge attributes are always reported as False for this type.
                Case ISAFObjectAttributeEnum.EOF_OR_BOF
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.BOF_TO_EOF
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ISAFObject_Attributes = 1066

                ' Any other attribute is answered by the data layer.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Every value goes to the data layer, so a SAFObjectAttributeErrorDescription set here
            ' is not what the getter returns until IsValid copies it across.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' Must be set before any other member is used. The first assignment creates the data
            ' layer from the connection, makes this instance its parent, hands it the connection
            ' and defines its fields; later assignments replace only mSAFConnect, and the data
            ' layer keeps the connection it was first given.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    '----------------------------------------
    'Propiedad Parent.
    '----------------------------------------
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' Returns whatever was last assigned; nothing here sets it on its own.
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
#End Region

End Class
