Imports Xunit

''' <summary>The start (example/) as the README runs it, on a database file.</summary>
Public Class StartTests

    ''' <summary>
    ''' Runs the example's Main with the given arguments while Console.Out points at a StringWriter,
    ''' and returns the exit code and everything printed; Finally puts the previous writer back even
    ''' if Main throws.
    ''' </summary>
    Private Shared Function Run(ByVal ParamArray args() As String) As (Code As Integer, Output As String)
        Dim output As New IO.StringWriter
        Dim previous As IO.TextWriter = Console.Out
        Console.SetOut(output)
        Try
            ' Tuple elements are evaluated in order, so Main finishes before ToString reads the
            ' captured text.
            Return (SAFExample.Program.Main(args), output.ToString())
        Finally
            Console.SetOut(previous)
        End Try
    End Function

    Private Shared Sub WithDatabase(ByVal body As Action(Of String))
        ' A fresh file name for each call keeps tests from sharing a database.
        Dim db As String = IO.Path.Combine(IO.Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N") & ".db")
        Try
            body(db)
        Finally
            ' Pooled SQLite connections can keep the file open; clearing the pools first lets
            ' Delete remove it.
            Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
            IO.File.Delete(db)
        End Try
    End Sub

    <Fact>
    Public Sub HolidayCommandsRunAsTheReadmeShows()
        WithDatabase(
            Sub(db)
                Dim added = Run(db, "ERHoliday", "add", "CODE=NY", "NAME=New Year", "BEGINDATE=2027-01-01")
                ' A successful add exits with 0 and prints the new ID.
                Assert.Equal((0, "Saved, ID=1"), (added.Code, added.Output.Trim()))
                Dim refused = Run(db, "ERHoliday", "add", "NAME=no code")
                ' A refused add exits with 1 and prints the validation error after "Invalid: ".
                Assert.Equal((1, "Invalid: CodeErr_MustHaveAValue"), (refused.Code, refused.Output.Trim()))
                Assert.Equal(0, Run(db, "ERHoliday", "edit", "1", "NAME=New Year's Day").Code)
                Assert.Contains("NAME=New Year's Day", Run(db, "ERHoliday", "list").Output)
                Assert.Equal(0, Run(db, "ERHoliday", "delete", "1").Code)
                Assert.Contains("0 row(s)", Run(db, "ERHoliday", "list").Output)
            End Sub)
    End Sub

    <Fact>
    Public Sub ExecPrintsTheLicenceRefusalAndFailsOnIt()
        WithDatabase(
            Sub(db)
                Dim result = Run(db, "EPEmplExp_NET.EPEmplExp", "exec", "MakeReport", "BeginDate=2026-01-01", "--user", "3")
                Assert.Equal(1, result.Code)
                Assert.Contains("MsgBox: Err_PersonnelUsersCount", result.Output)
            End Sub)
    End Sub

End Class
