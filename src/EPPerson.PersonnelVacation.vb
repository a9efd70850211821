Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class EPPerson
    Implements SAFTypeLibNET.ISAFObject

#Region "Private"
    ''' <summary>
    ''' Fills EPPersonRow and EPPersonVacation for the EPPerson row whose ID comes in pParams. It
    ''' reads that row's dates, account lists and mode flags, then collects each matching person's
    ''' vacation periods into a per-user work table. It splits those periods by employment records
    ''' into day counts and builds yearly tariff slices. Finally it writes per-person balances,
    ''' taken days and reserves. All work runs as dynamic T-SQL through mSAFConnect. Every exit,
    ''' errors included, ends in chPEx, which drops the work tables and reports any error through
    ''' the optional callback. The function assigns no return value; its result is the rows it
    ''' writes.
    ''' </summary>
    Private Function CalculatePersonnelVacation(ByRef pParams As ISAFParams)
        ' Never changed from False, so the If in the EPPersonRow insert always picks sum(AvgCount)
        ' rather than 0.
        Dim aOnlyAccount As Boolean = False
        ' aBeginDate0 is EPPerson.BeginDate, the report start; a value before 1900 counts as
        ' blank, and the SQL then uses P.WorkBeginDate for each person instead. aBegDate,
        ' aDayDate1 and aDayDate2 hold the bounds of one slice inside the period loop. aBegDate is
        ' the first counted day. aDayDate1 and aDayDate2 start as the period's AccBeginDate and
        ' AccEndDate and move when an employment row ends inside that window.
        Dim aDayDate1, aDayDate2, aBegDate, aBeginDate0 As DateTime
        ' Copied from EPPerson.CountBalanceBegin; it selects between two modes. When True, each
        ' person is measured in one pass from their latest WRPersonVBalance row starting before
        ' aEndDate0 through aEndDate0. When False, the work runs in two phases. The first goes
        ' from the balance at or before the report start up to the day before it, to carry that
        ' balance forward. The second goes from the report start to aEndDate0.
        Dim aCountBalanceBegin As Boolean
        ' aEndDate0 is EPPerson.EndDate, replaced by today when it is before 1900, so every later
        ' bound has a real end date. aEndDate2 is the last counted day of the current slice. It
        ' starts as the period's EndDate and is cut to aEndDate0 when VacationFromBalance is set
        ' and aEndDate0 is earlier. It is cut again to an employment row's end date when that row
        ' ends first.
        Dim aEndDate2, aEndDate0 As DateTime
        ' Receives Erl in chPEx: the numeric line label (1:, 2:, ...) of the statement that raised
        ' the error, shown in brackets in the callback message; it is 0 when no labelled line
        ' failed.
        Dim aErrNo As Integer
        ' ID of the EPPerson row read at the start. Every EPPersonRow and EPPersonVacation row
        ' written here carries it as IDEPPerson. The reserve update and the final delete of rows
        ' whose ten amount columns are all zero are limited to it.
        Dim aID As Integer
        ' aPeriods holds the vacation periods read back from aTable, ordered by IDWRPayAccount and
        ' BeginDate. aWork is reopened for each period and holds the person's WRPersonWork rows,
        ' other than ExtraWork=1, that cover the period's AccBeginDate or AccEndDate. These are
        ' grouped by begin and end date, keeping the lowest division and position. An open-ended
        ' contract row ends the day before its first non-extra follow-up row linked by IDFirst. A
        ' row is left out when a later-starting row with the same EndDate begins by AccEndDate.
        Dim aPeriods, aWork As ISAFObject
        ' Lower bound for counting inside a period: the report start. In balance mode it is
        ' replaced by the person's latest balance BeginDate before aEndDate0, and by WorkBeginDate
        ' when it is still before 1900. A period whose AccBeginDate is earlier starts counting at
        ' aMXDate instead. It is reset for every period because it depends on the person.
        Dim aMXDate As DateTime
        ' Holds the single EPPerson row that supplies the dates, pay account lists and mode flags;
        ' released at the end of chPEx.
        Dim aRes As ISAFObject
        ' Per-user table name, tmpEPPersonVacation_ followed by UserID. It is used twice. First it
        ' collects one day count per period slice and employment row before they are summed into
        ' EPPersonRow. Then, in two-phase mode, it holds the before-start and in-range totals per
        ' person. It stays empty until first assigned, so chPEx skips the drop when the method
        ' leaves earlier.
        Dim TmpVTable As String = ""
        ' Err.Description captured in chPEx. An empty string means no error, and the callback
        ' message is shown only when it holds text.
        Dim aErrDescr As String = ""
        ' Caller's person condition, pasted raw after WHERE conditions that use alias P, so it
        ' must be empty or start with and. The method appends two conditions. First, the person is
        ' employed on aEndDate0: WorkBeginDate is not after it, and WorkEndDate is on or after it
        ' or casts to an int below 2, so an empty date counts as open-ended. Second, the person
        ' has at least one WRPersonVBalance row.
        Dim aPersonFilter As String = ""
        ' Extra condition for the periods query, used only when VacationFromBalance is set, in
        ' either mode. It follows conditions on aliases A, B and P and so must be empty or begin
        ' with and.
        Dim aDateFilter As String = ""
        Dim aEndMXDate As DateTime
        Dim aBalanceFilter2 As String = ""
        ' Caller's conditions, pasted raw into the SQL. RegisterFilter goes into the periods query
        ' after conditions on A, B and P, so it must start with and; the method appends the
        ' account restriction to it. RegisterFilter2 is written against alias X with a leading
        ' space, because ' X.' is rewritten to ' W.' for the employment query. RegisterFilter3 is
        ' pasted into that query's NOT EXISTS subquery over WRPersonWork X.
        Dim aRegisterFilter As String = "", aRegisterFilter2 As String = "", aRegisterFilter3 As String = ""
        ' SQL fragment that counts the days (SAFDay rows) of the person's WRPersonVacation rows
        ' with AddToWorkingYear=1, each clipped to the current phase's start and end. It is
        ' rebuilt for each phase with different bounds, and its result lands in VacationException,
        ' XDays1 or XDays2. Overlapping vacation rows each add their own days.
        Dim aVacationYear As String
        ' Copied from EPPerson.VacationFromBalance. When False, only WRPersonVacation rows without
        ' an account date (year 1899) are chained by date. Rows with an AccountBegDate are added
        ' one by one, with that date as AccBeginDate, and periods are chosen by AccBeginDate
        ' falling in the range. When True, every row is chained, and periods are chosen and
        ' clipped by their actual BeginDate/EndDate overlap.
        Dim aVacationFromBalance As Boolean
        ' Pay account conditions for three kinds of days: 1 regular, 2 extra, 3 social. Each comes
        ' from the EPPerson ID list when filled, otherwise from the WRPayAccountCatRel rows of the
        ' chosen category. The first category row gives 'A.IDWRPayAccount in (5)'; each further
        ' row drops the closing bracket and appends, so a second row 7 gives 'A.IDWRPayAccount in
        ' (5,7)'. Only kind 1 falls back to '1=0' when neither source is set, and a category with
        ' no rows leaves the string empty. All are written against alias A.
        Dim aEPPersonVacationBalance1 As String = "", aEPPersonVacationBalance2 As String = "", aEPPersonVacationBalance3 As String = ""
        ' aBalanceFilter3 comes from the HolidaysTaken parameter. P gives ' AND
        ' A.HolidaysTaken=0', V gives ' AND A.HolidaysTaken<>0', and anything else leaves it
        ' empty; Option Compare Text makes the match ignore case. Its leading space matters,
        ' because the SQL reuses it by replacing ' A.' with ' X.', ' X2.' or ' V.'. aMethodFilter
        ' chooses periods for the recordset. In balance mode it uses EndDate from the balance
        ' start, or AccBeginDate from the balance start to aEndDate0. Otherwise it uses
        ' aDateFilter, or AccBeginDate from the report start to aEndDate0.
        Dim aBalanceFilter3 As String = "", aSQL As String = "", aMethodFilter As String = ""
        ' aSQL1 holds the script that builds the tariff table. aSQL3 and aSQL4 are subqueries that
        ' accrue tariff per person. Each tariff row adds Tariff*(days in the row)/YD, where YD is
        ' 366 when the BeginDate year is a leap year (2024, 2000) and 365 otherwise (2023, 1900),
        ' and the sum is rounded to 2 decimals. For Tariff 28 over 1 Jan–31 Dec 2023 plus 1 Jan–10
        ' Feb 2024 that gives 28 + 28*41/366 = 31.1366, i.e. 31.14. ExceptionTariff applies the
        ' same rate to the Exception day count.
        Dim aSQL1, aSQL2, aSQL3, aSQL4 As String
        ' aRegisterFilter4 joins the non-empty account conditions with or inside brackets, e.g.
        ' '(A.IDWRPayAccount in (5,7) or A.IDWRPayAccount IN (9))', so only vacations on those
        ' accounts are used. aEPPersonVacationBalance4 is a CASE mapping an account to N'P', N'L',
        ' N'S' or N'', with the first matching kind winning. Comparing it for two vacation rows
        ' keeps each chain of consecutive vacations within one kind. Both are copied into the SQL
        ' with 'A.' replaced by the alias of each subquery's table.
        Dim aRegisterFilter4 As String = "", aEPPersonVacationBalance4 As String = ""
        ' Optional callback from the CallBack parameter. When it is Nothing, chPEx still drops the
        ' work tables but reports nothing.
        Dim aCallBack As ISAFCallback = Nothing
        ' Per-user work table names, each ending in UserID. aTable holds the vacation periods: one
        ' row per chain of consecutive vacations, with AccBeginDate and AccEndDate as account
        ' dates. aAddVTable holds tariff slices. aVTable holds per-person, per-period day counts
        ' built with SELECT INTO. All three start empty, so chPEx drops only tables whose names
        ' were already assigned; when no account condition exists, it drops none.
        Dim aTable As String = "", aAddVTable As String = "", aVTable As String = ""

