' EPPerson implements ISAFObject by handing almost every call to mData, a shared data object it
' gets from the connection's GetISAFObjectImpl the first time SAFConnect is assigned. SAFConnect
' must therefore be set before any other member is used, since until then mData is Nothing. A few
' members add their own logic. The Field setter routes dotted names such as "A.B" to a sub-object.
' IsValid keeps a copy of the error text. Attributes answers the index, child, class-ID and some
' flag queries itself and passes all other queries to mData.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET


Partial Public Class EPPerson
    Implements ISAFObject

#Region "ISAFObject Methods"
    ''' <summary>
    ''' Like most members below, Delete is a private implementation that only forwards to mData, so
    ''' it is reachable only through an ISAFObject reference.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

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
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)

    End Function

    ''' <summary>
    ''' The defaults -1, Nothing and True are passed through unchanged, so any meaning they have is
    ''' decided by mData.GetRows.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, _
    Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

#End Region

#Region "ISAFObject Properties"


    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string reference values use the plain property set on mData.Field, while strings
            ' and value types use let_Field. This check runs before the dot check, so an object
            ' assigned to "A.B" is stored under the full name on mData and is not routed to a
            ' sub-object.
            If (IsReference(Value)) AndAlso Not (TypeOf (Value) Is String) Then
                mData.Field(pIndex) = Value
                Exit Property
            End If

            ' Example: for "Dept.Name", InStr gives dotpos = 5. Left(pIndex, 4) = "Dept" is read
            ' from mData and cast to ISAFObject, and Mid(pIndex, 6) = "Name" is assigned on it.
            ' Only the first dot splits, so "A.B.C" sends "B.C" to sub-object A. CType throws if
            ' that field does not hold an ISAFObject.
            If InStr(1, pIndex, ".") > 0 Then
                ' The sub-property access attribute is switched on for mData before the sub-object
                ' is read.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
                Dim dotpos As Integer
                dotpos = InStr(1, pIndex, ".")
                Dim temp As ISAFObject
                temp = CType(mData.Field(Left(pIndex, dotpos - 1)), ISAFObject)
                temp.Field(Mid(pIndex, dotpos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order() = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter() = Value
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


    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim t As Boolean
            ' Once the False branch has been passed, t is True, so both of the returns below yield
            ' True.
            t = mData.IsValid
            If (t = False) Then
                ' The text is copied here so that the SAFObjectAttributeErrorDescription attribute can
                ' still return it after this call.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
                Return (False)
            End If
            If (mData.EOF) Then Return (True)
            Return (t)

        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get


            ' t and persarr are filled only by the Children and Indexes cases respectively.
            Dim t(,) As Object
            Dim persarr As ISAFParams

            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' The index description is built from a new params collection created by the
                    ' connection's parent, with both the clustered and the primary index on "ID".
                    persarr = mSAFConnect.Parent.newISAFParams
                    ParamsValue(persarr, "Clustered") = "ID"
                    ParamsValue(persarr, "Primary") = "ID"
                    Return (persarr)
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                    ' ReDim t(2, 2) makes a 3 by 3 array with indices 0 to 2. Each row holds a
                    ' child class name, the link field IDEPPERSON, and False.
                    ReDim t(2, 2)
                    t(0, 0) = "EPPersonRow"
                    t(0, 1) = "IDEPPERSON"
                    t(0, 2) = False
                    t(1, 0) = "EPPersonVacation"
                    t(1, 1) = "IDEPPERSON"
                    t(1, 2) = False
                    t(2, 0) = "EPPersonVYear"
                    t(2, 1) = "IDEPPERSON"
                    t(2, 2) = False
                    Return (t)
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' This returns the text that IsValid last copied, not mData's current value. A
                    ' later successful IsValid call leaves it unchanged.
                    Return (mErrorDescription)
                Case ISAFObjectAttributeEnum.safObjAttributesIndividual
                    ' The Individual and ActiveInfo flags both report False, whatever mData holds.
                    Return (False)
                Case ISAFObjectAttributeEnum.safObjAttributesActiveInfo
                    Return False
                ' The class ID is fixed here and is never taken from mData.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    Return (3081)

            End Select
            ' Every index not handled above is answered by mData.
            Return (mData.Attributes(index))
        End Get
        Set(ByVal Value As Object)
            ' The setter uses the same reference-versus-value split as the Field setter.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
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

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' mData is created only on the first assignment. A later assignment replaces
            ' mSAFConnect here, but the existing mData keeps the connection it was given earlier.
            ' InitFields runs last, after mData has been linked to this object and to the
            ' connection.
            If mData Is Nothing Then   'altfel a fost initializat deja
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set

    End Property

    ''' <summary>
    ''' Parent is only stored in mParent and is not passed to mData, whose own Parent stays set to
    ''' this object.
    ''' </summary>
    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
