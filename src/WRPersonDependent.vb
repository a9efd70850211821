' Implements a COM-visible dependent-of-an-employee record object by wrapping an inner ISAFObject
' taken from the connection and forwarding nearly every member to it. Setting SAFConnect must come
' first: the first set creates the inner object, links it back to this wrapper, and defines the
' field schema and base query through InitFields, and until then any member that touches mData
' fails on a null reference. The wrapper answers a few object attributes itself (indexes,
' children, class ID, lazy fields, enabled flag, error text). It also routes dotted field names
' into linked child objects.
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With no class interface generated and ISAFObject as the default, COM clients reach the Private
''' members below only through ISAFObject, under the given ProgId.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ProgId("WRPersonDependent_NET.WRPersonDependent")> _
Public Class WRPersonDependent
    Implements ISAFObject

    ''' <summary>
    ''' Set through SAFConnect; its Parent also supplies the fresh params objects built in Execute
    ''' and in the index attribute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once on the first SAFConnect set and never replaced; it owns the records, cursor and
    ''' field list that almost every member forwards to.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned; it is not handed to mData, whose Parent is this wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only when IsValid fails, so after a later successful check it still holds the
    ''' previous failure text.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Reports the inner object's validity and copies its message. No other check is done here.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' The copy is required because the Attributes getter answers ErrorDescription from
                ' this field rather than asking mData, so without it callers would never see the
                ' inner message.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Params is ByRef, so when the caller passes none the newly built set is handed back to them;
    ''' when the caller does pass params, pID is ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A zero pID adds no ID entry, so the command runs with an empty params set.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Execute = mData.Execute(name, params)

    End Function
            
    ''' <summary>
    ''' Clear comes first so the field list is rebuilt rather than appended to, and the Add order
    ''' below fixes the column order.
    ''' </summary>
    Private Sub InitFields()
                
        With mData.Fields
                    
            .Clear()
                    
            Dim fld As ISAFField = .newField
            
            With fld
                .Name = "ID"
                .FType = SAFDataType.SAFLongInt
                ' Auto-increment plus the primary index type here agree with the "Primary" and
                ' "Clustered" entries that the index attribute reports on ID.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                ' SURNAME, IDENTITYCODE and FIRSTNAME share one shape: required user text of up to
                ' 127 characters.
                .Name = "SURNAME"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDENTITYCODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "FIRSTNAME"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "FILELINK"
                .FType = SAFDataType.SAFText
                ' FILELINK is the only text field that is not required, and it allows up to 255
                ' characters.
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DATEBIRTH"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(fld)

            ' Foreign key to the owning employee. The secondary index on it is declared in the
            ' index list of Attributes.
            fld = .newField
            With fld
                .Name = "IDWRPERSON"
                .FType = SAFDataType.SAFLongInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                ' Non-unique, so several rows may carry the same IDWRPERSON; it matches the
                ' I_WRPersonDependent_IDWRPERSON entry in the index attribute.
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDSAFFILE"
                .FType = SAFDataType.SAFLongInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                ' Unlike IDWRPERSON, this foreign key gets no index type here or in the index
                ' attribute.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "WRPERSON"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                ' The link property pairs the linked object's ID with this row's IDWRPERSON column
                ' as the value for the <?> in the query.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "ERPERSON"
                .FType = SAFDataType.SAFLinkedObject
                ' Uses the same IDWRPERSON key as WRPERSON, so one foreign key reaches a second
                ' object type, here marked retrieve-only.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SAFFILE"
                .FType = SAFDataType.SAFLinkedObject
                ' Resolved through IDSAFFILE the same way WRPERSON is resolved through IDWRPERSON.
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(fld)

        End With
                
        ' Set after the fields are defined; the Query setter below can later replace it.
        mData.Query = "SELECT * FROM WRPERSONDEPENDENT"

    End Sub     
        
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "WRPersonDependent"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record operations that follow forward unchanged and return whatever mData
    ''' reports.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew

        AddNew = mData.AddNew()

    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' Start defaults to Nothing and is passed through as is, so the starting point is chosen by
    ''' mData.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (member query on, deep and local off) apply when the caller omits them, and are
    ''' then passed through.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Rows defaults to -1 and is forwarded unchanged; how mData reads that value is up to mData.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fieldList As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fieldList, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)

            ' IsReference is True for strings, so they are excluded here and go down the value
            ' paths; any other object is assigned by reference even if the name is dotted.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' This is set before a write through a dotted name into the linked child.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                ' Splits at the first dot only: for "SAFFILE.NAME" pos is 8, the child is fetched
                ' as "SAFFILE" and "NAME" is written on it; with "A.B.C" the child "A" receives
                ' "B.C" whole.
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim child As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                child.Field(Mid(pIndex, pos + 1)) = value
            Else
                ' Plain names with scalar values go through let_Field, the value-assignment form,
                ' instead of the reference assignment above.
                mData.let_Field(pIndex, value)
            End If

        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            ' Replaces the base query that InitFields set, until SAFConnect is set on a fresh
            ' wrapper.
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The listed cases are answered locally and never reach mData; every other attribute
            ' is forwarded.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' Built fresh on each read: clustered and primary on ID, plus one named
                    ' secondary index whose Field_1 is IDWRPERSON.
                    Dim p As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(p, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(p, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(p, "I_WRPersonDependent_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Attributes = p
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' One row of three values: the child type name, the child's column that points
                    ' back here, and a flag.
                    Dim temp(,) As Object = {{"EPPersonRow", "IDWRPERSONDEPENDENT", False}}
                    Attributes = temp
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Comes from the cache filled by IsValid, not from mData.
                    Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjectAttributeLazyFields
                    ' Lazy fields and enabled are both fixed at False whatever mData holds.
                    Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIsEnabled
                    Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ' Returned as a fixed constant without consulting mData.
                    Attributes = 3155
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Every write goes to mData, so setting a locally answered key such as
            ' ErrorDescription changes mData while the getter keeps returning the local value.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first set builds mData; later sets replace mSAFConnect here, but mData
            ' keeps the connection it was given first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Links the inner object back to this wrapper before its connection is assigned.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs after mData has its connection, so the field definitions are made on a
                ' connected object.
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' Holds whatever the caller assigned; nothing in this class reads it.
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