1:      If pParams.Exists("CallBack") Then
2:          aCallBack = SAFServFunctions.ParamsValue(pParams, "CallBack")
3:      End If
4:      aDateFilter = CStr(SAFServFunctions.ParamsValue(pParams, "DateFilter"))
5:      aPersonFilter = CStr(SAFServFunctions.ParamsValue(pParams, "PersonFilter"))
6:      aRegisterFilter = CStr(SAFServFunctions.ParamsValue(pParams, "RegisterFilter"))
7:      aRegisterFilter2 = CStr(SAFServFunctions.ParamsValue(pParams, "RegisterFilter2"))
8:      aRegisterFilter3 = CStr(SAFServFunctions.ParamsValue(pParams, "RegisterFilter3"))
9:      If CStr(SAFServFunctions.ParamsValue(pParams, "HolidaysTaken")) = "P" Then
10:         aBalanceFilter3 = " AND A.HolidaysTaken=0"
11:     ElseIf CStr(SAFServFunctions.ParamsValue(pParams, "HolidaysTaken")) = "V" Then
12:         aBalanceFilter3 = " AND A.HolidaysTaken<>0"
13:     End If
14:     aRes = mSAFConnect.Parent.InitObject("select * from EPPerson with (nolock) where ID=" & CStr(CLng(SAFServFunctions.ParamsValue(pParams, "ID", "1"))), "", "", "", SAFRecordSetType.SAFRecordSetDefault)
15:     With aRes
16:         If CDate(.Field("BeginDate")) > #1/1/1900# Then
17:             aBalanceFilter2 = "datediff(d," & SAFServFunctions.SQLDate(CDate(.Field("BeginDate")), False, True) & "," & If(CDate(.Field("EndDate")) > #1/1/1900#, SAFServFunctions.SQLDate(CDate(.Field("EndDate")), False, True), SAFServFunctions.SQLDate(Date.Today, False, True)) & ")"
18:         Else
19:             aBalanceFilter2 = "0"
20:         End If
21:         If Trim(.Field("WRPayAccountIDs")) <> "" Then
22:             aEPPersonVacationBalance1 = "A.IDWRPayAccount in (" & Trim(.Field("WRPayAccountIDs")) & ")"
23:         ElseIf CInt(.Field("IDWRPayAccountCat")) <> 0 Then
24:             With mSAFConnect.Parent.InitObject("select IDWRPayAccount from WRPayAccountCatRel with (nolock) where IDWRPayAccountCat=" & CStr(.Field("IDWRPayAccountCat")), "", "", "", SAFRecordSetType.SAFRecordSetDefault)
25:                 If Not .EOF Then
26:                     aEPPersonVacationBalance1 = "A.IDWRPayAccount in (" & CStr(.Field("IDWRPayAccount")) & ")"
27:                     .NextRec()
28:                 End If
29:                 Do While Not .EOF
30:                     aEPPersonVacationBalance1 = Left(aEPPersonVacationBalance1, Len(aEPPersonVacationBalance1) - 1) & "," & CStr(.Field("IDWRPayAccount")) & ")"
31:                     .NextRec()
32:                 Loop
33:             End With
34:         Else
35:             aEPPersonVacationBalance1 = "1=0"
36:         End If
37:         If Trim(.Field("ExtraPAccountIDs")) <> "" Then
38:             aEPPersonVacationBalance2 = "A.IDWRPayAccount IN (" & Trim(.Field("ExtraPAccountIDs")) & ")"
39:         ElseIf CInt(.Field("IDExtraPACat")) <> 0 Then
40:             With mSAFConnect.Parent.InitObject("select IDWRPayAccount from WRPayAccountCatRel with (nolock) where IDWRPayAccountCat=" & CStr(.Field("IDExtraPACat")), "", "", "", SAFRecordSetType.SAFRecordSetDefault)
41:                 If Not .EOF Then
42:                     aEPPersonVacationBalance2 = "A.IDWRPayAccount in (" & CStr(.Field("IDWRPayAccount")) & ")"
43:                     .NextRec()
44:                 End If
45:                 Do While Not .EOF
46:                     aEPPersonVacationBalance2 = Left(aEPPersonVacationBalance2, Len(aEPPersonVacationBalance2) - 1) & "," & CStr(.Field("IDWRPayAccount")) & ")"
47:                     .NextRec()
48:                 Loop
49:             End With
50:         End If
51:         If Trim(.Field("SocialPAccountIDs")) <> "" Then
52:             aEPPersonVacationBalance3 = "A.IDWRPayAccount IN (" & Trim(.Field("SocialPAccountIDs")) & ")"
53:         ElseIf CInt(.Field("IDSocialPACat")) <> 0 Then
54:             With mSAFConnect.Parent.InitObject("select IDWRPayAccount from WRPayAccountCatRel with (nolock) where IDWRPayAccountCat=" & CStr(.Field("IDSocialPACat")), "", "", "", SAFRecordSetType.SAFRecordSetDefault)
55:                 If Not .EOF Then
56:                     aEPPersonVacationBalance3 = "A.IDWRPayAccount in (" & CStr(.Field("IDWRPayAccount")) & ")"
57:                     .NextRec()
58:                 End If
59:                 Do While Not .EOF
60:                     aEPPersonVacationBalance3 = Left(aEPPersonVacationBalance3, Len(aEPPersonVacationBalance3) - 1) & "," & CStr(.Field("IDWRPayAccount")) & ")"
61:                     .NextRec()
62:                 Loop
63:             End With
64:         End If
65:         If aEPPersonVacationBalance1 & aEPPersonVacationBalance2 & aEPPersonVacationBalance3 = "" Then
66:             GoTo chPEx
67:         Else
68:             aRegisterFilter4 = "(" & aEPPersonVacationBalance1 & If(aEPPersonVacationBalance1 <> "" And aEPPersonVacationBalance2 <> "", " or ", "") & aEPPersonVacationBalance2 & If(aEPPersonVacationBalance1 & aEPPersonVacationBalance2 <> "" And aEPPersonVacationBalance3 <> "", " or ", "") & aEPPersonVacationBalance3 & ")"
69:             aEPPersonVacationBalance4 = "case "
70:             If aEPPersonVacationBalance1 <> "" Then
71:                 aEPPersonVacationBalance4 = aEPPersonVacationBalance4 & "when " & aEPPersonVacationBalance1 & " then N'P' "
72:             End If
73:             If aEPPersonVacationBalance2 <> "" Then
74:                 aEPPersonVacationBalance4 = aEPPersonVacationBalance4 & "when " & aEPPersonVacationBalance2 & " then N'L' "
75:             End If
76:             If aEPPersonVacationBalance3 <> "" Then
77:                 aEPPersonVacationBalance4 = aEPPersonVacationBalance4 & "when " & aEPPersonVacationBalance3 & " then N'S' "
78:             End If
79:             aEPPersonVacationBalance4 = aEPPersonVacationBalance4 & "else N'' end"
80:             aRegisterFilter = aRegisterFilter & " and " & aRegisterFilter4
81:         End If
82:         aCountBalanceBegin = CBool(.Field("CountBalanceBegin"))
83:         aID = CInt(.Field("ID"))
84:         aBeginDate0 = CDate(.Field("BeginDate"))
85:         aEndDate0 = CDate(.Field("EndDate"))
90:         If aEndDate0 < #1/1/1900# Then
91:             aEndDate0 = Date.Today
92:         End If
86:         aVacationFromBalance = CBool(.Field("VacationFromBalance"))
87:         aPersonFilter = aPersonFilter & " and (P.WorkEndDate>=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " or cast(P.WorkEndDate as int)<2) and P.WorkBeginDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True)
88:         aPersonFilter = aPersonFilter & " and exists(select * from WRPersonVBalance X with (nolock) where P.ID=X.IDWRPerson)"
89:     End With
93:     aTable = "tmpEPPersonPeriods_" & CStr(mSAFConnect.UserID)
        ' Any periods table left by an earlier run with the same UserID is dropped, with errors
        ' ignored so that a failed drop does not jump to chPEx. The script that follows creates
        ' aTable. Its first insert takes each WRPersonVacation row with AddToWorkingYear=0, on the
        ' chosen accounts, that no row of the same method and kind ends directly before. Each such
        ' row starts a period ending at the earliest end of a same-kind, same-method row with no
        ' row starting the next day. So rows 1–10 and 11–20 Mar become one period, 1–20 Mar.
        ' PaidLeaveWithWages=1 persons keep every row with its own end.
        On Error Resume Next
94:     mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aTable & "', N'U') IS NOT NULL drop table " & aTable, 4)
        ' Next, a non-T period that fully contains a method T period is cut. Its EndDate becomes
        ' the day before T starts, or T's end when T starts on the same day, and EndDate1 keeps
        ' the old end. A new row then covers the day after T through EndDate1; for 1–20 Mar with T
        ' on 8–10 Mar, this leaves 1–7 and 11–20 Mar. A T and a non-T period with identical dates
        ' are both deleted. Without VacationFromBalance, rows with an AccountBegDate are then
        ' added one each, with that date as their account dates.
        On Error GoTo chPEx
