Imports Mellaria.SAF
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Xunit

Public Class ReportTests

    ''' <summary>
    ''' Runs AfterUpdate for one definition ID, passed as the "1" entry of ID, and returns the
    ''' params so the caller can read what AfterUpdate put back, such as ReturnID.
    ''' </summary>
    Private Shared Function AfterUpdate(ByVal conn As SAFConnect, ByVal def As ISAFObject, ByVal id As Integer) As ISAFParams
        Dim params As ISAFParams = conn.Parent.newISAFParams()
        ParamsValue(params, "ID", "1") = id
        def.Execute("AfterUpdate", params)
        Return params
    End Function

    <Fact>
    Public Sub AfterUpdateFillsTheCodeListsOfADefinition()
        Using conn As SAFConnect = Host.Connect()
            Dim division As ISAFObject = conn.Server.CreateObject("ERDivision")
            ' Divisions D1 and D2 get IDs 1 and 2, and the position P1 below gets ID 1.
            Assert.Equal("", Host.Save(division, "CODE", "D1", "NAME", "One"))
            Assert.Equal("", Host.Save(division, "CODE", "D2", "NAME", "Two"))
            Dim position As ISAFObject = conn.Server.CreateObject("ERPosition")
            Assert.Equal("", Host.Save(position, "CODE", "P1", "NAME", "Clerk"))

            Dim def As ISAFObject = conn.Server.CreateObject("EPPerson_NET.EPPerson")
            ' Definition 1 lists the divisions "2, 1"; AfterUpdate turns this into "D2,D1",
            ' keeping the list's order, dropping the space and joining with a bare comma.
            Assert.Equal("", Host.Save(def, "ERDIVISIONIDS", "2, 1", "ERPOSITIONIDS", "1", "BEGINDATE", #1/1/2026#))
            ' Definition 2 has no division IDs but a stale DIVISIONCODES, which AfterUpdate must
            ' overwrite with "".
            Assert.Equal("", Host.Save(def, "DIVISIONCODES", "stale", "ERDIVISIONIDS", ""))

            ' ReturnID comes back as the ID that was passed in, 1.
            Assert.Equal(1, ParamsValue(AfterUpdate(conn, def, 1), "ReturnID"))
            ' Only definition 2 is refreshed here; its params are not inspected.
            AfterUpdate(conn, def, 2)
            Dim rows = conn.Rows("SELECT ERDIVISIONIDS, DIVISIONCODES, POSITIONCODES FROM EPPERSON ORDER BY ID")
            Assert.Equal("D2,D1", CStr(rows(0)("DIVISIONCODES")))
            Assert.Equal("P1", CStr(rows(0)("POSITIONCODES")))
            Assert.Equal("", CStr(rows(1)("DIVISIONCODES")))

            ' Filter and Init make definition 2 current, so Delete removes that definition alone.
            def.Filter = "ID=2"
            def.Init()
            Assert.True(def.Delete())
            Assert.Equal(1L, conn.Scalar("SELECT COUNT(*) FROM EPPERSON"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeReportStopsAtTheLicenceCheckAndWritesNoRow()
        Using conn As SAFConnect = Host.Connect()
            Dim def As ISAFObject = conn.Server.CreateObject("EPPerson")
            ' The saved definition gets ID 1 and a full date range, so MakeReport goes as far as
            ' the licence check.
            Assert.Equal("", Host.Save(def, "BEGINDATE", #1/1/2026#, "ENDDATE", #12/31/2026#))
            Dim callback As New RecordingCallback
            Dim params As ISAFParams = conn.Parent.newISAFParams()
            ParamsValue(params, "CallBack") = callback
            ParamsValue(params, "ID", "1") = 1
            ParamsValue(params, "ReportSubType") = "1"
            def.Execute("MakeReport", params)
            ' The licence refusal is the only message shown through the callback.
            Assert.Equal({"Err_PersonnelUsersCount"}, callback.Messages)
            ' When the check refuses, the result table is never created.
            Assert.False(conn.TableExists("EPPERSONROW"))
        End Using
    End Sub

    ''' <summary>With no ID, or no report subtype, MakeReport never reaches the licence check and writes no row.</summary>
    <Fact>
    Public Sub MakeReportWithoutIDOrSubTypeShowsNoLicenceMessageAndWritesNoRow()
        Using conn As SAFConnect = Host.Connect()
            Dim def As ISAFObject = conn.Server.CreateObject("EPPerson")
            ' The first pass gives only the subtype and the second only the ID; no definition is
            ' saved at all.
            For Each withID As Boolean In {False, True}
                Dim callback As New RecordingCallback
                Dim params As ISAFParams = conn.Parent.newISAFParams()
                ParamsValue(params, "CallBack") = callback
                If withID Then ParamsValue(params, "ID", "1") = 1 Else ParamsValue(params, "ReportSubType") = "1"
                def.Execute("MakeReport", params)
                ' Neither pass reaches the licence check, so its message is absent.
                Assert.DoesNotContain("Err_PersonnelUsersCount", callback.Messages)
            Next
            Assert.False(conn.TableExists("EPPERSONROW"))
        End Using
    End Sub

    <Fact>
    Public Sub DefinitionUpdateTableStrucAddsTheMissingColumns()
        Using conn As SAFConnect = Host.Connect()
            ' The table is made by hand with ID alone, so every other column of the definition is
            ' missing until UpdateTableStruc runs.
            conn.Execute("CREATE TABLE EPPERSON (ID INTEGER PRIMARY KEY AUTOINCREMENT)")
            Dim def As ISAFObject = conn.Server.CreateObject("EPPerson")
            def.Execute("UpdateTableStruc")
            Assert.Contains("DIVISIONCODES", conn.Columns("EPPERSON"), StringComparer.OrdinalIgnoreCase)
        End Using
    End Sub

    ''' <summary>The result tables list a definition's rows; deleting the definition deletes its rows of the
    ''' three result kinds (links with LinkCascadeDelete) and leaves another definition's rows.</summary>
    <Fact>
    Public Sub DeletingADefinitionDeletesItsResultRows()
        Using conn As SAFConnect = Host.Connect()
            Dim def As ISAFObject = conn.Server.CreateObject("EPPerson")
            ' The two definitions get IDs 1 and 2.
            Assert.Equal("", Host.Save(def, "ERDIVISIONIDS", "1"))
            Assert.Equal("", Host.Save(def, "ERDIVISIONIDS", "2"))
            Dim kinds As String() = {"EPPersonRow", "EPPersonVacation", "EPPersonVYear"}
            For Each kind As String In kinds
                Dim rows As ISAFObject = conn.Server.CreateObject(kind)
                ' For each kind, two rows point at definition 1 and one at definition 2.
                For Each id As Integer In {1, 1, 2}
                    Assert.Equal("", Host.Save(rows, "IDEPPERSON", id))
                Next
                rows.Filter = "IDEPPERSON=1"
                rows.Init()
                Assert.Equal(2, rows.Count)
            Next
            def.Filter = "ID=1"
            def.Init()
            ' Deleting definition 1 removes its rows in all three result tables.
            Assert.True(def.Delete())
            For Each kind As String In kinds
                ' Only the row of definition 2 is left in each table.
                Assert.Equal({2L}, conn.Rows("SELECT IDEPPERSON FROM " & kind).Select(Function(r) r("IDEPPERSON")))
            Next
        End Using
    End Sub

End Class
