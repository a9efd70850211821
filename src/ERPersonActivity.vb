' A COM-visible record object that wraps an engine-supplied ISAFObject held in mData and passes
' nearly every interface member straight to it. Setting SAFConnect is the entry point: on the
' first assignment it gets the implementation from the connection, makes this class its parent,
' and defines the field list and base query. After that, navigation, editing and query calls go
' through unchanged. The class gives its own answers only for a few attributes (index list, child
' list, class id, error text, nulls, undeletable) and handles dotted field names by setting the
' value on the linked object. Any member that touches mData works only after SAFConnect has been
' set, because mData is Nothing until then.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' Only ISAFObject is exposed to COM, since ClassInterfaceType.None suppresses an automatic class
''' interface; all members are reached through that interface.
''' </summary>
<ComVisible(True)>
<ProgId("ERPersonActivity_NET.ERPersonActivity")>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
Public Class ERPersonActivity
    Implements ISAFObject

    ''' <summary>
    ''' Holds the connection passed to the SAFConnect setter. It is the source of the engine
    ''' implementation and of new ISAFParams sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, in the SAFConnect setter. Almost every member below reads it without a null
    ''' check.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts empty and is overwritten only when IsValid fails. The ErrorDescription attribute
    ''' returns it.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region "ISAFObject Interface Implementation"

    ''' <summary>
    ''' Execute builds a parameter set only when the caller passes none. Because params is ByRef,
    ''' the caller sees the newly created set afterwards. A pID given together with an existing
    ''' params object is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' For an Integer, comparing with Nothing means comparing with 0, so an ID of 0 is
            ' never written into the parameters.
            If pID <> Nothing Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the schema once, on first connect. Clear comes first so the definitions start from an
    ''' empty collection. The IndexType settings here must match the index names returned for
    ''' SAFObjectAttributeIndexes.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields = mData.Fields
        fields.Clear()
        Dim o As ISAFField
        o = fields.newField
        With o
            .Name = "ID"
            .FType = SAFDataType.sadInteger
            ' ID is the auto-increment key. Its primary index matches both the "Primary" and
            ' "Clustered" entries in the index list below.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = IndexTypeEnum.IndexPrimary
        End With
        fields.Add(o)
        o = fields.newField
        With o
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFSmallInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        fields.Add(o)
        o = fields.newField
        With o
            .Name = "FILELINK"
            .FType = SAFDataType.sadVarChar
            ' FILELINK holds at most 255 characters. DOCNO below is limited to 127.
            .Size = 255
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(o)
        o = fields.newField
        With o
            .Name = "EXPLANATION"
            .FType = SAFDataType.sadMemo
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "ENDPERIOD"
            .FType = SAFDataType.sadDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "ENDDATE"
            .FType = SAFDataType.sadDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "DOCNO"
            .FType = SAFDataType.sadVarChar
            .Size = 127
            ' DOCNO is the only field in this schema marked Required.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "BEGINPERIOD"
            .FType = SAFDataType.sadDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "BEGINDATE"
            .FType = SAFDataType.sadDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "IDWRPERSON"
            .FType = SAFDataType.sadInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            ' This secondary index corresponds to I_ERPersonActivity_IDWRPERSON in the
            ' index list; IDERACTIVITY is paired the same way below. IDEREMPLOYEE
            ' and IDSAFFILE have no index.
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "IDERACTIVITY"
            .FType = SAFDataType.sadInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.sadInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "IDSAFFILE"
            .FType = SAFDataType.sadInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        fields.Add(o)

        ' Each object field below pairs the linked object's ID with one of the foreign key columns
        ' above, here IDWRPERSON.
        o = fields.newField
        With o
            .Name = "WRPERSON"
            .FType = SAFDataType.sadObject
            ' LinkForward together with the query ID=<?> follows the link from this record's key
            ' column to the linked object's ID.
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        fields.Add(o)

        ' Shares the IDWRPERSON key with WRPERSON, so both links follow the same stored value.
        ' This one is marked retrieve-only.
        o = fields.newField
        With o
            .Name = "ERPERSON"
            .FType = SAFDataType.sadObject
            ' Of all the link fields, only this one is marked retrieve-only.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
            .LinkObject = "ERPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "ERACTIVITY"
            .FType = SAFDataType.sadObject
            .LinkObject = "ERACTIVITY"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDERACTIVITY"
            End With
        End With
        fields.Add(o)

        ' EREMPLOYEE and SAFFILE link through the key columns that have no secondary index.
        o = fields.newField
        With o
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.sadObject
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        fields.Add(o)

        o = fields.newField
        With o
            .Name = "SAFFILE"
            .FType = SAFDataType.sadObject
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        fields.Add(o)

        ' The base query selects every column of ERPERSONACTIVITY. It is set after the fields are
        ' defined and can be replaced later through the Query property.
        mData.Query = "SELECT * FROM ERPERSONACTIVITY"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' A fixed type name that is answered without consulting mData, so it is available even
            ' before SAFConnect is set.
            Return "ERPersonActivity"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim res As Boolean = mData.AddNew
        Return res
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim res As Boolean = mData.Update
        Return res
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Both the offset and the optional start bookmark are forwarded as given.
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
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags go to mData unchanged. By default a member query is done, and it is neither
    ''' deep nor local.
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

    ''' <summary>
    ''' Row count, start, field selection and the bookmark flag are forwarded with the same defaults
    ''' this interface declares.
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
    ''' The getter forwards directly. Only the setter adds logic, and it picks one of three paths
    ''' depending on the value and the name.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get

        Set(ByVal Value As Object)
            ' IsReference is also True for strings, so they are excluded here. Only real object
            ' references take the Set path; strings and value types go to let_Field or to the
            ' dotted-name branch.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Sub-property access is switched on before the linked object is resolved. It
                ' is never switched back here.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                ' Only the first dot splits the name. For example, "WRPERSON.X" gives pos = 9,
                ' Left(pIndex, 8) = "WRPERSON" and Mid(pIndex, 10) = "X". Any further dots stay in
                ' the remainder that is passed on.
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The part before the dot must name a link field that yields an object at this
                ' point. The value is then assigned on that object, not on this record.
                Dim obj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                obj.Field(Mid(pIndex, pos + 1)) = Value
            Else
                ' Plain names with non-object values are written through let_Field.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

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

    ''' <summary>
    ''' A failed check returns False and saves the engine's error text. A passing check returns
    ''' True, including when the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim res As Boolean = mData.IsValid
            If Not res Then
                ' This copies the engine message into mErrorDescription, which is what
                ' SAFObjectAttributeErrorDescription returns below. The text is kept until the next failed check.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                ' Callers should read the ErrorDescription attribute right after this False. A
                ' later successful check does not clear the text.
                Return False
            End If
            If mData.EOF Then Return True
            Return res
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
                ' Each entry names one index. Clustered and Primary both map to ID, and each named
                ' secondary index lists its column under Field_1. The entries must agree with the
                ' IndexType settings in InitFields.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_ERPersonActivity_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    ParamsValue(params, "I_ERPersonActivity_IDERACTIVITY", "Field_1") = "IDERACTIVITY"
                    Return params
                ' The child list is a 1-by-3 array with a single row. It holds the child type
                ' name, the child's column that refers back to this object's ID, and a Boolean
                ' flag.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    Dim b(0, 2)
                    b(0, 0) = "EPPersonRow"
                    b(0, 1) = "IDERPERSONACTIVITY"
                    b(0, 2) = False
                    Return b
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Both safNulls and safUndeletable are answered False locally, so any value set
                ' through the Attributes setter for these two indexes is never read back.
                Case ISAFObjectAttributeEnum.safNulls
                    Return False
                Case ISAFObjectAttributeEnum.safUndeletable
                    Return False
                ' A fixed class identifier that does not depend on mData.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    Return 3090
                ' All other attribute indexes, including any not handled above, are read from
                ' mData.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get

        Set(ByVal Value As Object)
            ' The same split as in the Field setter: non-string object references use assignment,
            ' and all other values go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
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
            ' The new connection is always stored here. mData gets its own connection only once,
            ' when it is created; later reassignments do not reach it, and the schema is not
            ' rebuilt.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The connection must not be Nothing on this first assignment, because it is used
                ' to create the implementation.
                mData = mSAFConnect.GetISAFObjectImpl
                ' Pointing the implementation's parent at this wrapper links it back to the object
                ' the COM client holds.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs last, after mData has both its parent and its connection, so the
                ' fields and query are defined on a fully wired object.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get

        Set(ByVal Value As ISAFObject)
            ' The parent is stored only in this class and is not forwarded, since mData's own
            ' Parent is already this wrapper.
            mParent = Value
        End Set
    End Property

#End Region

End Class
