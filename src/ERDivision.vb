' A COM-visible business object for the ERDIVISION table that wraps an inner ISAFObject, mData,
' taken from the connection and forwards almost every interface member to it. Assigning SAFConnect
' first creates mData and builds its field list, so it must come before any other member, because
' all others use mData or mSAFConnect. Only a few members add behaviour. IsValid adds a Code
' check, Update fills DXCode, TS and SYS_FLAGS and checks uniqueness, and Execute routes
' "AggregateRecords" to a local method. Attributes supplies the index list, child links, error
' text and class flags, and the Field setter resolves dotted names into nested objects.
Option Compare Text
Option Explicit

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("ERDivision_NET.ERDivision")>
Public Class ERDivision
    Implements ISAFObject

#Region " Property Variable Declarations "

    ''' <summary>
    ''' Connection given through the SAFConnect setter; AggregateRecords, Execute, IsValid and
    ''' Update also use it for translation, audit, logging and user options.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object created once, on the first SAFConnect assignment; it holds the records, cursor
    ''' and field values for this wrapper.
    ''' </summary>
    Dim mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned here; mData's own Parent is this wrapper, not this value.
    ''' </summary>
    Dim mParent As ISAFObject

#End Region

    ''' <summary>
    ''' Returned by Attributes(ErrorDescription) instead of mData's value, and filled only by
    ''' IsValid.
    ''' </summary>
    Dim mErrorDescription As String = ""

