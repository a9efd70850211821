' A COM-visible table object for person-work records that wraps an inner ISAFObject supplied by
' the connection and forwards most of the interface to it. Setting SAFConnect is the entry point:
' its first call asks the connection for the inner object, makes this wrapper that object's
' Parent, and runs InitFields to define the columns, the linked-object fields and the base query.
' Until SAFConnect has been set, mData is Nothing, so any member that touches it throws. Execute,
' Field and Attributes do some work here before they forward: Execute builds parameters and routes
' "UpdateTableStruc", Field splits dotted names, and Attributes answers the index list, the child
' relations, the error text and the class ID itself. IsValid and Attributes share
' mErrorDescription, which holds the engine's text from the last failed validation.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' With ClassInterfaceType.None and ComDefaultInterface, COM clients see only the ISAFObject
''' interface. The ProgId is the name by which COM creates the class.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ProgId("WRPersonWork_NET.WRPersonWork")>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class WRPersonWork
Implements ISAFObject

    ''' <summary>
    ''' Connection passed in through the SAFConnect property. It is also the source of new
    ''' ISAFParams objects, through Parent.newISAFParams, in Execute and in the Indexes attribute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner engine object that holds the fields, the records and the cursor. It is created once,
    ''' by the first SAFConnect assignment, and nearly every interface member here reads or writes
    ''' it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored by the Parent setter and returned by its getter. It is separate from the Parent
    ''' of the inner object, which SAFConnect sets to this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Written only by IsValid when validation fails, and read back through
    ''' Attributes(SAFObjectAttributeErrorDescription). It is an empty string until a validation has
    ''' failed.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Public, so it can be called directly as well as through Execute. The structure update itself
    ''' is done by the inner object, working from the field list that InitFields built. The function
    ''' has no declared type, so it returns Object.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        Dim lStrucChange As Integer
        lStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        ' pParams is passed on ByRef, so if the inner Execute replaces the params object, the
        ' caller receives the new one.
        UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams)
    End Function

    ''' <summary>
    ''' When params is omitted, a fresh params object is created and handed back through the ByRef
    ''' argument. A non-zero pID is then stored under "ID" with the sub-key "1". For example,
    ''' Execute("X", Nothing, 42) sends params holding ID 42. When params is supplied, pID is
    ''' ignored, even if it is non-zero.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If (params Is Nothing) Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this match case-insensitive, so "updatetablestruc" takes the
        ' same route.
        Select Case name
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)

            Case Else
                ' Every other command name goes to the inner object unchanged, together with the
                ' params built or received above.
                Return mData.Execute(name, params)

        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner field list in a fixed order: system ID and flags, user-data columns,
    ''' system foreign-key integers, then varObject link fields. It runs once, from the SAFConnect
    ''' setter, before any query is made. The index names used in Attributes refer to the
    ''' foreign-key fields declared here, so a renamed key must be renamed in both places.
    ''' </summary>
    Private Sub InitFields()
        Dim aField As ISAFField
        With mData.Fields
            ' The list is cleared first, so a repeated call rebuilds it and does not add duplicate
            ' fields.
            .Clear()


            ' ID is the auto-numbered system key. The ID-based links, NEXT, and the "Primary" and
            ' "Clustered" entries in Attributes all depend on it.
            aField = .newField()
            With aField
                .Name = "ID"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeAutoIncrement) = True
                .Attributes(SAFFieldAttributeSystem) = True
                .IndexType = IndexTypeEnum.IndexUnique
            End With
            .Add(aField)

            ' System small integer that is not marked as user data.
            aField = .newField()
            With aField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(SAFFieldAttributeSystem) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "BEGINDATE"
                .FType = SAFDataType.varDate
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            ' BEGINDOC, DIVISION, EMPLREGCODE, ENDDOC and OCCUPATION are the only columns marked
            ' Required. Each is a string limited to 127 characters. The other user-data columns
            ' are optional.
            aField = .newField()
            With aField
                .Name = "BEGINDOC"
                .FType = SAFDataType.varString
                .Size = 127
                .Attributes(SAFFieldAttributeRequired) = True
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "DIVISION"
                .FType = SAFDataType.varString
                .Size = 127
                .Attributes(SAFFieldAttributeRequired) = True
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EMPLEXPORT"
                .FType = SAFDataType.varBoolean
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EMPLEXPORTEDBEGIN"
                .FType = SAFDataType.varBoolean
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EMPLEXPORTEDEND"
                .FType = SAFDataType.varBoolean
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EMPLFREEZE"
                .FType = SAFDataType.varBoolean
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            ' EMPLNOTE and FILELINK are the only strings given 255 characters rather than 127.
            aField = .newField()
            With aField
                .Name = "EMPLNOTE"
                .FType = SAFDataType.varString
                .Size = 255
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EMPLOYMENTBEGIN"
                .FType = SAFDataType.varDate
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EMPLREGCODE"
                .FType = SAFDataType.varString
                .Size = 127
                .Attributes(SAFFieldAttributeRequired) = True
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "ENDDATE"
                .FType = SAFDataType.varDate
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "ENDDOC"
                .FType = SAFDataType.varString
                .Size = 127
                .Attributes(SAFFieldAttributeRequired) = True
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            ' EXPERIENCED, EXPERIENCEM and EXPERIENCEY are three separate small integers, not one
            ' combined value.
            aField = .newField()
            With aField
                .Name = "EXPERIENCED"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EXPERIENCEM"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EXPERIENCEY"
                .FType = SAFDataType.SAFSmallInt
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            ' Memo type with no Size set, unlike the string columns.
            aField = .newField()
            With aField
                .Name = "EXPLANATION"
                .FType = SAFDataType.varMemo
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EXTRAWORK"
                .FType = SAFDataType.varBoolean
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "FILELINK"
                .FType = SAFDataType.varString
                .Size = 255
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "OCCUPATION"
                .FType = SAFDataType.varString
                .Size = 127
                .Attributes(SAFFieldAttributeRequired) = True
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            ' TARIFF is stored as currency and WORKLOAD as a double, so WORKLOAD can hold
            ' fractional values.
            aField = .newField()
            With aField
                .Name = "TARIFF"
                .FType = SAFDataType.varCurrency
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "WORKLOAD"
                .FType = SAFDataType.varDouble
                .Attributes(SAFFieldAttributeUserData) = True
            End With
            .Add(aField)


            ' Foreign keys from here on are system integers. Those with IndexNonUnique must match
            ' the index list in Attributes(SAFObjectAttributeIndexes).
            aField = .newField()
            With aField
                .Name = "IDWRJOB"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDERPOSITION"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDWRPERSON"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDERDIVISION"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDERWORK"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDEREMPLOYMENTACT"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            ' Points to another row of this same table. The FIRST link follows it forward, NEXT
            ' follows it in reverse, and the first entry in Children uses it.
            aField = .newField()
            With aField
                .Name = "IDFIRST"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDEREMPLPLACE"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDEREMPLTYPE"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDEREMPLFREEZE"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
                .IndexType = IndexTypeEnum.IndexNonUnique
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "IDSAFFILE"
                .FType = SAFDataType.varInteger
                .Attributes(SAFFieldAttributeSystem) = True
                .Attributes(SAFFieldAttributeForeignKey) = True
            End With
            .Add(aField)

            ' Each varObject field resolves to a row of LinkObject. LinkProperty pairs that
            ' object's column (Name) with the local column (Value) that supplies the key.
            ' LinkQuery "ID=<?>" is the condition on the linked side. Here the IDWRJOB value
            ' selects the WRJOB row with the same ID.
            aField = .newField()
            With aField
                .Name = "WRJOB"
                .FType = SAFDataType.varObject
                .LinkObject = "WRJOB"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRJOB"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "ERPOSITION"
                .FType = SAFDataType.varObject
                .LinkObject = "ERPOSITION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPOSITION"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "WRPERSON"
                .FType = SAFDataType.varObject
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "ERDIVISION"
                .FType = SAFDataType.varObject
                .LinkObject = "ERDIVISION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERDIVISION"
                End With
            End With
            .Add(aField)

            ' RetrieveOnly, and it reuses IDERDIVISION, which ERDIVISION already links on.
            ' ERPERSON, WRPOSITION and ERJOB follow the same pattern, reusing the keys of
            ' WRPERSON, ERPOSITION and WRJOB, so each key loads two related objects.
            aField = .newField()
            With aField
                .Name = "WRDIVISION"
                .FType = SAFDataType.varObject
                .Attributes(SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "WRDIVISION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERDIVISION"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "ERPERSON"
                .FType = SAFDataType.varObject
                .Attributes(SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERPERSON"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "ERWORK"
                .FType = SAFDataType.varObject
                .LinkObject = "ERWORK"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERWORK"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EREMPLOYMENTACT"
                .FType = SAFDataType.varObject
                .LinkObject = "EREMPLOYMENTACT"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYMENTACT"
                End With
            End With
            .Add(aField)

            ' Reverse link back into this table: LinkProperty maps the other rows' IDFIRST to this
            ' row's ID. For example, the row with ID 10 gets as NEXT the rows whose IDFIRST is 10.
            aField = .newField()
            With aField
                .Name = "NEXT"
                .FType = SAFDataType.varObject
                .LinkObject = "WRPERSONWORK"
                .LinkAttributes = LinkAttributeEnum.LinkReverse
                .LinkQuery = "IDFIRST=<?>"
                With .LinkProperty
                    .Name = "IDFIRST"
                    .Value = "ID"
                End With
            End With
            .Add(aField)

            ' Forward counterpart of NEXT. A row whose IDFIRST is 10 gets row 10 as FIRST.
            aField = .newField()
            With aField
                .Name = "FIRST"
                .FType = SAFDataType.varObject
                .LinkObject = "WRPERSONWORK"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EREMPLPLACE"
                .FType = SAFDataType.varObject
                .LinkObject = "EREMPLPLACE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLPLACE"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EREMPLTYPE"
                .FType = SAFDataType.varObject
                .LinkObject = "EREMPLTYPE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLTYPE"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EREMPLFREEZE"
                .FType = SAFDataType.varObject
                .LinkObject = "EREMPLFREEZE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLFREEZE"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "WRPOSITION"
                .FType = SAFDataType.varObject
                .Attributes(SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "WRPOSITION"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDERPOSITION"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "ERJOB"
                .FType = SAFDataType.varObject
                .Attributes(SAFFieldAttributeRetrieveOnly) = True
                .LinkObject = "ERJOB"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRJOB"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.varObject
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(aField)

            aField = .newField()
            With aField
                .Name = "SAFFILE"
                .FType = SAFDataType.varObject
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.LinkForward
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(aField)


        End With
        ' Base query over every column. A later assignment to Query on the interface replaces it.
        mData.Query = "SELECT * FROM WRPERSONWORK"
    End Sub

    ''' <summary>
    ''' Returns a constant and never touches mData, so it works before SAFConnect has been set.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WRPersonWork"
        End Get
    End Property

    ''' <summary>
    ''' This member and the ones down to EOF, apart from Field and IsValid, pass straight to the
    ''' inner object. Their results and the cursor position come entirely from the engine.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' start is forwarded even when it is Nothing, so the engine decides what an omitted start
    ''' means.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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
            Return mData.Count()
        End Get
    End Property

    ''' <summary>
    ''' The flags are passed by name, so a change in the order of the inner method's parameters does
    ''' not swap them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery:=memberQuery, deep:=deep, localQuery:=localQuery)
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

    ''' <summary>
    ''' The defaults given here, rows -1 and start and fields Nothing, are forwarded as they are, so
    ''' their meaning is decided by the inner object.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads are forwarded as they are. Writes take one of three routes, depending on the value's
    ''' type and on whether the name contains a dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)

            ' Strings are reference types in .NET, so IsReference alone would be True for them.
            ' The TypeOf test keeps strings on the value-assignment route with the number, date
            ' and Boolean values. Only other objects go through the reference assignment.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' The search uses a binary compare, so the outcome does not depend on Option
                ' Compare Text.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' A name such as "WRJOB.X" is split only at its first dot. The object held in
                    ' field "WRJOB" then receives the value for "X", and any further dots are left
                    ' for that object to handle. Sub-property access is switched on here and not
                    ' reset afterwards.
                    mData.let_Attributes(SAFObjectAttributeSubPropertyAccess, True)
                    Dim lDot As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' For "WRJOB.NAME", lDot is 6, Left gives "WRJOB" and Mid gives "NAME". If
                    ' that field holds no object, lLinked is Nothing and the next line throws.
                    Dim lLinked As ISAFObject = mData.Field(Left(pIndex, lDot - 1))
                    lLinked.Field(Mid(pIndex, lDot + 1)) = Value
                Else
                    ' Names without a dot are set on the inner object by value.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are kept only on the inner object. Setting Query here replaces the
    ''' SELECT assigned in InitFields.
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
            mData.Query = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF report the inner object's cursor state.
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
    ''' On failure, the engine's error text is copied into mErrorDescription, where
    ''' Attributes(SAFObjectAttributeErrorDescription) returns it. The text is not cleared on success, so it keeps
    ''' the last failure.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Validation is done by the inner object. Only a failure changes state here.
            Dim lRes As Boolean = mData.IsValid
            If Not lRes Then
                mErrorDescription = mData.Attributes(SAFObjectAttributeErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            Else
                Return lRes
            End If
        End Get
    End Property

    ''' <summary>
    ''' Bookmark values are opaque here and pass through unchanged in both directions.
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
    ''' The getter answers five attribute indexes itself and forwards the rest. The setter keeps
    ''' nothing locally, so writing Indexes or ClassID reaches the inner object while the getter
    ''' still returns the local values.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new params object is built on every call. ID is both the clustered and the
                ' primary key, and each entry I_WRPersonWork_<name> declares a one-column index on
                ' that field. The list matches the foreign keys that InitFields marks
                ' IndexNonUnique, and it must be kept in step when one is added or removed.
                ' IDEREMPLOYEE and IDSAFFILE have no IndexType and no entry.
                Case SAFObjectAttributeIndexes
                    Dim linkProps As ISAFParams
                    linkProps = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(linkProps, "Clustered") = "ID"
                    ParamsValue(linkProps, "Primary") = "ID"
                    ParamsValue(linkProps, "I_WRPersonWork_IDWRJOB", "Field_1") = "IDWRJOB"
                    ParamsValue(linkProps, "I_WRPersonWork_IDERPOSITION", "Field_1") = "IDERPOSITION"
                    ParamsValue(linkProps, "I_WRPersonWork_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    ParamsValue(linkProps, "I_WRPersonWork_IDERDIVISION", "Field_1") = "IDERDIVISION"
                    ParamsValue(linkProps, "I_WRPersonWork_IDERWORK", "Field_1") = "IDERWORK"
                    ParamsValue(linkProps, "I_WRPersonWork_IDEREMPLOYMENTACT", "Field_1") = "IDEREMPLOYMENTACT"
                    ParamsValue(linkProps, "I_WRPersonWork_IDFIRST", "Field_1") = "IDFIRST"
                    ParamsValue(linkProps, "I_WRPersonWork_IDEREMPLPLACE", "Field_1") = "IDEREMPLPLACE"
                    ParamsValue(linkProps, "I_WRPersonWork_IDEREMPLTYPE", "Field_1") = "IDEREMPLTYPE"
                    ParamsValue(linkProps, "I_WRPersonWork_IDEREMPLFREEZE", "Field_1") = "IDEREMPLFREEZE"
                    Return linkProps
                ' aRels(2, 2) gives a 3 by 3 array, because the bounds are inclusive. Each row
                ' lists a child type, that child's column holding this row's ID, and a False flag.
                ' The first row is this table itself through IDFIRST, which matches the NEXT link.
                Case SAFObjectAttributeChildren
                    Dim aRels(2, 2) As Object
                    aRels(0, 0) = "WRPersonWork"
                    aRels(0, 1) = "IDFIRST"
                    aRels(0, 2) = False
                    aRels(1, 0) = "EPPersonRow"
                    aRels(1, 1) = "IDWRPERSONWORK"
                    aRels(1, 2) = False
                    aRels(2, 0) = "EPEmplExp"
                    aRels(2, 1) = "IDWRPERSONWORK"
                    aRels(2, 2) = False
                    Return aRels
                ' Returns the text captured by the last failed IsValid, or an empty string if
                ' there has been none.
                Case SAFObjectAttributeErrorDescription
                    Return mErrorDescription
                ' These two attributes are answered False here and never passed to the engine.
                Case propAudit
                    Return False
                Case propOnlyNewFields
                    Return False
                ' The class ID is a fixed value returned here; the inner object is not asked for
                ' it.
                Case SAFObjectAttributeClassID
                    Return 3162
                ' Every other attribute comes from the inner object.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same split as the Field setter: non-string objects are assigned by
            ' reference, and strings and value types go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored only on the inner object.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData and fixes the order of setup: the inner object's Parent
    ''' is set to this wrapper and its connection assigned, and only then does InitFields run,
    ''' because it writes to mData.Fields. Later assignments replace mSAFConnect but leave mData and
    ''' its connection as they were.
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
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores and returns mParent. It does not touch mData or its Parent, which remains this
    ''' wrapper.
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
