' A COM-visible position record object that implements ISAFObject by wrapping an inner ISAFObject,
' mData, and passing most navigation, editing and query calls straight to it. The wrapper adds its
' own field layout, a Code check in IsValid, preparation of DXCode, TS and SYS_FLAGS before
' Update, an AggregateRecords command, and fixed answers for some attributes. The SAFConnect
' setter must run first, because it creates mData, links it back to this object and builds the
' fields; until then every member that touches mData or mSAFConnect works on Nothing. Option
' Compare Text makes the string comparisons and the Select Case on command names case-insensitive.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None means COM clients get no generated class interface and reach this object
''' only through the default ISAFObject interface, under the given ProgId.
''' </summary>
<ProgId("ERPosition_NET.ERPosition"), ComVisible(True), ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), ClassInterface(ClassInterfaceType.None)> _
Public Class ERPosition
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    
    ''' <summary>
    ''' Connection set through the SAFConnect property; also used for translations, new parameter
    ''' sets, user options, audit checks and logging.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that stores and moves through the records; created once, on the first
    ''' SAFConnect assignment.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Error text returned by Attributes(SAFObjectAttributeErrorDescription); only IsValid writes
    ''' to it.
    ''' </summary>
    Private mErrorDescription As String
    
    Public Sub New()
        ' Starting empty means the error attribute reads as an empty string, not Nothing, before
        ' any validation has run.
        mErrorDescription = ""
    End Sub

    'IsValid
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' The underlying object's own checks run first. Its error text is copied because
            ' Attributes(SAFObjectAttributeErrorDescription) on this object returns mErrorDescription,
            ' not mData's.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return (False)
            End If
            ' With no current record there is nothing to check, so the Code rule is skipped and
            ' the object counts as valid.
            If mData.EOF Then Return True
            
            ' OrElse stops before the string comparison when the value is DBNull, so DBNull is
            ' never compared with "".
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message joins the translated field name and the translated error text
                ' directly, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
                Return False
            End If
            
            Return (True)
        End Get
    End Property
    
    ''' <summary>
    ''' Returns True if at least one ID is aggregated successfully, and Nothing otherwise, including
    ''' when the ID list is empty. pParams is passed on unchanged to each AggrRec call and is also
    ''' read for TargetID.
    ''' </summary>
    Function AggregateRecords(ByRef pParams As ISAFParams) As Object
        AggregateRecords = Nothing
        Dim l_ID As Integer
        Dim obj As ISAFObject
        
        Dim params1 As ISAFParams
        For Each params1 In (ParamsObject(pParams, "ID"))
            ' Each child entry under "ID" holds one record ID, read with an empty key.
            l_ID = ParamsValue(params1, "")
            ' A zero ID is False as a condition and is skipped, so zero or missing IDs never reach
            ' AggrRec.
            If l_ID Then
                If AggrRec(mData, l_ID, pParams) Then
                    AggregateRecords = True
                End If
            End If
        Next
        
        ' The log entry is written only when the audit setting for this type reports aggregate
        ' activity, and it is written whether or not any record was aggregated.
        If (mSAFConnect.GetAudit(0, "REGISTER", Me.ISAFObject_SAFType, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate) Then
            ' Val turns TargetID into a number before it goes into the SQL text: "12" gives 12,
            ' "12abc" also gives 12, and non-numeric text gives 0. The table name is the SAFType
            ' string.
            obj = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.ISAFObject_SAFType & " WHERE ID=" & Val(CStr(ParamsValue(pParams, "TargetID"))))
            If Not obj.EOF Then
                ' The target record's Code is the text recorded in the log, so nothing is logged
                ' if TargetID matches no row.
                mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, Me.ISAFObject_SAFType, ParamsValue(pParams, "TargetID"), Me.ISAFObject_SAFType & " Aggregated/Updated", obj("code"))
            End If
            obj = Nothing
        End If

    End Function
    
    ''' <summary>
    ''' pID defaults to 0. It is used only when the caller passes no params; a supplied params
    ''' object is used as it is.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A nonzero pID is stored as a single entry under "ID", which is the list
            ' AggregateRecords walks.
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        
        ' Because of Option Compare Text, "aggregaterecords" in any letter case also selects the
        ' custom handler.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            ' Every other command goes to the inner object, with the params object that may have
            ' just been created above.
            Case Else
                'standard handling
                Return mData.Execute(name, params)
        End Select

    End Function
    
    'init object fields
    Private Sub InitFields()
        ' Builds the column layout of the inner object. Clear runs first, so the list holds only
        ' the fields added here. It is called only from the SAFConnect setter, right after mData
        ' is created.
        Dim fld As Mellaria.SAF.SAFTypeLibNET.ISAFField
        
        With mData.Fields
            .Clear()
            
            fld = .newField
            With fld
                .Name = "ID"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_INTEGER
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                ' The index on ID is declared non-unique here; it is named as primary and
                ' clustered through Attributes(SAFObjectAttributeIndexes) instead.
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.IndexNonUnique
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                ' Update clears the 256 bit of this value before saving.
                .Name = "SYS_FLAGS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "RECORD_STATE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_STRING
                ' Holds a single character.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "WORKLOAD"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_DOUBLE
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                ' Update overwrites this with the current time before every save.
                .Name = "TS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_TIME
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "NAME"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Update fills this from GetDXCode when it is empty, or copies it from CODE when
                ' the UpdateRegisterXML user option is on.
                .Name = "DXCODE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                ' DXCODE and CODE each carry a unique index. The matching index names are returned
                ' from Attributes(SAFObjectAttributeIndexes).
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.IndexUnique
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "CODE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_STRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.IndexUnique
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                ' Foreign key shared by the WRJOB and ERJOB links below.
                .Name = "IDWRJOB"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TYPE_INTEGER
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "ERDIVISIONPOS"
                .FType = SAFDataType.SAF_TYPE_OBJECT
                
                ' Reverse link: the LinkProperty pairs the child's IDERPOSITION column with this
                ' record's ID field, matching the LinkQuery.
                .LinkObject = "ERDIVISIONPOS"
                .LinkAttributes = LinkAttributeEnum.LinkReverse
                .LinkQuery = "IDERPOSITION=<?>"
                With .LinkProperty
                    .Name = "IDERPOSITION"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "WRJOB"
                .FType = SAFDataType.SAF_TYPE_OBJECT
                
                .LinkObject = "WRJOB"
                ' Forward link from this record's IDWRJOB value to the ID of a WRJOB record.
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRJOB"
                End With
            End With
            .Add(fld)
            
            fld = .newField
            With fld
                .Name = "ERJOB"
                .FType = SAFDataType.SAF_TYPE_OBJECT
                ' Uses the same IDWRJOB key as WRJOB but is marked retrieve-only.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERJOB"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRJOB"
                End With
            End With
            .Add(fld)

            ' Default query over the ERPOSITION table; callers can replace it through the Query
            ' property.
            mData.Query = "SELECT * FROM ERPOSITION"

        End With
        
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' This string is also used as the table name in the AggregateRecords SQL and as the
            ' type name in audit and log calls.
            ISAFObject_SAFType = "ERPosition"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim str1 As String
        ' OrElse keeps DBNull out of the string comparison. An empty DXCode is always generated,
        ' whatever the user option says.
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = GetDXCode(mData)
        Else
            ' When the option is on, a non-empty DXCode is replaced with the current Code on every
            ' save.
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML") Then 'same as Code
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        
        mData.Field("TS") = Now
        ' And Not 256 clears only that bit and keeps the others: 260 (256 + 4) becomes 4, and 4
        ' stays 4.
        mData.Field("SYS_FLAGS") = mData.Field("SYS_FLAGS") And Not 256
         
        ' Uniqueness is checked after DXCode is set, so a generated or copied DXCode is checked
        ' too. On a clash the edit is cancelled first, then mData is marked not valid and given
        ' the error, and False is returned without writing.
        str1 = ServFunctions.CheckUniqueFields(mData)
        If str1 <> "" Then
            Me.ISAFObject_CancelUpdate()
            mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = str1
            ISAFObject_Update = False
            Exit Function
        End If

        ' Only reached when no unique-field conflict was found; the result of the inner save is
        ' returned.
        ISAFObject_Update = mData.Update
    End Function 'update

    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Navigation members from here on pass their arguments to the inner object and return its
    ''' result unchanged.
    ''' </summary>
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
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False,
            Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String,
            Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1,
            Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing,
            Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go straight to the inner object. Writes may also reach a field of a linked
    ''' object through a dotted name.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also True for String, so the TypeOf test lets only non-string objects
            ' through this shortcut. Such values are assigned directly, even if the name contains
            ' a dot.
            If IsReference(Value) Then
                If Not TypeOf Value Is String Then
                    mData.Field(pIndex) = Value
                    Exit Property
                End If
            End If
            ' Compare mode 0 is a binary search for the dot, whatever Option Compare Text says.
            If InStr(1, pIndex, ".", 0) > 0 Then
                ' SAFObjectAttributeSubPropertyAccess is turned on before any dotted write.
                mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess) = True
                Dim pos As Integer
                pos = InStr(1, pIndex, ".", 0)
                Dim obj As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                ' Only the first dot splits the name: for "WRJOB.NAME", pos is 6, the linked
                ' object is read from "WRJOB" and "NAME" is set on it; "A.B.C" gives "A" and
                ' "B.C".
                obj = mData.Field(Left(pIndex, pos - 1))
                obj.Field(Mid(pIndex, pos + 1)) = Value
            Else
                ' Names without a dot, and string or value-type values, are written directly to
                ' the inner object.
                mData.Field(pIndex) = Value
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
            ' Some attribute keys get fixed answers from this class; every other key is answered
            ' by the inner object.
            Select Case index
                ' These entries describe the same unique indexes that InitFields
                ' declares. They must change together with the field definitions.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    Dim order As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
                    order = mSAFConnect.Parent.newISAFParams
                    ParamsValue(order, "Clustered") = "ID"
                    ParamsValue(order, "Primary") = "ID"
                    ParamsValue(order, "U_ERPosition_DXCODE", "Unique") = True
                    ParamsValue(order, "U_ERPosition_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(order, "U_ERPosition_CODE", "Unique") = True
                    ParamsValue(order, "U_ERPosition_CODE", "Field_1") = "CODE"
                    Return order
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    
                    ' Dim (4, 2) makes a 5 by 3 array, indexes 0 to 4 and 0 to 2. Each row holds a
                    ' related object type, its column that refers to this record's ID, and a
                    ' Boolean flag.
                    Dim objIDPath(4, 2)
                    objIDPath(0, 0) = "WRPerson"
                    objIDPath(0, 1) = "IDERPOSITION"
                    objIDPath(0, 2) = True
                    objIDPath(1, 0) = "WRPersonWork"
                    objIDPath(1, 1) = "IDERPOSITION"
                    objIDPath(1, 2) = True
                    objIDPath(2, 0) = "ERDivisionPos"
                    objIDPath(2, 1) = "IDERPOSITION"
                    objIDPath(2, 2) = True
                    objIDPath(3, 0) = "EPPersonRow"
                    objIDPath(3, 1) = "IDERPOSITION"
                    objIDPath(3, 2) = False
                    objIDPath(4, 0) = "EPPersonVacation"
                    objIDPath(4, 1) = "IDERPOSITION"
                    objIDPath(4, 2) = False
                    
                    Return objIDPath
                ' Reads the wrapper's own text, so an error description written through the setter
                ' or by Update goes to mData and is not what this returns.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Both move attributes are always reported as False, whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.OBJECT_ATTR_MOVECONTENT
                    Return False
                Case ISAFObjectAttributeEnum.OBJECT_ATTR_MOVEDIRECTORY
                    Return False
                ' Fixed class ID returned directly, never taken from the inner object.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    Return 3098
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get

        Set(ByVal Value As Object)
            ' Both paths pass the value to the inner object's attribute unchanged, whatever its
            ' type.
            If IsReference(Value) Then
                If Not TypeOf Value Is String Then
                    mData.Attributes(index) = Value
                    Exit Property
                End If
            End If
            mData.Attributes(index) = Value
        End Set
    End Property

    
    ''' <summary>
    ''' The tag is kept on the inner object, not in this wrapper.
    ''' </summary>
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
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' The connection can be replaced at any time, but the inner object is created and its
            ' fields built only on the first assignment.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object gets this wrapper as its parent, so it refers back to the outer
                ' object and not to itself.
                mData.Parent = Me
                ' On later assignments only mSAFConnect changes; the inner object keeps the
                ' connection it was given here.
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is stored only in this wrapper and is not passed on to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property


End Class
