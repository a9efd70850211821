' Stand-in for the host framework: its generic data object (what SAFConnect.GetISAFObjectImpl returns),
' the field layout it is given, and its link handling, over one SQLite table per object.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New HashSet(Of Integer)
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property LinkObject As String Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String Implements ISAFField.LinkQuery
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue

        Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean Implements ISAFField.Attributes
            Get
                Return mAttributes.Contains(index)
            End Get
            Set(ByVal value As Boolean)
                If value Then mAttributes.Add(index) Else mAttributes.Remove(index)
            End Set
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFField.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property
    End Class

    Public Class SAFFields
        Inherits List(Of ISAFField)
        Implements ISAFFields

        Public Shadows Sub Clear() Implements ISAFFields.Clear
            MyBase.Clear()
        End Sub

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField
        End Function

        Public Shadows Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
            MyBase.Add(field)
        End Sub

        Public Function FindField(ByVal name As String) As ISAFField
            Return Me.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class SAFDataObject
        Implements ISAFObject

        Private Const LinkType As SAFDataType = SAFDataType.SAFExtObject
        Private Const AttrError As Integer = 37, AttrSubProperty As Integer = 7, AttrValid As Integer = 100
        Private Shared ReadOnly EmptyDate As Date = #12/30/1899#
        Private Shared ReadOnly Engines As New ConditionalWeakTable(Of ISAFObject, SAFDataObject)

        Private Class LinkEntry
            Public Key As Object
            Public Obj As ISAFObject
        End Class

        Private ReadOnly mConnect As SAFConnect
        Private ReadOnly mRawSql As String
        Private mFields As ISAFFields = New SAFFields
        Private mQuery As String = "", mFilter As String = "", mOrder As String = ""
        Private mFilterValues As Object() = {}
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mLoaded As Boolean
        Private mEdit As Dictionary(Of String, Object)
        Private mIsNew As Boolean
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private ReadOnly mLinks As New Dictionary(Of String, LinkEntry)(StringComparer.OrdinalIgnoreCase)
        Private mParent As ISAFObject
        Private mSAFConnect As ISAFConnect
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Sub New(ByVal connect As SAFConnect, Optional ByVal rawSql As String = Nothing)
            mConnect = connect
            mSAFConnect = connect
            mRawSql = rawSql
        End Sub

        ''' <summary>The data object behind a business object (the one whose Parent it is), or the object itself.</summary>
        Public Shared Function Engine(ByVal obj As ISAFObject) As SAFDataObject
            Dim data As SAFDataObject = TryCast(obj, SAFDataObject)
            If data Is Nothing AndAlso Not Engines.TryGetValue(obj, data) Then Throw New ArgumentException("Not an object of this host")
            Return data
        End Function

        Public ReadOnly Property Connect As SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        Public ReadOnly Property TableName As String
            Get
                Dim m As Match = Regex.Match(If(mRawSql, mQuery), "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase)
                If Not m.Success Then Throw New InvalidOperationException("The object has no table: " & mQuery)
                Return m.Groups(1).Value
            End Get
        End Property

        ''' <summary>The names of the stored fields, or of the current row's columns when the object has no layout.</summary>
        Public ReadOnly Property FieldNames As IEnumerable(Of String)
            Get
                EnsureOpen()
                If mFields.Count > 0 AndAlso mRawSql Is Nothing Then Return StoredFields().Select(Function(f) f.Name).ToList()
                Return If(Current Is Nothing, New List(Of String), Current.Keys.ToList())
            End Get
        End Property

        ''' <summary>True while a new row or changes to the current row wait for Update.</summary>
        Public ReadOnly Property Pending As Boolean
            Get
                Return mEdit IsNot Nothing
            End Get
        End Property

        Private ReadOnly Property Layout As SAFFields
            Get
                Return CType(mFields, SAFFields)
            End Get
        End Property

        Private Iterator Function StoredFields() As IEnumerable(Of ISAFField)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each f As ISAFField In mFields
                If f.FType <> LinkType AndAlso seen.Add(f.Name) Then Yield f
            Next
        End Function

        ' ---- values by field type ----

        Private Shared Function SqlType(ByVal t As SAFDataType) As String
            Select Case CInt(t)
                Case 1, 3, 4 : Return "INTEGER"
                Case 20, 101, 102 : Return "REAL"
                Case Else : Return "TEXT"
            End Select
        End Function

        Private Shared Function EmptyValue(ByVal f As ISAFField) As Object
            Select Case CInt(f.FType)
                Case 1 : Return False
                Case 3, 4 : Return 0
                Case 20, 101, 102 : Return 0.0
                Case 8 : Return EmptyDate
                Case Else : Return ""
            End Select
        End Function

        Private Shared Function ToField(ByVal value As Object, ByVal f As ISAFField) As Object
            If value Is Nothing OrElse IsDBNull(value) OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso CInt(f.FType) <> 10 AndAlso CInt(f.FType) <> 100) Then Return EmptyValue(f)
            Select Case CInt(f.FType)
                Case 1 : Return If(TypeOf value Is String, CStr(value) <> "0" AndAlso Not CStr(value).Equals("False", StringComparison.OrdinalIgnoreCase), CBool(value))
                Case 3, 4 : Return CInt(If(TypeOf value Is String, Double.Parse(CStr(value), CultureInfo.InvariantCulture), value))
                Case 20, 101, 102 : Return If(TypeOf value Is String, Double.Parse(CStr(value), CultureInfo.InvariantCulture), CDbl(value))
                Case 8 : Return If(TypeOf value Is String, Date.Parse(CStr(value), CultureInfo.InvariantCulture), CDate(value))
                Case 10, 100 : Return CStr(value)
                Case Else : Return value
            End Select
        End Function

        Private Function Typed(ByVal row As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
            For Each key As String In row.Keys.ToList()
                Dim f As ISAFField = Layout.FindField(key)
                If f IsNot Nothing AndAlso f.FType <> LinkType Then
                    row(key) = ToField(row(key), f)
                ElseIf TypeOf row(key) Is Long AndAlso CLng(row(key)) >= Integer.MinValue AndAlso CLng(row(key)) <= Integer.MaxValue Then
                    row(key) = CInt(row(key))
                End If
            Next
            Return row
        End Function

        Private Shared Function Column(ByVal name As String) As String
            If Not Regex.IsMatch(name, "^\w+$") Then Throw New ArgumentException("Not a field name: " & name)
            Return "[" & name & "]"
        End Function

        ' ---- opening ----

        Private Sub EnsureTable()
            If mConnect.TableExists(TableName) Then Return
            Dim cols As New List(Of String) From {"ID INTEGER PRIMARY KEY AUTOINCREMENT"}
            For Each f As ISAFField In StoredFields()
                If Not f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then cols.Add(Column(f.Name) & " " & SqlType(f.FType))
            Next
            mConnect.Execute("CREATE TABLE " & Column(TableName) & " (" & String.Join(", ", cols) & ")")
        End Sub

        Private Sub AddMissingColumns(ByVal names As IEnumerable(Of String))
            Dim have As List(Of String) = mConnect.Columns(TableName)
            For Each name As String In names
                If Not have.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                    Dim f As ISAFField = Layout.FindField(name)
                    mConnect.Execute("ALTER TABLE " & Column(TableName) & " ADD COLUMN " & Column(name) & If(f Is Nothing, "", " " & SqlType(f.FType)))
                    have.Add(name)
                End If
            Next
        End Sub

        Private Sub Open()
            If mRawSql IsNot Nothing Then
                mRows = mConnect.Rows(mRawSql).Select(AddressOf Typed).ToList()
            Else
                EnsureTable()
                Dim sql As String = "SELECT * FROM " & Column(TableName) &
                                    If(mFilter <> "", " WHERE " & mFilter, "") & If(mOrder <> "", " ORDER BY " & mOrder, "")
                mRows = mConnect.Rows(sql, mFilterValues).Select(AddressOf Typed).ToList()
            End If
            mPos = 0
            mLoaded = True
            Reset()
        End Sub

        Private Sub EnsureOpen()
            If Not mLoaded Then Open()
        End Sub

        Private Sub Reset()
            mEdit = Nothing
            mIsNew = False
            mLinks.Clear()
        End Sub

        Private ReadOnly Property Current As Dictionary(Of String, Object)
            Get
                If mIsNew OrElse mPos < 0 OrElse mPos >= mRows.Count Then Return Nothing
                Return mRows(mPos)
            End Get
        End Property

        Public Function Init() As Boolean Implements ISAFObject.Init
            Open()
            Return True
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Dim id As Object = Bookmark
            Open()
            If id IsNot Nothing Then Bookmark = id
            Return True
        End Function

        ' ---- fields and links ----

        Default Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                EnsureOpen()
                Dim dot As Integer = pIndex.IndexOf("."c)
                If dot > 0 Then Return CType(Field(pIndex.Substring(0, dot)), ISAFObject).Field(pIndex.Substring(dot + 1))
                Dim f As ISAFField = Layout.FindField(pIndex)
                If f IsNot Nothing AndAlso f.FType = LinkType Then Return Link(f)
                Dim value As Object = Nothing
                If mEdit IsNot Nothing AndAlso mEdit.TryGetValue(pIndex, value) Then Return value
                If Current IsNot Nothing AndAlso Current.TryGetValue(pIndex, value) Then Return value
                Return If(f Is Nothing, Nothing, EmptyValue(f))
            End Get
            Set(ByVal value As Object)
                EnsureOpen()
                Dim dot As Integer = pIndex.IndexOf("."c)
                If dot > 0 Then
                    CType(Field(pIndex.Substring(0, dot)), ISAFObject).Field(pIndex.Substring(dot + 1)) = value
                    Return
                End If
                Dim f As ISAFField = Layout.FindField(pIndex)
                If f IsNot Nothing AndAlso f.FType = LinkType Then Return
                If mRawSql IsNot Nothing Then Throw New InvalidOperationException("The object is read-only")
                If mEdit Is Nothing Then
                    If Current Is Nothing Then Throw New InvalidOperationException("No current record")
                    mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                End If
                mEdit(pIndex) = If(f Is Nothing, value, ToField(value, f))
            End Set
        End Property

        ''' <summary>The object a link field names, opened on the rows whose LinkProperty.Name column holds this
        ''' row's LinkProperty.Value field; a key of 0 or empty selects no row. With the sub-property flag (7)
        ''' set, a missing record is started.</summary>
        Private Function Link(ByVal f As ISAFField) As ISAFObject
            Dim key As Object = Field(CStr(f.LinkProperty.Value))
            Dim entry As LinkEntry = Nothing
            If mLinks.TryGetValue(f.Name, entry) AndAlso (Equals(entry.Key, key) OrElse Engine(entry.Obj).Pending) Then Return entry.Obj
            Dim obj As ISAFObject = mConnect.Server.CreateObject(f.LinkObject)
            Dim target As SAFDataObject = Engine(obj)
            If target.mFields.Count = 0 Then
                ' A plain table gets the key column that the link looks it up by.
                target.EnsureTable()
                target.AddMissingColumns({CStr(f.LinkProperty.Name)})
            End If
            If key Is Nothing OrElse IsDBNull(key) OrElse CStr(key) = "" OrElse CStr(key) = "0" Then
                obj.Filter = "0=1"
            Else
                obj.Filter = f.LinkQuery.Replace("<?>", "@p0")
                target.mFilterValues = {Mellaria.SAF.SAFConnect.ToDb(key)}
            End If
            obj.Init()
            If obj.EOF AndAlso CBool(If(Attributes(AttrSubProperty), False)) Then
                obj.AddNew()
                If Not CStr(f.LinkProperty.Name).Equals("ID", StringComparison.OrdinalIgnoreCase) Then obj.Field(CStr(f.LinkProperty.Name)) = key
            End If
            mLinks(f.Name) = New LinkEntry With {.Key = key, .Obj = obj}
            Return obj
        End Function

        ' ---- writing ----

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            EnsureOpen()
            If mRawSql IsNot Nothing Then Return False
            Reset()
            mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each f As ISAFField In StoredFields()
                mEdit(f.Name) = If(f.DefaultValue Is Nothing, EmptyValue(f), ToField(f.DefaultValue, f))
            Next
            mIsNew = True
            mAttributes.Remove(AttrValid)
            Return True
        End Function

        Public Function Update() As Boolean Implements ISAFObject.Update
            EnsureOpen()
            Try
                If mRawSql IsNot Nothing Then Throw New InvalidOperationException("The object is read-only")
                ' Linked records this row points at are saved first, so that their new IDs can be stored here.
                For Each name As String In mLinks.Keys.ToList()
                    Dim f As ISAFField = Layout.FindField(name), entry As LinkEntry = mLinks(name)
                    If CStr(f.LinkProperty.Name).Equals("ID", StringComparison.OrdinalIgnoreCase) AndAlso Engine(entry.Obj).Pending Then
                        SaveLink(entry.Obj)
                        Field(CStr(f.LinkProperty.Value)) = entry.Obj.Field("ID")
                        entry.Key = Field(CStr(f.LinkProperty.Value))
                    End If
                Next
                If mEdit IsNot Nothing Then
                    If mIsNew Then Insert() Else WriteChanges()
                End If
                ' Linked records that point at this row are saved after it.
                For Each name As String In mLinks.Keys.ToList()
                    Dim f As ISAFField = Layout.FindField(name), entry As LinkEntry = mLinks(name)
                    If Engine(entry.Obj).Pending Then
                        If Not CStr(f.LinkProperty.Name).Equals("ID", StringComparison.OrdinalIgnoreCase) Then entry.Obj.Field(CStr(f.LinkProperty.Name)) = Field(CStr(f.LinkProperty.Value))
                        SaveLink(entry.Obj)
                    End If
                Next
                mAttributes.Remove(AttrValid)
                Return True
            Catch ex As Exception When TypeOf ex Is Microsoft.Data.Sqlite.SqliteException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentException
                mAttributes(AttrError) = ex.Message
                mAttributes(AttrValid) = False
                Return False
            End Try
        End Function

        ''' <summary>Saves a linked record the way the host saves one: its own checks first, then its Update.</summary>
        Private Shared Sub SaveLink(ByVal obj As ISAFObject)
            If Not obj.IsValid OrElse Not obj.Update() Then
                Throw New InvalidOperationException(obj.SAFType & ": " & CStr(If(Engine(obj).Attributes(AttrError), obj.Attributes(AttrError))))
            End If
        End Sub

        Private Sub Insert()
            Dim names As List(Of String) = mEdit.Keys.Where(Function(k) Not k.Equals("ID", StringComparison.OrdinalIgnoreCase) OrElse CInt(mEdit(k)) <> 0).ToList()
            If mFields.Count = 0 Then AddMissingColumns(names)
            Dim sql As String = If(names.Count = 0, "INSERT INTO " & Column(TableName) & " DEFAULT VALUES",
                "INSERT INTO " & Column(TableName) & " (" & String.Join(", ", names.Select(AddressOf Column)) & ") VALUES (" &
                String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")")
            mConnect.Execute(sql, names.Select(Function(n) mEdit(n)).ToArray())
            Dim row As New Dictionary(Of String, Object)(mEdit, StringComparer.OrdinalIgnoreCase)
            row("ID") = CInt(CLng(mConnect.Scalar("SELECT last_insert_rowid()")))
            mRows.Add(row)
            mPos = mRows.Count - 1
            mEdit = Nothing
            mIsNew = False
        End Sub

        Private Sub WriteChanges()
            Dim names As List(Of String) = mEdit.Keys.Where(Function(k) Not k.Equals("ID", StringComparison.OrdinalIgnoreCase)).ToList()
            If names.Count > 0 Then
                If mFields.Count = 0 Then AddMissingColumns(names)
                Dim values As List(Of Object) = names.Select(Function(n) mEdit(n)).ToList()
                values.Add(Current("ID"))
                mConnect.Execute("UPDATE " & Column(TableName) & " SET " & String.Join(", ", names.Select(Function(n, i) Column(n) & " = @p" & i)) &
                                 " WHERE ID = @p" & names.Count, values.ToArray())
            End If
            For Each pair As KeyValuePair(Of String, Object) In mEdit
                Current(pair.Key) = pair.Value
            Next
            mEdit = Nothing
        End Sub

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            Reset()
            Return True
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            EnsureOpen()
            If mIsNew Then Return CancelUpdate()
            If Current Is Nothing OrElse mRawSql IsNot Nothing Then Return False
            ' The rows that a deleting link (LinkCascadeDelete) selects go with this row.
            For Each f As ISAFField In mFields
                If f.FType = LinkType AndAlso (f.LinkAttributes And LinkAttributeEnum.LinkCascadeDelete) <> 0 Then
                    Dim rows As ISAFObject = Link(f)
                    Do While rows.FirstRec()
                        If Not rows.Delete() Then Return False
                    Loop
                End If
            Next
            mConnect.Execute("DELETE FROM " & Column(TableName) & " WHERE ID = @p0", Current("ID"))
            mRows.RemoveAt(mPos)
            Reset()
            Return True
        End Function

        ' ---- navigation ----

        Private Function MoveTo(ByVal pos As Integer) As Boolean
            EnsureOpen()
            Reset()
            mPos = Math.Max(-1, Math.Min(pos, mRows.Count))
            Return Current IsNot Nothing
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            EnsureOpen()
            If start IsNot Nothing Then Bookmark = start
            Return MoveTo(mPos + off)
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return MoveTo(0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            EnsureOpen()
            Return MoveTo(mRows.Count - 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return MoveTo(mPos - 1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return MoveTo(mPos + 1)
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                EnsureOpen()
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                EnsureOpen()
                Return Not mIsNew AndAlso (mRows.Count = 0 OrElse mPos < 0)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                EnsureOpen()
                Return Not mIsNew AndAlso (mRows.Count = 0 OrElse mPos >= mRows.Count)
            End Get
        End Property

        ''' <summary>The ID of the current row; setting it moves to that row.</summary>
        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return If(Current Is Nothing, Nothing, Current("ID"))
            End Get
            Set(ByVal value As Object)
                EnsureOpen()
                Dim i As Integer = mRows.FindIndex(Function(r) Equals(r("ID"), CInt(value)))
                If i >= 0 Then MoveTo(i)
            End Set
        End Property

        ''' <summary>Moves to the first row, from the start, that also meets the criteria (an SQL condition).</summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            EnsureOpen()
            Dim ids As New HashSet(Of Object)(mConnect.Rows("SELECT ID FROM " & Column(TableName) & " WHERE (" & vFind & ")" &
                                                  If(mFilter <> "", " AND (" & mFilter & ")", ""), mFilterValues).Select(Function(r) CObj(CInt(CLng(r("ID"))))))
            Dim i As Integer = mRows.FindIndex(Function(r) ids.Contains(r("ID")))
            Return i >= 0 AndAlso MoveTo(i)
        End Function

        ''' <summary>Up to rows rows from the current one, as an array (field, row); the position moves past them.</summary>
        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            EnsureOpen()
            If start IsNot Nothing Then Bookmark = start
            Dim names As List(Of String) = If(mRows.Count > 0, mRows(0).Keys.ToList(), New List(Of String))
            Dim first As Integer = Math.Max(mPos, 0)
            Dim n As Integer = Math.Max(0, If(rows < 0, mRows.Count - first, Math.Min(rows, mRows.Count - first)))
            Dim result(names.Count - 1, n - 1) As Object
            For r As Integer = 0 To n - 1
                For c As Integer = 0 To names.Count - 1
                    result(c, r) = mRows(first + r)(names(c))
                Next
            Next
            MoveTo(first + n)
            Return result
        End Function

        ' ---- the rest of the surface ----

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Dim flag As Object = Nothing
                Return Not (mAttributes.TryGetValue(AttrValid, flag) AndAlso Not CBool(flag))
            End Get
        End Property

        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Dim value As Object = Nothing
                mAttributes.TryGetValue(index, value)
                Return value
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case name.ToUpperInvariant()
                Case "GETFIELDS"
                    Return mFields
                Case "UPDATETABLESTRUC"
                    EnsureTable()
                    AddMissingColumns(StoredFields().Select(Function(f) f.Name))
                    Return Nothing
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields = newFields
            Return True
        End Function

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(ByVal value As String)
                mOrder = If(value, "")
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(ByVal value As String)
                mFilter = If(value, "")
                mFilterValues = {}
            End Set
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return If(mRawSql, mQuery)
            End Get
            Set(ByVal value As String)
                mQuery = If(value, "")
            End Set
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mSAFConnect
            End Get
            Set(ByVal value As ISAFConnect)
                mSAFConnect = value
            End Set
        End Property

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
            Set(ByVal value As ISAFObject)
                mParent = value
                If value IsNot Nothing Then Engines.AddOrUpdate(value, Me)
            End Set
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return TableName
            End Get
        End Property
    End Class

End Namespace