95:     aSQL = "create table " & aTable & " (IDWRPerson int, IDWRPayAccount int, Method nvarchar(1), YearNum int, AccBeginDate datetime,accenddate datetime, BeginDate datetime, EndDate datetime, EndDate1 datetime)" & vbNewLine & vbNewLine & _
                "insert into " & aTable & "(IDWRPerson, IDWRPayAccount, Method, YearNum,accbegindate,accenddate, BeginDate, EndDate)" & vbNewLine & _
                "select V.IDWRPerson, V.IDWRPayAccount, V.Method, isnull(nullif(Year(V.AccountBegDate),0),year(V.BeginDate))   , V.BeginDate as AccBeginDate, V.BeginDate as AccEndDate, V.BeginDate" & vbNewLine & _
                "   , case when P.PaidLeaveWithWages=1 then V.EndDate" & vbNewLine & _
                vbTab & vbTab & "else (select min(X.EndDate)" & vbNewLine & _
                vbTab & vbTab & vbTab & "from WRPersonVacation X with (nolock) inner join WRPerson Y with (nolock) on Y.ID=X.IDWRPerson" & vbNewLine & _
                vbTab & vbTab & vbTab & "where V.IDWRPerson=X.IDWRPerson and X.AddToWorkingYear=0" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "and " & Replace(aEPPersonVacationBalance4, "A.", "V.") & "=" & Replace(aEPPersonVacationBalance4, "A.", "X.") & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "and " & Replace(aRegisterFilter4, "A.", "X.") & _
                If(aVacationFromBalance, "", " and year(x.accountbegdate)=1899") & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "and X.EndDate>=V.BeginDate and V.Method=X.Method" & Replace(aBalanceFilter3, " A.", " X.") & _
                vbTab & vbTab & vbTab & vbTab & "and not exists (select * from WRPersonVacation X2 with (nolock) where X.IDWRPerson=X2.IDWRPerson " & vbNewLine & _
                "                       and " & Replace(aEPPersonVacationBalance4, "A.", "X2.") & "=" & Replace(aEPPersonVacationBalance4, "A.", "X.") & _
                If(aVacationFromBalance, "", " and year(x2.accountbegdate)=1899") & vbNewLine & _
                "                       and X2.AddToWorkingYear=0 and " & Replace(aRegisterFilter4, "A.", "X2.") & " and X2.BeginDate=X.EndDate+1 and X2.Method=X.Method" & Replace(aBalanceFilter3, " A.", " X2.") & "))" & vbNewLine & _
                vbTab & vbTab & "end as EndDate" & vbNewLine & _
                "from WRPersonVacation V with (nolock) inner join WRPerson P with (nolock) on P.ID=V.IDWRPerson" & vbNewLine & _
                "where 1=1 and " & Replace(aRegisterFilter4, "A.", "V.") & vbNewLine & _
                If(aVacationFromBalance, "", " and year(v.accountbegdate)=1899") & _
                "   and V.AddToWorkingYear=0" & Replace(aBalanceFilter3, " A.", " V.") & aPersonFilter & vbNewLine & _
                "   and not exists (select * from WRPersonVacation X with (nolock)" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "where V.IDWRPerson=X.IDWRPerson and X.AddToWorkingYear=0 and V.Method=X.Method" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "and P.PaidLeaveWithWages=0" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "and " & Replace(aEPPersonVacationBalance4, "A.", "V.") & "=" & Replace(aEPPersonVacationBalance4, "A.", "X.") & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "and " & Replace(aRegisterFilter4, "A.", "X.") & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "and X.EndDate=V.BeginDate-1" & Replace(aBalanceFilter3, " A.", " X.") & ")"
96:     aSQL = aSQL & vbNewLine & vbNewLine & _
                "update T" & vbNewLine & _
                "set EndDate=case when T.BeginDate<T2.BeginDate then T2.BeginDate-1 " & vbNewLine & _
                "       when T2.EndDate<T.EndDate then T2.EndDate " & vbNewLine & _
                "       else T.EndDate end, EndDate1=T.EndDate" & vbNewLine & _
                "from " & aTable & " T" & vbNewLine & _
                "   inner join " & aTable & " T2 on T.IDWRPerson=T2.IDWRPerson and T2.BeginDate>=T.BeginDate and T2.EndDate<=T.EndDate" & vbNewLine & _
                "where T.Method<>N'T' and T2.Method=N'T'" & vbNewLine & _
                vbNewLine & _
                "insert into " & aTable & "(IDWRPerson, IDWRPayAccount, Method, YearNum,accbegindate,accenddate, BeginDate, EndDate)" & vbNewLine & _
                "select T.IDWRPerson, T.IDWRPayAccount, T.Method, T.YearNum,t2.enddate+1,t2.enddate+1, T2.EndDate+1, T.EndDate1" & vbNewLine & _
                "from " & aTable & " T" & vbNewLine & _
                "   inner join " & aTable & " T2 on T.IDWRPerson=T2.IDWRPerson and T2.BeginDate>=T.BeginDate and T2.EndDate<T.EndDate1" & vbNewLine & _
                "where T.Method<>N'T' and T2.Method=N'T'"
97:     aSQL = aSQL & vbNewLine & vbNewLine & _
                "delete T from " & aTable & " T" & vbNewLine & _
                "where exists (select * from " & aTable & " T2" & vbNewLine & _
                "           where T.IDWRPerson=T2.IDWRPerson and T2.BeginDate=T.BeginDate and T2.EndDate=T.EndDate" & vbNewLine & _
                "               and ((T.Method<>N'T' and T2.Method=N'T') or (T2.Method<>N'T' and T.Method=N'T')))"
98:     If Not aVacationFromBalance Then
99:         aSQL = aSQL & vbNewLine & vbNewLine & _
                "insert into " & aTable & "(IDWRPerson, IDWRPayAccount, Method, YearNum, Accbegindate, Accenddate, BeginDate, EndDate)" & vbNewLine & _
                "select V.IDWRPerson, V.IDWRPayAccount, V.Method, year(V.AccountBegDate), V.ACCOUNTBEGDATE, V.ACCOUNTBEGDATE, V.BeginDate, V.EndDate" & vbNewLine & _
                "from WRPersonVacation V with (nolock) inner join WRPerson P with (nolock) on P.ID=V.IDWRPerson" & vbNewLine & _
                "where year(V.AccountBegDate)<>1899   and V.AddToWorkingYear=0" & Replace(aBalanceFilter3, " A.", " V.") & aPersonFilter
100:    End If
101:    mSAFConnect.ExecuteSQL(aSQL, 5)
102:    If aCountBalanceBegin Then
103:        If aVacationFromBalance Then
104:            aMethodFilter = " and A.EndDate>=B.BeginDate and (P.WorkEndDate>=B.BeginDate or cast(P.WorkEndDate as int)<2)" & aDateFilter
105:        Else
106:            aMethodFilter = " and A.AccBeginDate between B.BeginDate and " & SAFServFunctions.SQLDate(aEndDate0, False, True)
107:        End If
108:        aSQL = "select distinct A.IDWRPerson, A.IDWRPayAccount, NULL as IDWRPersonVacation, A.Accbegindate, A.Accenddate, A.Method" & vbNewLine & _
                "   , B.BeginDate as BalanceBegin, A.BeginDate" & vbNewLine & _
                "   , " & If(aVacationFromBalance, "case when " & SAFServFunctions.SQLDate(aEndDate0, False, True) & "<A.EndDate then " & SAFServFunctions.SQLDate(aEndDate0, False, True) & " else A.EndDate end as EndDate", "A.EndDate") & vbNewLine & _
                "from WRPerson P inner join " & aTable & " A ON P.ID=A.IDWRPerson" & vbNewLine & _
                "   inner join WRPersonVBalance B on B.IDWRPerson=P.ID" & vbNewLine & _
                "   left join WRPersonWork W on A.IDWRPerson=W.IDWRPerson and W.EmplFreeze=0" & vbNewLine & _
                "where B.BeginDate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & vbNewLine & _
                "   and B.BeginDate>=isnull((select max(X.BeginDate) from WRPersonVBalance X with (nolock)" & vbNewLine & _
                "                           where P.ID=X.IDWRPerson and X.begindate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & "),cast('1899-12-30T00:00:00' as datetime))" & vbNewLine & _
                aRegisterFilter & aMethodFilter & vbNewLine & _
                "order by A.IDWRPayAccount, A.BeginDate"
109:    Else
110:        If aVacationFromBalance Then
111:            aMethodFilter = aDateFilter
112:        Else
113:            aMethodFilter = " and a.accbegindate between " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " and " & SAFServFunctions.SQLDate(aEndDate0, False, True)
114:        End If
115:        aSQL = "select distinct P.WorkBeginDate, A.IDWRPerson, A.IDWRPayAccount, NULL as IDWRPersonVacation, A.AccBegindate, A.AccEndDate, A.Method, A.BeginDate, A.EndDate" & vbNewLine & _
                "   , " & SAFServFunctions.SQLDate(aBeginDate0, False, True) & " as BalanceBegin" & vbNewLine & _
                "from WRPerson P with (nolock) inner join " & aTable & " A on P.ID=A.IDWRPerson" & vbNewLine & _
                vbTab & "left join WRPersonWork W with (nolock) on A.IDWRPerson=W.IDWRPerson and W.EmplFreeze=0" & vbNewLine & _
                "where 1=1" & aRegisterFilter & aMethodFilter & aPersonFilter & vbNewLine & _
                "order by A.IDWRPayAccount, A.BeginDate"
116:    End If
117:    aPeriods = mSAFConnect.Parent.InitObject(aSQL, "", "", "", SAFRecordSetType.SAFRecordSetDefault)
118:    TmpVTable = "tmpEPPersonVacation_" & CStr(mSAFConnect.UserID)
        ' TmpVTable is recreated for the slice loop. For each period, the loop finds aMXDate and
        ' the person's employment rows (aWork). If there are none and the person has no
        ' WRPersonWork row at all, one row is written with the whole period's count and no
        ' division or position. A person whose employment rows all miss the period gets nothing.
        ' Each count is days from start to end plus one, minus WRHoliday dates in that range,
        ' times 0 for method T and 1 otherwise; account and vacation IDs of 0 are written as NULL.
        On Error Resume Next
119:    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpVTable & "', N'U') IS NOT NULL drop table " & TmpVTable, 4)
        ' An employment row is used only while aEndDate2 is still before the period's EndDate.
        ' Since aEndDate2 starts blank, the first row always qualifies, and a later one only after
        ' an earlier row cut the end short. Example: period 1–14 Mar, AccBeginDate 1 Mar, aMXDate
        ' 1 Jan, open-ended employment, one holiday on 8 Mar. The slice is 1–14 Mar and AvgCount
        ' is 14 - 1 = 13; a second row is skipped because aEndDate2 already equals 14 Mar. After
        ' the loop, slices are summed into EPPersonRow by person, account, division and position,
        ' with the earliest BalanceBegin.
        On Error GoTo chPEx
120:    mSAFConnect.ExecuteSQL("create table " & TmpVTable & " (IDWRPerson int, IDWRPayAccount int, IDWRPersonVacation int, IDERDivision int, IDERPosition int, AvgCount float, BeginDate datetime)", 5)
121:    aMXDate = aBeginDate0
122:    Do While Not aPeriods.EOF
123:        aEndMXDate = #12/30/1899#
124:        aMXDate = aBeginDate0
125:        If aCountBalanceBegin Then
126:            With mSAFConnect.Parent.InitObject("select B.BeginDate " & vbNewLine & _
                        "from WRPerson P with (nolock) inner join WRPersonVBalance B with (nolock) on P.ID=B.IDWRPerson" & vbNewLine & _
                        "where P.ID=" & CStr(aPeriods.Field("IDWRPerson")) & vbNewLine & _
                        vbTab & "and B.BeginDate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & vbNewLine & _
                        vbTab & "and B.BeginDate>=isnull((select max(X.BeginDate) from WRPersonVBalance X with (nolock) where P.ID=X.IDWRPerson and X.BeginDate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & "),cast('1899-12-30T00:00:00' as datetime))" & aPersonFilter, "", "", "", SAFRecordSetType.SAFRecordSetDefault)
