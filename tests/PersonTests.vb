Imports Mellaria.SAF
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Xunit

''' <summary>
''' Every test here opens its own in-memory connection through Host.Connect and closes it with
''' Using, so each one starts on empty tables and the first record saved gets ID 1.
''' </summary>
Public Class PersonTests

    <Fact>
    Public Sub ArchivedPersonIsSavedWithTheCodesOfItsEmployee()
        Using conn As SAFConnect = Host.Connect()
            ' The employee is saved first so that it exists as ID 1 for the IDEREMPLOYEE link on
            ' the next line.
            Assert.Equal("", Host.Save(conn.Server.CreateObject("EREmployee"), "CODE", "E7", "DXCODE", "DX7"))
            Dim person As ISAFObject = conn.Server.CreateObject("ERPerson_NET.ERPerson")
            ' CODE is typed as "typed", yet the stored row reads E7 with DXCODE DX7: the person
            ' linked to the employee is saved with the employee's CODE and DXCODE.
            Assert.Equal("", Host.Save(person, "CODE", "typed", "ERECORD_STATE", "A", "IDEREMPLOYEE", 1))
            Assert.Equal("", Host.Save(person, "CODE", "P2", "ERECORD_STATE", "A"))
            ' The same object is reused, and Save's AddNew starts a fresh record each time; this
            ' one has no CODE.
            Assert.Equal("CodeErr_MustHaveAValue", Host.Save(person, "ERECORD_STATE", "A"))
            ' P2 is already stored, so the duplicate is refused with text naming CODE.
            Assert.Contains("CODE", Host.Save(person, "CODE", "P2", "ERECORD_STATE", "A"))
            ' Only two rows exist, because neither refused save wrote anything.
            Dim rows = conn.Rows("SELECT CODE, DXCODE FROM ERPERSON ORDER BY ID")
            Assert.Equal({"E7", "P2"}, rows.Select(Function(r) CStr(r("CODE"))))
            Assert.Equal("DX7", CStr(rows(0)("DXCODE")))
            ' The embedded link that ERPerson adds through GetFields is live.
            person.FirstRec()
            Assert.IsAssignableFrom(Of ISAFObject)(person.Field("EREMPLOYEECATREL"))
        End Using
    End Sub

    <Fact>
    Public Sub NonArchivedPersonIsRefusedByTheLicenceCheck()
        Using conn As SAFConnect = Host.Connect()
            Dim person As ISAFObject = conn.Server.CreateObject("ERPerson")
            ' An empty ERECORD_STATE sends the save to the licence check, which refuses it.
            Assert.Equal("Err_PersonnelUsersCount", Host.Save(person, "CODE", "P1", "ERECORD_STATE", ""))
            ' A Count of 0 shows that the refused record was not kept in the object.
            Assert.Equal(0, person.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CalculateEmplExpStopsAtTheLicenceCheck()
        Using conn As SAFConnect = Host.Connect()
            Dim person As ISAFObject = conn.Server.CreateObject("ERPerson")
            ' The callback records every MsgBox text, so the assert can see that the licence
            ' refusal is the only message.
            Dim callback As New RecordingCallback
            Dim params As ISAFParams = conn.Parent.newISAFParams()
            ParamsValue(params, "CallBack") = callback
            ParamsValue(params, "BeginDate") = #1/1/2026#
            ParamsValue(params, "EndDate") = #12/31/2026#
            person.Execute("CalculateEmplExp", params)
            Assert.Equal({"Err_PersonnelUsersCount"}, callback.Messages)
            ' Either the table was never created or it holds no rows; in both cases no result was
            ' written.
            Assert.False(conn.TableExists("EPEMPLEXP") AndAlso CLng(conn.Scalar("SELECT COUNT(*) FROM EPEMPLEXP")) > 0)
        End Using
    End Sub

    ''' <summary>Each person record: a dotted-name write through WRPERSON (ERPerson, by its storage query) meets
    ''' ERPerson's rules (Code required, the licence check for a non-archived person), creates the person and
    ''' stores its ID, a second write changes it in place, and records are listed by person and deleted.</summary>
    <Theory>
    <InlineData("WRPersonWork")>
    <InlineData("ERPersonSupplies")>
    <InlineData("ERPersonTraining")>
    <InlineData("ERPersonDocument")>
    <InlineData("ERPersonActivity")>
    <InlineData("ERPersonVBalance")>
    <InlineData("WRPersonEducation")>
    <InlineData("WRPersonDependent")>
    <InlineData("ERPersonDisability")>
    <InlineData("ERPersonVacation")>
    <InlineData("ERPersonSanction")>
    <InlineData("ERPersonLanguage")>
    Public Sub PersonRecordWritesThroughItsPersonLink(ByVal type As String)
        Using conn As SAFConnect = Host.Connect()
            Dim rec As ISAFObject = conn.Server.CreateObject(type)
            ' The person has no CODE. EndsWith accepts the linked person's error even if other
            ' text comes before it.
            Assert.EndsWith("CodeErr_MustHaveAValue", Host.Save(rec, "WRPERSON.ERECORD_STATE", "A"))
            ' The person now has a CODE but no archived state, so the licence check refuses it.
            Assert.EndsWith("Err_PersonnelUsersCount", Host.Save(rec, "WRPERSON.CODE", "P0"))
            Assert.False(rec.IsValid)
            ' Both rules are met: the person is created as ID 1 and the record is stored with that
            ' ID.
            Assert.Equal("", Host.Save(rec, "WRPERSON.CODE", "P5", "WRPERSON.ERECORD_STATE", "A"))
            Dim personID As Integer = CInt(rec.Field("IDWRPERSON"))
            Assert.Equal(1, personID)
            ' A dotted write on the saved record changes the linked person in place; the query
            ' below finds a single person row, now P6.
            rec.Field("WRPERSON.CODE") = "P6"
            Assert.True(rec.Update())
            ' A second record links to the existing person by ID alone, with no dotted fields.
            Assert.Equal("", Host.Save(rec, "IDWRPERSON", personID))
            Assert.Equal({"P6"}, conn.Rows("SELECT CODE FROM ERPERSON").Select(Function(r) CStr(r("CODE"))))

            rec.Filter = "IDWRPERSON=1"
            rec.Init()
            Assert.Equal(2, rec.Count)
            Assert.Equal("P6", CStr(CType(rec.Field("WRPERSON"), ISAFObject).Field("CODE")))
            ' Delete removes one of the two records, leaving a single row in the record table.
            Assert.True(rec.Delete())
            Assert.Equal(1L, conn.Scalar("SELECT COUNT(*) FROM " & type))
        End Using
    End Sub

    <Fact>
    Public Sub DivisionPositionWritesThroughItsPositionLink()
        Using conn As SAFConnect = Host.Connect()
            Dim pos As ISAFObject = conn.Server.CreateObject("ERDivisionPos")
            ' IDERDIVISION 3 names no saved division and is still accepted; WORKLOAD, given as the
            ' string "1.5", is stored as the number 1.5, and the dotted ERPOSITION fields create
            ' the position.
            Assert.Equal("", Host.Save(pos, "IDERDIVISION", 3, "WORKLOAD", "1.5", "ERPOSITION.CODE", "MGR", "ERPOSITION.NAME", "Manager"))
            Dim row = conn.Rows("SELECT * FROM ERDIVISIONPOS").Single()
            Assert.Equal(1.5, CDbl(row("WORKLOAD")))
            ' @p0 is bound to the row's IDERPOSITION, which ties the new row to the position
            ' created through it.
            Assert.Equal("MGR", CStr(conn.Scalar("SELECT CODE FROM ERPOSITION WHERE ID = @p0", row("IDERPOSITION"))))
            ' The linked position keeps its own rules: a second position with the same code is refused.
            Assert.Contains("CODE", Host.Save(pos, "IDERDIVISION", 3, "ERPOSITION.CODE", "MGR"))
            Assert.Equal(1L, conn.Scalar("SELECT COUNT(*) FROM ERDIVISIONPOS"))
        End Using
    End Sub

    ''' <summary>A NEXT write on a new period record starts a new record that points back at it; the
    ''' records already there stay as they were.</summary>
    <Fact>
    Public Sub NextWriteOnANewPeriodMakesANewRecord()
        Using conn As SAFConnect = Host.Connect()
            Dim work As ISAFObject = conn.Server.CreateObject("WRPersonWork")
            Assert.Equal("", Host.Save(work, "OCCUPATION", "Senior"))
            ' Head is stored as ID 2; the NEXT field then starts a third record, Follower, whose
            ' IDFIRST is 2.
            Assert.Equal("", Host.Save(work, "OCCUPATION", "Head", "NEXT.OCCUPATION", "Follower"))
            Dim rows = conn.Rows("SELECT OCCUPATION, IDFIRST FROM WRPERSONWORK ORDER BY ID")
            Assert.Equal({"Senior", "Head", "Follower"}, rows.Select(Function(r) CStr(r("OCCUPATION"))))
            ' IDFIRST reads back as a Long: 0 for the two plain records and 2 for the record that
            ' NEXT created.
            Assert.Equal({0L, 0L, 2L}, rows.Select(Function(r) r("IDFIRST")))
        End Using
    End Sub

    <Fact>
    Public Sub PersonWorkUpdateTableStrucAddsTheMissingColumns()
        Using conn As SAFConnect = Host.Connect()
            ' The table is made by hand with only ID and IDWRPERSON, so the class's WORKLOAD
            ' column is missing.
            conn.Execute("CREATE TABLE WRPERSONWORK (ID INTEGER PRIMARY KEY AUTOINCREMENT, IDWRPERSON INTEGER)")
            Dim work As ISAFObject = conn.Server.CreateObject("WRPersonWork")
            ' With the column missing, the save fails with some error text.
            Assert.NotEqual("", Host.Save(work, "IDWRPERSON", 1, "WORKLOAD", 1))
            work.Execute("UpdateTableStruc")
            Assert.Contains("WORKLOAD", conn.Columns("WRPERSONWORK"), StringComparer.OrdinalIgnoreCase)
            Assert.Equal("", Host.Save(work, "IDWRPERSON", 1, "WORKLOAD", 1))
        End Using
    End Sub

End Class

''' <summary>The host's progress and message display, recording what it is shown.</summary>
Public Class RecordingCallback
    Implements ISAFCallback
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Progress notices are answered with True and are not recorded.
    ''' </summary>
    Public Function Notify(ByVal id As Integer, ByVal kind As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean Implements ISAFCallback.Notify
        Return True
    End Function
    Public Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As SAFMsgBoxStyle, ByVal title As String, ByVal helpFile As String, ByVal helpContext As Integer) As Object Implements ISAFCallback.MsgBox
        ' Only the text is kept; the style, title and help arguments are ignored, and Nothing is
        ' returned.
        Messages.Add(text)
        Return Nothing
    End Function
End Class
