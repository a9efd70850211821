' Stand-in for the host framework: the connection, the application server and its registry of business
' objects, over one SQLite database. The host program (example/, a test) creates a SAFConnect and sets
' its settings; the business objects reach everything else through it.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF

    Public Class SAFConnect
        Implements ISAFConnect, IDisposable

        Private ReadOnly mDb As SqliteConnection
        Private ReadOnly mServer As SAFServer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)

        ''' <summary>Settings the host sets: the user, the audit level, and options keyed "Section/Key".</summary>
        Public Property CurrentUserID As Integer
        Public Property AuditLevel As Integer
        Public ReadOnly Property Options As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal databasePath As String, ByVal project As Assembly)
            mDb = New SqliteConnection("Data Source=" & databasePath)
            mDb.Open()
            ' Text as the files compare it under Option Compare Text: 'en' and 'EN' are one code.
            mDb.CreateCollation("VBTEXT", Function(a As String, b As String) StrComp(a, b, CompareMethod.Text))
            mServer = New SAFServer(Me, project)
        End Sub

        Public ReadOnly Property Server As SAFServer
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFDataObject(Me)
        End Function

        Public Sub ExecuteSQL(ByVal sql As String, Optional ByVal flags As SQLExecuteEnum = 0) Implements ISAFConnect.ExecuteSQL
            Execute(sql)
        End Sub

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return CurrentUserID
            End Get
        End Property

        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim value As Object = Nothing
                mAttributes.TryGetValue(index, value)
                Return value
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Function GetAudit(ByVal objID As Integer, ByVal section As String, ByVal objType As String, Optional ByVal p4 As Integer = 0, Optional ByVal activity As Integer = 4) As Integer Implements ISAFConnect.GetAudit
            Return AuditLevel
        End Function

        ''' <summary>Writes one row into the SAFLOG table.</summary>
        Public Sub WriteLog(ByVal action As LogActionEnum, ByVal objType As String, ByVal id As Object, ByVal text As String, ByVal code As Object, Optional ByVal p6 As Integer = 0) Implements ISAFConnect.WriteLog
            Execute("CREATE TABLE IF NOT EXISTS SAFLOG (ID INTEGER PRIMARY KEY AUTOINCREMENT, ACTION INTEGER, OBJTYPE TEXT, OBJID TEXT, TEXT TEXT, CODE TEXT, USERID INTEGER, TS TEXT)")
            Execute("INSERT INTO SAFLOG (ACTION, OBJTYPE, OBJID, TEXT, CODE, USERID, TS) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                    CInt(action), objType, id, text, code, CurrentUserID, Now)
        End Sub

        Public Function GetUserOption(ByVal p1 As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = 0, Optional ByVal p5 As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Return GetOption(p1, section, key, defaultValue, p5)
        End Function

        Public Function GetOption(ByVal p1 As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = 0, Optional ByVal p5 As Boolean = False) As Object Implements ISAFConnect.GetOption
            Dim value As Object = Nothing
            Return If(Options.TryGetValue(section & "/" & key, value), value, defaultValue)
        End Function

        ' ---- SQLite access for the stand-in's own parts; values always go in as parameters ----

        Private Function Command(ByVal sql As String, ByVal values() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = mDb.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDb(values(i)))
            Next
            Return cmd
        End Function

        Public Shared Function ToDb(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-ddTHH:mm:ss")
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            Return value
        End Function

        Public Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
            Using cmd As SqliteCommand = Command(sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using cmd As SqliteCommand = Command(sql, values)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The rows of a query, each a case-insensitive map of column to value (NULL as Nothing).</summary>
        Public Function Rows(ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
            Dim result As New List(Of Dictionary(Of String, Object))
            Using cmd As SqliteCommand = Command(sql, values), reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                    Next
                    result.Add(row)
                End While
            End Using
            Return result
        End Function

        Public Function TableExists(ByVal table As String) As Boolean
            Return CLng(Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", table)) > 0
        End Function

        Public Function Columns(ByVal table As String) As List(Of String)
            Return Rows("SELECT name FROM pragma_table_info(@p0)", table).Select(Function(r) CStr(r("name"))).ToList()
        End Function

        Public Function ColumnExists(ByVal table As String, ByVal column As String) As Boolean
            Return Columns(table).Contains(column, StringComparer.OrdinalIgnoreCase)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mDb.Dispose()
        End Sub
    End Class

    ''' <summary>The application server: params, translation, the licence attributes and InitObject over the registry.</summary>
    Public Class SAFServer
        Implements ISAFServer

        Private ReadOnly mConnect As SAFConnect
        Private ReadOnly mProject As Assembly

        Public Sub New(ByVal connect As SAFConnect, ByVal project As Assembly)
            mConnect = connect
            mProject = project
        End Sub

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        ''' <summary>The stand-in holds no dictionary: a key translates to itself.</summary>
        Public Function Translate(ByVal key As String, Optional ByVal lang1 As SAFLanguageEnum = 2, Optional ByVal lang2 As SAFLanguageEnum = 1) As String Implements ISAFServer.Translate
            Return key
        End Function

        ''' <summary>The stand-in holds no user licence: the licensed count (100) always stays below the count
        ''' the checks compare it with (101), so every user-count check refuses.</summary>
        Public ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Select Case CInt(index)
                    Case 100 : Return 0
                    Case 101 : Return 1
                    Case Else : Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>Raw SQL opens a read-only object; a type name creates that object through the registry,
        ''' applies the filter and opens it.</summary>
        Public Function InitObject(ByVal source As String, Optional ByVal arg2 As String = "", Optional ByVal filter As String = "", Optional ByVal arg4 As String = "", Optional ByVal rsType As SAFRecordSetType = 1) As ISAFObject Implements ISAFServer.InitObject
            Dim obj As ISAFObject
            If source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                obj = New SAFDataObject(mConnect, source)
            Else
                obj = CreateObject(source)
                obj.Filter = filter
            End If
            obj.Init()
            Return obj
        End Function

        ''' <summary>The registry: the project class whose ProgId or name fits, with its SAFConnect set; a name that
        ''' fits none resolves to the class whose storage query (object attribute 21) names that table, and only a
        ''' name that fits no class gets a plain data object over the table of that name.</summary>
        Public Function CreateObject(ByVal progIdOrType As String) As ISAFObject
            Dim name As String = progIdOrType.Split("."c).Last()
            Dim found As Type = ProjectClasses().FirstOrDefault(
                Function(t) String.Equals(t.GetCustomAttribute(Of Runtime.InteropServices.ProgIdAttribute)()?.Value, progIdOrType, StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then StorageClasses().TryGetValue(name, found)
            If found IsNot Nothing Then
                Dim obj As ISAFObject = CType(Activator.CreateInstance(found), ISAFObject)
                obj.SAFConnect = mConnect
                Return obj
            End If
            If Not Regex.IsMatch(name, "^\w+$") Then Throw New ArgumentException("Unknown object type: " & progIdOrType)
            Dim plain As New SAFDataObject(mConnect)
            plain.Query = "SELECT * FROM " & name
            Return plain
        End Function

        Private Function ProjectClasses() As IEnumerable(Of Type)
            Return mProject.GetTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(ISAFObject).IsAssignableFrom(t))
        End Function

        Private mStorage As Dictionary(Of String, Type)

        ''' <summary>Each table that a class's storage query (object attribute 21) names, mapped to that class.</summary>
        Private Function StorageClasses() As Dictionary(Of String, Type)
            If mStorage Is Nothing Then
                mStorage = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                For Each t As Type In ProjectClasses()
                    Dim obj As ISAFObject = CType(Activator.CreateInstance(t), ISAFObject)
                    obj.SAFConnect = mConnect
                    Dim m As Match = Regex.Match(If(TryCast(SAFDataObject.Engine(obj).Attributes(21), String), ""), "\bFROM\s+(\w+)", RegexOptions.IgnoreCase)
                    If m.Success Then mStorage(m.Groups(1).Value) = t
                Next
            End If
            Return mStorage
        End Function
    End Class

End Namespace