127:                If Not .EOF Then
128:                    aMXDate = CDate(.Field("BeginDate"))
129:                End If
130:            End With
131:        End If
132:        If aMXDate < #1/1/1900# Then
133:            aMXDate = CDate(aPeriods.Field("WorkBeginDate"))
134:        End If
135:        aWork = mSAFConnect.Parent.InitObject("select min(W.IDERDivision) as IDERDivision, min(W.IDERPosition) as IDERPosition, W.BeginDate, isnull(W2.EndDate,W.EndDate) as EndDate" & vbNewLine & _
                    "from WRPersonWork W with (nolock)" & vbNewLine & _
                    "   inner join ERWork E on E.ID=W.IDERWork" & vbNewLine & _
                    "   left join (select W.IDWRPerson, min(W2.BeginDate)-1 as EndDate" & vbNewLine & _
                    "           from WRPersonWork W with (nolock)" & vbNewLine & _
                    "               inner join ERWork E on E.ID=W.IDERWork" & vbNewLine & _
                    "               inner join WRPersonWork W2 with (nolock) on W.ID=W2.IDFirst" & vbNewLine & _
                    "           where E.IsContract=1 and cast(W.EndDate as int)<2 and W2.ExtraWork=0" & vbNewLine & _
                    "           group by W.IDWRPerson) W2 on W.IDWRPerson=W2.IDWRPerson and E.IsContract=1 and cast(W.EndDate as int)<2" & vbNewLine & _
                    "where W.ExtraWork<>1 and W.IDWRPerson=" & CStr(aPeriods.Field("IDWRPerson")) & Replace(aRegisterFilter2, " X.", " W.") & vbNewLine & _
                    "   and ((W.BeginDate<=" & SAFServFunctions.SQLDate(aPeriods.Field("AccBeginDate"), False, True) & " and (cast(isnull(W2.EndDate,W.EndDate) as int)<2 or isnull(W2.EndDate,W.EndDate)>=" & SAFServFunctions.SQLDate(aPeriods.Field("AccBeginDate"), False, True) & "))" & vbNewLine & _
                    "       or (W.BeginDate<=" & SAFServFunctions.SQLDate(aPeriods.Field("AccEndDate"), False, True) & " and (cast(isnull(W2.EndDate,W.EndDate) as int)<2 or isnull(W2.EndDate,W.EndDate)>=" & SAFServFunctions.SQLDate(aPeriods.Field("AccEndDate"), False, True) & "))" & vbNewLine & _
                    "       )" & vbNewLine & _
                    "   and not exists(select * from WRPersonWork X with (nolock)" & vbNewLine & _
                    "               where W.IDWRPerson=X.IDWRPerson and X.EmplFreeze=0 and X.ExtraWork=0" & vbNewLine & _
                    "                   and W.EndDate=X.EndDate AND X.BeginDate>W.BeginDate and X.BeginDate<=" & SAFServFunctions.SQLDate(aPeriods.Field("AccEndDate"), False, True) & aRegisterFilter3 & ")" & vbNewLine & _
                    "group by W.BeginDate, isnull(W2.EndDate,W.EndDate)" & vbNewLine & _
                    "order by W.BeginDate, isnull(W2.EndDate,W.EndDate)", "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
136:        If aWork.EOF Then
137:            With mSAFConnect.Parent.InitObject("select count(*) as C from WRPersonWork with (nolock) where IDWRPerson=" & CStr(aPeriods.Field("IDWRPerson")), "", "", "", SAFRecordSetType.SAFRecordSetDefault)
138:                If CInt(.Field("C")) = 0 Then
139:                    mSAFConnect.ExecuteSQL("insert into " & TmpVTable & " (IDWRPerson, IDWRPayAccount, IDWRPersonVacation, AvgCount, BeginDate)" & vbNewLine & _
                                "select A.ID, " & If(CLng(aPeriods.Field("IDWRPayAccount")) = 0, "NULL", CStr(aPeriods.Field("IDWRPayAccount"))) & ", " & If(CLng(aPeriods.Field("IDWRPersonVacation")) = 0, "NULL", CStr(aPeriods.Field("IDWRPersonVacation"))) & vbNewLine & _
                                "   ," & If(CStr(aPeriods.Field("Method")) = "T", "0", "1") & "*(datediff(d," & SAFServFunctions.SQLDate(aPeriods.Field("BeginDate"), False, True) & "," & SAFServFunctions.SQLDate(aPeriods.Field("EndDate"), False, True) & ")+1-" & vbNewLine & _
                                "           isnull((select count(*) from WRHoliday with (nolock) where BeginDate between " & SAFServFunctions.SQLDate(aPeriods.Field("BeginDate"), False, True) & " and " & SAFServFunctions.SQLDate(aPeriods.Field("EndDate"), False, True) & "),0))" & vbNewLine & _
                                "   , " & SAFServFunctions.SQLDate(aPeriods.Field("BalanceBegin"), False, True) & vbNewLine & _
                                "from (select " & CStr(aPeriods.Field("IDWRPerson")) & " as ID) A", 4)
140:                End If
141:            End With
142:        End If
143:        aBegDate = #12/30/1899#
144:        aEndDate2 = #12/30/1899#
145:        Do While Not aWork.EOF
146:            If aEndDate2 < CDate(aPeriods.Field("EndDate")) Then
147:                aBegDate = CDate(aPeriods.Field("BeginDate"))
148:                aEndDate2 = CDate(aPeriods.Field("EndDate"))
149:                aDayDate1 = CDate(aPeriods.Field("AccBeginDate"))
150:                aDayDate2 = CDate(aPeriods.Field("AccEndDate"))
151:                If aMXDate > CDate(aPeriods.Field("AccBeginDate")) Then
152:                    aBegDate = aMXDate
153:                End If
154:                If aEndDate0 > #1/1/1900# And aEndDate0 < aEndDate2 And aVacationFromBalance Then
155:                    aEndDate2 = aEndDate0
156:                End If
157:                If aEndMXDate < aDayDate2 And aEndMXDate > aDayDate1 Then
158:                    aBegDate = DateAdd(DateInterval.Day, 1, aEndMXDate)
159:                    aDayDate1 = aBegDate
160:                    aEndMXDate = #12/30/1899#
161:                End If
162:                If CDate(aWork.Field("EndDate")) > #12/30/1899# AndAlso CDate(aWork.Field("EndDate")) < aDayDate2 Then
163:                    aEndMXDate = CDate(aWork.Field("EndDate"))
164:                    aEndDate2 = CDate(aWork.Field("EndDate"))
165:                    aDayDate2 = aEndDate2
166:                End If
167:                mSAFConnect.ExecuteSQL("insert into " & TmpVTable & " (IDWRPerson, IDWRPayAccount, IDWRPersonVacation, IDERDivision, IDERPosition, AvgCount, BeginDate)" & vbNewLine & _
                            "select A.ID, " & If(CLng(aPeriods.Field("IDWRPayAccount")) = 0, "NULL", CStr(aPeriods.Field("IDWRPayAccount"))) & ", " & If(CLng(aPeriods.Field("IDWRPersonVacation")) = 0, "NULL", CStr(aPeriods.Field("IDWRPersonVacation"))) & vbNewLine & _
                            "   , " & If(CLng(aWork.Field("IDERDivision")) = 0, "NULL", CStr(aWork.Field("IDERDivision"))) & ", " & If(CLng(aWork.Field("IDERPosition")) = 0, "NULL", CStr(aWork.Field("IDERPosition"))) & vbNewLine & _
                            "   , " & If(CStr(aPeriods.Field("Method")) = "T", "0", "1") & "*(datediff(d," & SAFServFunctions.SQLDate(aBegDate, False, True) & "," & SAFServFunctions.SQLDate(aEndDate2, False, True) & ")+1-" & vbNewLine & _
                            "           isnull((select count(*) from WRHoliday with (nolock) where BeginDate between " & SAFServFunctions.SQLDate(aBegDate, False, True) & " and " & SAFServFunctions.SQLDate(aEndDate2, False, True) & "),0))" & vbNewLine & _
                            "   , " & SAFServFunctions.SQLDate(aPeriods.Field("BalanceBegin"), False, True) & vbNewLine & _
                            "from (select " & CStr(aPeriods.Field("IDWRPerson")) & " as ID) A", 4)
168:            End If
169:            aWork.NextRec()
170:        Loop
171:        aPeriods.NextRec()
172:    Loop
173:    aPeriods = Nothing
174:    mSAFConnect.ExecuteSQL("insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPayAccount, IDERDivision, IDERPosition, AvgCount, BeginDate)" & vbNewLine & _
                "select " & CStr(aID) & ", IDWRPerson, IDWRPayAccount, IDERDivision, IDERPosition, " & If(aCountBalanceBegin And aOnlyAccount, "0", "sum(AvgCount)") & ", min(BeginDate)" & vbNewLine & _
                "from " & TmpVTable & vbNewLine & _
                "group by IDWRPerson, IDWRPayAccount, IDERDivision, IDERPosition", 5)
175:    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpVTable & "', N'U') IS NOT NULL drop table " & TmpVTable, 1)
        ' The tariff table built next splits time into slices. Each slice carries the vacation
        ' tariff (from TariffVacation) and the additional tariff (from AddVacation) in force, so
        ' accrual can be prorated per slice. Its identity ID records insertion order. The
        ' carry-forward subqueries use ORDER BY X.ID DESC with it to take the most recently
        ' inserted earlier row, not the one with the latest date.
        aSQL1 = ""
176:    aAddVTable = "tmpEPPersonTariff_" & CStr(mSAFConnect.UserID)
        ' The old per-user tariff table is dropped without jumping to chPEx on failure. The seed
        ' slices then come from WRPersonVBalance. In balance mode, that is the latest balance row
        ' starting before aEndDate0. Otherwise, it is every balance row from WorkBeginDate up to
        ' aEndDate0 that is not older than the latest one starting on or before the report start
        ' (or WorkBeginDate when that is blank).
        On Error Resume Next
