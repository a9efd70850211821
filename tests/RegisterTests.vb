Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

Public Class HolidayTests

    <Fact>
    Public Sub AddsReadsBackAndRefusesEmptyOrDuplicateCodes()
        Using conn As SAFConnect = Host.Connect()
            Dim hol As ISAFObject = conn.Server.CreateObject("ERHoliday_NET.ERHoliday")
            Assert.Equal("", Host.Save(hol, "CODE", "NY", "NAME", "New Year", "SYS_FLAGS", 257))
            Assert.Equal("", Host.Save(hol, "CODE", "XM", "NAME", "Christmas"))
            Assert.Equal("CodeErr_MustHaveAValue", Host.Save(hol, "NAME", "no code"))
            Assert.Contains("CODE", Host.Save(hol, "CODE", "NY", "NAME", "again"))

            Dim rows = conn.Rows("SELECT * FROM ERHOLIDAY ORDER BY ID")
            Assert.Equal(2, rows.Count)
            Assert.Equal({"NY", "XM"}, rows.Select(Function(r) CStr(r("CODE"))))
            Assert.Equal(1L, rows(0)("SYS_FLAGS"))
            Assert.NotEqual(rows(0)("DXCODE"), rows(1)("DXCODE"))
            Assert.All(rows, Sub(r) Assert.StartsWith(Now.ToString("yyyy-MM-dd"), CStr(r("TS"))))

            hol.Filter = "ID=2"
            hol.Init()
            Assert.True(hol.Delete())
            Assert.Equal(1L, conn.Scalar("SELECT COUNT(*) FROM ERHOLIDAY"))
        End Using
    End Sub

End Class
