' Defines a COM-visible row object for the EPPERSONROW table that implements ISAFObject by passing
' nearly every member on to an inner generic ISAFObject held in mData. Assigning SAFConnect brings
' the object to life. The first assignment fetches mData from the connection, points mData's
' Parent back at this wrapper and runs InitFields, which lays out the columns, the linked-object
' fields and the base query. Until then mData is Nothing, so every forwarding member throws a
' NullReferenceException. A few members have logic of their own: Execute, the Field setter,
' IsValid and the Attributes getter, which supplies the index description, the last validation
' error and two fixed flags.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface. COM clients therefore reach
''' the object only through ISAFObject, named here as the default interface, and can create it by
''' the ProgId below.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("EPPersonRow_NET.EPPersonRow")> _
Public Class EPPersonRow
    Implements ISAFObject


    ''' <summary>
    ''' Connection given through the SAFConnect setter. Its first assignment creates mData, and its
    ''' Parent supplies the new params objects that Execute and the Indexes attribute build.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the fields, records and cursor. It is created once, in the
    ''' SAFConnect setter, and almost every member of this class forwards to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent as set by callers through the Parent property. It is stored only here and is not
    ''' passed to mData, whose own Parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Message copied from mData when IsValid fails, and returned for the ErrorDescription
    ''' attribute. It starts empty, and nothing in this class clears it, so it keeps the latest
    ''' failure text until another failed check overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs a named command on mData. When the caller passes no params, a fresh params object is
    ''' made from the connection's parent, and because params is ByRef, the caller's variable
    ''' receives it. A non-zero pID is written only into that new object. Execute("X", Nothing, 42)
    ''' sends params holding 42 under "ID" and "1", Execute("X", p, 42) sends p as it was, and a pID
    ''' of 0 leaves the new params without an ID.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As System.Int32 = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The command name and params go to mData as given, and its result comes back unchanged,
        ' so what each name does is decided entirely by mData.
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the whole field layout on mData.Fields and then the base query. It runs once, from
    ''' the SAFConnect setter, after mData has its Parent and SAFConnect. Each field takes the same
    ''' three steps: take a blank field from newField, set its name, type and attributes in a With
    ''' block, then Add it. A field that is set up but not added never appears in the collection.
    ''' Plain columns come first and object fields last, because each object field names one of the
    ''' earlier columns.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField

        With mData.Fields
            ' Clear empties whatever fields mData already holds, so the collection ends up with
            ' exactly the fields added below, in this order.
            .Clear()

            ' ID is the auto-numbered primary key, with the primary index that matches
            ' the Clustered and Primary entries reported under SAFObjectAttributeIndexes.
            newField = .newField()
            With newField
                .Name = "ID"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .IndexType = IndexTypeEnum.IndexPrimary
            End With
            .Add(newField)
            ' SYS_FLAGS is a system column, like ID.
            newField = .newField()
            With newField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
            End With
            .Add(newField)
            ' The measure fields from AMOUNT through YEARNUM are all user data columns.
            newField = .newField()
            With newField
                .Name = "AMOUNT"
                ' AMOUNT is the only Double column. The other user-data columns use SAFSmallInt,
                ' giSAFDataInteger, giSAFDataExt, giSAFDataDate, giSAFDataBoolean or, for TYPE,
                ' giSAFDataString.
                .FType = SAFDataType.giSAFDataDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "AVGAGE"
                ' AVGAGE, AVGAGEF and AVGAGEM are all SAFSmallInt, while AVGCOUNT, AVGCOUNTF and
                ' AVGCOUNTM are all giSAFDataInteger. Within each trio the three fields differ
                ' only by name.
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "AVGAGEF"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "AVGAGEM"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "AVGCOUNT"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "AVGCOUNTF"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "AVGCOUNTM"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "BEGINDATE"
                ' BEGINDATE is the only date column. MONTHNUM and YEARNUM are separate
                ' small-integer columns, and nothing in this class derives them from BEGINDATE.
                .FType = SAFDataType.giSAFDataDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "DAYCOUNT"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "EXTRAWORK"
                ' EXTRAWORK is the only Boolean column.
                .FType = SAFDataType.giSAFDataBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "HOURCOUNT"
                ' HOURCOUNT, PERCENT and the three WORKLOAD columns all use the giSAFDataExt type.
                .FType = SAFDataType.giSAFDataExt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "MONTHNUM"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "PERCENT"
                .FType = SAFDataType.giSAFDataExt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            ' TYPE is the only Required field and the only one with a size, which caps it at 127
            ' characters.
            newField = .newField()
            With newField
                .Name = "TYPE"
                .FType = SAFDataType.giSAFDataString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "WORKLOAD"
                .FType = SAFDataType.giSAFDataExt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "WORKLOADF"
                .FType = SAFDataType.giSAFDataExt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "WORKLOADU"
                .FType = SAFDataType.giSAFDataExt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "YEARNUM"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
            End With
            .Add(newField)
            newField = .newField()
            ' IDEPPERSON is one of only three fields with a non-unique index. The other two are
            ' IDWRPERSON and IDWRPAYACCOUNT, and SAFObjectAttributeIndexes must list the
            ' same three.
            With newField
                ' All ID* key fields below are system and foreign-key columns. Each one feeds the
                ' link field of the same name without the ID prefix, and ERDISABILITY, ERPERSON
                ' and ERPAYACCOUNT share a key with a WR link.
                .Name = "IDEPPERSON"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(newField)
            newField = .newField()
            With newField
                ' IDWRDISABILITY keeps the default IndexType even though two link fields,
                ' WRDISABILITY and ERDISABILITY, resolve through it.
                .Name = "IDWRDISABILITY"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDWRPERSON"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERDIVISION"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERPOSITION"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERWORK"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDWREDUCATION"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERPERSONSUPPLIES"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDWRPERSONDEPENDENT"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDWRPERSONWORK"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERSANCTION"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERPERSONSANCTION"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERTRAINING"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERPERSONTRAINING"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERACTIVITY"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERPERSONACTIVITY"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERDOCUMENT"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDERPERSONDOCUMENT"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField()
            With newField
                .Name = "IDWRPAYACCOUNT"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(newField)
            ' IDWRPERSONDISABILITY is the last plain column. Every object field added after it
            ' names one of the key columns above in LinkProperty.Value, and each of those keys is
            ' already in the collection by then.
            newField = .newField()
            With newField
                .Name = "IDWRPERSONDISABILITY"
                .FType = SAFDataType.giSAFDataInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
            End With
            .Add(newField)
            newField = .newField
            ' Each object field loads the LinkObject row whose ID matches the value of the local
            ' key field named in LinkProperty.Value. For this field that key is IDEPPERSON.
            ' Renaming a key field means updating the Value here as well. LinkForward is set on
            ' every link in this row.
            With newField
                .Name = "EPPERSON"
                ' The dotted-name branch of the Field setter converts the value of a field like
                ' this one to ISAFObject, so a path such as "EPPERSON.TYPE" reaches the linked
                ' row's own fields.
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "EPPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                ' Every link uses the same "ID=<?>" query text. Only the key column named in
                ' LinkProperty.Value changes from field to field.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEPPERSON"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WRDISABILITY"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "WRDISABILITY"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRDISABILITY"
                End With
            End With
            .Add(newField)
            newField = .newField
            ' ERDISABILITY uses the same key, IDWRDISABILITY, as WRDISABILITY. RetrieveOnly is set
            ' on this link alone. ERPERSON and ERPAYACCOUNT follow the same pattern with
            ' IDWRPERSON and IDWRPAYACCOUNT.
            With newField
                .Name = "ERDISABILITY"
                .FType = SAFDataType.giSAFDataObject
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERDISABILITY"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRDISABILITY"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WRPERSON"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPERSON"
                .FType = SAFDataType.giSAFDataObject
                ' With IDWRPERSON = 7, WRPERSON loads the WRPERSON row with ID 7 and this field
                ' loads the ERPERSON row with ID 7, so one key value selects a row in each of the
                ' two objects.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' The ER links from ERDIVISION onward each have a key column of their own, except
                ' ERPAYACCOUNT.
                .Name = "ERDIVISION"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERDIVISION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERDIVISION"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPOSITION"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERPOSITION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPOSITION"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERWORK"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERWORK"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERWORK"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WREDUCATION"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "WREDUCATION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWREDUCATION"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPERSONSUPPLIES"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERPERSONSUPPLIES"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPERSONSUPPLIES"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WRPERSONDEPENDENT"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "WRPERSONDEPENDENT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSONDEPENDENT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WRPERSONWORK"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "WRPERSONWORK"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSONWORK"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' ERSANCTION and ERPERSONSANCTION are separate links with separate keys. The same
                ' holds for the TRAINING, ACTIVITY and DOCUMENT pairs after them, so the two
                ' objects in a pair can point at unrelated rows.
                .Name = "ERSANCTION"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERSANCTION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERSANCTION"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPERSONSANCTION"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERPERSONSANCTION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPERSONSANCTION"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERTRAINING"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERTRAINING"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERTRAINING"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPERSONTRAINING"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERPERSONTRAINING"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPERSONTRAINING"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERACTIVITY"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERACTIVITY"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERACTIVITY"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPERSONACTIVITY"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERPERSONACTIVITY"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPERSONACTIVITY"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERDOCUMENT"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERDOCUMENT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPERSONDOCUMENT"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "ERPERSONDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPERSONDOCUMENT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "GRARTICLE"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' SAFUSER resolves through IDSAFUSER in the same way as the other links, with no
                ' RetrieveOnly flag.
                .Name = "SAFUSER"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "WRPAYACCOUNT"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "WRPAYACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYACCOUNT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ERPAYACCOUNT"
                .FType = SAFDataType.giSAFDataObject
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERPAYACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYACCOUNT"
                End With
            End With
            .Add(newField)
            newField = .newField
            With newField
                ' Adding another link takes two steps: a key column among the ID fields above, and
                ' an object field here whose LinkProperty.Value names that column.
                .Name = "WRPERSONDISABILITY"
                .FType = SAFDataType.giSAFDataObject
                .LinkObject = "WRPERSONDISABILITY"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSONDISABILITY"
                End With
            End With
            .Add(newField)
        End With

        ' Sets the base query once the fields exist. SELECT * reads every column of EPPERSONROW.
        ' The Query property below can replace this text later, because its setter writes straight
        ' to mData.Query.
        mData.Query = "SELECT * FROM EPPERSONROW"

    End Sub

    ''' <summary>
    ''' Returned as a constant that does not depend on mData, so it can be read even before
    ''' SAFConnect has been set.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' This matches the "I_EPPersonRow_" prefix of the index names reported under
            ' SAFObjectAttributeIndexes.
            Return "EPPersonRow"
        End Get
    End Property
    ''' <summary>
    ''' Init, AddNew, Update, CancelUpdate and Delete go straight to mData and report its Boolean
    ''' result. This class adds no checks of its own, so Update, for example, does not call IsValid
    ''' first.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
    ''' <summary>
    ''' This wrapper sets no field values on a new record. ID, SYS_FLAGS and the keys start as mData
    ''' leaves them.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function
    ''' <summary>
    ''' The offset and optional start position reach mData unchanged, with start defaulting to
    ''' Nothing.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
        ''' <summary>
        ''' FirstRec, LastRec, PrevRec and NextRec move mData's cursor. BOF, EOF, Field and Bookmark
        ''' then read from that same cursor, since all of them share the one inner object.
        ''' </summary>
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
            ' The record count comes directly from mData.
            Return mData.Count
        End Get
    End Property
    ''' <summary>
    ''' The defaults are memberQuery True, deep False and localQuery False. All three reach mData
    ''' unchanged, so the defaults declared here decide what a call with no arguments asks mData to
    ''' do.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    ''' <summary>
    ''' The search searches forward unless a direction is given, and the search string is handed to
    ''' mData without being parsed here.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    ''' <summary>
    ''' mData receives the caller's field set as given. The layout from InitFields is not applied
    ''' again, and the Indexes attribute keeps listing its three fixed indexes whatever the new
    ''' fields are.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    ''' <summary>
    ''' Returns mData's own link property, not one of the per-field LinkProperty objects set up in
    ''' InitFields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' The defaults, including rows = -1, are passed on as they are, and their meaning is left to
    ''' mData.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' This is the same collection that InitFields filled, so callers who change it change
            ' mData's layout directly.
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Reads go straight to mData, dotted names included. Writes take one of three routes. A
    ''' non-string object is assigned through Field. Any other value on a plain name goes through
    ''' let_Field. Any other value on a dotted name is written into the linked object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types in .NET, so the TypeOf check keeps them on the value
            ' path. Without it, a string would go through reference assignment and skip the
            ' dotted-name handling.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Any dot in the name selects the linked-object route, as in "EPPERSON.TYPE".
                If InStr(1, pIndex, ".") > 0 Then
                    ' Sub-property access is set to True on mData before the linked object is
                    ' fetched. Nothing in this setter sets it back, so it stays set on mData after
                    ' the call returns.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                    ' InStr is 1-based. For "EPPERSON.TYPE", lPoint is 9, so Left(pIndex, 8) gives
                    ' "EPPERSON" and Mid(pIndex, 10) gives "TYPE". Only the first dot splits the
                    ' name: "A.B.C" sends "B.C" to the object in field A and leaves the rest to
                    ' that object's Field setter.
                    Dim lPoint As Integer = InStr(1, pIndex, ".")
                    ' The part before the dot must name a field whose value is an ISAFObject, such
                    ' as one of the link fields. If that value is Nothing, the next line throws
                    ' NullReferenceException, and a value of another type fails the conversion.
                    Dim ob As ISAFObject = mData.Field(Left(pIndex, lPoint - 1))
                    ob.Field(Mid(pIndex, lPoint + 1)) = value
                Else
                    ' let_Field is the value-assignment form, used here for strings and for values
                    ' that are not reference types, such as numbers, dates and Booleans.
                    mData.let_Field(pIndex, value)
                End If

            End If
        End Set
    End Property
    ''' <summary>
    ''' Order, Filter and Query are stored on mData as plain text. Nothing here checks them or
    ''' requeries, so any effect on the records depends on mData and on calls such as Requery.
    ''' </summary>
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
            ' This replaces the SELECT text that InitFields wrote.
            mData.Query = Value
        End Set
    End Property
    ''' <summary>
    ''' BOF and EOF come from mData's cursor, and IsValid below also reads EOF.
    ''' </summary>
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
    ''' Asks mData first. On failure it saves mData's ErrorDescription attribute in
    ''' mErrorDescription and returns False. On success it returns True whether or not the cursor is
    ''' at EOF, because ret is already True when the EOF test runs.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret As Boolean = mData.IsValid
            If Not ret Then
                ' The copy is needed because this wrapper's ErrorDescription attribute answers
                ' from mErrorDescription instead of asking mData.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Bookmarks are mData's own values and pass in both directions without conversion.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads answer four attributes here and forward every other index to mData. Writes always go
    ''' to mData, including writes to those four, and reads through this property do not show such
    ''' writes.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new params object is built on every read and describes the row's index layout.
                ' The clustered and primary key is ID. The three single-field indexes name exactly
                ' the fields given IndexNonUnique in InitFields: IDEPPERSON, IDWRPERSON and
                ' IDWRPAYACCOUNT. If a field's IndexType changes there, this list has to change
                ' with it.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    Dim ret As ISAFParams
                    ' Needs mSAFConnect to be set. Each read builds a new object, so a caller that
                    ' changes the returned params does not affect later reads.
                    ret = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(ret, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(ret, "Primary") = "ID"
                    ' Each single-field index is named I_EPPersonRow_ followed by its field name,
                    ' and it lists that field under Field_1.
                    SAFServFunctions.ParamsValue(ret, "I_EPPersonRow_IDEPPERSON", "Field_1") = "IDEPPERSON"
                    SAFServFunctions.ParamsValue(ret, "I_EPPersonRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    SAFServFunctions.ParamsValue(ret, "I_EPPersonRow_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
                    Return ret
                ' Returns the text saved by the last failed IsValid, or an empty string if none
                ' has failed yet.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' Both flags are fixed at False here and are never looked up on mData.
                Case ISAFObjectAttributeEnum.giSAFObjectAttribIsFromTable
                    Return False
                Case ISAFObjectAttributeEnum.giSAFObjectAttribIsLinkOptimized
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same split as the Field setter: non-string objects go through Attributes
            ' property assignment, and everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Tag is stored on mData rather than in this class, so it lasts as long as mData does.
    ''' </summary>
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
            ' The new connection is stored on every call, but mData is built only on the first
            ' one. A later assignment changes the connection that Execute and the Indexes
            ' attribute use for new params, while mData keeps the connection it was given at
            ' creation.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData's Parent is set to this wrapper before InitFields, so the inner object
                ' already has its owner when the fields are built.
                mData.Parent = Me
                ' mData receives the connection before InitFields runs, so the field layout is
                ' built on an object that already has its connection.
                mData.SAFConnect = mSAFConnect
                ' InitFields runs only inside this guard, so the layout and the base query are set
                ' up once per object.
                InitFields()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Parent belongs to this wrapper alone. Setting it does not change mData.Parent, which keeps
    ''' pointing at this object.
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
