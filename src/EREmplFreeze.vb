' Keeps employee freeze records as a COM-visible register object that wraps an inner data object
' obtained from the connection and forwards most ISAFObject members to it. Setting SAFConnect
' creates that inner object and builds the field schema and query, so it must happen before any
' other member is used. Update fills DXCode, stamps TS, clears a flag bit and checks unique fields
' before saving; IsValid reports problems through a shared error description. Execute sends
' AggregateRecords to a local merge routine that may write an audit entry and passes every other
' command to the inner object. Option Compare Text makes the string comparisons here
' case-insensitive.
Option Compare Text
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM clients create this class by its ProgId and see only ISAFObject as the default interface,
''' because no class interface is generated.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("EREmplFreeze_NET.EREmplFreeze")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class EREmplFreeze
    Implements ISAFObject
    ''' <summary>
    ''' Stored by the SAFConnect setter, which also creates mData on its first call.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner data object that holds the records and does the real work; it stays Nothing until
    ''' SAFConnect is set, and any member that touches it fails before then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored only for the Parent property; mData.Parent is always this wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid and returned by the ErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' Checks run in order: the inner object's own validity, then EOF, then a non-empty Code, so an
    ''' invalid inner object reports its own message before Code is looked at.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' Copies the inner message so that the ErrorDescription attribute, which reads
                ' this field, returns it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so the object counts as valid.
            If mData.EOF Then
                Return True
            End If
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field name joined directly to the translated "must
                ' have a value" text, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & _
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns True if any AggrRec call returns True; otherwise Result stays Nothing rather than
    ''' False.
    ''' </summary>
    Private Function AggregateRecords(ByRef params As ISAFParams)
        Dim Result As Object = Nothing
        Dim ID As Integer
        Dim rs As ISAFObject
        ' Each listed record is merged into TargetID; an ID of zero is skipped.
        For Each Rec As ISAFParams In ParamsObject(params, "ID")
            ' Each child's value is read with an empty key and converted with CInt, so a
            ' non-numeric value raises a conversion error and stops the loop.
            ID = CInt(ParamsValue(Rec, ""))
            If ID <> 0 Then
                If AggrRec(mData, ID, params) Then Result = True
            End If
        Next
        ' The merge is logged against TargetID only when the audit level for this register is 4.
        If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
            ' The target is found by walking the register, so no value goes into the SQL.
            rs = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
            ' TargetID goes through Val before CInt, so a non-numeric TargetID turns into 0
            ' instead of throwing, and the walk then stops only on a record whose ID is 0.
            Do While Not rs.EOF AndAlso CInt(rs.Field("ID")) <> CInt(Val(CStr(ParamsValue(params, "TargetID"))))
                rs.NextRec()
            Loop
            ' When no record matches, the loop ends at EOF and no log entry is written.
            If Not rs.EOF Then mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, ISAFObject_SAFType, ParamsValue(params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", rs.Field("code"), 0)
            rs = Nothing
        End If
        Return Result
    End Function

    ''' <summary>
    ''' When params is Nothing, a new set is built and pID is stored under ID/1; a pID left at its
    ''' default of 0 is not stored, and a pID passed together with params is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If Not pID = Nothing Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Under Option Compare Text a name such as "aggregaterecords" also matches.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Every other command goes to the inner object, which always receives 0 as its ID.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Runs once from the SAFConnect setter; it clears the field list first, so calling it again
    ''' rebuilds the same schema from nothing.
    ''' </summary>
    Private Sub InitFields()
        Dim pField As ISAFField
        With mData.Fields
            .Clear()
            ' Identifier:
            pField = .newField
            With pField
                .Name = "ID"
                .FType = SAFDataType.dtInt4
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                ' ID is both the primary and the clustered index, as the Indexes attribute also
                ' reports.
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(pField)
            ' Flags:
            pField = .newField()
            With pField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(pField)
            pField = .newField()
            With pField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.dtString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(pField)
            ' Code:
            pField = .newField
            With pField
                .Name = "CODE"
                .FType = SAFDataType.dtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                ' CODE and DXCODE are each unique on their own, matching the U_EREmplFreeze_CODE
                ' and U_EREmplFreeze_DXCODE entries in the Indexes attribute.
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "DXCODE"
                .FType = SAFDataType.dtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(pField)
            ' normal text fields:
            pField = .newField
            With pField
                .Name = "NAME"
                .FType = SAFDataType.dtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(pField)
            pField = .newField
            With pField
                .Name = "TS"
                .FType = SAFDataType.dtTimestamp
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(pField)
            ' end Fields
        End With
        ' The table name set here is the query the inner object uses once Init or Requery runs.
        mData.Query = "SELECT * FROM EREMPLFREEZE"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "EREmplFreeze"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim success = mData.AddNew()
        Return success
    End Function

    ''' <summary>
    ''' An update that fails the unique check is cancelled, so the caller's pending changes are lost
    ''' and the reason is available from the ErrorDescription attribute.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim errStr As String
        ' check DXCode
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        Else
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now
        '' NOTE Leave this line if you don't want to delete flag.
        mData.LET_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' The unique check runs after DXCode is set, so a generated or copied DXCode is included
        ' in it.
        errStr = SAFServFunctions.CheckUniqueFields(mData)
        If errStr <> "" Then
            ISAFObject_CancelUpdate()
            ' Marking the inner object invalid makes a later IsValid call copy this message into
            ' mErrorDescription.
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = errStr
            Return False
        End If
        Dim success = mData.Update()
        Return success

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As System.Object = Nothing) As Boolean Implements ISAFObject.Move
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
    ''' localQuery defaults to Nothing, which for a Boolean is False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = Nothing) As Boolean Implements ISAFObject.Requery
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

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As System.Object = Nothing, Optional ByVal fields As System.Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As System.Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned by reference; strings and value types go through
            ' LET_Field.
            If IsReference(value) AndAlso (Not TypeOf (value) Is String) Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Sub-property access is switched on before the child object is read, and this
                ' setter never switches it off.
                mData.LET_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                Dim pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim obj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                obj.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.LET_Field(pIndex, value)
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
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The listed attributes are answered here, and any other index falls through to the
            ' inner object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' A new params set is built on each read, so callers can change it without
                    ' affecting later reads.
                    Dim masterParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(masterParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(masterParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(masterParams, "U_EREmplFreeze_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(masterParams, "U_EREmplFreeze_CODE", "Field_1") = "CODE"
                    SAFServFunctions.ParamsValue(masterParams, "U_EREmplFreeze_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(masterParams, "U_EREmplFreeze_DXCODE", "Field_1") = "DXCODE"
                    Return masterParams
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' Bounds of 2 give a 3 by 3 array: one row per child register, holding its
                    ' type name, the linking column and a Boolean flag.
                    Dim slaves(,) As Object = New Object(2, 2) {}
                    slaves(0, 0) = "EPEmplExp"
                    slaves(0, 1) = "IDEREMPLFREEZE"
                    slaves(0, 2) = False
                    slaves(1, 0) = "WRPersonWork"
                    slaves(1, 1) = "IDEREMPLFREEZE"
                    slaves(1, 2) = True
                    slaves(2, 0) = "WRPerson"
                    slaves(2, 1) = "IDEREMPLFREEZE"
                    slaves(2, 2) = True
                    Return slaves
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.HAS_DEFAULT_VALUES
                    Return False
                Case ISAFObjectAttributeEnum.SYS_CONFIDENTIAL
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    Return 3224
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string objects by reference, everything
            ' else through LET_Attributes.
            If IsReference(value) AndAlso (Not TypeOf (value) Is String) Then
                mData.Attributes(index) = value
            Else
                mData.LET_Attributes(index, value)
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

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' Only the first call creates mData and its schema; later calls change mSAFConnect but
            ' leave mData with the connection it was given first.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent points back to this wrapper, while the Parent property
                ' of this class keeps its own separate value in mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
