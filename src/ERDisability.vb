' Wraps a generic record object from the connection and exposes it to COM as a disability table
' through ISAFObject; nearly every member simply forwards to mData. Setting SAFConnect must come
' first: the first assignment creates mData, makes this wrapper its Parent and builds the field
' list and queries in InitFields, and any other member used before then dereferences Nothing. Own
' behaviour is added in IsValid (Code must be filled), Update (uniqueness check before saving),
' Attributes (index definitions, child dependencies, fixed flags and class ID), dotted field
' assignment, and the AggregateRecords command that Execute dispatches by name. Option Compare
' Text makes string comparisons here, including Select Case on command names and InStr,
' case-insensitive.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients that create the
''' object by this ProgId see ISAFObject as its default interface.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ProgId("ERDisability_NET.ERDisability")>
<System.Runtime.InteropServices.ComDefaultInterfaceAttribute(GetType(ISAFObject))>
Public Class ERDisability
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property; it supplies the translator, the params factory,
    ''' audit logging and the factory for mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner record object that does the real work; created once, on the first SAFConnect
    ''' assignment, and never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent; the inner object's Parent is this wrapper, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Written only by IsValid and returned by Attributes(ErrorDescription); errors that Update
    ''' stores on mData do not reach this field until IsValid copies them.
    ''' </summary>
    Private mErrorDescription As String
    Public Sub New()
        ' Starting empty makes Attributes(ErrorDescription) return an empty string rather than
        ' Nothing before any validation.
        mErrorDescription = ""
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure: inner validity, then no current record
    ''' (EOF counts as valid), then a non-empty Code. Each failure leaves its text in
    ''' mErrorDescription.
    ''' </summary>
    Private ReadOnly Property myIsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True
            ' OrElse keeps the string comparison from running on a DBNull value; with Option
            ' Compare Text an empty Code or a DBNull both fail.
            If IsDBNull(mData("Code")) OrElse mData("Code") = "" Then
                ' The message is two translated pieces joined with no separator: the translation
                ' of "Code" followed by the translation of Err_MustHaveAValue.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Merges each record listed under "ID" in pParams into mData through AggrRec, passing the full
    ''' pParams each time. Returns True if any merge returned True; otherwise the return value is
    ''' never set and stays Nothing.
    ''' </summary>
    Public Function AggregateRecords(ByRef pParams As ISAFParams) As Object 'Not SAF function
        Dim l_ID As Integer
        Dim lSAFPersonel As ISAFObject
        Dim lParams As ISAFParams
        ' Each child entry under "ID" holds one record id; Execute stores a single pID as the
        ' child "1", so one id arrives here as one entry.
        For Each lParams In ParamsObject(pParams, "ID")
            l_ID = ParamsValue(lParams, "")
            ' Entries whose value converts to 0 are skipped and never reach AggrRec.
            If l_ID <> 0 Then
                If AggrRec(mData, l_ID, pParams) Then AggregateRecords = True
            End If
        Next 'lParams
        ' The log entry is written once after all merges, whether or not any succeeded, and only
        ' when GetAudit returns LogActivityAggregate.
        If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
            ' Val(CStr(...)) reduces TargetID to a number before it is put into the SQL, so "42"
            ' gives ID=42, "12abc" gives ID=12 and non-numeric text gives ID=0. The table name
            ' comes from SAFType, i.e. ERDisability.
            lSAFPersonel = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & Val(CStr(ParamsValue(pParams, "TargetID"))), "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
            ' Written only when the target row exists; its code becomes the log description, while
            ' the raw TargetID value is passed as the record id.
            If Not lSAFPersonel.EOF Then mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, ISAFObject_SAFType, ParamsValue(pParams, "TargetID"), ISAFObject_SAFType + " Aggregated/Updated", lSAFPersonel("code"), 0)
            lSAFPersonel = Nothing
        End If
    End Function

    ''' <summary>
    ''' Because params is ByRef, a caller that passes Nothing gets back the newly created params.
    ''' pID reaches the command only through those new params, so it is ignored when params are
    ''' supplied, and unknown commands always go to mData with 0.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' Stored as child "1" under "ID", which is the shape AggregateRecords iterates over.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            ' Matched case-insensitively, so "aggregaterecords" also takes this branch.
            Case "AggregateRecords"

                Return AggregateRecords(params)

            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the field list from scratch: Clear first, then each field is created with newField,
    ''' configured and added, so the list follows the Add order. Runs once, from the first
    ''' SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField
        With mData.Fields
            .Clear()
            lField = .newField
            With lField
                .Name = "ID"
                .FType = SAFDataType.saInteger
                ' ID is an auto-increment system field and the primary key, matching the Primary
                ' and Clustered entries in Attributes(Indexes).
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "RECORD_STATE"
                .FType = SAFDataType.saString
                ' RECORD_STATE holds a single character.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "CODE"
                .FType = SAFDataType.saString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                ' The unique indexes on CODE and DXCODE must match the U_ERDisability_* entries
                ' returned for SAFObjectAttributeIndexes.
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DXCODE"
                .FType = SAFDataType.saString
                .Size = 127
                ' DXCODE carries the same Required, UserData and unique-index settings as CODE.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "NAME"
                .FType = SAFDataType.saString
                .Size = 127
                ' NAME is marked required but has no index; IsValid itself checks only Code.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField()
            With lField
                .Name = "REWARDEDDAYS"
                ' The three day and percent values (REWARDEDDAYS, REWARDEDPERCENT, UNREWARDEDDAYS)
                ' are floats with no size or required flag.
                .FType = SAFDataType.saFloat
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField()
            With lField
                .Name = "REWARDEDPERCENT"
                .FType = SAFDataType.saFloat
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SAFINDEX"
                .FType = SAFDataType.saString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TS"
                .FType = SAFDataType.saDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TVL_ORDER"
                .FType = SAFDataType.saString
                ' The TVL_ fields are short user strings: TVL_ORDER one character, the rest
                ' twenty.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TVL_REASON"
                .FType = SAFDataType.saString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TVL_STATUS"
                .FType = SAFDataType.saString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TVL_TYPE"
                .FType = SAFDataType.saString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField()
            With lField
                .Name = "UNREWARDEDDAYS"
                .FType = SAFDataType.saFloat
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(lField)
            lField = .newField()
            ' The three integer foreign keys each have a non-unique index named
            ' I_ERDisability_<field> in Attributes(Indexes), and each is named by one of the link
            ' fields below.
            With lField
                .Name = "IDUNREWARDEDPAYACC"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(lField)
            lField = .newField()
            With lField
                .Name = "IDREWARDEDPAYACC"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(lField)
            lField = .newField()
            With lField
                .Name = "IDSICKFUNDREWPA"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(lField)
            lField = .newField()
            ' Link field resolved against WRPAYACCOUNT: LinkProperty pairs the target's ID with
            ' the local IDUNREWARDEDPAYACC column and LinkQuery ID=<?> filters the target on it.
            ' The next two link fields follow the same pattern for their own key columns.
            With lField
                .Name = "UNREWARDEDPAYACC"
                .FType = SAFDataType.saLink
                .LinkObject = "WRPAYACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDUNREWARDEDPAYACC"
                End With
            End With
            .Add(lField)
            lField = .newField()
            With lField
                .Name = "REWARDEDPAYACC"
                .FType = SAFDataType.saLink
                .LinkObject = "WRPAYACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREWARDEDPAYACC"
                End With
            End With
            .Add(lField)
            lField = .newField()
            With lField
                .Name = "SICKFUNDREWPA"
                .FType = SAFDataType.saLink
                .LinkObject = "WRPAYACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSICKFUNDREWPA"
                End With
            End With
            .Add(lField)
        End With
        ' The storage query reads WRDisability, while this object's own query reads ERDISABILITY.
        mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = "SELECT * FROM WRDisability"
        ' The query is set only after all fields exist, so it applies to the completed structure.
        mData.Query = "SELECT * FROM ERDISABILITY"
    End Sub
    'Implemented methods
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Also used as the table name and log object type in AggregateRecords.
            Return "ERDisability"
        End Get
    End Property
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' CheckUniqueFields returns text only when the current values break a uniqueness rule; an
        ' empty result lets the save go through.
        Dim pUniqueFilter As String = CheckUniqueFields(mData)
        If pUniqueFilter <> "" Then
            ' The pending edit is discarded, so the caller's changes are lost, then mData is
            ' flagged invalid with the returned text as its error before False is returned.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = pUniqueFilter
            Return False
        End If
        Return mData.Update()
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Offset and optional start position are passed through unchanged.
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' Defaults mirror the interface: member query on, not deep, not local.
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
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Assignment takes one of three paths: object references go straight to mData, dotted names
    ''' are written on a sub-object, and everything else is a value assignment.
    ''' </summary>
    Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Item = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also true for strings, so the String test sends strings to the value
            ' paths. An object value takes this branch even when pIndex contains a dot.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Sub-property access is switched on here and is not switched off afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                Dim x As ISAFObject
                ' Split at the first dot: "REWARDEDPAYACC.CODE" reads field REWARDEDPAYACC and
                ' writes CODE on it; "A.B.C" reads A and passes "B.C" on to that object.
                x = mData.Field(Left(pIndex, InStr(1, pIndex, ".") - 1))
                x.Field(Mid(pIndex, InStr(1, pIndex, ".") + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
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
        Set(ByVal value As String)
            mData.Query = value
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
    ''' <summary>
    ''' Keys handled here return values built by this wrapper; any other key falls through to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A fresh params set is built on every read: ID is both clustered and primary, two
                ' unique indexes each cover one field, and the three payment-account keys get
                ' plain indexes.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    Dim lParams As ISAFParams
                    lParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "Clustered") = "ID"
                    ParamsValue(lParams, "Primary") = "ID"
                    ParamsValue(lParams, "U_ERDisability_CODE", "Unique") = True
                    ParamsValue(lParams, "U_ERDisability_CODE", "Field_1") = "CODE"
                    ParamsValue(lParams, "U_ERDisability_DXCODE", "Unique") = True
                    ParamsValue(lParams, "U_ERDisability_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(lParams, "I_ERDisability_IDUNREWARDEDPAYACC", "Field_1") = "IDUNREWARDEDPAYACC"
                    ParamsValue(lParams, "I_ERDisability_IDREWARDEDPAYACC", "Field_1") = "IDREWARDEDPAYACC"
                    ParamsValue(lParams, "I_ERDisability_IDSICKFUNDREWPA", "Field_1") = "IDSICKFUNDREWPA"
                    Return lParams

                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' Bounds (1, 2) give two rows of three columns: dependent object type, its
                    ' column holding this record's ID, and a Boolean flag, False for EPPersonRow
                    ' and True for WRPersonDisability.
                    Dim ldeps(1, 2) As Object
                    ldeps(0, 0) = "EPPersonRow"
                    ldeps(0, 1) = "IDWRDISABILITY"
                    ldeps(0, 2) = False
                    ldeps(1, 0) = "WRPersonDisability"
                    ldeps(1, 1) = "IDWRDISABILITY"
                    ldeps(1, 2) = True
                    Return ldeps

                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Returns the wrapper's own text, not mData's; the two differ after a failed
                    ' Update until IsValid runs.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.saObjAllowZoom
                    ' Zoom and attachments are always reported off, whatever mData holds.
                    Return False

                Case ISAFObjectAttributeEnum.saObjHasAttachment
                    Return False

                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ' Fixed class identifier returned without consulting mData.
                    Return 3083

                Case Else
                    Return mData.Attributes(index)

            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same reference-versus-value split as the Field setter; every write goes to
            ' mData, so setting ErrorDescription here does not change what the getter returns.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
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
    ''' Later assignments replace only mSAFConnect; mData keeps the connection it received on first
    ''' use and its fields are not rebuilt.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent is this wrapper, kept separate from mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs after mData has both its parent and its connection, so field setup works
                ' against a fully wired object.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain storage; nothing else in this class reads mParent.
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