177:    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aAddVTable & "', N'U') IS NOT NULL drop table " & aAddVTable, 4)
        ' Next, each calendar year in the range gets a slice on its first day inside the range,
        ' carrying the earlier tariffs, unless a slice already starts that day. Example: a seed on
        ' 15 Mar 2022 with aEndDate0 10 Feb 2024 adds 1 Jan 2023 and 1 Jan 2024; the 2022 group
        ' starts on 15 Mar, which already exists. Without CountBalanceBegin, a slice is also added
        ' at the report start. Each slice then ends the day before the next slice starting before
        ' aEndDate0, or else on aEndDate0. Exception counts the AddToWorkingYear=1 vacation days
        ' inside the slice.
        On Error GoTo chPEx
178:    aSQL1 = "create table " & aAddVTable & " (ID int identity primary key, IDWRPerson int, Tariff decimal(19,5), AddTariff decimal(19,5), BeginDate datetime, EndDate datetime, Exception int)"
179:    If aCountBalanceBegin Then
180:        aSQL1 = aSQL1 & vbNewLine & vbNewLine & "insert into " & aAddVTable & "(IDWRPerson, BeginDate, Tariff, AddTariff)" & vbNewLine & _
                "select B.IDWRPerson, B.BeginDate, B.TariffVacation, B.AddVacation" & vbNewLine & _
                "from WRPerson P with (nolock) inner join WRPersonVBalance B with (nolock) on P.ID=B.IDWRPerson" & vbNewLine & _
                "where B.BeginDate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & vbNewLine & _
                "   and B.BeginDate>=isnull((select max(X.BeginDate) from WRPersonVBalance X with (nolock) where P.ID=X.IDWRPerson and x.begindate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & "),cast('1899-12-30T00:00:00' as datetime))" & aPersonFilter
181:    Else
182:        aSQL1 = aSQL1 & vbNewLine & vbNewLine & "insert into " & aAddVTable & "(IDWRPerson, BeginDate, Tariff, AddTariff)" & vbNewLine & _
                "select B.IDWRPerson, B.BeginDate, B.TariffVacation, B.AddVacation" & vbNewLine & _
                "from WRPerson P with (nolock) inner join WRPersonVBalance B with (nolock) on P.ID=B.IDWRPerson" & vbNewLine & _
                "where B.BeginDate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " and B.BeginDate>=P.WorkBeginDate" & vbNewLine & _
                vbTab & "and B.BeginDate>=isnull((select max(X.BeginDate) from WRPersonVBalance X with (nolock)" & vbNewLine & _
                "inner join wrperson pp on pp.id=x.idwrperson" & vbNewLine & _
                "where P.ID=X.IDWRPerson" & vbNewLine & _
                vbTab & "and X.BeginDate<=" & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & "),cast('1899-12-30T00:00:00' as datetime))" & aPersonFilter
183:    End If
184:    aSQL1 = aSQL1 & vbNewLine & vbNewLine & "insert into " & aAddVTable & "(IDWRPerson, BeginDate, Tariff, AddTariff)" & vbNewLine & _
                "select P.ID, min(D.SAFDate) as BeginDate" & vbNewLine & _
                "   , (select top 1 X.Tariff from " & aAddVTable & " X where P.ID=X.IDWRPerson and X.BeginDate<min(D.SAFDate) order by X.ID desc)" & vbNewLine & _
                "   , (select top 1 X.AddTariff from " & aAddVTable & " X where P.ID=X.IDWRPerson and X.BeginDate<min(D.SAFDate) order by X.ID desc)" & vbNewLine & _
                "from WRPerson P with (nolock) cross join SAFDay D with (nolock)" & vbNewLine & _
                "where D.SAFDate between isnull((select min(X.BeginDate) from " & aAddVTable & " X where P.ID=X.IDWRPerson)," & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ") and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & aPersonFilter & vbNewLine & _
                "group by P.ID, year(D.SAFDate)" & vbNewLine & _
                "having not exists (select * from " & aAddVTable & " X where P.ID=X.IDWRPerson and X.BeginDate=min(D.SAFDate))"
185:    If Not aCountBalanceBegin Then
186:        aSQL1 = aSQL1 & vbNewLine & vbNewLine & "insert into " & aAddVTable & "(IDWRPerson, BeginDate, Tariff, AddTariff)" & vbNewLine & _
                "select P.ID, " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & vbNewLine & _
                "   , (select top 1 X.Tariff from " & aAddVTable & " X inner join wrperson pp on pp.id=x.idwrperson where P.ID=X.IDWRPerson and X.BeginDate<" & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " order by X.ID desc)" & vbNewLine & _
                "   , (select top 1 X.AddTariff from " & aAddVTable & " X inner join wrperson pp on pp.id=x.idwrperson where P.ID=X.IDWRPerson and X.BeginDate<" & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " order by X.ID desc)" & vbNewLine & _
                "from WRPerson P with (nolock)" & vbNewLine & _
                "where not exists (select * from " & aAddVTable & " X inner join wrperson pp on pp.id=x.idwrperson where P.ID=X.IDWRPerson and X.BeginDate=" & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ")" & aPersonFilter
187:    End If
188:    aSQL1 = aSQL1 & vbNewLine & vbNewLine & "update B" & vbNewLine & _
                "set EndDate=A.EndDate" & vbNewLine & _
                "   , Exception=(select count(Y.ID)" & vbNewLine & _
                "           from WRPersonVacation X with (nolock) cross join SAFDay Y with (nolock)" & vbNewLine & _
                "           where X.IDWRPerson=A.IDWRPerson and X.AddToWorkingYear=1" & Replace(aBalanceFilter3, " A.", " X.") & vbNewLine & _
                "               and Y.SAFDate between (case when X.BeginDate<A.BeginDate then A.BeginDate else X.BeginDate end) and (case when X.EndDate>A.EndDate then A.EndDate else X.EndDate end))" & vbNewLine & _
                "from (select T.ID, T.IDWRPerson, T.BeginDate" & vbNewLine & _
                "           , isnull((select min(X.BeginDate)-1" & vbNewLine & _
                "                   from " & aAddVTable & " X" & vbNewLine & _
                "                   where X.IDWRPerson=T.IDWRPerson and X.BeginDate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " and X.BeginDate>T.BeginDate)," & SAFServFunctions.SQLDate(aEndDate0, False, True) & ") as EndDate" & vbNewLine & _
                "       from " & aAddVTable & " T inner join WRPerson P on P.ID=T.IDWRPerson) A" & vbNewLine & _
                "   inner join " & aAddVTable & " B on A.ID=B.ID"
189:    mSAFConnect.ExecuteSQL(aSQL1, 5)
        ' From here the mode decides the output. In balance mode, one EPPersonVacation row per
        ' person covers the latest balance start to aEndDate0, and a later update fills the
        ' reserves. Otherwise, two phases first carry the opening balance to the report start and
        ' then count the report range, and a single insert writes both. In both modes,
        ' aEPPersonVacationBalance1–3 are used unchanged against aVTable alias A, whose
        ' IDWRPayAccount column they test, to split days into regular, extra and social.
        aSQL2 = ""
190:    aVTable = "tmpEPPersonVacations_" & CStr(mSAFConnect.UserID)
191:    If aCountBalanceBegin Then
            ' Balance mode: any leftover aVTable is dropped and rebuilt with SELECT INTO, one row
            ' per person and non-T period. It uses the latest balance at or before aEndDate0, or
            ' zeros and the report start when there is none. C is the period's day count: clipped
            ' to the balance start and aEndDate0 when VacationFromBalance is set, otherwise whole
            ' periods whose AccBeginDate lies in that range. HDC counts WRHoliday dates in the
            ' same span. DC counts all days from the balance start to aEndDate0. A person with no
            ' matching period gets one row with a null C.
            On Error Resume Next
192:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aVTable & "', N'U') IS NOT NULL drop table " & aVTable, 4)
            ' The insert sums C - HDC per kind into VacationDays, AddVacation and SocialVacation,
            ' using 0 for an empty kind. It puts the exception days in VacationException and
            ' stores DC in VacationReserve for now. Division and position come from the highest-ID
            ' non-frozen WRPersonWork row at the person's latest begin date up to aEndDate0. The
            ' update then sets VacationReserve to VacationBalance + accrued Tariff -
            ' ExceptionTariff - VacationDays - DayCount of method A vacations ending in the range,
            ' e.g. 10 + 31.14 - 0.38 - 13 - 2 = 25.76. The additional reserve is computed the same
            ' way, without the method A term.
            On Error GoTo chPEx
193:        aVacationYear = "select count(Y.ID)" & vbNewLine & _
                "           from WRPersonVacation X with (nolock)" & vbNewLine & _
                "               cross join SAFDay Y with (nolock)" & vbNewLine & _
                "           where X.IDWRPerson=A.IDWRPerson and X.AddToWorkingYear=1" & Replace(aBalanceFilter3, " A.", " X.") & vbNewLine & _
                "               and Y.SAFDate between (case when X.BeginDate<A.BeginDate then A.BeginDate else X.BeginDate end) and (case when X.EndDate>" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " then " & SAFServFunctions.SQLDate(aEndDate0, False, True) & " else X.EndDate end)"
194:        If aVacationFromBalance Then
195:            aSQL = "select P.ID as IDWRPerson, isnull(B.BeginDate," & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ") as BeginDate" & vbNewLine & _
                    vbTab & ", isnull(B.TariffVacation,0) as TariffVacation, isnull(B.VacationBalance,0) as VacationBalance, isnull(B.AddVacation,0) as TariffAddVacation, isnull(B.AddVacationBalance,0) as AddVacationBalance, T.IDWRPayAccount" & vbNewLine & _
                    "   , case when T.Method=N'T' then -1 else 1 end*(case when T.EndDate<B.BeginDate then 0 else datediff(d,case when B.BeginDate>T.BeginDate then B.BeginDate else T.Begindate end,case when " & SAFServFunctions.SQLDate(aEndDate0, False, True) & "<T.EndDate then " & SAFServFunctions.SQLDate(aEndDate0, False, True) & " else T.EndDate end)+1 end) as C" & vbNewLine & _
                    "   , (select count(*) from WRHoliday X where X.BeginDate>=case when B.BeginDate>T.BeginDate then B.BeginDate else T.Begindate end and X.BeginDate<=case when " & SAFServFunctions.SQLDate(aEndDate0, False, True) & "<T.EndDate then " & SAFServFunctions.SQLDate(aEndDate0, False, True) & " else T.EndDate end) as HDC" & vbNewLine & _
                    "   , (select count(*) from SAFDay X where X.SAFDate between B.BeginDate and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & ") as DC" & vbNewLine & _
                    "into " & aVTable & vbNewLine & _
                    "from WRPerson P with (nolock)" & vbNewLine & _
                    "   left join (select IDWRPerson, max(BeginDate) as BeginDate from WRPersonVBalance with (nolock) where BeginDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " group by IDWRPerson) B1 on P.ID=B1.IDWRPerson" & vbNewLine & _
                    "   left join WRPersonVBalance B with (nolock) on B.IDWRPerson=B1.IDWRPerson and B.BeginDate=B1.BeginDate" & vbNewLine & _
                    "   left join " & aTable & " T on P.ID=T.IDWRPerson and T.Method<>N'T'" & vbNewLine & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "and T.BeginDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " and T.EndDate>=B.BeginDate" & vbNewLine & _
                    "where 1=1" & aPersonFilter
