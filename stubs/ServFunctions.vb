' Stand-in for the host framework: its helper module SAFServFunctions, with the members the personnel
' classes call, doing their work over the stand-in's SQLite database.
Imports System.Globalization
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>The value of the node at path; "" names the node itself. A missing node reads as Nothing.</summary>
        Public Property ParamsValue(ByVal params As ISAFParams, ByVal ParamArray path() As String) As Object
            Get
                Dim node As ISAFParams = Walk(params, path, False)
                Return If(node Is Nothing, Nothing, node.Value)
            End Get
            Set(ByVal value As Object)
                Walk(params, path, True).Value = value
            End Set
        End Property

        Public Function ParamsCount(ByVal params As ISAFParams, ByVal key As String) As Integer
            Return ParamsObject(params, key).Count()
        End Function

        Public Function ParamsObject(ByVal params As ISAFParams, ByVal key As String) As IEnumerable(Of ISAFParams)
            Dim node As ISAFParams = Walk(params, {key}, False)
            Return If(node Is Nothing, New List(Of ISAFParams), node.Children)
        End Function

        Private Function Walk(ByVal params As ISAFParams, ByVal path() As String, ByVal create As Boolean) As ISAFParams
            Dim node As ISAFParams = params
            For Each key As String In path
                If node Is Nothing Then Return Nothing
                If key <> "" Then node = node.Child(key, create)
            Next
            Return node
        End Function

        ''' <summary>A code that the DXCODE column of the object's table does not hold yet.</summary>
        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal p2 As String = "") As String
            Dim data As SAFDataObject = SAFDataObject.Engine(obj)
            Dim n As Long = CLng(data.Connect.Scalar("SELECT COUNT(*) FROM [" & data.TableName & "]")) + 1
            Do While CLng(data.Connect.Scalar("SELECT COUNT(*) FROM [" & data.TableName & "] WHERE DXCODE = @p0", CStr(n))) > 0
                n += 1
            Loop
            Return CStr(n)
        End Function

        ''' <summary>"" when no other row holds the value of a unique key of the wrapper's key list (attribute 55),
        ''' compared without regard to case, else a message naming the field.</summary>
        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Dim data As SAFDataObject = SAFDataObject.Engine(obj)
            Dim keys As ISAFParams = TryCast(obj.Parent.Attributes(55), ISAFParams)
            If keys Is Nothing Then Return ""
            For Each key As ISAFParams In keys.Children
                If CBool(If(ParamsValue(key, "Unique"), False)) Then
                    Dim column As String = CStr(ParamsValue(key, "Field_1"))
                    Dim value As Object = obj.Field(column)
                    If value Is Nothing OrElse IsDBNull(value) OrElse CStr(value) = "" Then Continue For
                    If CLng(data.Connect.Scalar("SELECT COUNT(*) FROM [" & data.TableName & "] WHERE [" & column & "] = @p0 COLLATE VBTEXT AND ID <> @p1", value, obj.Field("ID"))) > 0 Then
                        Return "The value '" & CStr(value) & "' of field " & column & " is already used."
                    End If
                End If
            Next
            Return ""
        End Function

        ''' <summary>Merges record sourceID into ParamsValue(params, "TargetID"): every column of the wrapper's referencing
        ''' array (attribute 39; each object reached through the registry to its table) is pointed at the target, and the
        ''' source record is deleted. When either record does not exist nothing changes and the result is False.</summary>
        Public Function AggrRec(ByVal obj As ISAFObject, ByVal sourceID As Integer, ByVal params As ISAFParams) As Boolean
            Dim data As SAFDataObject = SAFDataObject.Engine(obj)
            Dim conn As SAFConnect = data.Connect
            Dim targetID As Integer = CInt(Val(ParamsValue(params, "TargetID")))
            If targetID = sourceID OrElse CLng(conn.Scalar("SELECT COUNT(*) FROM [" & data.TableName & "] WHERE ID IN (@p0, @p1)", sourceID, targetID)) < 2 Then Return False
            Dim refs As Array = TryCast(obj.Parent.Attributes(39), Array)
            If refs IsNot Nothing Then
                For i As Integer = refs.GetLowerBound(0) To refs.GetUpperBound(0)
                    Dim table As String = SAFDataObject.Engine(conn.Server.CreateObject(CStr(refs.GetValue(i, refs.GetLowerBound(1))))).TableName
                    Dim column As String = CStr(refs.GetValue(i, refs.GetLowerBound(1) + 1))
                    If conn.TableExists(table) AndAlso conn.ColumnExists(table, column) Then
                        conn.Execute("UPDATE [" & table & "] SET [" & column & "] = @p0 WHERE [" & column & "] = @p1", targetID, sourceID)
                    End If
                Next
            End If
            conn.Execute("DELETE FROM [" & data.TableName & "] WHERE ID = @p0", sourceID)
            Return True
        End Function

        ''' <summary>Tidies the comma lists of the record's ...IDS fields before the write: blanks and empty entries go.</summary>
        Public Sub CheckIDFields(ByVal obj As ISAFObject)
            For Each f As ISAFField In obj.Fields
                If f.Name.EndsWith("IDS", StringComparison.OrdinalIgnoreCase) AndAlso f.FType <> SAFDataType.SAFExtObject Then
                    Dim text As String = CStr(If(obj.Field(f.Name), ""))
                    Dim tidy As String = String.Join(",", text.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> ""))
                    If tidy <> text Then obj.Field(f.Name) = tidy
                End If
            Next
        End Sub

        ''' <summary>The stand-in keeps no per-user register filters: "" means no filter.</summary>
        Public Function GetTableFilter(ByVal conn As ISAFConnect, ByVal objType As String, ByVal p3 As Boolean, ByVal p4 As String, ByVal allowEmpty As Boolean, Optional ByRef emptyIncluded As Boolean = False) As String
            Return ""
        End Function

        Public Function SQLDate(ByVal value As Object, ByVal p2 As Boolean, ByVal p3 As Boolean) As String
            Return "'" & CDate(value).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function SQLDouble(ByVal value As Object) As String
            Return CDbl(value).ToString(CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
