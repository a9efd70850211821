' Stand-in for the host framework: the interfaces of its type library that the personnel classes use.
' ISAFObject is implemented by every class of the project, so it carries exactly their 31 members.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFObject
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Default Property Field(ByVal pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        ReadOnly Property IsValid As Boolean
        Property Bookmark As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
        ReadOnly Property SAFType As String
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
    End Interface

    ''' <summary>The connection the host hands to each business object.</summary>
    Public Interface ISAFConnect
        Function GetISAFObjectImpl() As ISAFObject
        ReadOnly Property Parent As ISAFServer
        Sub ExecuteSQL(ByVal sql As String, Optional ByVal flags As SQLExecuteEnum = 0)
        ReadOnly Property UserID As Integer
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
        Function GetAudit(ByVal objID As Integer, ByVal section As String, ByVal objType As String, Optional ByVal p4 As Integer = 0, Optional ByVal activity As Integer = 4) As Integer
        Sub WriteLog(ByVal action As LogActionEnum, ByVal objType As String, ByVal id As Object, ByVal text As String, ByVal code As Object, Optional ByVal p6 As Integer = 0)
        Function GetUserOption(ByVal p1 As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = 0, Optional ByVal p5 As Boolean = False) As Object
        Function GetOption(ByVal p1 As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = 0, Optional ByVal p5 As Boolean = False) As Object
    End Interface

    ''' <summary>The application server, reached as SAFConnect.Parent.</summary>
    Public Interface ISAFServer
        Function newISAFParams() As ISAFParams
        Function Translate(ByVal key As String, Optional ByVal lang1 As SAFLanguageEnum = 2, Optional ByVal lang2 As SAFLanguageEnum = 1) As String
        ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object
        Function InitObject(ByVal source As String, Optional ByVal arg2 As String = "", Optional ByVal filter As String = "", Optional ByVal arg4 As String = "", Optional ByVal rsType As SAFRecordSetType = 1) As ISAFObject
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable(Of ISAFField)
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(ByVal field As ISAFField)
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean
        Property IndexType As IndexTypeEnum
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
        Property DefaultValue As Object
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    ''' <summary>The host's progress and message display, handed in under "CallBack".</summary>
    Public Interface ISAFCallback
        Function Notify(ByVal id As Integer, ByVal kind As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean
        Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As SAFMsgBoxStyle, ByVal title As String, ByVal helpFile As String, ByVal helpContext As Integer) As Object
    End Interface

End Namespace

Namespace Mellaria.SAF.SAFParamsTypeLib

    ''' <summary>A node of the host's params tree: its own value and named children.</summary>
    Public Interface ISAFParams
        Function Exists(ByVal key As String) As Boolean
        Property Value As Object
        Function Child(ByVal key As String, ByVal create As Boolean) As ISAFParams
        ReadOnly Property Children As IEnumerable(Of ISAFParams)
    End Interface

    ''' <summary>The stand-in's params tree; keys are case-insensitive and keep their order.</summary>
    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mKeys As New List(Of String)
        Private ReadOnly mChildren As New Dictionary(Of String, ISAFParams)(StringComparer.OrdinalIgnoreCase)

        Public Property Value As Object Implements ISAFParams.Value

        Public Function Exists(ByVal key As String) As Boolean Implements ISAFParams.Exists
            Return mChildren.ContainsKey(key)
        End Function

        Public Function Child(ByVal key As String, ByVal create As Boolean) As ISAFParams Implements ISAFParams.Child
            Dim node As ISAFParams = Nothing
            If Not mChildren.TryGetValue(key, node) AndAlso create Then
                node = New SAFParams
                mChildren.Add(key, node)
                mKeys.Add(key)
            End If
            Return node
        End Function

        Public ReadOnly Property Children As IEnumerable(Of ISAFParams) Implements ISAFParams.Children
            Get
                Return mKeys.Select(Function(k) mChildren(k)).ToList()
            End Get
        End Property
    End Class

End Namespace
