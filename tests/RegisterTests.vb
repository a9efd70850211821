Imports Mellaria.SAF
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Xunit

''' <summary>
''' Each test saves through Host.Save on a fresh in-memory connection, so IDs start at 1 and the
''' rows read back are only the ones saved here.
''' </summary>
Public Class RegisterTests

    <Fact>
    Public Sub HolidayAddsReadsBackAndRefusesEmptyOrDuplicateCodes()
        Using conn As SAFConnect = Host.Connect()
            Dim hol As ISAFObject = conn.Server.CreateObject("ERHoliday_NET.ERHoliday")
            ' SYS_FLAGS 257 is stored as 1, because bit 256 is cleared on save: 257 − 256 = 1.
            Assert.Equal("", Host.Save(hol, "CODE", "NY", "NAME", "New Year", "SYS_FLAGS", 257))
            Assert.Equal("", Host.Save(hol, "CODE", "XM", "NAME", "Christmas"))
            ' A record with no CODE is refused before anything is written.
            Assert.Equal("CodeErr_MustHaveAValue", Host.Save(hol, "NAME", "no code"))
            ' NY is taken by the first record, so the refusal text names CODE.
            Assert.Contains("CODE", Host.Save(hol, "CODE", "NY", "NAME", "again"))

            Dim rows = conn.Rows("SELECT * FROM ERHOLIDAY ORDER BY ID")
            Assert.Equal({"NY", "XM"}, rows.Select(Function(r) CStr(r("CODE"))))
            Assert.Equal(1L, rows(0)("SYS_FLAGS"))
            ' Each saved record gets its own generated DXCODE.
            Assert.NotEqual(rows(0)("DXCODE"), rows(1)("DXCODE"))
            ' TS is stamped at save time; only its date part, in yyyy-MM-dd form, is compared.
            Assert.All(rows, Sub(r) Assert.StartsWith(Now.ToString("yyyy-MM-dd"), CStr(r("TS"))))

            ' Filter and Init make record 2, XM, the current one, so Delete removes it and one row
            ' remains.
            hol.Filter = "ID=2"
            hol.Init()
            Assert.True(hol.Delete())
            Assert.Equal(1L, conn.Scalar("SELECT COUNT(*) FROM ERHOLIDAY"))
        End Using
    End Sub

    ''' <summary>The save rules of the registers that stamp their records: DXCode generated, TS, bit 256
    ''' of SYS_FLAGS cleared, a duplicate CODE (in any case) refused with nothing written.</summary>
    <Theory>
    <InlineData("ERActivity")>
    <InlineData("ERTraining")>
    <InlineData("ERLanguage")>
    <InlineData("ERDivision")>
    <InlineData("ERPosition")>
    <InlineData("ERJob")>
    <InlineData("ERPayAccount")>
    <InlineData("WREducation")>
    <InlineData("ERWork")>
    <InlineData("EREmplFreeze")>
    Public Sub RegisterSaveRules(ByVal type As String)
        Using conn As SAFConnect = Host.Connect()
            Dim reg As ISAFObject = conn.Server.CreateObject(type)
            Assert.Equal("CodeErr_MustHaveAValue", Host.Save(reg, "NAME", "no code"))
            ' 258 has bit 256 set; the save clears it and stores 2.
            Assert.Equal("", Host.Save(reg, "CODE", "A", "NAME", "a", "SYS_FLAGS", 258))
            Assert.Equal("", Host.Save(reg, "CODE", "B", "NAME", "b"))
            ' Lowercase "a" clashes with the stored "A", so the duplicate check ignores case.
            Assert.Contains("CODE", Host.Save(reg, "CODE", "a", "NAME", "dup"))
            Dim rows = conn.Rows("SELECT * FROM " & type & " ORDER BY ID")
            ' There are two rows, because neither the record without CODE nor the duplicate was
            ' written.
            Assert.Equal(2, rows.Count)
            Assert.Equal(2L, rows(0)("SYS_FLAGS"))
            ' DXCODE is generated non-empty and differs between the two records.
            Assert.NotEqual("", CStr(rows(0)("DXCODE")))
            Assert.NotEqual(rows(0)("DXCODE"), rows(1)("DXCODE"))
            Assert.StartsWith(Now.ToString("yyyy-MM-dd"), CStr(rows(0)("TS")))
        End Using
    End Sub

    <Fact>
    Public Sub PayAccountGeneratesItsExportCode()
        Using conn As SAFConnect = Host.Connect()
            Dim reg As ISAFObject = conn.Server.CreateObject("ERPayAccount")
            ' An EXPORTCODE given by the caller is kept as typed.
            Assert.Equal("", Host.Save(reg, "CODE", "A", "NAME", "a", "EXPORTCODE", "X1"))
            ' With no EXPORTCODE given, a non-empty one is generated.
            Assert.Equal("", Host.Save(reg, "CODE", "B", "NAME", "b"))
            Dim rows = conn.Rows("SELECT EXPORTCODE FROM ERPAYACCOUNT ORDER BY ID")
            Assert.Equal("X1", CStr(rows(0)("EXPORTCODE")))
            Assert.NotEqual("", CStr(rows(1)("EXPORTCODE")))
        End Using
    End Sub

    <Fact>
    Public Sub DisabilityKeepsCodeRulesWithoutStamping()
        Using conn As SAFConnect = Host.Connect()
            Dim reg As ISAFObject = conn.Server.CreateObject("ERDisability")
            ' Disability requires a unique CODE just as the stamping registers do.
            Assert.Equal("CodeErr_MustHaveAValue", Host.Save(reg, "NAME", "no code"))
            Assert.Equal("", Host.Save(reg, "CODE", "A", "NAME", "a"))
            Assert.Contains("CODE", Host.Save(reg, "CODE", "A", "NAME", "dup"))
            Dim row = conn.Rows("SELECT DXCODE, TS FROM ERDISABILITY").Single()
            ' No DXCODE is generated, and TS keeps its unstamped value rather than the save time.
            Assert.Equal("", CStr(row("DXCODE")))
            Assert.Equal("1899-12-30T00:00:00", CStr(row("TS")))
        End Using
    End Sub

    ''' <summary>With GDocument/UpdateRegisterXML on, a saved record's DXCode follows its Code; off, it stays.</summary>
    <Theory>
    <InlineData("ERActivity")>
    <InlineData("ERDivision")>
    <InlineData("EREmplFreeze")>
    <InlineData("ERLanguage")>
    <InlineData("ERPosition")>
    <InlineData("ERTraining")>
    <InlineData("ERWork")>
    <InlineData("WREducation")>
    Public Sub UpdateRegisterXmlCopiesCodeIntoDXCode(ByVal type As String)
        Using conn As SAFConnect = Host.Connect()
            Dim reg As ISAFObject = conn.Server.CreateObject(type)
            Assert.Equal("", Host.Save(reg, "CODE", "A", "NAME", "a"))
            ' The generated DXCODE is read from the object right after the first save.
            Dim generated As String = CStr(reg.Field("DXCODE"))
            ' With the option unset, changing CODE and updating leaves the stored DXCODE as it was
            ' generated.
            reg.Field("CODE") = "A2"
            Assert.True(reg.Update())
            ' The table holds one row, so the query needs no WHERE.
            Assert.Equal(generated, CStr(conn.Scalar("SELECT DXCODE FROM " & type)))
            ' The option is set on the live connection and takes effect at the next Update.
            conn.Options("GDocument/UpdateRegisterXML") = True
            reg.Field("CODE") = "A3"
            Assert.True(reg.Update())
            Assert.Equal("A3", CStr(conn.Scalar("SELECT DXCODE FROM " & type)))
        End Using
    End Sub

    ''' <summary>AggregateRecords: the listed record is merged into TargetID; a row of the class's referencing array,
    ''' saved through the class whose table its object name reaches (WRPerson is ERPerson, WRPersonVacation is
    ''' ERPersonVacation, ...), now refers to the target; the merge is logged at audit level 4.</summary>
    <Theory>
    <InlineData("ERActivity", 0, "ERPersonActivity")>
    <InlineData("ERTraining", 0, "ERPersonTraining")>
    <InlineData("ERLanguage", 0, "ERPersonLanguage")>
    <InlineData("ERDisability", 1, "ERPersonDisability")>
    <InlineData("ERDivision", 0, "ERPerson", "CODE", "P1", "ERECORD_STATE", "A")>
    <InlineData("ERPosition", 0, "ERPerson", "CODE", "P1", "ERECORD_STATE", "A")>
    <InlineData("ERJob", 1, "WRPersonWork")>
    <InlineData("ERPayAccount", 4, "ERPersonVacation")>
    <InlineData("WREducation", 0, "WRPersonEducation")>
    <InlineData("ERWork", 0, "WRPersonWork")>
    <InlineData("EREmplFreeze", 0, "EPEmplExp")>
    Public Sub MergeMovesReferencesToTheTarget(ByVal type As String, ByVal refRow As Integer, ByVal through As String, ByVal ParamArray fields() As Object)
        Using conn As SAFConnect = Host.Connect()
            ' At audit level 4 the merge writes a SAFLOG row; with the level left unset, the last
            ' test finds no log at all.
            conn.AuditLevel = 4
            Dim reg As ISAFObject = conn.Server.CreateObject(type)
            ' A is saved as ID 1, the target, and B as ID 2, the record to be merged away.
            Assert.Equal("", Host.Save(reg, "CODE", "A", "NAME", "a"))
            Assert.Equal("", Host.Save(reg, "CODE", "B", "NAME", "b"))
            ' The class gives its referencing array as Attributes(39); column 1 of row refRow
            ' holds the referring column name used below.
            Dim refs As Object(,) = CType(reg.Attributes(39), Object(,))
            Dim column As String = CStr(refs(refRow, 1))
            Dim referrer As ISAFObject = conn.Server.CreateObject(through)
            ' The referrer row points at B (ID 2); the extra pairs give ERPerson the CODE and
            ' archived state its rules need.
            Assert.Equal("", Host.Save(referrer, {column, CObj(2)}.Concat(fields).ToArray()))

            Dim params As ISAFParams = conn.Parent.newISAFParams()
            ' The ID list entry "1" names record 2 as the one to merge, and TargetID names record
            ' 1 as the one it goes into.
            ParamsValue(params, "ID", "1") = 2
            ParamsValue(params, "TargetID") = 1
            ' A successful merge returns True.
            Assert.Equal(True, reg.Execute("AggregateRecords", params))

            ' Init reloads the referrer, so its column shows the stored value, which is now 1.
            referrer.Init()
            Assert.Equal(1, referrer.Field(column))
            ' Only A remains; the merged record B is gone.
            Assert.Equal({"A"}, conn.Rows("SELECT CODE FROM " & type).Select(Function(r) CStr(r("CODE"))))
            Dim log = conn.Rows("SELECT * FROM SAFLOG")
            ' There is one log row, and it carries the target's CODE, not the merged record's.
            Assert.Equal("A", CStr(Assert.Single(log)("CODE")))
            Assert.Equal(type & " Aggregated/Updated", CStr(log(0)("TEXT")))
        End Using
    End Sub

    ''' <summary>A merge whose record or whose target does not exist changes nothing.</summary>
    <Fact>
    Public Sub MergeWithAMissingRecordChangesNothing()
        Using conn As SAFConnect = Host.Connect()
            Dim reg As ISAFObject = conn.Server.CreateObject("ERActivity")
            Assert.Equal("", Host.Save(reg, "CODE", "A", "NAME", "a"))
            Assert.Equal("", Host.Save(reg, "CODE", "B", "NAME", "b"))
            Dim referrer As ISAFObject = conn.Server.CreateObject("ERPersonActivity")
            Assert.Equal("", Host.Save(referrer, "IDERACTIVITY", 2))
            ' There are two cases: a source ID 77 that does not exist with target 1, and an
            ' existing source 2 with a target 99 that does not exist.
            For Each pair As Integer() In {New Integer() {77, 1}, New Integer() {2, 99}}
                Dim params As ISAFParams = conn.Parent.newISAFParams()
                ParamsValue(params, "ID", "1") = pair(0)
                ParamsValue(params, "TargetID") = pair(1)
                ' Each failing merge returns Nothing rather than False.
                Assert.Null(reg.Execute("AggregateRecords", params))
            Next
            ' Both records remain, and the referrer below still points at 2.
            Assert.Equal(2L, conn.Scalar("SELECT COUNT(*) FROM ERACTIVITY"))
            referrer.Init()
            Assert.Equal(2, referrer.Field("IDERACTIVITY"))
        End Using
    End Sub

    <Fact>
    Public Sub MergeWritesNoLogBelowAuditLevelFour()
        Using conn As SAFConnect = Host.Connect()
            Dim reg As ISAFObject = conn.Server.CreateObject("ERWork")
            Assert.Equal("", Host.Save(reg, "CODE", "A", "NAME", "a"))
            Assert.Equal("", Host.Save(reg, "CODE", "B", "NAME", "b"))
            Dim params As ISAFParams = conn.Parent.newISAFParams()
            ParamsValue(params, "ID", "1") = 2
            ParamsValue(params, "TargetID") = 1
            ' With AuditLevel left at the connection's default, the merge still succeeds and
            ' removes B.
            Assert.Equal(True, reg.Execute("AggregateRecords", params))
            Assert.Equal(1L, conn.Scalar("SELECT COUNT(*) FROM ERWORK"))
            ' No SAFLOG table is even created.
            Assert.False(conn.TableExists("SAFLOG"))
        End Using
    End Sub

End Class
