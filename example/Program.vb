' The start: a short host program. It opens the host stand-in (stubs/) on a SQLite file, creates one
' business object of the personnel module through the registry and runs one command on it.
'   SAFExample DATABASE TYPE COMMAND [ARG ...] [--user N] [--audit N] [--option Section/Key=value]
'   COMMAND: list [filter] | add FIELD=value ... | edit ID FIELD=value ... | delete ID | exec NAME [PARAM=value ...]
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Public Module Program

    ''' <summary>
    ''' Collects callbacks from exec: Notify only prints and agrees by returning True, while MsgBox
    ''' also records in Shown that a message box was raised.
    ''' </summary>
    Private Class ConsoleCallback
        Implements ISAFCallback
        ''' <summary>
        ''' Stays False until MsgBox runs; Run reads it after Execute to decide whether the command
        ''' failed.
        ''' </summary>
        Public Shown As Boolean
        Public Function Notify(ByVal id As Integer, ByVal kind As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean Implements ISAFCallback.Notify
            Console.WriteLine("Notify " & CInt(kind) & " " & text & " " & CStr(value))
            Return True
        End Function
        Public Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As SAFMsgBoxStyle, ByVal title As String, ByVal helpFile As String, ByVal helpContext As Integer) As Object Implements ISAFCallback.MsgBox
            Console.WriteLine("MsgBox: " & text)
            Shown = True
            Return Nothing
        End Function
    End Class

    Function Main(ByVal args() As String) As Integer
        Dim words As New List(Of String)
        Dim settings As New List(Of String())
        ' A "--" word takes the next argument as its value and both are skipped, so "db EPPerson
        ' list --user 5" gives words db, EPPerson, list and one setting; a trailing "--x" with no
        ' value lands in words.
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("--") AndAlso i + 1 < args.Length Then
                settings.Add({args(i), args(i + 1)})
                i += 1
            Else
                words.Add(args(i))
            End If
        Next
        ' Database, object type and command are all required; a shorter list exits with code 2.
        If words.Count < 3 Then
            Console.WriteLine("usage: SAFExample DATABASE TYPE list|add|edit|delete|exec [ARG ...] [--user N] [--audit N] [--option Section/Key=value]")
            Return 2
        End If
        Using conn As New SAFConnect(words(0), Reflection.Assembly.Load("MellariaSAFSAFPersonnel"))
            For Each s As String() In settings
                Select Case s(0)
                    Case "--user" : conn.CurrentUserID = CInt(s(1))
                    Case "--audit" : conn.AuditLevel = CInt(s(1))
                    ' The setting is split on "=", so "Sec/Key=a=b" stores only "a", and a setting
                    ' without "=" throws before the Try below.
                    Case "--option" : conn.Options(s(1).Split("="c)(0)) = s(1).Split("="c)(1)
                End Select
            Next
            Try
                ' Run's True or False becomes exit code 0 or 1, and any exception from creating
                ' the object or running the command also gives 1.
                Return If(Run(conn, conn.Server.CreateObject(words(1)), words(2), words.Skip(3).ToList()), 0, 1)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Return 1
            End Try
        End Using
    End Function

    Private Function Run(ByVal conn As SAFConnect, ByVal obj As ISAFObject, ByVal command As String, ByVal rest As List(Of String)) As Boolean
        Select Case command
            Case "list"
                ' The filter must be set before Init so that the opened rows already honour it.
                If rest.Count > 0 Then obj.Filter = rest(0)
                obj.Init()
                Do While Not obj.EOF
                    Console.WriteLine(String.Join(" ", SAFDataObject.Engine(obj).FieldNames.Select(Function(n) n & "=" & Convert.ToString(obj.Field(n)))))
                    obj.NextRec()
                Loop
                Console.WriteLine(obj.Count & " row(s)")
                Return True
            Case "add", "edit", "delete"
                ' Init opens the record set before AddNew or Bookmark can act on it.
                obj.Init()
                If command = "add" Then
                    obj.AddNew()
                Else
                    ' The stand-in's bookmark is the record's ID.
                    obj.Bookmark = CInt(rest(0))
                    If obj.EOF OrElse CInt(obj.Field("ID")) <> CInt(rest(0)) Then
                        Console.WriteLine("No record with that ID")
                        Return False
                    End If
                    ' The ID is dropped so that only FIELD=value pairs remain for the loop below.
                    rest.RemoveAt(0)
                End If
                If command = "delete" Then
                    Console.WriteLine("Deleted: " & obj.Delete())
                    Return True
                End If
                For Each pair As String In rest
                    ' Splitting at the first "=" lets values contain "="; a pair with no "="
                    ' throws and is caught in Main.
                    obj.Field(pair.Substring(0, pair.IndexOf("="c))) = pair.Substring(pair.IndexOf("="c) + 1)
                Next
                ' Validation runs before Update so invalid input is reported without a write
                ' attempt.
                If Not obj.IsValid Then
                    Console.WriteLine("Invalid: " & CStr(obj.Attributes(37)))
                    Return False
                End If
                If Not obj.Update() Then
                    ' When the object still reports itself valid, the failure text is read from
                    ' the engine's attribute 37 instead of the object's.
                    Console.WriteLine("Update failed: " & If(obj.IsValid, CStr(SAFDataObject.Engine(obj).Attributes(37)), CStr(obj.Attributes(37))))
                    Return False
                End If
                Console.WriteLine("Saved, ID=" & CStr(obj.Field("ID")))
                Return True
            Case "exec"
                Dim params As ISAFParams = conn.Parent.newISAFParams()
                Dim callback As New ConsoleCallback
                ParamsValue(params, "CallBack") = callback
                ' rest(0) is the procedure name, so pairs start at the second word; with no words
                ' at all, rest(0) below throws and Main prints the error.
                For Each pair As String In rest.Skip(1)
                    Dim key As String = pair.Substring(0, pair.IndexOf("="c)), value As String = pair.Substring(pair.IndexOf("="c) + 1)
                    If key = "ID" Then
                        Dim ids As String() = value.Split(","c)
                        For n As Integer = 0 To ids.Length - 1
                            ' "ID=3,7" becomes numbered entries: ID 1 holds 3 and ID 2 holds 7.
                            ParamsValue(params, "ID", CStr(n + 1)) = CInt(ids(n))
                        Next
                    Else
                        ParamsValue(params, key) = value
                    End If
                Next
                Dim result As Object = obj.Execute(rest(0), params)
                ' A field-set result is printed as "(fields)" rather than its contents.
                Console.WriteLine("Result: " & Convert.ToString(If(TypeOf result Is ISAFFields, "(fields)", result)))
                ' Only keys the executed procedure actually put into params are printed.
                For Each key As String In {"ReturnID", "ErrorMessage", "Cancelled"}
                    If params.Exists(key) Then Console.WriteLine(key & ": " & Convert.ToString(ParamsValue(params, key)))
                Next
                ' The reports show their failures, the licence refusal among them, as a message box.
                Return Not callback.Shown AndAlso Not Equals(result, False)
        End Select
        ' Any command outside the five cases falls through to here.
        Console.WriteLine("Unknown command: " & command)
        Return False
    End Function

End Module
