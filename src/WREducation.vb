' Wraps an inner framework object, created from the connection, as a COM-visible business object
' for an education table. Most interface members forward directly to that inner object, and a few
' add rules specific to this table. Setting SAFConnect must come first, because it creates the
' inner object once and defines its columns and base query through InitFields, and every other
' member uses that object. Update fills DXCode, stamps TS, clears a flag bit and rejects duplicate
' unique values before saving, and IsValid then reports either the inner object's error or a
' missing Code. Execute sends "AggregateRecords" to the local merge-and-audit routine and passes
' every other command to the inner object.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions

<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<ProgId("WREducation_NET.WREducation")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class WREducation
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection given through SAFConnect, used for translation, new parameter sets, audit checks,
    ''' logging and user options.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that does the real data work; it is created on the first SAFConnect assignment,
    ''' with its Parent set to this wrapper.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Message from the last failed IsValid check, returned by
    ''' Attributes(SAFObjectAttributeErrorDescription); nothing here clears it when a later check
    ''' succeeds.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' The checks run in order: an invalid inner object fails first and its own error text is
    ''' copied out, an empty recordset passes, and only then is the current record's Code tested.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
                Return False
            End If
            ' At EOF there is no current record whose Code could be checked, so the object counts
            ' as valid.
            If mData.EOF Then
                Return True
            End If
            ' A null and an empty Code both fail; with Option Compare Text the comparison with ""
            ' is case-insensitive, which makes no difference for an empty string.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field label followed by the translated rule text,
                ' both asked for in the current and the default language.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFTypeLibNET.SAFLanguageEnum.SAFLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.SAFLanguageDefault) & _
                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.SAFLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.SAFLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each entry under "ID" in the parameters names a record to merge through AggrRec, and the
    ''' result is True if at least one merge returned True; with no nonzero ID, or no successful
    ''' merge, Res is never assigned and Nothing is returned.
    ''' </summary>
    Public Function AggregateRecords(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        Dim Res As Object
        Dim ID As Integer
        Dim pParam As SAFParamsTypeLib.ISAFParams
        Dim rs As SAFTypeLibNET.ISAFObject


        For Each pParam In SAFServFunctions.ParamsObject(pParams, "ID")
            ' ParamsValue with an empty key reads the entry's own value, so an entry holding 5
            ' gives ID = 5.
            ID = CInt(SAFServFunctions.ParamsValue(pParam, ""))
            ' An integer used as a condition is True for any nonzero value, so zero IDs are
            ' skipped.
            If ID Then
                If SAFServFunctions.AggrRec(mData, ID, pParams) Then
                    Res = True
                End If
            End If
        Next pParam
        ' The log entry is written only when the audit setting for this type returns the aggregate
        ' activity itself.
        If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, SAFTypeLibNET.LogActivityEnum.LogActivityAggregate) = SAFTypeLibNET.LogActivityEnum.LogActivityAggregate Then
            ' Val turns the TargetID text into a number before CInt, so a non-numeric value
            ' becomes 0 and the query looks for ID=0.
            rs = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & _
                " WHERE ID=" & CInt(Val(CStr(SAFServFunctions.ParamsValue(pParams, "TargetID")))), "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFRecordSetReadOnly)
            ' The update is logged against TargetID with that record's code, and only when the
            ' target row exists.
            If Not rs.EOF Then _
                mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.LogActionUpdate, _
                                    Me.SAFType, CInt(SAFServFunctions.ParamsValue(pParams, "TargetID")), Me.SAFType & " Aggregated/Updated", CStr(rs.Field("code")), 0)
            rs = Nothing
        End If
        AggregateRecords = Res

    End Function

    ''' <summary>
    ''' When no parameters are passed, a new set is built; a nonzero pID is stored as entry "1"
    ''' under "ID", so Execute("AggregateRecords", , 5) reaches AggregateRecords with one entry
    ''' whose value is 5.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes this match case-insensitive, so "aggregaterecords" is also
        ' sent to the local routine.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Any other command name goes unchanged to the inner object.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Defines the table's columns. The clustered ID and the unique DXCODE and CODE indexes must
    ''' match the index names returned for SAFObjectAttributeIndexes.
    ''' </summary>
    Private Sub InitFields()
        Dim NewFld As SAFTypeLibNET.ISAFField
        With mData.Fields
            ' Clearing first leaves the list holding exactly the seven columns defined below, in
            ' this order.
            .Clear()
            NewFld = .newField
            With NewFld
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.safInteger
                ' ID is auto-incremented and marked as a system column, so user code is not
                ' expected to set it.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.IndexPrimary
            End With
            .Add(NewFld)

            NewFld = .newField
            With NewFld
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFSmallInt
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(NewFld)

            NewFld = .newField
            With NewFld
                .Name = "RECORD_STATE"
                .FType = SAFTypeLibNET.SAFDataType.safString
                ' RECORD_STATE holds a single character.
                .Size = 1
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(NewFld)

            NewFld = .newField
            With NewFld
                .Name = "TS"
                .FType = SAFTypeLibNET.SAFDataType.safDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(NewFld)

            NewFld = .newField
            With NewFld
                .Name = "NAME"
                .FType = SAFTypeLibNET.SAFDataType.safString
                ' NAME, DXCODE and CODE are all required strings of up to 127 characters; only
                ' DXCODE and CODE also get unique indexes.
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(NewFld)
            NewFld = .newField
            With NewFld
                .Name = "DXCODE"
                .FType = SAFTypeLibNET.SAFDataType.safString
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.IndexUnique
            End With
            .Add(NewFld)
            NewFld = .newField
            With NewFld
                .Name = "CODE"
                .FType = SAFTypeLibNET.SAFDataType.safString
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.IndexUnique
            End With
            .Add(NewFld)
        End With

        ' The base query reads every column of the table; Order and Filter then act on this query
        ' through the inner object.
        mData.Query = "SELECT * FROM WREDUCATION"
    End Sub

    Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' The type name is also the table name used in AggregateRecords' lookup and in its log
            ' entries.
            SAFType = "WREducation"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function
    ''' <summary>
    ''' DXCode is filled and the row stamped before the uniqueness check, so those values are part
    ''' of what CheckUniqueFields compares.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim ErrDescr As String
        ' A missing DXCode is generated; an existing one is overwritten with Code only when the
        ' user option is set.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        ' TS is set to the local clock time on every save.
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears only bit 256: for 257, 257 Xor 256 is 1 and 257 And 1 is 1,
        ' while a value without that bit is left unchanged.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ErrDescr = SAFServFunctions.CheckUniqueFields(mData)
        ' On a duplicate the pending edit is discarded and the inner object is marked invalid with
        ' the message, which IsValid then reads back and copies into mErrorDescription.
        If ErrDescr <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = ErrDescr
            Return False
        End If
        ' Only when every unique field is free does the inner object save the row.
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal pValue As Object)
            ' Object values other than strings go through the reference assignment; strings and
            ' plain values use let_Field below.
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Field(pIndex) = pValue
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Sub-property access is switched on before the linked field is read.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim x As SAFTypeLibNET.ISAFObject
                x = CType(mData.Field(Left(pIndex, pos - 1)), SAFTypeLibNET.ISAFObject)
                ' Only the first dot is split here, so "A.B.C" hands "B.C" to the linked object's
                ' own Field setter.
                x.Field(Mid$(pIndex, pos + 1)) = pValue
            Else
                mData.let_Field(pIndex, pValue)
            End If
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property
    Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim Params As SAFParamsTypeLib.ISAFParams
            Select Case index
                ' These index names and columns must agree with the IndexType values set in
                ' InitFields: ID is both clustered and primary, and DXCODE and CODE each have a
                ' one-column unique index.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    Params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(Params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(Params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(Params, "U_WREducation_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(Params, "U_WREducation_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(Params, "U_WREducation_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(Params, "U_WREducation_CODE", "Field_1") = "CODE"
                    Return Params
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' A 3-by-3 array, one row per referencing type: the type name, its column that
                    ' holds this record's ID, and a Boolean that is True for the first two rows
                    ' and False for the third.
                    Dim Refs(2, 2) As Object
                    Refs(0, 0) = "WRPersonEducation"
                    Refs(0, 1) = "IDWREDUCATION"
                    Refs(0, 2) = True

                    Refs(1, 0) = "WRPerson"
                    Refs(1, 1) = "IDWREDUCATION"
                    Refs(1, 2) = True

                    Refs(2, 0) = "EPPersonRow"
                    Refs(2, 1) = "IDWREDUCATION"
                    Refs(2, 2) = False

                    Return Refs
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Both deletability attributes answer False here, not the inner object's values.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sattrDeletable
                    Return False
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sattrUndeletable
                    Return False
                ' The class ID is returned as a fixed value, not read from the inner object.
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    Return 3151
                Case Else
                    ' Every attribute not handled above comes from the inner object unchanged.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal pValue As Object)
            ' Object values other than strings use the reference assignment, and all others use
            ' let_Attributes, the same split as in the Field setter.
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Attributes(index) = pValue
            Else
                mData.let_Attributes(index, pValue)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal pSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' A later assignment replaces the stored connection but keeps the inner object created
            ' with the first one.
            mSAFConnect = pSAFConnect
            ' The inner object and its column layout are created only once, so SAFConnect has to
            ' be set before any member that reads mData.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal pParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            ' The parent is only stored and handed back; it is not passed to the inner object,
            ' whose Parent stays this wrapper.
            mParent = pParent
        End Set
    End Property
End Class