#Region "ISAFObject implementation"

    ''' <summary>
    ''' Checks run in order: mData's own validity (its error text is copied here so Attributes can
    ''' return it), then EOF, which counts as valid because there is no current record to check,
    ''' then the Code field.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True
            ' Custom validation
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is the translated "Code" followed by the translated
                ' "Err_MustHaveAValue", each translated from the current language with the default
                ' language as fallback.
                mErrorDescription =
                        mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent,
                                                 SAFLanguageEnum.SAFLanguageDefault) &
                        mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent,
                                                 SAFLanguageEnum.SAFLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each nonzero ID under "ID" is passed to AggrRec together with mData. The result is True if
    ''' any call returned True; otherwise it is left unset and the function returns Nothing.
    ''' </summary>
    Public Function AggregateRecords(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object 'OBS: This method is implemented only in the server
        Dim vRef As Object
        Dim vAggr As Int32
        Dim vObj As SAFTypeLibNET.ISAFObject
        Dim vDoIt As Boolean

        For Each vRef In ParamsObject(pParams, "ID")
            vAggr = ParamsValue(vRef, "")
            ' A zero ID is skipped without calling AggrRec.
            If vAggr Then
                vDoIt = AggrRec(mData, vAggr, pParams)
                If vDoIt Then
                    ' Once set, the result stays True even if later IDs fail.
                    AggregateRecords = True
                End If
            End If
        Next vRef
        ' The log entry is written only when the audit setting for this type returns the aggregate
        ' activity value.
        If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0,
                                LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
            ' TargetID is reduced to a whole number before it goes into the SQL. "12abc" gives Val
            ' 12 and the text "12", and a non-numeric value gives "0".
            vObj = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" &
                                                 CStr(CLng(Val(CStr(ParamsValue(pParams, "TargetID"))))), "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFRecordSetReadOnly)
            ' No log entry is written when the target record is not found.
            If Not vObj.EOF() Then
                mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, ISAFObject_SAFType,
                                     ParamsValue(pParams, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated",
                                     vObj.Field("code"), 0)
            End If
            vObj = Nothing
        End If
    End Function

    ''' <summary>
    ''' Under Option Compare Text the Select Case on name is case-insensitive, so "aggregaterecords"
    ''' also reaches AggregateRecords.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef [params] As SAFParamsTypeLib.ISAFParams = Nothing,
                                Optional pID As Int32 = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a parameter set created here is handed back to the caller. A nonzero
        ' pID is stored as entry "1" under "ID", the key AggregateRecords iterates.
        If [params] Is Nothing Then
            [params] = mSAFConnect.Parent.newISAFParams()
            If pID Then ParamsValue([params], "ID", "1") = pID
        End If
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords([params])
            Case Else
                ' Passes 0 rather than pID, so the ID reaches mData only through params.
                Return mData.Execute(name, [params], 0)
        End Select
    End Function

    ''' <summary>
    ''' Clears and rebuilds mData's whole field list, then sets the default query. It runs once,
    ''' from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim nFld As SAFTypeLibNET.ISAFField
        With mData.Fields
            .Clear()

            nFld = .newField()
            With nFld
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_Int
                ' ID is the primary key. The index list below also makes it the clustered
                ' key.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                ' Update clears bit &H100 of this value on every save.
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                .Name = "RECORD_STATE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_String
                ' A single-character text field.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                .Name = "TS"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_DateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                .Name = "NAME"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_String
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                .Name = "DXCODE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_String
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                ' DXCODE and CODE must each be unique. The same indexes appear under the Unique
                ' entries of the index list, and Update checks them with CheckUniqueFields.
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                .Name = "CODE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_String
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                .Name = "IDFIRST"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_Int
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                ' IDFIRST is flagged and indexed as a foreign key. Both the NEXT and FIRST links
                ' join on it.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(nFld)

            ' Reverse of FIRST: it links to the divisions whose IDFIRST equals this record's ID,
            ' filled from this record's ID through the LinkProperty.
            nFld = .newField()
            With nFld
                .Name = "NEXT"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_Object
                .LinkObject = "ERDIVISION"
                .LinkAttributes = LinkAttributeEnum.LinkReverse
                .LinkQuery = "IDFIRST=<?>"
                With .LinkProperty
                    .Name = "IDFIRST"
                    .Value = "ID"
                End With
            End With
            .Add(nFld)

            nFld = .newField()
            With nFld
                .Name = "FIRST"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_Object
                .LinkObject = "ERDIVISION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                ' FIRST is the single division whose ID equals the IDFIRST of this record. It is
                ' resolved through the LinkQuery below.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            End With
            .Add(nFld)

            ' One-way reverse link to ERDIVISIONPOS rows whose IDERDIVISION equals this ID. The
            ' same pair also appears in the Children attribute.
            nFld = .newField()
            With nFld
                .Name = "ERDIVISIONPOS"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataType_Object
                .LinkObject = "ERDIVISIONPOS"
                .LinkAttributes = LinkAttributeEnum.LinkAttr_OneWay Or LinkAttributeEnum.LinkReverse
                .LinkQuery = "IDERDIVISION=<?>"
                With .LinkProperty
                    .Name = "IDERDIVISION"
                    .Value = "ID"
                End With
            End With
            .Add(nFld)
        End With

        ' The default loads every column of ERDIVISION. The Query property can replace it later.
        mData.Query = "SELECT * FROM ERDIVISION"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Also used as the table name in AggregateRecords' SQL, and as the type key for its
            ' audit and log calls.
            ISAFObject_SAFType = "ERDivision"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' An empty or null DXCode is generated by GetDXCode. A filled one is overwritten with Code
    ''' only when the user option UpdateRegisterXML is on.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then

            mData.Field("DXCode") = GetDXCode(mData, "")

        Else
            If (mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        ' Set from local time on every save, before the uniqueness check.
        mData.Field("TS") = Now()
        ' Clears only bit &H100 and keeps the others. With &H105, Xor gives &H005 and And gives
        ' &H005. With &H005, Xor gives &H105 and And still gives &H005.
        mData.LET_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100))
        ' Uniqueness is checked after DXCode, TS and SYS_FLAGS are set, so the generated or copied
        ' DXCode is checked too. On failure the edit is cancelled, the object is marked invalid
        ' with the error stored on mData, and mData.Update is never called.
        Dim vError As String = CheckUniqueFields(mData)
        If Not vError = "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = vError
            Return False
        End If
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation and cursor members forward straight to mData; this class keeps no cursor of its
    ''' own.
    ''' </summary>
    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned as references. Strings and value types go
            ' through LET_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name such as "A.B" sets field B on the object held in field A. The
                ' split is at the first dot, so "A.B.C" passes "B.C" down. Sub-property access is
                ' set before the nested assignment.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.LET_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                    Dim vIdx As Int32 = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The value of the field before the first dot must be an ISAFObject. The dot
                    ' search uses binary compare, despite Option Compare Text.
                    Dim vObj As ISAFObject = mData.Field(Left(pIndex, vIdx - 1))
                    ' If the nested object is another wrapper like this one, its own setter splits
                    ' any further dots.
                    vObj.Field(Mid$(pIndex, vIdx + 1)) = value
                Else
                    mData.LET_Field(pIndex, value)
                End If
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

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Indexes, Children, ErrorDescription, SupportCompare, VirtualClass and ClassID are answered
    ''' here. Every other index falls through to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim vParam As SAFParamsTypeLib.ISAFParams
            Dim vArr(,) As Object
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' A new parameter set is built on each read. ID is both clustered and primary,
                    ' DXCODE and CODE get unique indexes, and IDFIRST gets a plain one.
                    vParam = mSAFConnect.Parent.newISAFParams
                    ParamsValue(vParam, "Clustered") = "ID"
                    ParamsValue(vParam, "Primary") = "ID"
                    ParamsValue(vParam, "U_ERDivision_DXCODE", "Unique") = True
                    ParamsValue(vParam, "U_ERDivision_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(vParam, "U_ERDivision_CODE", "Unique") = True
                    ParamsValue(vParam, "U_ERDivision_CODE", "Field_1") = "CODE"
                    ParamsValue(vParam, "I_ERDivision_IDFIRST", "Field_1") = "IDFIRST"
                    ISAFObject_Attributes = vParam
                    Exit Property
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' Bounds 5 and 2 give six rows of three columns: child object name, the
                    ' child's field that holds this division's ID, and a boolean flag.
                    vArr = New Object(5, 2) {}
                    vArr(0, 0) = "WRPerson"
                    vArr(0, 1) = "IDERDIVISION"
                    vArr(0, 2) = True
                    vArr(1, 0) = "WRPersonWork"
                    vArr(1, 1) = "IDERDIVISION"
                    vArr(1, 2) = True
                    vArr(2, 0) = "ERDivision"
                    vArr(2, 1) = "IDFIRST"
                    vArr(2, 2) = False
                    vArr(3, 0) = "ERDivisionPos"
                    vArr(3, 1) = "IDERDIVISION"
                    vArr(3, 2) = False
                    vArr(4, 0) = "EPPersonRow"
                    vArr(4, 1) = "IDERDIVISION"
                    vArr(4, 2) = False
                    vArr(5, 0) = "EPPersonVacation"
                    vArr(5, 1) = "IDERDIVISION"
                    vArr(5, 2) = False
                    ISAFObject_Attributes = vArr
                    Exit Property
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Shows only what IsValid stored. Text written to mData's error attribute, as
                    ' Update does, appears here only after IsValid copies it.
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttr_SupportCompare
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttr_VirtualClass
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    Return 3084
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' The setter uses the same reference and value split as the Field setter, and always
            ' writes to mData, including the error description.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.LET_Attributes(index, Value)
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

    ''' <summary>
    ''' Only the first assignment creates mData, sets its Parent and connection and builds the
    ''' fields. Later assignments replace mSAFConnect, but mData keeps the connection it was given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Init fields
                InitFields()
            End If
        End Set
    End Property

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