196:        Else
197:            aSQL = "select P.ID as IDWRPerson, isnull(B.BeginDate," & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ") as BeginDate, isnull(B.TariffVacation,0) as TariffVacation, isnull(B.VacationBalance,0) as VacationBalance, isnull(B.AddVacation,0) as TariffAddVacation, isnull(B.AddVacationBalance,0) as AddVacationBalance, T.IDWRPayAccount" & vbNewLine & _
                    "   , case when T.Method=N'T' then -1 else 1 end*(datediff(d,T.BeginDate,T.EndDate)+1) as C" & vbNewLine & _
                    "   , (select count(*) from WRHoliday X where X.BeginDate between T.BeginDate and T.EndDate) as HDC" & vbNewLine & _
                    "   , (select count(*) from SAFDay X where X.SAFDate between B.BeginDate and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & ") as DC" & vbNewLine & _
                    "into " & aVTable & vbNewLine & _
                    "from WRPerson P with (nolock)" & vbNewLine & _
                    "   left join (select IDWRPerson, max(BeginDate) as BeginDate from WRPersonVBalance with (nolock) where BeginDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " group by IDWRPerson) B1 on P.ID=B1.IDWRPerson" & vbNewLine & _
                    "   left join WRPersonVBalance B with (nolock) on B.IDWRPerson=B1.IDWRPerson and B.BeginDate=B1.BeginDate" & vbNewLine & _
                    "   left join " & aTable & " T on P.ID=T.IDWRPerson and T.Method<>N'T'" & vbNewLine & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "and T.AccBeginDate between B.BeginDate and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & vbNewLine & _
                    "where 1=1" & aPersonFilter
198:        End If
199:        aSQL = aSQL & vbNewLine & vbNewLine & "insert into EPPersonVacation (IDEPPerson, IDWRPerson, BeginDate, VacationBalance, TariffVacation, TariffAddVacation, AddVacationBalance" & vbNewLine & _
                vbTab & ", VacationDays, AddVacation, SocialVacation, VacationException, VacationReserve, AddVacationReserve" & vbNewLine & _
                vbTab & ", IDERDivision, IDERPosition)" & vbNewLine & _
                "select " & CStr(aID) & ", A.IDWRPerson, A.BeginDate, A.VacationBalance, A.TariffVacation, A.TariffAddVacation, A.AddVacationBalance" & vbNewLine & _
                vbTab & ", sum(case when " & aEPPersonVacationBalance1 & " then isnull(A.C,0)-A.HDC else 0 end)" & vbNewLine & _
                If(aEPPersonVacationBalance2 = "", vbTab & ", 0", " , sum(case when " & aEPPersonVacationBalance2 & " then isnull(A.C,0)-A.HDC else 0 end)") & vbNewLine & _
                If(aEPPersonVacationBalance3 = "", vbTab & ", 0", " , sum(case when " & aEPPersonVacationBalance3 & " then isnull(A.C,0)-A.HDC else 0 end)") & vbNewLine & _
                vbTab & ", isnull((" & aVacationYear & "),0), A.DC, 0" & vbNewLine & _
                vbTab & ", R1.IDERDivision, R1.IDERPosition" & vbNewLine & _
                "from " & aVTable & " A" & vbNewLine & _
                vbTab & "left join (select W.IDWRPerson, W.IDERDivision, W.IDERPosition" & vbNewLine & _
                vbTab & vbTab & vbTab & "from WRPerson P with (nolock)" & vbNewLine & _
                "             left join (select max(A.BeginDate) as mxBegin, A.IDWRPerson from WRPersonWork A with (nolock) where A.BeginDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " and A.EmplFreeze=0 group by A.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbNewLine & _
                "             left join (select max(ID) as mxID, BeginDate, IDWRPerson from WRPersonWork with (nolock) where EmplFreeze=0 group by IDWRPerson, BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbNewLine & _
                "             left join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbNewLine & _
                vbTab & vbTab & vbTab & "where 1=1" & aPersonFilter & ") R1 on A.IDWRPerson=R1.IDWRPerson" & vbNewLine & _
                "group by A.IDWRPerson, A.BeginDate, A.TariffVacation, A.VacationBalance, A.TariffAddVacation, A.AddVacationBalance, A.DC, R1.IDERDivision, R1.IDERPosition"
200:        mSAFConnect.ExecuteSQL(aSQL, 5)
201:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aVTable & "', N'U') IS NOT NULL drop table " & aVTable, 5)
202:        aSQL3 = "select X.IDWRPerson" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.Tariff*(datediff(d,X.BeginDate,X.EndDate)+1)/X.YD),2) as Tariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.AddTariff*(datediff(d,X.BeginDate,X.EndDate)+1)/X.YD),2) as AddTariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.Tariff*X.Exception/X.YD),2) as ExceptionTariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.AddTariff*X.Exception/X.YD),2) as ExceptionATariff" & vbNewLine & _
                vbTab & vbTab & vbTab & "from (select T.IDWRPerson, T.Tariff, T.AddTariff, T.BeginDate, T.EndDate, T.Exception" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "        , case when year(T.BeginDate)%4<>0 then 365 when year(T.BeginDate)%400=0 then 366 when year(T.BeginDate)%100=0 then 365 else 366 end as YD" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "from " & aAddVTable & " T" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "where T.BeginDate<" & SAFServFunctions.SQLDate(aEndDate0, False, True) & ") X" & vbNewLine & _
                vbTab & vbTab & vbTab & "group by X.IDWRPerson"
203:        aSQL = "update V" & vbNewLine & _
                "set VacationReserve=V.VacationBalance+isnull(TF1.Tariff,0)-isnull(TF1.ExceptionTariff,0)-V.VacationDays-" & vbNewLine & _
                vbTab & vbTab & vbTab & "isnull((select sum(X.DayCount) from WRPersonVacation X with (nolock) where V.IDWRPerson=X.IDWRPerson and X.Method=N'A' and X.EndDate between V.BeginDate and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & "),0)" & vbNewLine & _
                vbTab & ", AddVacationReserve=V.AddVacationBalance+isnull(TF1.AddTariff,0)-isnull(TF1.ExceptionATariff,0)-V.AddVacation" & vbNewLine & _
                "from EPPersonVacation V" & vbNewLine & _
                vbTab & "inner join (select X.ID, sum(X.C*X.YearDays/X.ReportDays) as YD" & vbNewLine & _
                vbTab & vbTab & vbTab & "from (select A.ID, count(B.SAFDate) as C" & vbNewLine & _
                "                 , case when year(B.SAFDate)%4<>0 then 365 when year(B.SAFDate)%400=0 then 366 when year(B.SAFDate)%100=0 then 365 else 366 end as YearDays" & vbNewLine & _
                "                 , datediff(d,A.BeginDate," & SAFServFunctions.SQLDate(aEndDate0, False, True) & ")+1 as ReportDays" & vbNewLine & _
                "                 from EPPersonVacation A with (nolock) inner join SAFDay B with (nolock) on A.BeginDate<=B.SAFDate" & vbNewLine & _
                "                 where B.SAFDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & vbNewLine & _
                "                 group by A.ID, A.BeginDate, year(B.SAFDate)) X" & vbNewLine & _
                vbTab & vbTab & vbTab & "group by X.ID) D on V.ID=D.ID" & vbNewLine & _
                vbTab & "left join (" & aSQL3 & ") TF1 on V.IDWRPerson=TF1.IDWRPerson" & vbNewLine & _
                "where V.IDEPPerson=" & CStr(aID)
204:        mSAFConnect.ExecuteSQL(aSQL, 5)
205:    Else
206:        TmpVTable = "tmpEPPersonVacation_" & CStr(mSAFConnect.UserID)
            ' Two-phase mode: both leftover work tables are dropped. Phase one starts at the
            ' latest balance on or before the report start, if that balance is not before
            ' WorkBeginDate. It ends on the day before the report start, and its periods,
            ' holidays, day count and exception days are all clipped to that day. Its results go
            ' into the recreated TmpVTable as the balance fields plus VDays1, EDays1, SDays1,
            ' XDays1 and DayCount1, with every phase-two column set to 0.
            On Error Resume Next
207:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpVTable & "', N'U') IS NOT NULL drop table " & TmpVTable, 4)
208:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aVTable & "', N'U') IS NOT NULL drop table " & aVTable, 4)
            ' Phase two reads the phase-one rows through an inner join, so only persons found
            ' there are counted. It counts periods from the report start to aEndDate0 into VDays2,
            ' EDays2, SDays2, XDays2 and DayCount2, with ExceptionDays repeating XDays2. The final
            ' insert sums TmpVTable per person. The opening VacationBalance is balance + TF1
            ' tariff - TF1 exception tariff - VD1, and VacationReserve continues it with TF2 - VD2
            ' - method A days. For example, 10 + 7 - 0 - 5 gives an opening of 12, then 12 + 23.33
            ' - 14 - 2 = 19.33. TF1 covers slices starting before the day before the report start;
            ' TF2 covers slices starting inside the range.
            On Error GoTo chPEx
209:        aVacationYear = "select count(Y.ID)" & vbNewLine & _
                "           from WRPersonVacation X with (nolock)" & vbNewLine & _
                "           inner join wrperson pp on pp.id=x.idwrperson " & vbNewLine & _
                "               cross join SAFDay Y with (nolock)" & vbNewLine & _
                "           where X.IDWRPerson=A.IDWRPerson and X.AddToWorkingYear=1" & Replace(aBalanceFilter3, " A.", " X.") & vbNewLine & _
                "               and Y.SAFDate between (case when X.BeginDate<A.BeginDate then A.BeginDate else X.BeginDate end) and (case when X.EndDate>" & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & " then " & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & " else X.EndDate end)"
