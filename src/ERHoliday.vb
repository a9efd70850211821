' Wraps an inner record object, mData, that is obtained from the connection and adds
' holiday-specific rules on top of it. Assigning SAFConnect must come first: the first assignment
' creates mData, points its Parent back at this wrapper and builds the field layout, and nearly
' every other member dereferences mData. Update fills in a missing DXCode, stamps TS, clears bit
' 256 of SYS_FLAGS and commits only if the unique-field check passes. IsValid accepts an empty
' cursor but otherwise requires a non-empty Code, and it records why a check failed in
' mErrorDescription. Option Compare Text makes the string comparisons and InStr calls here
' case-insensitive.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients see only ISAFObject, because no class interface is generated. Almost every member
''' passes straight to mData. Only Update, IsValid, Execute, Field set, some Attributes and
''' SAFConnect add logic of their own.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.ProgId("ERHoliday_NET.ERHoliday")> Public Class ERHoliday
    Implements ISAFObject


    'VARIABILES
    Dim mSAFConnect As ISAFConnect

    ''' <summary>
    ''' The inner object that does the real work; it stays Nothing until SAFConnect is first
    ''' assigned, so any delegating member called earlier throws a NullReferenceException.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; mData.Parent is set to this wrapper
    ''' instead.
    ''' </summary>
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid and returned by the ErrorDescription attribute getter, so it holds
    ''' the last validity failure, or "" if none has occurred yet.
    ''' </summary>
    Dim mErrorDescription As String = ""

    'UPDATE
    Private Function S_Update() As Boolean Implements ISAFObject.Update

        ' OrElse short-circuits, so a DBNull value never reaches the string comparison; both
        ' DBNull and "" lead to a generated code.
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        End If

        'LOGIC DEL TS
        mData.Field("TS") = Now

        'BUIDATGE DEL FLAG
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)


        ' The check runs after DXCode, TS and SYS_FLAGS have been written, so it sees the
        ' generated DXCode. The flag line just above keeps every bit except 256: for example, 259
        ' becomes 259 And (259 Xor 256) = 259 And 3 = 3, while 3 stays 3.
        Dim Errors As String = SAFServFunctions.CheckUniqueFields(mData)
        If Errors <> "" Then
            ' Discards the pending edits, including the generated DXCode, TS and flag changes made
            ' above, so a rejected record is not left half-modified.
            Call S_CancelUpdate()
            ' The failure is recorded on mData, not in mErrorDescription, and mData.Update is
            ' never called on this path.
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid, False)
            S_Update = False
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription, Errors)
        Else
            ' Reached only when CheckUniqueFields returned an empty string; the commit result
            ' comes entirely from the inner object.
            S_Update = mData.Update
        End If

    End Function

    'PROPIETATS
    Private ReadOnly Property S_IsValid() As Boolean Implements ISAFObject.IsValid
        Get


            ' A structural failure in the inner object takes priority over the field checks, and
            ' its own message is copied so that the ErrorDescription attribute can report it.
            If Not mData.IsValid Then

                'This error can occur in cursor object if the object does not correspond
                'with the table structure.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If

            ' At EOF there is no current record to check, so an empty or exhausted cursor counts
            ' as valid.
            If mData.EOF Then
                Return True
            End If

            ' The same DBNull-then-empty test as in Update; with Option Compare Text, "" is
            ' compared without regard to case.
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is the translated field name followed directly by the translated
                ' error text, with no separator added between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent,
                                                                 SAFLanguageEnum.SAFLanguageDefault) &
                                    mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent,
                                                                 SAFLanguageEnum.SAFLanguageDefault)
                Return False
            End If

            ' Reached only when the inner object is valid, a record is current and Code is filled.
            Dim vRes As Boolean
            vRes = True
            Return vRes
        End Get
    End Property

    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '------ OBJECT PERSONNEL ---------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------
    '-----------------------------------------------------------------------------

    Private Function S_Execute (ByVal name As string, _
                       Optional ByRef Params As ISAFParams = Nothing,  Optional ByVal pID As Integer = Nothing ) As Object Implements ISAFObject.Execute


        ' Params is ByRef, so when a new parameter set is created here the caller's variable
        ' receives it. The call is then forwarded with 0 as the third argument, not pID.
        If Params Is Nothing Then
            Params = mSAFConnect.Parent.NewISAFParams
            ' pID defaults to 0, so an ID is stored only when the caller passes a non-zero value
            ' and supplies no Params.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(Params, "ID", "1") = pID
            End If
        End If


        Dim vExecute as string
        vExecute = name


        'Original CODE
        S_Execute = mData.Execute(name, Params, 0)


    End Function

    ''' <summary>
    ''' Clears any existing definition and rebuilds the record layout. Only ID, SYS_FLAGS and TS are
    ''' system columns. CODE and DXCODE are unique here. Keep them in line with the unique keys listed
    ''' under SAFObjectAttributeIndexes.
    ''' </summary>
    Private Sub InitFields()
        Dim LocalFields As ISAFFields
        Dim LocalField As ISAFField

        LocalFields = mData.Fields
        ' Clearing first means that calling this again rebuilds the layout instead of appending
        ' duplicate fields.
        LocalFields.Clear()

        ' Each field is created from the collection but becomes part of the layout only once
        ' LocalFields.Add is called on it.
        LocalField = LocalFields.newField()
        With LocalField
            .Name = "ID"
            .FType = SAFDataType.SAFLONGINTEGER
            ' ID is both auto-increment and the primary index, which matches the Primary and
            ' Clustered entries returned under SAFObjectAttributeIndexes.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = IndexTypeEnum.IndexPrimary
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFSMALLINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SAFCHARACTER
            ' RECORD_STATE holds exactly one character.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "TS"
            ' Visual Basic identifiers are case-insensitive, so this is the same enum member as
            ' SAFDATETIME.
            .FType = SAFDataType.safdatetime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            ' SAFINDEX is required but has no index type set.
            .Name = "SAFINDEX"
            .FType = SAFDataType.SAFCHARACTER
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "NAME"
            .FType = SAFDataType.SAFCHARACTER
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "HOURCOUNT"
            .FType = SAFDataType.SAFSMALLINTEGER
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "DXCODE"
            .FType = SAFDataType.SAFCHARACTER
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            ' This unique index corresponds to the U_ERHoliday_DXCODE entry built in the
            ' Attributes getter.
            .IndexType = IndexTypeEnum.IndexUnique
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "CODE"
            .FType = SAFDataType.SAFCHARACTER
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            ' This unique index corresponds to the U_ERHoliday_CODE entry built in the Attributes
            ' getter.
            .IndexType = IndexTypeEnum.IndexUnique
        End With

        LocalFields.Add(LocalField)

        LocalField = LocalFields.newField()
        With LocalField
            .Name = "BEGINDATE"
            .FType = SAFDataType.SAFDATETIME
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With

        LocalFields.Add(LocalField)

        mData.Attributes (ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = "SELECT * FROM WRHoliday"

        ' The default working query is set after the layout is defined; callers can replace it
        ' through the Query property.
        mData.Query = "SELECT * FROM ERHOLIDAY"
    End Sub

    '############################################
    ' AREA D'ATRIBUTS
    '############################################

    '.......... AttrType
    Private ReadOnly Property S_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' A fixed type name that does not depend on the inner object.
            Return "ERHoliday"
        End Get
    End Property

    '############################################
    ' AREA DE METODES
    '############################################


    '.......... Init
    Private Function S_Init() As Boolean Implements ISAFObject.Init
        ' Delegates directly to the inner object; this wrapper adds no initialisation of its own.
        S_Init = mData.Init
    End Function

    '.......... AddNew
    Private Function S_AddNew() As Boolean Implements ISAFObject.AddNew
        S_AddNew = mData.AddNew
    End Function

    '.......... CancelUpdate
    Private Function S_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        S_CancelUpdate = mData.CancelUpdate
    End Function

    '.......... Delete
    Private Function S_Delete() As Boolean Implements ISAFObject.Delete
        S_Delete = mData.Delete
    End Function

    '.......... Move
    Private Function S_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' The offset and the optional start position are forwarded unchanged.
        S_Move = mData.Move(off, start)
    End Function

    '.......... FirstRec
    Private Function S_FirstRec() As Boolean Implements ISAFObject.FirstRec
        S_FirstRec = mData.FirstRec
    End Function

    '.......... LastRec
    Private Function S_LastRec() As Boolean Implements ISAFObject.LastRec
        S_LastRec = mData.LastRec
    End Function

    '.......... PrevRec
    Private Function S_PrevRec() As Boolean Implements ISAFObject.PrevRec
        S_PrevRec = mData.PrevRec
    End Function

    '.......... NextRec
    Private Function S_NextRec() As Boolean Implements ISAFObject.NextRec
        S_NextRec = mData.NextRec
    End Function

    '.......... RecordCount
    Private ReadOnly Property S_Count() As Integer Implements ISAFObject.Count
        Get
            S_Count = mData.Count
        End Get
    End Property


    '.......... Requery
    Private Function S_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The defaults (member query on, deep off, local query off) are applied here before the
        ' call is forwarded.
        S_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function


    '.......... Find
    Private Function S_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        S_Find = mData.Find(vFind, direction)
    End Function

    '.......... ChangeStructure
    Private Function S_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        S_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    '.......... LinkProperty
    Private ReadOnly Property S_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            S_LinkProperty = mData.LinkProperty
        End Get
    End Property

    '.......... GetRows
    Private Function S_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default of -1 rows is forwarded unchanged; how it is interpreted is left to the
        ' inner object.
        S_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''''''''''''''''''''''''''
    '                        '
    '  ADVANCED PROPERTIES   '
    '                        '
    ''''''''''''''''''''''''''

    '.......... Fields
    Private ReadOnly Property S_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' This returns the collection that InitFields filled, so changes to it alter the live
            ' layout.
            S_Fields = mData.Fields
        End Get
    End Property

    '.......... Field
    Private Property S_Field_1(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' The getter passes the name unchanged, so dotted paths are resolved only by the inner
            ' object, unlike the setter below.
            S_Field_1 = mData.Field(pIndex)
        End Get
        Set (ByVal value As Object)
            Dim vValue As Object = value
            Dim i As Integer
            Dim vObj As ISAFObject
            ' Object values other than strings are assigned as references, and their names are
            ' never split on a dot.
            If IsReference(vValue) AndAlso Not TypeOf (vValue) Is String Then
                mData.Field(pIndex) = vValue
            Else
                ' A name containing a dot, such as "Parent.Name", addresses a field of the object
                ' held in the field before the dot.
                If InStr(1, pIndex, ".") > 0 Then 'Parent field
                    ' SAFObjectAttributeSubPropertyAccess is switched on before the linked object is read and is not
                    ' switched off afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                    ' Only the first dot splits the name: "Parent.Name" gives i = 7, Left yields
                    ' "Parent" and Mid from 8 yields "Name". For "A.B.C", "B.C" is passed on to
                    ' the linked object.
                    i = InStr(1, pIndex, ".")
                    ' The field must hold an ISAFObject; any other value fails at this assignment.
                    vObj = mData.Field(Left(pIndex, i - 1))
                    vObj.Field(Mid(pIndex, i + 1)) = vValue
                Else
                    ' Plain values for undotted names go straight to the inner object.
                    mData.Field(pIndex) = vValue
                End If
            End If
        End Set
    End Property


    '.......... Filter
    Private Property S_Filter() As String Implements ISAFObject.Filter
        Get
            S_Filter = mData.Filter
        End Get
        Set (ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    '.......... Order
    Private Property S_Order() As String Implements ISAFObject.Order
        Get
            S_Order = mData.Order
        End Get
        Set (ByVal value As String)
            mData.Order = value
        End Set
    End Property

    '.......... Query
    Private Property S_Query() As String Implements ISAFObject.Query
        Get
            S_Query = mData.Query
        End Get
        Set (ByVal value As String)
            mData.Query = value
        End Set
    End Property

    '.......... BOF
    Private ReadOnly Property S_BOF() As Boolean Implements ISAFObject.BOF
        Get
            S_BOF = mData.BOF
        End Get
    End Property

    '.......... EOF
    Private ReadOnly Property S_EOF() As Boolean Implements ISAFObject.EOF
        Get
            S_EOF = mData.EOF
        End Get
    End Property

    '.......... Bookmark
    Private Property S_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            S_Bookmark = mData.Bookmark
        End Get
        Set (ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property


    '.......... Attributes

    Private Property S_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new parameter set is built on every read and is never cached, so this branch
                ' needs mSAFConnect to be set.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    Dim vParams As ISAFParams

                    vParams = mSAFConnect.Parent.NewISAFParams
                    'Clustered index
                    SAFServFunctions.ParamsValue(vParams, "Clustered") = "ID"

                    'PRIMARY KEY        
                    SAFServFunctions.ParamsValue(vParams, "Primary") = "ID"

                    'UNIQUE KEY
                    SAFServFunctions.ParamsValue(vParams, "U_ERHoliday_DXCODE", "Unique") = True
                    ' Field_1 names the single column in this unique key; it must match the
                    ' IndexUnique field defined in InitFields.
                    SAFServFunctions.ParamsValue(vParams, "U_ERHoliday_DXCODE", "Field_1") = "DXCODE"

                    'UNIQUE KEY
                    SAFServFunctions.ParamsValue(vParams, "U_ERHoliday_CODE", "Unique") = True
                    ' As with DXCODE, this entry must stay in step with the CODE field's unique
                    ' index.
                    SAFServFunctions.ParamsValue(vParams, "U_ERHoliday_CODE", "Field_1") = "CODE"

                    Return vParams
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Returns what IsValid last stored; it does not read the error description
                    ' that Update writes onto mData.
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.Modified
                    ' Always reports False, whatever state the inner object is in.
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.multiline
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ' A fixed class identifier returned without consulting mData.
                    Return 3176

                Case Else
                    ' Every other attribute is read from the inner object.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set (ByVal value As Object)
            ' Mirrors the Field setter: references are assigned as objects, while strings and
            ' plain values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    '.......... Tag
    Private Property S_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on the inner object, so it shares mData's lifetime.
            S_Tag = mData.Tag
        End Get
        Set (ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    '.......... SAFConnect
    Private Property S_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            S_SAFConnect = mSAFConnect
        End Get
        Set (ByVal value As ISAFConnect)
            ' The new connection is kept on every assignment, even when mData already exists.
            mSAFConnect = value

            ' mData is created and the layout built only on the first assignment; later
            ' assignments do not rebuild the fields or pass the new connection on to mData.
            If mData Is Nothing Then
                ' The first value assigned must not be Nothing, because it is dereferenced here
                ' immediately.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs only after mData has its Parent and SAFConnect, because it
                ' writes the fields, the storage query and the Query onto mData.
                Call InitFields()
            End If
        End Set
    End Property

    '.......... Parent
    Private Property S_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            S_Parent = mParent
        End Get
        Set (ByVal value As ISAFObject)
            ' The value is stored only here; it is not passed on to mData, whose Parent stays this
            ' wrapper.
            mParent = value
        End Set
    End Property
End Class
