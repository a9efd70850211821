' Defines a COM-visible pay account record object that wraps an inner ISAFObject from the
' connection and forwards most calls to it. The first assignment of SAFConnect creates that inner
' object, makes this class its parent and builds the field list in InitFields. SAFConnect must
' therefore be set before any other member, since they all dereference mData. Update, IsValid,
' Execute, the Field setter and Attributes add their own rules on top of the inner object: filling
' the export and DX codes, stamping and clearing a flag bit on save, a uniqueness check, a
' required Code, record aggregation with audit logging, dotted sub-field writes, and the index and
' child-table lists. Option Compare Text makes every string comparison in the file
' case-insensitive, including the empty-value checks and the Execute name match.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
<ComVisible(True)> _
  <ComDefaultInterface(GetType(ISAFObject))> _
  <ProgId("ERPayAccount_NET.ERPayAccount")> _
  <ClassInterface(ClassInterfaceType.None)> _
Partial Public Class ERPayAccount
    Implements ISAFObject

    'Class ERPayAccount 
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and fields. It is created in the SAFConnect setter and
    ''' is Nothing until then, so any member that reaches it earlier raises a
    ''' NullReferenceException.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' The parent given by the caller through the Parent property. It is separate from
    ''' mData.Parent, which the SAFConnect setter sets to this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Set only by IsValid and returned by Attributes(SAFObjectAttributeErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Saves the current record through mData after filling defaults and checking uniqueness. The
    ''' defaults and the stamp are written first, so CheckUniqueFields sees the values that would be
    ''' stored, including a generated DXCODE, which InitFields marks as a unique index. The result
    ''' is the inner Update result, or False when the check reports a clash.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update

        ' An empty or null ExportCode takes its value from GetDXCode, the same call used for
        ' DXCode below. IsDBNull is tested first, and OrElse stops before the string comparison
        ' would run on a DBNull.
        If IsDBNull(mData.Field("ExportCode")) OrElse mData.Field("ExportCode") = "" Then mData.let_Field("ExportCode", GetDXCode(mData))
        ' DXCode is filled independently of ExportCode. A record with neither value calls
        ' GetDXCode twice, and a record with only ExportCode set still gets a DXCode.
        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then mData.let_Field("DXCode", GetDXCode(mData))

        ' TS is restamped with the local time on every save. This happens before the uniqueness
        ' check, so the stamp is written even when the save is then cancelled.
        mData.let_Field("TS", Now())
        ' Clears the 256 bit of SYS_FLAGS and keeps every other bit. Xor 256 flips that bit, and
        ' And with the original leaves it at 0 in either case. With 260 (256 + 4): 260 Xor 256 =
        ' 4, and 260 And 4 = 4. With 4: 4 Xor 256 = 260, and 4 And 260 = 4.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        Dim s As String

        ' Check for uniqueness
        s = CheckUniqueFields(mData)
        ' A non-empty string from CheckUniqueFields is the error text. The edit is cancelled, the
        ' validity flag is set to False, and the text is stored on the inner object. mData.Update
        ' is not reached.
        If s <> "" Then
            CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid, False)
            Update = False
            ' The uniqueness message is stored on mData, so a caller reads it through mData's
            ' attributes. This class answers SAFObjectAttributeErrorDescription from
            ' mErrorDescription, which only IsValid sets.
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription, s)
            Exit Function
        End If

        ' Update
        Update = mData.Update()
    End Function

    ' Returns true if all data entered are valid
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get

            ' Checks this layer if validation is specified
            If Not mData.IsValid Then
                ' The inner object's error text is copied so that Attributes(SAFObjectAttributeErrorDescription)
                ' returns it. IsValid stays False.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                ' Exit Property without an assignment leaves the Boolean result at its default,
                ' False. The same applies to the Code failure below.
                Exit Property
            End If
            ' With no current record there is nothing to check at this layer. An empty or
            ' exhausted set therefore counts as valid.
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If

            '     Check the Code field - Cannot be Empty
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is the translated field name followed directly by the translated
                ' error text. No separator is added here.
                mErrorDescription = _
                mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent) & _
                mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent)
                Exit Property
            End If

            ' Reached only when the inner object is valid and Code holds a value.
            ' mErrorDescription is not cleared on this path, so it keeps the text of the last
            ' failed check.
            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Merges the records listed under the ID entry of pParams, passing each one to AggrRec
    ''' together with mData and the full pParams. The result is True when at least one AggrRec call
    ''' returns True. Otherwise the Object result stays Nothing rather than False. The method is
    ''' public, so it can be called directly as well as through Execute.
    ''' </summary>
    Function AggregateRecords(ByRef pParams As ISAFParams) _
     As Object
        Dim lID As Integer
        Dim lData As ISAFObject
        Dim lParams As ISAFParams
        ' Each child of the ID entry carries one record ID as its value under the empty name.
        For Each lParams In ParamsObject(pParams, "ID")
            lID = ParamsValue(lParams, "")
            ' An Integer used as a condition is True for any nonzero value, so an ID of 0 is
            ' skipped without calling AggrRec.
            If lID Then
                ' After a True result, later IDs are still processed; only the result flag is set.
                If AggrRec(mData, lID, pParams) _
                Then AggregateRecords = True
            End If
        Next

        ' The log entry is written only when auditing for this type returns LogActivityAggregate, and it is
        ' written whether or not any record was merged. It is logged as LogActionUpdate against the
        ' target record, passing that record's Code.
        If mSAFConnect.GetAudit(0, "REGISTER", SAFType) = _
         LogActivityEnum.LogActivityAggregate Then
            ' Looks up the target's Code, using the type name as the table name. Val reads the
            ' leading number of TargetID. For example, "12" gives SELECT Code FROM ERPayAccount
            ' WHERE ID=12, and a value with no leading digits gives ID=0.
            lData = mSAFConnect.Parent.InitObject( _
             "SELECT Code FROM " & SAFType & _
             " WHERE ID=" & Val(ParamsValue(pParams, "TargetID")))
            ' No log entry is written when the target row is not found.
            If Not lData.EOF Then
                mSAFConnect.WriteLog(LogActionEnum.LogActionUpdate, SAFType, _
                  ParamsValue(pParams, "TargetID"), SAFType & " Aggregated/Updated", _
                  lData.Field("code"))
            End If
            lData = Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs a named method. AggregateRecords is handled here, and every other name goes to
    ''' mData.Execute with the same params. Because params is ByRef, a params object created here is
    ''' handed back to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, _
     Optional ByRef params As ISAFParams = Nothing, _
     Optional ByVal pID As Integer = Nothing) _
     As Object Implements ISAFObject.Execute

        ' Checks this layer
        If params Is Nothing Then
            ' Without params, a fresh set is made. A nonzero pID is then stored under the ID entry
            ' with the sub-name "1", which is the entry AggregateRecords iterates. pID defaults to
            ' 0, because Nothing for an Integer is 0.
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Executes this method
        Select Case name
         ' Name matching is case-insensitive under Option Compare Text, so "aggregaterecords" also
         ' lands here. A handled name returns without reaching mData.
         Case "AggregateRecords" : Return AggregateRecords(params)
        End Select
        ' .......end of Checks layers Execute
        Execute = mData.Execute(name, params)

    End Function

    ''' <summary>
    ''' Rebuilds the field list of mData from scratch and then sets its storage and working queries.
    ''' It is called from the SAFConnect setter only when mData has just been created, because it
    ''' reads mData.Fields.
    ''' </summary>
    Private Sub InitFields()
        Dim oField As ISAFField
        Dim oFields As ISAFFields = mData.Fields

        ' Clearing first means a repeated call replaces the list instead of appending a second
        ' copy of every field.
        oFields.Clear()

        ' Every field follows the same steps: newField creates it, the With block sets name, type,
        ' size and attributes, and Add puts it into the list.
        oField = oFields.newField
        With oField
            ' ID is the auto-increment primary key. AggregateRecords, the forward and reverse link
            ' queries, and the Clustered and Primary entries of SAFObjectAttributeIndexes all rely
            ' on it.
            .Name = "ID"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .IndexType = IndexTypeEnum.IndexPrimary
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' SYS_FLAGS is the short whose 256 bit Update clears on every save.
            .Name = "SYS_FLAGS"
            .FType = sfShort
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' RECORD_STATE and TYPE below each hold a single character.
            .Name = "RECORD_STATE"
            .FType = sfString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "TYPE"
            .FType = sfString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' TS is the system timestamp that Update overwrites with Now on each save.
            .Name = "TS"
            .FType = sfDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "TARIFF"
            .FType = sfDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "SCHEDULERATIO"
            .FType = sfCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' SAFINDEX, NAME, EXPORTCODE, DXCODE and CODE are the five required fields, each a
            ' string of up to 127 characters.
            .Name = "SAFINDEX"
            .FType = sfString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "NOTSAVEWORKTIME"
            .FType = sfBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "NAME"
            .FType = sfString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            ' The non-unique NAME index matches I_ERPayAccount_NAME in SAFObjectAttributeIndexes.
            ' A change to either list needs the same change in the other.
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "MINVALUE"
            .FType = sfCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' EXPORTCODE is required, and Update fills it, like DXCODE, from GetDXCode when it is
            ' empty or null.
            .Name = "EXPORTCODE"
            .FType = sfString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "DXCODE"
            .FType = sfString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            ' DXCODE and CODE are the two unique indexes. They match U_ERPayAccount_DXCODE and
            ' U_ERPayAccount_CODE in the Attributes getter.
            .IndexType = IndexTypeEnum.IndexUnique
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "COUNTEXTRAHOURS"
            .FType = sfBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' CODE is the field IsValid rejects when it is null or empty.
            .Name = "CODE"
            .FType = sfString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            .IndexType = IndexTypeEnum.IndexUnique
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "ACCOUNTREGISTERS"
            .FType = sfBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
        End With
        oFields.Add(oField)
        ' These ID columns are foreign keys, and the link fields below read them by
        ' name.
        oField = oFields.newField
        With oField
            .Name = "IDGAREGISTER1"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGAREGISTER2"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGAREGISTER3"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGAREGISTER4"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGAREGISTER5"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGBREGISTER1"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGBREGISTER2"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGBREGISTER3"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        ' GBREGISTER5 is defined before GBREGISTER4, both here and in the link fields below. Code
        ' that walks Fields in order sees this sequence.
        oField = oFields.newField
        With oField
            .Name = "IDGBREGISTER5"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGBREGISTER4"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDEXPENSEACCOUNT"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            ' IDEXPENSEACCOUNT, IDBRACCOUNT, IDGRCOMPANY and IDGRARTICLE are the only foreign keys
            ' with a non-unique index, and each is listed again in SAFObjectAttributeIndexes.
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDBRACCOUNT"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGRCOMPANY"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDWORKER"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGRDEPARTMENT"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGRPROJECT"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDDRSTORE"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDGRARTICLE"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            .IndexType = IndexTypeEnum.IndexNonUnique
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDWRINCOME"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDWROECD"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDWRFORMULA"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDDAYFORMULA"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "IDHOURFORMULA"
            .FType = sfInt
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' A forward link resolves one parent row. The ID=<?> query is paired with a
            ' LinkProperty whose Name is the parent's ID column and whose Value names the column
            ' of this record that supplies it, here IDGAREGISTER1.
            .Name = "GAREGISTER1"
            .FType = sfLink
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GAREGISTER2"
            .FType = sfLink
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GAREGISTER3"
            .FType = sfLink
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GAREGISTER4"
            .FType = sfLink
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GAREGISTER5"
            .FType = sfLink
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GBREGISTER1"
            .FType = sfLink
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GBREGISTER2"
            .FType = sfLink
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GBREGISTER3"
            .FType = sfLink
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' As with the ID columns, GBREGISTER5 comes before GBREGISTER4.
            .Name = "GBREGISTER5"
            .FType = sfLink
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GBREGISTER4"
            .FType = sfLink
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        oFields.Add(oField)
        ' The four reverse links below load child rows whose column holds this record's ID,
        ' since each LinkProperty Value is "ID". WRPAYACCOUNTDEP is linked twice, through
        ' IDDEPPAYACCOUNT and through IDWRPAYACCOUNT. These links match the first four rows of
        ' SAFObjectAttributeChildren.
        oField = oFields.newField
        With oField
            .Name = "WRPAYACCOUNTCATREL"
            .FType = sfLink
            .LinkObject = "WRPAYACCOUNTCATREL"
            .LinkAttributes = LinkAttributeEnum.LinkReverse
            .LinkQuery = "IDWRPAYACCOUNT=<?>"
            With .LinkProperty
                .Name = "IDWRPAYACCOUNT"
                .Value = "ID"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' This link field is named NOTCOUNT while its object is WRPAYACCOUNTREL, so code must
            ' ask for NOTCOUNT to reach these rows.
            .Name = "NOTCOUNT"
            .FType = sfLink
            .LinkObject = "WRPAYACCOUNTREL"
            .LinkAttributes = LinkAttributeEnum.LinkReverse
            .LinkQuery = "IDNOTCOUNTWRPAYACCOUNT=<?>"
            With .LinkProperty
                .Name = "IDNOTCOUNTWRPAYACCOUNT"
                .Value = "ID"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "WRPAYACCOUNTDEP"
            .FType = sfLink
            .LinkObject = "WRPAYACCOUNTDEP"
            .LinkAttributes = LinkAttributeEnum.LinkReverse
            .LinkQuery = "IDDEPPAYACCOUNT=<?>"
            With .LinkProperty
                .Name = "IDDEPPAYACCOUNT"
                .Value = "ID"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "DEPPAYACCOUNTS"
            .FType = sfLink
            .LinkObject = "WRPAYACCOUNTDEP"
            .LinkAttributes = LinkAttributeEnum.LinkReverse
            .LinkQuery = "IDWRPAYACCOUNT=<?>"
            With .LinkProperty
                .Name = "IDWRPAYACCOUNT"
                .Value = "ID"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' EXPENSEACCOUNT and BRACCOUNT both point at the BRACCOUNT object, one through
            ' IDEXPENSEACCOUNT and the other through IDBRACCOUNT. A link field's name therefore
            ' need not match its LinkObject.
            .Name = "EXPENSEACCOUNT"
            .FType = sfLink
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEXPENSEACCOUNT"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "BRACCOUNT"
            .FType = sfLink
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GRCOMPANY"
            .FType = sfLink
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' WORKER resolves to an EREMPLOYEE record through IDWORKER. Its name is also the
            ' prefix that a dotted write such as WORKER.NAME uses in the Field setter.
            .Name = "WORKER"
            .FType = sfLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GRDEPARTMENT"
            .FType = sfLink
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GRPROJECT"
            .FType = sfLink
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "DRSTORE"
            .FType = sfLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "GRARTICLE"
            .FType = sfLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "WRINCOME"
            .FType = sfLink
            .LinkObject = "WRINCOME"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRINCOME"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "WROECD"
            .FType = sfLink
            .LinkObject = "WROECD"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWROECD"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            ' WRFORMULA, DAYFORMULA and HOURFORMULA all load from the WRFORMULA object, each
            ' through its own ID column.
            .Name = "WRFORMULA"
            .FType = sfLink
            .LinkObject = "WRFORMULA"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRFORMULA"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "DAYFORMULA"
            .FType = sfLink
            .LinkObject = "WRFORMULA"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDAYFORMULA"
            End With
        End With
        oFields.Add(oField)
        oField = oFields.newField
        With oField
            .Name = "HOURFORMULA"
            .FType = sfLink
            .LinkObject = "WRFORMULA"
            .LinkAttributes = LinkAttributeEnum.LinkForward
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDHOURFORMULA"
            End With
        End With
        oFields.Add(oField)

        ' The storage query names the WRPayAccount table, while the working query below reads
        ' ERPAYACCOUNT. The child links and SAFObjectAttributeChildren also use WRPayAccount-style
        ' column names such as IDWRPAYACCOUNT.
        mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = _
         "SELECT * FROM WRPayAccount"
        ' The Query setter can later replace this working query; it leaves the storage attribute
        ' above unchanged.
        mData.Query = "SELECT * FROM ERPAYACCOUNT"
    End Sub

    '//////////////////////////////////////////////////////////////
    ' ISAFObject Interface Methods
    '//////////////////////////////////////////////////////////////

    ' Returns the name of the Class (in most cases equal to the SAF table name)
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' AggregateRecords also uses this value as the audit type and as the table name in its
            ' lookup SQL, so changing it changes that query.
            Return "ERPayAccount"
        End Get
    End Property
    ''' <summary>
    ''' Init, like the navigation and state members below, passes straight to mData with no rules of
    ''' its own.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    ''' <summary>
    ''' AddNew adds no defaults at this layer. ExportCode, DXCode, TS and SYS_FLAGS are filled only
    ''' when Update runs.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim lRes As Boolean
        lRes = mData.AddNew()
        Return lRes
    End Function
    ''' <summary>
    ''' Update also calls this when the uniqueness check fails.
    ''' </summary>
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    ''' <summary>
    ''' Delete goes straight to mData, and no audit entry is written at this layer.
    ''' </summary>
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    ''' <summary>
    ''' The offset and the optional start bookmark are passed on unchanged.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) _
     As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' These defaults are what mData receives when a caller omits the arguments: member query on,
    ''' deep off and local off.
    ''' </summary>
    Private Function Requery( _
     Optional ByVal memberQuery As Boolean = True, _
     Optional ByVal deep As Boolean = False, _
     Optional ByVal localQuery As Boolean = False) As Boolean _
     Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    ''' <summary>
    ''' Find searches forward unless a caller gives a direction.
    ''' </summary>
    Private Function Find( _
          ByVal vFind As String, _
          Optional ByVal direction As SAFFindDirectionEnum = SAFFindForward) As Boolean _
          Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    ''' <summary>
    ''' The new field list goes to mData directly, and InitFields is not run again.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean _
     Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' When a caller omits the arguments, these defaults apply rather than mData's: rows -1, no
    ''' start, all fields and bookmarks included.
    ''' </summary>
    Private Function GetRows( _
     Optional ByVal rows As Integer = -1, _
     Optional ByVal start As Object = Nothing, _
     Optional ByVal fields As Object = Nothing, _
     Optional ByVal includeBookmarks As Boolean = True) _
     As Object Implements ISAFObject.GetRows
        Return mData.GetRows( _
          rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter passes the whole name to mData, leaving any dotted read to the inner object. The
    ''' setter below splits dotted names itself.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get

            Return mData.Field(pIndex)

        End Get
        Set(ByVal Value As Object)

            ' Objects other than strings are assigned through the property setter, while strings
            ' and value types go through let_Field. A String is a reference type, so the TypeOf
            ' test is what keeps it on the value path.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                Dim i As Integer
                ' A dotted name such as "WORKER.NAME" writes into a linked object. The part before
                ' the first dot ("WORKER") picks the link field, and the rest ("NAME") is the
                ' field set on it. SAFObjectAttributeSubPropertyAccess is switched on first and is left on afterwards.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                    ' For "WORKER.NAME" the dot is at position 7, so Left takes 6 characters
                    ' ("WORKER") and Mid starts at 8 ("NAME"). Only the first dot splits the name:
                    ' "A.B.C" writes to "B.C" on the object linked as "A".
                    i = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The link field's value is cast to ISAFObject. A value that is not an
                    ' ISAFObject throws an InvalidCastException.
                    CType(mData.Field(Strings.Left(pIndex, i - 1)), ISAFObject).Field(Mid(pIndex, i + 1)) = Value
                Else
                    ' Plain names are written directly, without turning on sub-property access.
                    mData.let_Field(pIndex, Value)
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Order, Filter, Query, BOF, EOF and Bookmark below all read and write mData directly.
    ''' </summary>
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            ' Setting Query replaces the ERPAYACCOUNT query set in InitFields.
            mData.Query = Value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Answers five attributes itself and passes every other one to mData. The five are the index
    ''' list, the child-table list, this wrapper's error text, and a fixed False for sfUseBilled and
    ''' sfUseCode.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' A new params tree is built on every read, so edits a caller makes to the
                    ' returned tree do not affect later reads.
                    Dim lParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ' Clustered and Primary both name ID. Each named index gives its column under
                    ' Field_1, and the unique ones add a Unique entry set to True. The names and
                    ' columns match the IndexType settings in InitFields.
                    ParamsValue(lParams, "Clustered") = "ID"
                    ParamsValue(lParams, "Primary") = "ID"
                    ParamsValue(lParams, "I_ERPayAccount_NAME", "Field_1") = "NAME"
                    ParamsValue(lParams, "U_ERPayAccount_DXCODE", "Unique") = True
                    ParamsValue(lParams, "U_ERPayAccount_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(lParams, "U_ERPayAccount_CODE", "Unique") = True
                    ParamsValue(lParams, "U_ERPayAccount_CODE", "Field_1") = "CODE"
                    ParamsValue(lParams, "I_ERPayAccount_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
                    ParamsValue(lParams, "I_ERPayAccount_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(lParams, "I_ERPayAccount_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(lParams, "I_ERPayAccount_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    Return lParams
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' Nineteen rows, numbered 0 to 18. Each row holds a table name, a column in
                    ' that table, and a flag. The bounds in Dim must grow with every added row.
                    ' The first four rows match the reverse links built in InitFields. The same
                    ' table can appear more than once under different columns, as WRPayAccountDep,
                    ' WRDisability and WPPersonRows do.
                    Dim info(18, 2)
                    info(0, 0) = "WRPayAccountCatRel"
                    info(0, 1) = "IDWRPAYACCOUNT"
                    info(0, 2) = False
                    info(1, 0) = "WRPayAccountRel"
                    info(1, 1) = "IDNOTCOUNTWRPAYACCOUNT"
                    info(1, 2) = False
                    info(2, 0) = "WRPayAccountDep"
                    info(2, 1) = "IDDEPPAYACCOUNT"
                    info(2, 2) = False
                    info(3, 0) = "WRPayAccountDep"
                    info(3, 1) = "IDWRPAYACCOUNT"
                    info(3, 2) = False
                    ' From row 4 on, the tables have no link field in this class. Rows 4 to 9 and
                    ' row 16 carry True in the third column, and all other rows carry False.
                    info(4, 0) = "WRPersonVacation"
                    info(4, 1) = "IDWRPAYACCOUNT"
                    info(4, 2) = True
                    info(5, 0) = "WDocumentRow"
                    info(5, 1) = "IDWRPAYACCOUNT"
                    info(5, 2) = True
                    info(6, 0) = "WRDisability"
                    info(6, 1) = "IDUNREWARDEDPAYACC"
                    info(6, 2) = True
                    info(7, 0) = "WRDisability"
                    info(7, 1) = "IDREWARDEDPAYACC"
                    info(7, 2) = True
                    info(8, 0) = "WRDisability"
                    info(8, 1) = "IDSICKFUNDREWPA"
                    info(8, 2) = True
                    info(9, 0) = "WRPersonAccount"
                    info(9, 1) = "IDWRPAYACCOUNT"
                    info(9, 2) = True
                    info(10, 0) = "WQReportRow"
                    info(10, 1) = "IDWRPAYACCOUNT"
                    info(10, 2) = False
                    info(11, 0) = "WPStatementRow"
                    info(11, 1) = "IDWRPAYACCOUNT"
                    info(11, 2) = False
                    info(12, 0) = "WPPersonRows"
                    info(12, 1) = "IDAPAYACCOUNT"
                    info(12, 2) = False
                    info(13, 0) = "WPPersonRows"
                    info(13, 1) = "IDWRPAYACCOUNT"
                    info(13, 2) = False
                    info(14, 0) = "WPVacationRow"
                    info(14, 1) = "IDWRPAYACCOUNT"
                    info(14, 2) = False
                    info(15, 0) = "WPVacationAmount"
                    info(15, 1) = "IDWRPAYACCOUNT"
                    info(15, 2) = False
                    info(16, 0) = "WRShift"
                    info(16, 1) = "IDWRPAYACCOUNT"
                    info(16, 2) = True
                    info(17, 0) = "WPReportRow"
                    info(17, 1) = "IDWRPAYACCOUNT"
                    info(17, 2) = False
                    info(18, 0) = "EPPersonRow"
                    info(18, 1) = "IDWRPAYACCOUNT"
                    info(18, 2) = False
                    Return info
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Returns the text last set by IsValid, or the initial empty string if IsValid
                    ' has never failed. Text from a failed Update is stored on mData instead.
                    Return mErrorDescription
                ' sfUseBilled and sfUseCode are fixed at False for this type, whatever mData would
                ' answer.
                Case ISAFObjectAttributeEnum.sfUseBilled
                    Return False
                Case ISAFObjectAttributeEnum.sfUseCode
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same split as the Field setter: non-string objects go through the property
            ' setter, and other values go through let_Attributes. Writing
            ' SAFObjectAttributeErrorDescription here reaches mData, not mErrorDescription.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on mData, not in this wrapper.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ' The ISAFConnect interface
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The connection is stored on every assignment, but only the first one builds mData. A
            ' later assignment does not pass the new connection on, so mData keeps the connection
            ' it was first given.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner object gets its Parent before its SAFConnect. InitFields runs last
                ' because it needs mData and its Fields to exist.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the caller's parent only; no other member of this class reads mParent.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