210:        If aVacationFromBalance Then
211:            aSQL = "select P.ID as IDWRPerson, isnull(B.BeginDate," & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ") as BeginDate, isnull(B.TariffVacation,0) as TariffVacation, isnull(B.VacationBalance,0) as VacationBalance, isnull(B.AddVacation,0) as TariffAddVacation, isnull(B.AddVacationBalance,0) as AddVacationBalance, T.IDWRPayAccount" & vbNewLine & _
                    "   , case when T.Method=N'T' then -1 else 1 end*(case when T.EndDate<B.BeginDate then 0 else datediff(d,case when B.BeginDate>T.BeginDate then B.BeginDate else T.Begindate end,case when " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & "<T.EndDate then " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & " else T.EndDate end)+1 end) as C" & vbNewLine & _
                    "   , (select count(*) from WRHoliday X where X.BeginDate>=case when B.BeginDate>T.BeginDate then B.BeginDate else T.Begindate end and X.BeginDate<=case when " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & "<T.EndDate then " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & " else T.EndDate end) as HDC" & vbNewLine & _
                    "   , (select count(*) from SAFDay where SAFDate between B.BeginDate and " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & ") as DC" & vbNewLine & _
                    "into " & aVTable & vbNewLine & _
                    "from WRPerson P with (nolock)" & vbNewLine & _
                    "   left join (select IDWRPerson, max(BeginDate) as BeginDate from WRPersonVBalance with (nolock) inner join wrperson pp on pp.id=idwrperson  where BeginDate<=" & If(aBeginDate0 < #1/1/1900#, "Pp.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " group by IDWRPerson) B1 on P.ID=B1.IDWRPerson and P.WorkBeginDate<=B1.BeginDate" & vbNewLine & _
                    "   left join WRPersonVBalance B with (nolock) on B.IDWRPerson=B1.IDWRPerson and B.BeginDate=B1.BeginDate" & vbNewLine & _
                    "   left join " & aTable & " T on P.ID=T.IDWRPerson and T.AccBeginDate between B.BeginDate and " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & " and T.Method<>N'T'" & vbNewLine & _
                    "where 1=1 " & aPersonFilter
212:        Else
213:            aSQL = "select P.ID as IDWRPerson, isnull(B.BeginDate," & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ") as BeginDate, isnull(B.TariffVacation,0) as TariffVacation, isnull(B.VacationBalance,0) as VacationBalance, isnull(B.AddVacation,0) as TariffAddVacation, isnull(B.AddVacationBalance,0) as AddVacationBalance, T.IDWRPayAccount" & vbNewLine & _
                    "   , case when T.Method=N'T' then -1 else 1 end*(datediff(d,T.BeginDate,T.EndDate)+1) as C" & vbNewLine & _
                    "   , (select count(*) from WRHoliday X where X.BeginDate between T.BeginDate and T.EndDate) as HDC" & vbNewLine & _
                    "   , (select count(*) from SAFDay where SAFDate between B.BeginDate and " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & ") as DC" & vbNewLine & _
                    "into " & aVTable & vbNewLine & _
                    "from WRPerson P with (nolock)" & vbNewLine & _
                    "   left join (select IDWRPerson, max(BeginDate) as BeginDate from WRPersonVBalance with (nolock) inner join wrperson pp on pp.id=idwrperson  where BeginDate<=" & If(aBeginDate0 < #1/1/1900#, "Pp.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " group by IDWRPerson) B1 on P.ID=B1.IDWRPerson and P.WorkBeginDate<=B1.BeginDate" & vbNewLine & _
                    "   left join WRPersonVBalance B with (nolock) on B.IDWRPerson=B1.IDWRPerson and B.BeginDate=B1.BeginDate" & vbNewLine & _
                    "   left join " & aTable & " T on P.ID=T.IDWRPerson and T.AccBeginDate between B.BeginDate and " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & " and T.Method<>N'T'" & vbNewLine & _
                    "where 1=1 " & aPersonFilter
214:        End If
215:        aSQL = aSQL & vbNewLine & vbNewLine & "create table " & TmpVTable & "(IDWRPerson int, IDWRPersonVBalance int, BeginDate datetime, ExceptionDays int" & vbNewLine & _
                vbTab & ", VacationBalance decimal(19,5), AddVacationBalance decimal(19,5), TariffVacation decimal(19,5), TariffAddVacation decimal(19,5)" & vbNewLine & _
                vbTab & ", VDays1 decimal(19,5), EDays1 decimal(19,5), SDays1 decimal(19,5), XDays1 decimal(19,5), DayCount1 int" & vbNewLine & _
                vbTab & ", VDays2 decimal(19,5), EDays2 decimal(19,5), SDays2 decimal(19,5), XDays2 decimal(19,5), DayCount2 int)"
216:        aSQL = aSQL & vbNewLine & vbNewLine & "insert into " & TmpVTable & "(IDWRPerson, IDWRPersonVBalance, BeginDate, VacationBalance, TariffVacation, TariffAddVacation, AddVacationBalance" & vbTab & ", VDays1, EDays1, SDays1, XDays1, DayCount1, VDays2, EDays2, SDays2, XDays2, DayCount2, ExceptionDays)" & vbNewLine & _
                "select A.IDWRPerson, NULL, A.BeginDate, A.VacationBalance, A.TariffVacation, A.TariffAddVacation, A.AddVacationBalance" & vbNewLine & _
                vbTab & ", sum(case when " & aEPPersonVacationBalance1 & " then isnull(A.C,0)-A.HDC else 0 end)" & vbNewLine & _
                If(aEPPersonVacationBalance2 = "", " , 0", " , sum(case when " & aEPPersonVacationBalance2 & " then isnull(A.C,0)-A.HDC else 0 end)") & vbNewLine & _
                If(aEPPersonVacationBalance3 = "", " , 0", " , sum(case when " & aEPPersonVacationBalance3 & " then isnull(A.C,0)-A.HDC else 0 end)") & vbNewLine & _
                vbTab & ", isnull((" & aVacationYear & "),0)" & vbNewLine & _
                vbTab & ", A.DC" & vbNewLine & _
                vbTab & ", 0, 0, 0, 0, 0, 0" & vbNewLine & _
                "from " & aVTable & " A" & vbNewLine & _
                "group by A.IDWRPerson, A.BeginDate, A.TariffVacation, A.VacationBalance, A.TariffAddVacation, A.AddVacationBalance, A.DC"
217:        mSAFConnect.ExecuteSQL(aSQL, 5)
218:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aVTable & "', N'U') IS NOT NULL drop table " & aVTable, 5)
219:        aVacationYear = "select count(Y.ID)" & vbNewLine & _
                "           from WRPersonVacation X with (nolock)" & vbNewLine & _
                "           inner join wrperson pp on pp.id=x.idwrperson " & vbNewLine & _
                "               cross join SAFDay Y with (nolock)" & vbNewLine & _
                "           where X.IDWRPerson=A.IDWRPerson and X.AddToWorkingYear=1" & Replace(aBalanceFilter3, " A.", " X.") & vbNewLine & _
                "               and Y.SAFDate between (case when X.BeginDate<" & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " then " & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " else X.BeginDate end) and (case when X.EndDate>" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " then " & SAFServFunctions.SQLDate(aEndDate0, False, True) & " else X.EndDate end)"
220:        If aVacationFromBalance Then
221:            aSQL = "select P.ID as IDWRPerson, " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " as BeginDate, B.TariffVacation, B.VacationBalance, B.TariffAddVacation, B.AddVacationBalance, T.IDWRPayAccount" & vbNewLine & _
                    "   , case when T.Method=N'T' then -1 else 1 end*(case when T.EndDate<B.BeginDate then 0 else datediff(d,case when " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ">T.BeginDate then " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " else T.Begindate end,case when " & SAFServFunctions.SQLDate(aEndDate0, False, True) & "<T.EndDate then " & SAFServFunctions.SQLDate(aEndDate0, False, True) & " else T.EndDate end)+1 end) as C" & vbNewLine & _
                    "   , (select count(*) from WRHoliday X where X.BeginDate>=case when " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & ">T.BeginDate then " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " else T.Begindate end and X.BeginDate<=case when " & SAFServFunctions.SQLDate(aEndDate0, False, True) & "<T.EndDate then " & SAFServFunctions.SQLDate(aEndDate0, False, True) & " else T.EndDate end) as HDC" & vbNewLine & _
                    "   , (select count(*) from SAFDay where SAFDate between " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & ") as DC" & vbNewLine & _
                    "into " & aVTable & vbNewLine & _
                    "from WRPerson P with (nolock)" & vbNewLine & _
                    "   inner join " & TmpVTable & " B with (nolock) on P.ID=B.IDWRPerson" & vbNewLine & _
                    "   left join " & aTable & " T on P.ID=T.IDWRPerson and T.Method<>N'T'" & vbNewLine & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & "and P.WorkBeginDate<=T.BeginDate and T.BeginDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " and T.EndDate>=" & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & vbNewLine & _
                    "where 1=1 " & aPersonFilter
222:        Else
223:            aSQL = "select P.ID as IDWRPerson, " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " as BeginDate, B.TariffVacation, B.VacationBalance, B.TariffAddVacation, B.AddVacationBalance, T.IDWRPayAccount" & vbNewLine & _
                    "   , case when T.Method=N'T' then -1 else 1 end*(datediff(d,T.BeginDate,T.EndDate)+1) as C" & vbNewLine & _
                    "   , (select count(*) from WRHoliday X where X.BeginDate between T.BeginDate and T.EndDate) as HDC" & vbNewLine & _
                    "   , (select count(*) from SAFDay where SAFDate between " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & ") as DC" & vbNewLine & _
                    "into " & aVTable & vbNewLine & _
                    "from WRPerson P with (nolock)" & vbNewLine & _
                    "   inner join " & TmpVTable & " B with (nolock) on P.ID=B.IDWRPerson" & vbNewLine & _
                    "   left join " & aTable & " T on P.ID=T.IDWRPerson and T.Method<>N'T'" & vbNewLine & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "and P.WorkBeginDate<=T.BeginDate and T.AccBeginDate between " & If(aBeginDate0 < #1/1/1900#, "P.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & vbNewLine & _
                    "where 1=1 " & aPersonFilter
224:        End If
225:        aSQL = aSQL & vbNewLine & vbNewLine & "insert into " & TmpVTable & "(IDWRPerson, IDWRPersonVBalance, BeginDate, VacationBalance, TariffVacation, TariffAddVacation, AddVacationBalance" & vbNewLine & _
                vbTab & ", VDays1, EDays1, SDays1, XDays1, DayCount1, VDays2, EDays2, SDays2, XDays2, DayCount2, ExceptionDays)" & vbNewLine & _
                "select A.IDWRPerson, NULL, A.BeginDate, 0, 0, 0, 0" & vbNewLine & _
                vbTab & ", 0, 0, 0, 0, 0" & vbNewLine & _
                vbTab & ", sum(case when " & aEPPersonVacationBalance1 & " then isnull(A.C,0)-A.HDC else 0 end)" & vbNewLine & _
                If(aEPPersonVacationBalance2 = "", " , 0", " , sum(case when " & aEPPersonVacationBalance2 & " then isnull(A.C,0)-A.HDC else 0 end)") & vbNewLine & _
                If(aEPPersonVacationBalance3 = "", " , 0", " , sum(case when " & aEPPersonVacationBalance3 & " then isnull(A.C,0)-A.HDC else 0 end)") & vbNewLine & _
                vbTab & ", isnull((" & aVacationYear & "),0)" & vbNewLine & _
                vbTab & ", A.DC, isnull((" & aVacationYear & "),0)" & vbNewLine & _
                "from " & aVTable & " A" & vbNewLine & _
                "group by A.IDWRPerson, A.BeginDate, A.TariffVacation, A.VacationBalance, A.TariffAddVacation, A.AddVacationBalance, A.DC"
226:        mSAFConnect.ExecuteSQL(aSQL, 4)
227:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aVTable & "', N'U') IS NOT NULL drop table " & aVTable, 5)
228:        aSQL3 = "select X.IDWRPerson" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.Tariff*(datediff(d,X.BeginDate,X.EndDate)+1)/X.YD),2) as Tariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.AddTariff*(datediff(d,X.BeginDate,X.EndDate)+1)/X.YD),2) as AddTariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.Tariff*X.Exception/X.YD),2) as ExceptionTariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.AddTariff*X.Exception/X.YD),2) as ExceptionATariff" & vbNewLine & _
                vbTab & vbTab & vbTab & "from (select T.IDWRPerson, T.Tariff, T.AddTariff, T.BeginDate, T.EndDate, T.Exception" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ", case when year(T.BeginDate)%4<>0 then 365 when year(T.BeginDate)%400=0 then 366 when year(T.BeginDate)%100=0 then 365 else 366 end as YD" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "from " & aAddVTable & " T inner join wrperson pp on pp.id=t.idwrperson " & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "where T.BeginDate<" & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate-1", SAFServFunctions.SQLDate(DateAdd(DateInterval.Day, -1, aBeginDate0), False, True)) & ") X" & vbNewLine & _
                vbTab & vbTab & vbTab & "group by X.IDWRPerson"
