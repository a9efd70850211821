' A person training record exposed to COM wraps an engine object, mData, and passes nearly every
' ISAFObject member through to it. Setting SAFConnect must come first: it creates mData, points
' mData's Parent back at this wrapper, and runs InitFields to build the columns, links and base
' query. Every other member dereferences mData, so none of them work before that. The wrapper adds
' its own logic in only a few places. Execute fills in params when none are given, the Field
' setter splits dotted names to reach linked objects, IsValid keeps the last error text, and
' Attributes answers a fixed set of indexes itself.
Option Explicit On
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' The class interface is set to None and the default interface to ISAFObject, so COM clients
''' created through the ProgId see only the ISAFObject members.
''' </summary>
<ComVisibleAttribute(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("ERPersonTraining_NET.ERPersonTraining")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class ERPersonTraining
    Implements ISAFObject
    ''' <summary>
    ''' This is set only through the SAFConnect property. Execute and the Indexes branch of
    ''' Attributes both use its Parent to create new params sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' This is created once, on the first SAFConnect assignment. Later assignments replace
    ''' mSAFConnect but leave mData and the connection it was given unchanged.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' This is only stored and returned here. It is separate from mData.Parent, which is always
    ''' this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' IsValid writes this when a check fails, and Attributes(SAFObjectAttributeErrorDescription)
    ''' reads it back. It starts empty, and a later check that passes does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so when it is created here the caller receives the new set after the call
    ''' returns.
    ''' </summary>
    Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A params set passed in by the caller is used as is, even when pID is nonzero. Only a
        ' missing set is built here, and a pID of 0 adds nothing to it. For example, Execute("X",
        ' , 42) sends a new set whose "ID","1" entry is 42.
        If params Is Nothing Then
            params = SAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        ' There is only a Case Else branch, so every command name is forwarded to mData.Execute
        ' unchanged.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Defines the record layout and the base query. It clears the field set first, so running it
    ''' again rebuilds the layout instead of adding duplicate fields. The index names in
    ''' Attributes(SAFObjectAttributeIndexes) must stay in step with the IndexType values set here.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField
        Dim mFields As ISAFFields

        ' mFields is mData's own field collection, so each Add below writes directly into the
        ' wrapped object's layout.
        mFields = mData.Fields
        mFields.Clear()

        ' Each field follows the same steps: newField creates it, the With block configures it,
        ' and Add appends it. ID is the auto-increment system key that Attributes lists as both
        ' Clustered and Primary.
        newField = mFields.newField
        With newField
            .Name = "ID"
            .FType = SAFDataType.saf_int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = IndexTypeEnum.IndexPrimary
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFSmallInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        mFields.Add(newField)

        ' SPHERE, SCHOOL, ORGANIZER and DOCNO are required 127-character text fields. FILELINK is
        ' an optional text field of 255 characters.
        newField = mFields.newField
        With newField
            .Name = "SPHERE"
            .FType = SAFDataType.saf_char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "SCHOOL"
            .FType = SAFDataType.saf_char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)
        newField = mFields.newField
        With newField
            .Name = "ORGANIZER"
            .FType = SAFDataType.saf_char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)

        ' HOURCOUNT uses the decimal type, while AMOUNT further down uses double.
        newField = mFields.newField
        With newField
            .Name = "HOURCOUNT"
            .FType = SAFDataType.SAFDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)
        newField = mFields.newField
        With newField
            .Name = "FILELINK"
            .FType = SAFDataType.saf_char
            .Size = 255
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)


        newField = mFields.newField
        With newField
            .Name = "EXPLANATION"
            .FType = SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)

        ' All four period and date fields are optional user dates. They are not required and have
        ' no index.
        newField = mFields.newField
        With newField
            .Name = "ENDPERIOD"
            .FType = SAFDataType.saf_date
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)
        newField = mFields.newField
        With newField
            .Name = "ENDDATE"
            .FType = SAFDataType.saf_date
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "DOCNO"
            .FType = SAFDataType.saf_char
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "BEGINPERIOD"
            .FType = SAFDataType.saf_date
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)
        newField = mFields.newField
        With newField
            .Name = "BEGINDATE"
            .FType = SAFDataType.saf_date
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "AMOUNT"
            .FType = SAFDataType.saf_double
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        mFields.Add(newField)

        ' The four integer foreign key columns hold the ids of linked records. Only IDWRPERSON and
        ' IDERTRAINING are marked IndexNonUnique, which matches the two named indexes in
        ' Attributes.
        newField = mFields.newField
        With newField
            .Name = "IDWRPERSON"
            .FType = SAFDataType.saf_int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "IDERTRAINING"
            .FType = SAFDataType.saf_int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.saf_int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "IDSAFFILE"
            .FType = SAFDataType.saf_int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        mFields.Add(newField)

        ' Each link field pairs the target's ID with one of this record's id columns through
        ' LinkProperty. For example, a row whose IDWRPERSON is 7 links to the WRPERSON record with
        ' ID 7.
        newField = mFields.newField
        With newField
            .Name = "WRPERSON"
            .FType = SAFDataType.[object]
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "ERTRAINING"
            .FType = SAFDataType.[object]
            .LinkObject = "ERTRAINING"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDERTRAINING"
            End With
        End With
        mFields.Add(newField)

        ' Marked RetrieveOnly. It reads the same IDWRPERSON column as WRPERSON, so both links resolve
        ' from one stored id.
        newField = mFields.newField
        With newField
            .Name = "ERPERSON"
            .FType = SAFDataType.[object]
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
            .LinkObject = "ERPERSON"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        mFields.Add(newField)

        ' EREMPLOYEE and SAFFILE follow the same link pattern, using IDEREMPLOYEE and IDSAFFILE as
        ' their keys.
        newField = mFields.newField
        With newField
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.[object]
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        mFields.Add(newField)

        newField = mFields.newField
        With newField
            .Name = "SAFFILE"
            .FType = SAFDataType.[object]
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        mFields.Add(newField)

        ' The base query reads the whole table without a filter. Setting the Query property later
        ' replaces it.
        mData.Query = "SELECT * FROM ERPERSONTRAINING"

    End Sub


    ''' <summary>
    ''' This is a fixed type name and does not depend on mData.
    ''' </summary>
    ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "ERPersonTraining"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record operations below return mData's result unchanged. The wrapper adds no
    ''' checks of its own.
    ''' </summary>
    Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    ''' <summary>
    ''' AddNew is forwarded even though Attributes reports AllowAddNew as False. The wrapper does
    ''' not consult that flag itself.
    ''' </summary>
    Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim lResult As Boolean

        lResult = mData.AddNew()
        AddNew = lResult
    End Function

    ''' <summary>
    ''' Update is also forwarded regardless of the AllowUpdate value that Attributes reports.
    ''' </summary>
    Function Update() As Boolean Implements ISAFObject.Update
        Dim lResult As Boolean

        lResult = mData.Update
        Update = lResult
    End Function

    Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

    ''' <summary>
    ''' off and start are passed through untouched, including a start of Nothing.
    ''' </summary>
    Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function
    Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function
    Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function
    Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The three flags keep their defaults of True, False and False unless the caller overrides
    ''' them, and they go to mData in the same order.
    ''' </summary>
    Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' A rows value of -1 and the other defaults are passed through as given, so their meaning
    ''' comes from mData.GetRows.
    ''' </summary>
    Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads pass the name to mData unchanged, even a dotted one. Only the setter splits names at
    ''' the dot.
    ''' </summary>
    Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object references use plain assignment, and strings and value types go
            ' through let_Field, the same split Attributes uses. A dotted name is split only in
            ' the let branch, so assigning an object to "EREMPLOYEE.ID" sends the whole name to
            ' mData.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name writes into a linked object, splitting only at the first dot. For
                ' "EREMPLOYEE.ID", p is 11, the link field is "EREMPLOYEE" and "ID" is set on that
                ' object. SAFObjectAttributeSubPropertyAccess is switched on first so the link field returns an
                ' object, and nothing here turns it back off.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                    Dim p As Integer = InStr(1, pIndex, ".")
                    Dim linkedObject As ISAFObject = mData.Field(Left(pIndex, p - 1))
                    linkedObject.Field(Mid(pIndex, p + 1)) = value
                Else
                    ' This branch handles a plain column name with no dot.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query store nothing locally, so every read reflects mData's current value.
    ''' </summary>
    Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF come straight from mData's cursor.
    ''' </summary>
    ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' A failure copies the engine's error text, so Attributes(SAFObjectAttributeErrorDescription) can report
            ' it afterwards.
            IsValid = mData.IsValid
            ' Only the failing branch touches mErrorDescription. On success the returned value is
            ' still mData.IsValid.
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
            Else
                If mData.EOF Then
                    IsValid = True
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' The bookmark value is opaque here and is passed through in both directions.
    ''' </summary>
    Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Answers SAFObjectAttributeIndexes, SAFObjectAttributeChildren, SAFObjectAttributeErrorDescription,
    ''' AllowAddNew, AllowUpdate and SAFObjectAttributeClassID itself. Every other attribute is read from mData.
    ''' </summary>
    Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The listed indexes are answered from code on every read, so setting them through the
            ' setter does not change what is read back.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' A new params set is built on every read. ID is both clustered and primary
                    ' key. The two named indexes cover the fields marked IndexNonUnique in
                    ' InitFields. IDEREMPLOYEE and IDSAFFILE get no index here.
                    Dim mParams As ISAFParams = SAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(mParams, New String() {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(mParams, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(mParams, New String() {"I_ERPersonTraining_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
                    SAFServFunctions.ParamsValue(mParams, New String() {"I_ERPersonTraining_IDERTRAINING", "Field_1"}) = "IDERTRAINING"
                    Return mParams
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' This returns a one-row, three-column array naming the child object
                    ' EPPersonRow, its column IDERPERSONTRAINING, and a False flag.
                    Return New Object(,) {{"EPPersonRow", "IDERPERSONTRAINING", False}}
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' AllowAddNew and AllowUpdate always report False to callers that check them.
                Case ISAFObjectAttributeEnum.AllowAddNew
                    Return False
                Case ISAFObjectAttributeEnum.AllowUpdate
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ' The class id is a fixed constant returned as is.
                    Return 3095
                Case Else
                    ' Any attribute not listed above, including SubPropertyAccess set by the Field
                    ' setter, is read from mData.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' The setter uses the same object-versus-value split as Field and always writes to
            ' mData. A locally answered index such as AllowUpdate still reads back its fixed value
            ' afterwards.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is held by mData, not by the wrapper.
    ''' </summary>
    Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' mSAFConnect must be stored before the Nothing check, because the next lines use it
            ' to create mData. mData's Parent and SAFConnect are set before InitFields, so the
            ' field setup runs on a fully wired object.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parent is a plain stored reference and does not affect mData.
    ''' </summary>
    Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
