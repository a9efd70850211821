' Presents an ERPERSONDOCUMENT record set as a COM-visible ISAFObject by passing almost every call
' to an inner ISAFObject held in mData. Assigning SAFConnect creates that inner object once, makes
' this class its parent and calls InitFields to define the fields and base query. Every other
' member reads mData or mSAFConnect, so SAFConnect must be set first. Execute, the Field setter,
' IsValid and the Attributes getter add behaviour of their own: default parameters, writes through
' dotted field names, a cached validation message, and fixed index, child and mode attributes.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None generates no class interface, so COM clients reach this object only
''' through ISAFObject, its default interface, after creating it by the ProgId given here.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ERPersonDocument_NET.ERPersonDocument")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class ERPersonDocument
    Implements ISAFObject


    ''' <summary>
    ''' Set through the SAFConnect property and used to create mData and to build new ISAFParams in
    ''' Execute and in the Attributes getter.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that does the real record work; it stays Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; mData's own Parent is set to this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last failure text captured by IsValid; the ErrorDescription attribute returns it.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' params is ByRef, so params created here are handed back to the caller. A supplied pID is
    ''' kept only when params is Nothing; mData always receives 0 as its ID, so the ID can reach it
    ''' only inside params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of 0 adds no entry. For example, Execute("X", Nothing, 7) sets path {"ID","1"}
            ' to 7 in the new params.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, {"ID", "1"}) = pID
            End If
        End If
        ' With Case Else as the only branch, every name goes to mData unchanged; a name needing
        ' local handling would need its own Case before it.
        Select Case name
        Case Else
            ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function


    ''' <summary>
    ''' Clears the field list first, so a second call rebuilds it rather than adding fields twice.
    ''' It then adds fifteen fields in a fixed order: key and flag fields, user data, three integer
    ''' keys and four object fields. It is called only from the SAFConnect setter, right after mData
    ''' is created.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim F As ISAFField

            ' F is reused for every field; each block takes a fresh field from newField and adds
            ' it before F is reassigned.
            F = .newField
            With F
                .Name = "ID"
                .FType = SAFDataType.DB_INTEGER
                ' ID is filled automatically and is a system field.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                ' This primary index on ID matches the "Primary" and "Clustered" entries that the
                ' Attributes getter reports.
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "FILELINK"
                .FType = SAFDataType.DB_STRING
                ' FILELINK is capped at 255 characters; DOCNO below is capped at 127.
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "EXPLANATION"
                .FType = SAFDataType.DB_MEMO
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "ENDPERIOD"
                .FType = SAFDataType.DB_DATETIME
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DOCNO"
                .FType = SAFDataType.DB_STRING
                .Size = 127
                ' DOCNO is the only field in this list marked Required.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "DOCDATE"
                .FType = SAFDataType.DB_DATETIME
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "BEGINPERIOD"
                .FType = SAFDataType.DB_DATETIME
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(F)

            F = .newField
            With F
                ' IDWRPERSON, IDERDOCUMENT and IDSAFFILE are marked system and foreign key. They
                ' hold the keys that the object fields below resolve.
                .Name = "IDWRPERSON"
                .FType = SAFDataType.DB_INTEGER
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                ' The non-unique indexes on IDWRPERSON and IDERDOCUMENT match the two named index
                ' entries in the Attributes getter. IDSAFFILE gets no index here and no entry
                ' there.
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDERDOCUMENT"
                .FType = SAFDataType.DB_INTEGER
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "IDSAFFILE"
                .FType = SAFDataType.DB_INTEGER
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(F)

            ' Each object field loads its linked record with the query "ID=<?>". The
            ' placeholder takes the value of the field named in LinkProperty.Value.
            F = .newField
            With F
                .Name = "WRPERSON"
                .FType = SAFDataType.DB_OBJECT
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(F)

            F = .newField
            With F
                ' ERPERSON resolves through the same IDWRPERSON key as WRPERSON. It is also marked
                ' retrieve-only.
                .Name = "ERPERSON"
                .FType = SAFDataType.DB_OBJECT
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "ERDOCUMENT"
                .FType = SAFDataType.DB_OBJECT
                .LinkObject = "ERDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERDOCUMENT"
                End With
            End With
            .Add(F)

            F = .newField
            With F
                .Name = "SAFFILE"
                .FType = SAFDataType.DB_OBJECT
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(F)


        End With
        ' Set after the fields are defined. The Query property setter can later replace it.
        mData.Query = "SELECT * FROM ERPERSONDOCUMENT"
    End Sub

    ''' <summary>
    ''' A fixed type name that does not depend on mData.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "ERPersonDocument"
        End Get
    End Property


    ''' <summary>
    ''' This and the record operations below only forward to mData, so they fail if SAFConnect has
    ''' not been set yet.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Optional arguments are passed through unchanged, so defaults are the ones declared here,
    ''' such as start = Nothing.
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
    ''' Defaults, a member query that is neither deep nor local, come from this declaration and go
    ''' to mData as given.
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
    ''' The default rows value of -1 is forwarded as is; its meaning rests with mData.GetRows.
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
    ''' The getter reads straight from mData and does not split dotted names; only the setter writes
    ''' through linked objects.
    ''' </summary>
    Private Property ISAFObject_let_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_let_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also True for strings, so strings are excluded here and take the
            ' value path below. Other object values are assigned to mData.Field whole, even under
            ' a dotted name.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name writes into a linked object. The split is at the first dot. For
                ' example, "SAFFILE.X" has P = 8, so the value goes to field "X" of the object
                ' held in field "SAFFILE". Sub-property access is set to True before the
                ' linked object is read.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                    Dim P As Integer = InStr(1, pIndex, ".")
                    ' Only the first dot is split, so for "A.B.C" the object in field "A" receives
                    ' the name "B.C".
                    Dim O As ISAFObject = CType(mData.Field(Left(pIndex, P - 1)), ISAFObject)
                    O.Field(Mid(pIndex, P + 1)) = Value
                Else
                    ' A plain name with a non-object value is written through let_Field.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are kept only in mData. Reading them back returns whatever mData
    ''' holds.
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
    ''' A failed check saves mData's error text and returns False. Both later branches return True,
    ''' so the result always equals mData.IsValid.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim V As Boolean = mData.IsValid
            If Not V Then
                ' The failure text is kept in mErrorDescription, which SAFObjectAttributeErrorDescription
                ' returns. It is not cleared when a later check passes.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                ISAFObject_IsValid = False
                Exit Property
            End If
            ' At EOF a passing check returns True at once. This is the same value that the line
            ' after this If returns.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If
            ISAFObject_IsValid = V
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Some attributes are answered here and the rest come from mData. For Indexes, a new params
    ''' object names ID as both clustered and primary key, plus one named index each on IDWRPERSON
    ''' and IDERDOCUMENT, each listing its column under "Field_1".
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
            Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                Dim Params As ISAFParams = mSAFConnect.Parent.newISAFParams

                SAFServFunctions.ParamsValue(Params, {"Clustered"}) = "ID"
                SAFServFunctions.ParamsValue(Params, {"Primary"}) = "ID"
                SAFServFunctions.ParamsValue(Params, {"I_ERPersonDocument_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
                SAFServFunctions.ParamsValue(Params, {"I_ERPersonDocument_IDERDOCUMENT", "Field_1"}) = "IDERDOCUMENT"
                ISAFObject_Attributes = Params
                Exit Property
            Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                ' A 1-by-3 array, one row per child with three columns: child type name, the key
                ' column in that child, and a Boolean. A second child would need V(1, 2).
                Dim V(0, 2) As Object
                V(0, 0) = "EPPersonRow"
                V(0, 1) = "IDERPERSONDOCUMENT"
                V(0, 2) = False
                ISAFObject_Attributes = V
                Exit Property
            ' Returned from the local cache, not from mData, so it reflects only IsValid failures
            ' seen by this wrapper.
            Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                ISAFObject_Attributes = mErrorDescription
                Exit Property
            ' Add and update modes always read as False here, whatever state mData is in.
            Case ISAFObjectAttributeEnum.SAF_ATTR_ADD_MODE
                ISAFObject_Attributes = False
                Exit Property
            Case ISAFObjectAttributeEnum.SAF_ATTR_UPD_MODE
                ISAFObject_Attributes = False
                Exit Property
            ' This case has no Exit Property, but the Select ends next, so 3092 is still the value
            ' returned.
            Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                ISAFObject_Attributes = 3092
            Case Else
                ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same reference-or-value split as the Field setter. Every index is forwarded
            ' to mData, so setting ErrorDescription or ClassID does not change what the getter
            ' above returns.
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
    ''' The getter returns the stored connection, even if the setter has never run.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' mData is created only on the first assignment. A later connection replaces
            ' mSAFConnect but is not passed on to the existing mData.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and connection are set on mData before InitFields runs, so field setup
                ' runs with both already in place.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A plain stored value; nothing in this class reads mParent except this getter.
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
