' Job records are handled by a COM-visible business object that wraps a generic data-layer object
' obtained from the connection. Most ISAFObject members pass straight to that inner object, while
' this class adds its own field layout, validation, update stamping, attribute answers and an
' aggregation command. The SAFConnect setter must run first, because it creates the inner object
' and builds its fields, and nearly every other member dereferences it. Update fills DXCode when
' it is blank, stamps TS, clears one SYS_FLAGS bit and rejects duplicates before writing. Execute
' sends "AggregateRecords" to AggregateRecords, which merges each listed source ID into the
' current data and may write an audit entry. Option Compare Text makes string "=" and Select Case
' comparisons case-insensitive, so the name "aggregaterecords" also matches in Execute.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface means COM clients reach the object only through
''' ISAFObject, and they create it by the ProgId.
''' </summary>
<System.Runtime.InteropServices.ProgId("ERJob_NET.ERJob"), _
 System.Runtime.InteropServices.ComVisible(True), _
 System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
 System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class ERJob : Implements ISAFObject

    ''' <summary>
    ''' Holds the connection given through the SAFConnect setter; its Parent supplies translations,
    ''' new parameter objects and ad hoc record sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner data-layer object, created once in the SAFConnect setter; record navigation, field
    ''' access and storage all go through it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in the class reads it.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Only IsValid writes this message, and the Attributes getter returns it for the
    ''' ErrorDescription key. The duplicate message from Update is stored on the inner object's
    ''' attribute, not here.
    ''' </summary>
    Private mErrorDescription As String = ""



    ''' <summary>
    ''' Fills DXCode via GetDXCode when it is DBNull or empty, stamps TS and clears bit 256 of
    ''' SYS_FLAGS. It then runs CheckUniqueFields and writes only when that returns an empty string.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        '---------------------------------------------------------------------------------------
        ' Procedure   : Update
        ' DateTime    : 24/1/2005 10:56
        ' Purpose     : Update SYS_FLAGS
        '---------------------------------------------------------------------------------------

        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            'Get the DXCode
            mData.Field("DXCode") = GetDXCode(mData, "")
        End If

        ' TS is set on every call, even when the uniqueness check then cancels the edit.
        mData.Field("TS") = Now

        ' x And (x Xor 256) clears only bit 256. With 300 (256 + 44), 300 Xor 256 = 44 and 300 And
        ' 44 = 44. With 44 (bit not set), 44 Xor 256 = 300 and 44 And 300 = 44, so the value is
        ' unchanged.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And _
            (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        Dim sError As String

        'Check for unique fields
        sError = CheckUniqueFields(mData)

        ' On a duplicate the pending edit is dropped, the data layer is marked not valid, and the
        ' message goes onto the data layer's error attribute. The update
        ' returns False.
        If sError <> "" Then
            ' Cancelling also discards the DXCode, TS and SYS_FLAGS changes made above.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            ISAFObject_Update = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = sError
        Else
            ' The inner object's own Update result is returned as is.
            ISAFObject_Update = mData.Update
        End If

    End Function


    ''' <summary>
    ''' Validation runs in three stages. It first asks the inner object and copies its error text
    ''' when that fails, then treats an EOF position as valid, and finally requires a non-empty
    ''' Code.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's checks take precedence, so the Code check below is never reached
            ' when they fail.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If

            ' V5.4.000 Support for non Existing Fields
            If mData.EOF Then Return True

            'Check the code
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message joins the translated field name and the translated
                ' "Err_MustHaveAValue" text with no separator between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & _
                   mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
                Return False
            End If


            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each child under the "ID" key of pParams names a source record. Every non-zero source is
    ''' merged by AggrRec into mData, and the full pParams is passed along with it. The result is
    ''' True if at least one merge returned True, otherwise Nothing.
    ''' </summary>
    Public Function AggregateRecords(ByRef pParams As ISAFParams) As Object
        '---------------------------------------------------------------------------------------
        ' Procedure   : AggregateRecords
        ' DateTime    : 2/1/2006 10:27
        '---------------------------------------------------------------------------------------

        Dim nSourceID As Integer

        Dim rsERJob As ISAFObject

        Dim pERJob As ISAFParams

        ' Starts as Nothing rather than False, so callers get Nothing when no merge succeeded or
        ' no IDs were given.
        Dim lResult As Object = Nothing

        For Each pERJob In ParamsObject(pParams, "ID")
            nSourceID = ParamsValue(pERJob, "")

            ' A zero ID, which is what an empty or missing value converts to, is skipped without
            ' calling AggrRec.
            If nSourceID <> 0 Then
                If AggrRec(mData, nSourceID, pParams) Then
                    lResult = True
                End If
            End If
        Next

        'Write the log
        If mSAFConnect.GetAudit(0, "REGISTER", CType(Me, ISAFObject).SAFType, 0, LogActivityEnum.LogActivityAggregate) = LogActivityEnum.LogActivityAggregate Then
            ' The log entry is written only when TargetID is numeric. CLng turns it into a number
            ' before it is concatenated into the SQL, so only a number reaches the WHERE clause.
            If IsNumeric(ParamsValue(pParams, "TargetID")) Then
                ' SAFType supplies the table name, so this reads Code from the ERJob table as a
                ' read-only record set.
                rsERJob = mSAFConnect.Parent.InitObject("SELECT Code FROM " & _
                   CType(Me, ISAFObject).SAFType & " WHERE ID=" & CLng(ParamsValue(pParams, "TargetID")), _
                   "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)

                ' Nothing is logged when no row has that ID; otherwise the target's code goes into
                ' the log entry.
                If Not rsERJob.EOF Then
                    mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, _
                       CType(Me, ISAFObject).SAFType, ParamsValue(pParams, "TargetID"), CType(Me, ISAFObject).SAFType & " Aggregated/Updated", _
                       rsERJob.Field("code"), 0)
                End If
                ' The read-only record set is released as soon as the log is written.
                rsERJob = Nothing
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' When params is Nothing, a fresh parameter object is created. Because params is ByRef, the
    ''' caller receives that new object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, _
               Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, _
               Optional ByVal pID As Int32 = 0) As Object Implements ISAFObject.Execute

        'Support for passing a default parameter into Execute()

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' Storing pID as child "1" under "ID" gives AggregateRecords a single-entry list,
                ' for example pID 42 yields one source ID 42.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If


        ' The match is case-insensitive under Option Compare Text.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Every other command goes to the inner object with pID 0, because any ID is
                ' already in params.
                Return mData.Execute(name, params, 0)
        End Select
    End Function


    ''' <summary>
    ''' Rebuilds the whole field list from scratch, so any field not added here is lost. ID is the
    ''' primary key, and DXCODE and CODE carry unique indexes that must stay in step with the
    ''' unique indexes listed under SAFObjectAttributeIndexes.
    ''' </summary>
    Private Sub InitFields()

        'Deal with default fields getting lost during structure changes

        Dim curField As ISAFField
        With mData.Fields
            ' Clearing first means fields created by the data layer, or by an earlier call, do not
            ' survive.
            .Clear()

            curField = .newField

            With curField
                .Name = "ID"
                .FType = SAFDataType.safDTInteger
                ' ID is auto-incremented and marked as a system field, so it is not treated as
                ' user data.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(curField)


            ' SYS_FLAGS is a small integer, and Update clears its bit 256.
            curField = .newField

            With curField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(curField)


            curField = .newField

            With curField
                ' RECORD_STATE holds a single character and is flagged as user data.
                .Name = "RECORD_STATE"
                .FType = SAFDataType.safDTChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(curField)

            curField = .newField

            With curField
                ' TS is the timestamp that Update sets on each save.
                .Name = "TS"
                .FType = SAFDataType.safDTDatetime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(curField)

            curField = .newField

            With curField
                .Name = "NAME"
                .FType = SAFDataType.safDTChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(curField)

            curField = .newField

            ' DXCODE must stay unique. Update fills it via GetDXCode when it is empty, and the
            ' U_ERJob_DXCODE index in Attributes mirrors it.
            With curField
                .Name = "DXCODE"
                .FType = SAFDataType.safDTChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(curField)

            curField = .newField

            With curField
                ' IsValid checks this field for a value, and the U_ERJob_CODE index in Attributes
                ' mirrors its uniqueness.
                .Name = "CODE"
                .FType = SAFDataType.safDTChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(curField)

            curField = .newField

            ' A reverse object link to ERPOSITION. LinkProperty pairs the child's IDWRJOB with
            ' this record's ID, and LinkQuery filters on IDWRJOB.
            With curField
                .Name = "ERPOSITION"
                .FType = SAFDataType.safDTObject
                .LinkObject = "ERPOSITION"
                .LinkAttributes = LinkAttributeEnum.LinkReverse
                .LinkQuery = "IDWRJOB=<?>"
                With .LinkProperty
                    .Name = "IDWRJOB"
                    .Value = "ID"
                End With
            End With
            .Add(curField)


            ' Uses the same link and query as ERPOSITION, differing only in the RetrieveOnly
            ' attribute.
            curField = .newField
            With curField
                .Name = "ERPOSITION_WRJOB"
                .FType = SAFDataType.safDTObject
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERPOSITION"
                .LinkAttributes = LinkAttributeEnum.LinkReverse
                .LinkQuery = "IDWRJOB=<?>"
                With .LinkProperty
                    .Name = "IDWRJOB"
                    .Value = "ID"
                End With
            End With
            .Add(curField)

        End With
        ' The storage query names the WRJob table while Query below names ERJOB, so the two are
        ' set independently.
        mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = "SELECT * FROM WRJob"

        mData.Query = "SELECT * FROM ERJOB"
    End Sub
    ''' <summary>
    ''' The returned name is also used by AggregateRecords as the table name in its SELECT and as
    ''' the log type.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "ERJob"
        End Get
    End Property
    ' To avoid the SAFFieldDef problems , gives the client a chance to initialise the fields collection
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' Field setup itself already happened in InitFields when SAFConnect was set; this only
        ' calls the inner object's Init.
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Besides external callers, Update calls this to drop a rejected edit.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' The remaining navigation, query and editing members forward to the inner object unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go straight to the inner object. Writes are split only for non-object values
    ''' whose name contains a dot.
    ''' </summary>
    Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Item = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned whole, so a dotted name with an
            ' object value is not split.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' extended syntax of the form "<linkfield>.<relatedfield>" = Value
                ' ( LinkProperty identifies a PrimaryKey )
                Dim nDelim As Integer
                Dim oRelated As ISAFObject

                ' SubPropertyAccess is switched on before the related record is written through the link
                ' field.
                mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess) = True

                ' The split happens at the first dot only, using a case-sensitive search.
                ' "ERPOSITION.NAME" gives the link field "ERPOSITION" and the related field
                ' "NAME"; any further dots stay in the related name.
                nDelim = InStr(1, pIndex, ".", CompareMethod.Binary)

                ' The link field's value is used as an ISAFObject, and the value is written into
                ' that related record.
                oRelated = mData.Field(Left(pIndex, nDelim - 1))
                oRelated.Field(Mid(pIndex, nDelim + 1)) = value

            Else
                mData.Field(pIndex) = value
            End If

        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order()
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Several attribute keys are answered here instead of by the inner object. Every other key,
    ''' and every write, is forwarded to the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim oParams As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    oParams = mSAFConnect.Parent.newISAFParams
                    ' The clustered and primary index is ID, and the two unique indexes repeat the
                    ' DXCODE and CODE settings from InitFields. Renaming a field means updating
                    ' both places.
                    ParamsValue(oParams, "Clustered") = "ID"
                    ParamsValue(oParams, "Primary") = "ID"
                    ParamsValue(oParams, "U_ERJob_DXCODE", "Unique") = True
                    ParamsValue(oParams, "U_ERJob_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(oParams, "U_ERJob_CODE", "Unique") = True
                    ParamsValue(oParams, "U_ERJob_CODE", "Field_1") = "CODE"

                    ISAFObject_Attributes = oParams
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    Dim AFields(,) As Object
                    ' New Object(2, 2) has bounds 0..2 in each dimension, giving 3 rows of child
                    ' type, foreign-key field and a True flag.
                    AFields = New Object(2, 2) {}
                    AFields(0, 0) = "WRPerson"
                    AFields(0, 1) = "IDWRJOB"
                    AFields(0, 2) = True

                    AFields(1, 0) = "WRPersonWork"
                    AFields(1, 1) = "IDWRJOB"
                    AFields(1, 2) = True

                    AFields(2, 0) = "ERPosition"
                    AFields(2, 1) = "IDWRJOB"
                    AFields(2, 2) = True


                    ISAFObject_Attributes = AFields

                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription

                    ISAFObject_Attributes = mErrorDescription

                ' HasInvalids and WantsUndo always report False, whatever the inner object holds.
                Case ISAFObjectAttributeEnum.safAtHasInvalids
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.safAtWantsUndo
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ISAFObject_Attributes = 3087
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If


        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag()
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates the inner object, links it back to this object, gives it the
    ''' connection and builds its fields. Later assignments replace only mSAFConnect; the inner
    ''' object keeps the connection it first received.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is only stored and returned; it is not passed on to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property


End Class