229:        aSQL4 = "select X.IDWRPerson" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.Tariff*(datediff(d,X.BeginDate,X.EndDate)+1)/X.YD),2) as Tariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.AddTariff*(datediff(d,X.BeginDate,X.EndDate)+1)/X.YD),2) as AddTariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.Tariff*X.Exception/X.YD),2) as ExceptionTariff" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", round(sum(1e0*X.AddTariff*X.Exception/X.YD),2) as ExceptionATariff" & vbNewLine & _
                vbTab & vbTab & vbTab & "from (select T.IDWRPerson, T.Tariff, T.AddTariff, T.BeginDate, T.EndDate, T.Exception" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & ", case when year(T.BeginDate)%4<>0 then 365 when year(T.BeginDate)%400=0 then 366 when year(T.BeginDate)%100=0 then 365 else 366 end as YD" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "from " & aAddVTable & " T inner join wrperson pp on pp.id=t.idwrperson " & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "where T.BeginDate between " & If(aBeginDate0 < #1/1/1900#, "PP.WorkBeginDate", SAFServFunctions.SQLDate(aBeginDate0, False, True)) & " and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & ") X" & vbNewLine & _
                vbTab & vbTab & vbTab & "group by X.IDWRPerson"
230:        aSQL = "insert into EPPersonVacation (IDEPPerson, IDWRPerson, BeginDate, TariffVacation, TariffAddVacation" & vbTab & ", VacationBalance, AddVacationBalance" & vbTab & ", VacationDays, AddVacation, SocialVacation, VacationException" & vbTab & ", VacationReserve, AddVacationReserve" & vbTab & ", IDERDivision, IDERPosition)" & vbNewLine & _
                "select " & CStr(aID) & ", T.IDWRPerson, T.BeginDate, T.TariffVacation, T.TariffAddVacation" & vbNewLine & _
                vbTab & ", T.VacationBalance+isnull(TF1.Tariff,0)-isnull(TF1.ExceptionTariff,0)-T.VD1, T.AddVacationBalance+isnull(TF1.AddTariff,0)-isnull(TF1.ExceptionATariff,0)-T.ED1" & vbNewLine & _
                vbTab & ", T.VD2, T.ED2, T.SD2, T.ExceptionDays" & vbNewLine & _
                vbTab & ", T.VacationBalance+isnull(TF1.Tariff,0)-isnull(TF1.ExceptionTariff,0)-T.VD1+isnull(TF2.Tariff,0)-isnull(TF2.ExceptionTariff,0)-T.VD2-" & vbNewLine & _
                vbTab & vbTab & "isnull((select sum(X.DayCount) from WRPersonVacation X with (nolock) where T.IDWRPerson=X.IDWRPerson and X.Method=N'A' and X.EndDate between T.BeginDate and " & SAFServFunctions.SQLDate(aEndDate0, False, True) & "),0)" & vbNewLine & _
                vbTab & ", T.AddVacationBalance+isnull(TF1.AddTariff,0)-isnull(TF1.ExceptionATariff,0)-T.ED1+isnull(TF2.AddTariff,0)-isnull(TF2.ExceptionATariff,0)-T.ED2" & vbNewLine & _
                vbTab & ", R1.IDERDivision, R1.IDERPosition" & vbNewLine & _
                "from (select IDWRPerson, min(BeginDate) as BeginDate, sum(VacationBalance) as VacationBalance, sum(AddVacationBalance) as AddVacationBalance, sum(TariffVacation) as TariffVacation, sum(TariffAddVacation) as TariffAddVacation" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", sum(VDays1) as VD1, sum(EDays1) as ED1, sum(SDays1) as SD1, sum(XDays1) as XD1, sum(VDays2) as VD2, sum(EDays2) as ED2, sum(SDays2) as SD2, sum(XDays2) as XD2" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & ", sum(DayCount1) as C1, sum(DayCount2) as C2, sum(ExceptionDays) as ExceptionDays" & vbNewLine & _
                vbTab & vbTab & vbTab & "from " & TmpVTable & " group by IDWRPerson) T" & vbNewLine & _
                vbTab & "left join (" & aSQL3 & ") TF1 on T.IDWRPerson=TF1.IDWRPerson" & vbNewLine & _
                vbTab & "left join (" & aSQL4 & ") TF2 on T.IDWRPerson=TF2.IDWRPerson" & vbNewLine & _
                vbTab & "left join (select W.IDWRPerson, W.IDERDivision, W.IDERPosition" & vbNewLine & _
                vbTab & vbTab & vbTab & "from WRPerson P with (nolock)" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "left join (select max(A.BeginDate) as mxBegin, A.IDWRPerson from WRPersonWork A with (nolock) where A.BeginDate<=" & SAFServFunctions.SQLDate(aEndDate0, False, True) & " and A.EmplFreeze=0 group by A.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "left join (select max(ID) as mxID, BeginDate, IDWRPerson from WRPersonWork with (nolock) where EmplFreeze=0 group by IDWRPerson, BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbNewLine & _
                vbTab & vbTab & vbTab & vbTab & "left join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbNewLine & _
                vbTab & vbTab & vbTab & "where 1=1" & aPersonFilter & ") R1 on T.IDWRPerson=R1.IDWRPerson"
231:        mSAFConnect.ExecuteSQL(aSQL, 4)
232:        If Trim(TmpVTable) <> "" Then
233:            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpVTable & "', N'U') IS NOT NULL drop table " & TmpVTable, 1)
234:        End If
235:    End If
236:    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aAddVTable & "', N'U') IS NOT NULL drop table " & aAddVTable, 1)
237:    mSAFConnect.ExecuteSQL("delete from EPPersonVacation" & vbNewLine & _
                "where IDEPPerson=" & CStr(aID) & " and TariffVacation=0 and TariffAddVacation=0 and VacationBalance=0 and AddVacationBalance=0" & vbNewLine & _
                " and VacationDays=0 and AddVacation=0 and SocialVacation=0 and VacationException=0 and VacationReserve=0 and AddVacationReserve=0", 5)
' Reached by falling through after a normal finish, by GoTo on any error, and when no account
' condition exists. Erl and Err.Description are read before any cleanup runs. Every work table
' whose name was assigned is then dropped if it still exists, which does nothing after a normal
' finish. A non-empty description is shown through the callback as message 1001. The message holds
' the translated Mes_ReportError text, then the line label in brackets, then the description on a
' new line.
chPEx:
238:    aErrNo = Erl
239:    aErrDescr = Err.Description
240:    If TmpVTable <> "" Then
241:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpVTable & "', N'U') IS NOT NULL drop table " & TmpVTable, 4)
242:    End If
243:    If aTable <> "" Then
244:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aTable & "', N'U') IS NOT NULL drop table " & aTable, 4)
245:    End If
246:    If aAddVTable <> "" Then
247:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aAddVTable & "', N'U') IS NOT NULL drop table " & aAddVTable, 4)
248:    End If
249:    If aVTable <> "" Then
250:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & aVTable & "', N'U') IS NOT NULL drop table " & aVTable, 4)
251:    End If
252:    If Not (aCallBack Is Nothing) Then
253:        If aErrDescr <> "" Then
254:            aCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & " (" & CStr(aErrNo) & ")" & vbNewLine & aErrDescr, SAFMsgBoxStyle.SAFMsgBoxIconExclamation, "", "", 0)
255:        End If
256:    End If
257:    aRes = Nothing
    End Function

#End Region

End Class
