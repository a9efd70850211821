Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class EPPerson
    Implements ISAFObject

    ''' <summary>
    ''' Builds one personnel report into EPPersonRow for the EPPerson record whose ID is the first
    ''' "ID" parameter, choosing the query by the "ReportSubType" parameter. The record's dates, ID
    ''' lists and options become SQL fragments, each opening with AND. These are spliced into one
    ''' INSERT...SELECT per subtype, or passed through pParams to CalculatePersonnelVacation and
    ''' CalculateVacationYears. The return value stays False on every path. The outcome is reported
    ''' through the "ReturnID" and "Cancelled" parameters, the connection's SAFTempTable attribute
    ''' and, when a callback is supplied, its notifications and message boxes.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams) As Object
        ' Report subtype from the "ReportSubType" parameter. Option Compare Text makes every
        ' comparison against it case-insensitive, so "Personnel" picks the same branch as
        ' "personnel". A subtype that matches none of the insert branches still deletes the old
        ' rows, sets ReturnID and finishes without a message, leaving EPPersonRow empty for this
        ' report.
        Dim mvReportSubType As String = ""
        ' Condition on a work record that decides which employment record counts for a person; it
        ' uses alias X, except in activity, vacation and disability, where it uses W. Mostly it
        ' means a record open on BeginDate: begun by then, and ended on or after it or never
        ' ended. Employment wants a record begun within BeginDate..EndDate and leaving one ended
        ' within it. Birthday wants one overlapping the birth-date window, and document, sanction,
        ' training, supplies and activity one open on WorkEndDate.
        Dim mvBeforeFilter As String
        ' Birth-date condition: a plain range on P.DateBirth for personnel and on the dependent's
        ' A.DateBirth for dependent. Birthday compares month and day only. A window longer than
        ' 364 days, or one with no begin, only requires a birth date. If the end falls before the
        ' begin's month and day in the end's year, the window crosses the year end and the two
        ' halves are ORed: day 20 of month 12 to day 10 of month 1 means month 12 from day 20, or
        ' month 1 up to day 10. Otherwise they are ANDed. Mid(..., 6) strips the leading " AND "
        ' before the first half is wrapped.
        Dim mvBirthFilter As String
        Dim mvInnerFilter As String
        ' Date condition for the outer WHERE, on the person P or the subtype's own row A; each
        ' bound is added only when its field is set. Personnel requires a work record and a
        ' WorkEndDate open on BeginDate, and bounds the hire date by WorkBeginStart..WorkBeginEnd.
        ' Document bounds DocDate, sanction EndDate, and training, activity and supplies
        ' BeginDate. Vacation and disability overlap BeginDate..EndDate, and work bounds
        ' P.TrialPeriodEnd. Document, training, activity, work and supplies then add further
        ' bounds from the Period and Duration fields of the report record.
        Dim mvYearFilter As String
        Dim mvDateFilter As String
        ' Restriction on P.ID used by every subtype that builds its own query. It combines
        ' explicit WRPersonIDs, membership in any chosen EREmployeeCatIDs, and the ERPerson and
        ' EREmployeeCat table filters from GetTableFilter. Position has no P alias where this is
        ' spliced, so every " P.ID " in it is rewritten to " X.IDWRPerson ", including the one
        ' inside the category EXISTS.
        Dim mvPersonFilter As String
        ' Disability only: end of a work period that cut an earlier slice short, so the next slice
        ' starts the day after it. It is reset to the 1899-12-30 empty date for each disability
        ' record, and again once it has been used.
        Dim mvPrevPeriodEnd As Date
        ' Division and position selection from ERDivisionIDs and ERPositionIDs, in one of three
        ' shapes. For personnel, employment, leaving, training, education, dependent, sanction,
        ' birthday, document, supplies, experience and workload it is an EXISTS over WRPersonWork
        ' that also carries mvBeforeFilter. Position tests D.ID and DP.IDERPosition directly.
        ' Personnel_stat, vacation, activity, disability and work test the W alias. Work rewrites
        ' that alias to A because it lists every work record A of each person; a missing division
        ' or position is taken from the latest earlier non-frozen record of the same ExtraWork
        ' kind.
        Dim mvRegisterFilter As String
        ' Condition inside W2 and similar subqueries that picks the concrete work record: the
        ' division and position tests on X, or for the W-alias group mvRegisterFilter plus
        ' mvBeforeFilter. " and X.EmplFreeze=0" is then added once, with an InStr check keeping it
        ' from doubling. " and X.ExtraWork=0" follows unless the subtype is workload, or is work
        ' with ExtraWork ticked. Experience adds ERWorkIDs here, and disability later moves both
        ' the ExtraWork and the EmplFreeze tests onto W.
        Dim mvRegisterFilter2 As String
        ' Division and position tests on X, built only for the W-alias group; vacation is the one
        ' subtype that reads it, handing it on as "RegisterFilter3".
        Dim mvRegisterFilter3 As String
        Dim mvDivisionFilter As String
        ' Disability only: first day of the slice of a disability charged to the current work
        ' period. It starts at the disability's begin, moves forward to the report's BeginDate
        ' when that is later, and moves to the day after mvPrevPeriodEnd when a previous period
        ' ended strictly inside the slice.
        Dim mvFirstData As Date
        ' Disability only: last day of the slice. It starts at the disability's end and is pulled
        ' back to the report's EndDate, or to the period's own end, when either is earlier. The
        ' per-period block runs only while this value is before the disability's end, and it is
        ' reset to the empty date for each disability record. If the first day lies past it and
        ' the period begins exactly on it, the slice restarts at that begin with zero days.
        Dim mvLastBeginDate As Date
        ' Disability only: inclusive calendar days of the current slice. It is written as AvgCount
        ' next to DayCount, the sum of Q_PersonWorkdays workdays over the same days, and zeroed
        ' after each insert; a slice of zero or fewer days inserts nothing. Example: a disability
        ' from day 1 to day 20, a report BeginDate on day 5 and one period open throughout give
        ' the slice day 5..20, which is 16 days. If that period instead ends on day 10, the slice
        ' is day 5..10, which is 6 days.
        Dim mvAvgCount As Double
        ' Disability only: one row per disability record of a qualifying person, ordered by
        ' disability type and begin date. The left join to the person's non-frozen work records
        ' lets mvRegisterFilter test W's division and position. It can repeat a disability once
        ' per matching record, and DISTINCT collapses those repeats.
        Dim rstQ1 As ISAFObject
        ' Disability only, reopened for each rstQ1 row: the person's work periods passing
        ' mvRegisterFilter2, with the freeze test moved to W, grouped by begin and end date with
        ' the lowest division and position ID. When the disability's begin is set, a period must
        ' be open on it; when its end is set, the period must start by then. The NOT EXISTS drops
        ' a period lasting through the disability's end when a later non-frozen, non-extra record,
        ' begun by the disability's begin, is still open then. ExtraWork comes back as 0 on every
        ' row.
        Dim rstQ2 As ISAFObject
        ' Disability only, used when rstQ2 finds no period: it counts all of the person's work
        ' records. With none, the whole disability goes to the temp table without division or
        ' position, with AvgCount set to its inclusive calendar days, so day 3 to day 12 gives 10;
        ' a zero disability or record ID is written as NULL. A person who has records but no
        ' matching period gets no temp row for that disability.
        Dim rstQ3 As ISAFObject
        ' Set only after every step has run. ExitProc reads it to choose between a silent finish
        ' and a message box, so any early GoTo ExitProc leaves it False and shows a message to a
        ' callback.
        Dim mInitialized As Boolean
        Dim mFilter As String
        ' Text of the error that sent control to ExitProc, appended to the generic message; it is
        ' empty when ExitProc was reached by GoTo or by falling out of the Select.
        Dim mErrDescription As String
        ' Value of Erl(): the numeric label of the last labelled statement reached before
        ' ExitProc. It is shown in brackets after the generic message so a failure can be traced
        ' to a statement.
        Dim mErrNum As Integer
        ' Specific text that replaces the generic report-error message when set. Only the server
        ' attribute check sets it, and it is shown only while mInitialized is still False.
        Dim mMsg As String = ""
        ' Holds two GetTableFilter results in turn, each trimmed. The ERPerson result is appended
        ' as P.ID IN (...), and the EREmployeeCat result as an EXISTS over category relations; an
        ' empty result adds nothing.
        Dim mTableFilter As String
        ' Disability only: name of a work table built from the subtype text and the connection's
        ' UserID, giving each user ID its own table. It is dropped if present, recreated, filled
        ' slice by slice, summed into EPPersonRow and dropped again.
        Dim mTempTableName As String
        ' Reset to False before the EREmployeeCat GetTableFilter call and read after it. When
        ' True, the category condition gains an OR NOT EXISTS, so persons without any category
        ' also pass.
        Dim hasnofiltpers As Boolean
        ' Optional progress sink from the "CallBack" parameter. Each use is guarded by a Nothing
        ' check, so without it the report runs with no progress or messages. A step Notify that
        ' returns False jumps to CancelErr; the caption, final-step and exit notifications ignore
        ' the result.
        Dim objCallBack As ISAFCallback = Nothing
        ' Read-only EPPerson row holding the report settings; every date, ID list and option in
        ' the filters comes from its fields. Its ID keys the EPPersonRow and EPPersonVacation
        ' rows, both deleted before building so each run replaces the previous output, and it is
        ' returned as "ReturnID". If no row has that ID, control goes to ExitProc and the generic
        ' error is shown to a callback.
        Dim rstMain As ISAFObject
        ' Statement text built for the chosen subtype. Personnel_stat groups current work records
        ' by division and position: AvgCount counts persons, and AvgCountM and AvgCountF count the
        ' two sex codes. Ages are whole-year datediff values averaged only over persons with a
        ' birth date, so ages 30, 40 and one missing give AvgAge 35. Education counts persons per
        ' division, position and the education of their latest graduation, which is cut off at
        ' BeginDate and optionally limited to WREducationIDs. Two educations sharing that latest
        ' date both count.
        Dim SQLCreate As String
        ' Experience only: the date experience is measured at, which is BeginDate if set, else
        ' today. From each person's latest contract record W, the whole months and leftover days
        ' between its BeginDate and this date are added to its stored ExperienceM and ExperienceD.
        ' Every 30 days carry into a month and every 12 months into a year, so a stored 2 years
        ' with mCount 18 and dCount 45 gives 3 years, 7 months and 15 days. With UseWorkEndDate,
        ' persons with a WorkEndDate are first measured at that date and then excluded from this
        ' pass.
        Dim cd As Date

        Dim mvVertDivisionIDs As String
1:      MakeReport = False
        ' From here any runtime error, including a failed SQL statement or an ArgumentException
        ' from ReportIDList, skips the remaining steps and lands in ExitProc. The message box
        ' there shows the error text and the Erl label of the last numbered statement reached.
        On Error GoTo ExitProc
2:      If pParams.Exists("CallBack") Then
3:          objCallBack = ParamsValue(pParams, "CallBack")
4:      End If
5:      If Not objCallBack Is Nothing Then
6:          objCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Caption, "", 6)
7:      End If

8:      Select Case ParamsCount(pParams, "ID")
            ' Runs only when at least one ID was passed, and only the first one is read; with
            ' none, the Select is skipped and ExitProc reports the generic error. Most inserts
            ' below share one join. W1 takes each person's latest BeginDate among non-extra
            ' records passing mvBeforeFilter, and W2 the highest ID among records with that
            ' BeginDate passing mvRegisterFilter2. W is that record, one per person, so two
            ' records starting the same day with IDs 7 and 9 resolve to 9. Detail subtypes join
            ' their own table on P.ID, giving one row per detail record, limited by their own ID
            ' list when given.
            Case Is >= 1
9:              If CStr(ParamsValue(pParams, "ReportSubType")) = "" Then GoTo ExitProc
10:             If CInt(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServer_Attributes)) < CInt(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServer_Attributes_Max)) Then
11:                 mMsg = mSAFConnect.Parent.Translate("Err_PersonnelUsersCount", SAFLanguageEnum.SAFLanguage_Russian, SAFLanguageEnum.SAFLanguage_English)
12:                 GoTo ExitProc
13:             End If
14:             rstQ1 = Nothing

15:             mvReportSubType = ParamsValue(pParams, "ReportSubType")
16:             rstMain = mSAFConnect.Parent.InitObject("SELECT * FROM EPPerson WHERE ID=" & CStr(ParamsValue(pParams, "ID", 1)), "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
                ' Each filter starts empty and only ever receives fragments that open with AND, so
                ' it can follow "where 1=1" whether or not anything was added. A report date
                ' counts as set only when it is later than #1/1/1900#. In the SQL, a date whose
                ' int cast is below 2, such as the 1899-12-30 value the code writes for an empty
                ' date, is read as an open end.
                mvYearFilter = ""
                mvInnerFilter = ""
                ' mvBeforeFilter is copied into mvRegisterFilter's EXISTS, and into
                ' mvRegisterFilter2 for the W-alias group, before " and X.EmplFreeze=0" is
                ' appended to it, so only its later direct uses carry the freeze test. Activity
                ' rewrites its W alias to X inside X subqueries, and stores AvgCount 0 and the
                ' current record's ExtraWork. Employment takes every contract record, or record
                ' without an ERWork, whose begin passes this filter, keeping the highest ID per
                ' begin date. Leaving takes the last record of each IDFirst chain whose first
                ' record ended in range.
                mvBeforeFilter = ""
                ' Only personnel, dependent and birthday fill it, and only personnel, employment,
                ' leaving, supplies, dependent and birthday splice it in. Dependent writes one row
                ' per dependent with a whole-year age, or 0 without a birth date. Birthday stores
                ' the day and month of birth in DayCount and MonthNum.
                mvBirthFilter = ""
                ' Position starts from ERDivision D left-joined to its ERDivisionPos slots, and
                ' this filter limits D.ID and DP.IDERPosition. Each slot gets its planned
                ' workload, the summed workload of the latest matching work records, and the
                ' difference. Type "Filled" then keeps only rows whose difference is 0, and
                ' "UnFilled" only the others. For example, planned 3 and filled 2.5 leave 0.5,
                ' which is kept under "UnFilled" or any other Type.
                mvRegisterFilter = ""
                ' Workload leaves " and X.ExtraWork=0" off this filter. Its first UNION branch
                ' takes each person's current main record, and its second takes every extra-work
                ' record passing mvBeforeFilter and this filter; the sums are grouped per person,
                ' division and position. UNION removes identical rows, so two records with the
                ' same person, division, position and workload add once. Leaving rewrites every
                ' "X." here to "W." to test the chosen record.
                mvRegisterFilter2 = ""
                mvRegisterFilter3 = ""
                mvDateFilter = ""
                mvVertDivisionIDs = ""
                mvDivisionFilter = ""
                mFilter = ""
                ' Vacation and disability later add an EXISTS for a work record overlapping
                ' BeginDate..EndDate, or bounded on one side when only one date is set.
                ' Vacationbalance passes this filter alone as "PersonFilter" to
                ' CalculateVacationYears. Vacation also passes HolidaysTaken, DateFilter and the
                ' three register filters, then calls CalculatePersonnelVacation before
                ' CalculateVacationYears.
                mvPersonFilter = ""
                mTableFilter = ""
                ' The disability totals are summed from the temp table per person, disability,
                ' disability record, division and position. The inner join to WRPersonDisability
                ' drops rows whose record ID was written as NULL.
                mTempTableName = ""
17:             With rstMain
18:                 If .EOF Then GoTo ExitProc

19:                 If Not objCallBack Is Nothing Then
20:                     If Not objCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing) Then GoTo CancelErr
21:                 End If

22:                 mSAFConnect.ExecuteSQL("DELETE FROM EPPersonRow WHERE IDEPPerson=" & CStr(.Field("ID")), SQLExecuteEnum.SAFSQL_Execute_Default)
23:                 mSAFConnect.ExecuteSQL("DELETE FROM EPPersonVacation WHERE IDEPPerson=" & CStr(.Field("ID")), SQLExecuteEnum.SAFSQL_Execute_Default)
24:                 If Not objCallBack Is Nothing Then
25:                     If Not objCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing) Then GoTo CancelErr
26:                 End If

27:                 If mvReportSubType = "personnel" Then
28:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
29:                         mvYearFilter = vbCrLf & "   and exists(select * from WRPersonWork X" & vbCrLf &
                                             "           where P.ID=X.IDWRPerson and X.BeginDate<=" & SQLDate(.Field("BeginDate"), False, True) & vbCrLf &
                                             "               and (X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(X.EndDate as int)<2))" & vbCrLf & "   and (P.WorkEndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(P.WorkEndDate as int)<2)"
30:                     End If
31:                     If CDate(.Field("WorkBeginStart")) > #1/1/1900# Then
32:                         mvYearFilter = mvYearFilter & " AND P.WorkBeginDate>=" & SQLDate(.Field("WorkBeginStart"), False, True)
33:                     End If
34:                     If CDate(.Field("WorkBeginEnd")) > #1/1/1900# Then
35:                         mvYearFilter = mvYearFilter & " AND P.WorkBeginDate<=" & SQLDate(.Field("WorkBeginEnd"), False, True)
36:                     End If
37:                 ElseIf mvReportSubType = "education" Then
38:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
39:                         mvYearFilter = " AND P.WorkBeginDate<=" & SQLDate(.Field("BeginDate"), False, True) & " AND (P.WorkEndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " OR cast(P.WorkEndDate as int)<2)"
40:                     End If
41:                 ElseIf mvReportSubType = "personnel_stat" Or mvReportSubType = "dependent" Then
42:                 ElseIf mvReportSubType = "employment" Then
43:                     If CDate(.Field("BeginDate")) < #1/1/1900# Then
44:                         mvYearFilter = " AND cast(P.WorkBeginDate as int)>2"
45:                     ElseIf CDate(.Field("BeginDate")) > #1/1/1900# Then
46:                         mvYearFilter = " AND P.WorkBeginDate>=" & SQLDate(.Field("BeginDate"), False, True)
47:                     End If
48:                     If CDate(.Field("EndDate")) > #1/1/1900# Then
49:                         mvYearFilter = mvYearFilter & " AND P.WorkBeginDate<=" & SQLDate(.Field("EndDate"), False, True)
50:                     End If
51:                 ElseIf mvReportSubType = "workload" Then
52:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
53:                         mvYearFilter = mvYearFilter & " AND (P.WorkEndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " OR cast(P.WorkEndDate as int)<2)"
54:                     End If
55:                     If CDate(.Field("EndDate")) > #1/1/1900# Then
56:                         mvYearFilter = mvYearFilter & " AND P.WorkEndDate<=" & SQLDate(.Field("EndDate"), False, True)
57:                     End If
58:                 ElseIf mvReportSubType = "sanction" Then
59:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
60:                         mvYearFilter = " and A.EndDate>=" & SQLDate(.Field("BeginDate"), False, True)
61:                     End If
62:                     If CDate(.Field("EndDate")) > #1/1/1900# Then
63:                         mvYearFilter = mvYearFilter & " and A.EndDate<=" & SQLDate(.Field("EndDate"), False, True)
64:                     End If
65:                 ElseIf mvReportSubType = "document" Then
66:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
67:                         mvYearFilter = " and A.DocDate>=" & SQLDate(.Field("BeginDate"), False, True)
68:                     End If
69:                     If CDate(.Field("EndDate")) > #1/1/1900# Then
70:                         mvYearFilter = mvYearFilter & " and A.DocDate<=" & SQLDate(.Field("EndDate"), False, True)
71:                     End If
72:                 ElseIf mvReportSubType = "training" Or mvReportSubType = "activity" Then
73:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
74:                         mvYearFilter = mvYearFilter & " and (A.BeginDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or A.BeginDate=cast('1899-12-30T00:00:00' as datetime))"
75:                     End If
76:                     If CDate(.Field("EndDate")) > #1/1/1900# Then
77:                         mvYearFilter = mvYearFilter & " AND A.BeginDate<=" & SQLDate(.Field("EndDate"), False, True)
78:                     End If
79:                     If CDate(.Field("BeginPeriod")) > #1/1/1900# Then
80:                         mvYearFilter = mvYearFilter & " AND (A.EndDate>=" & SQLDate(.Field("BeginPeriod"), False, True) & " OR cast(A.EndDate as int)<2)"
81:                     End If
82:                     If CDate(.Field("EndPeriod")) > #1/1/1900# Then
83:                         mvYearFilter = mvYearFilter & " AND A.EndDate<=" & SQLDate(.Field("EndPeriod"), False, True)
84:                     End If
85:                 ElseIf mvReportSubType = "supplies" Then
86:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
87:                         mvYearFilter = " AND A.BeginDate>=" & SQLDate(.Field("BeginDate"), False, True)
88:                     End If
89:                     If CDate(.Field("EndDate")) > #1/1/1900# Then
90:                         mvYearFilter = mvYearFilter & " AND A.BeginDate<=" & SQLDate(.Field("EndDate"), False, True)
91:                     End If
92:                 ElseIf mvReportSubType = "vacation" Or mvReportSubType = "disability" Then
93:                     If CDate(.Field("BeginDate")) > #1/1/1900# Then
94:                         mvYearFilter = " AND A.EndDate>=" & SQLDate(.Field("BeginDate"), False, True)
95:                     End If
96:                     If CDate(.Field("EndDate")) > #1/1/1900# Then
97:                         mvYearFilter = mvYearFilter & " AND A.BeginDate<=" & SQLDate(.Field("EndDate"), False, True)
98:                     End If
99:                 ElseIf mvReportSubType = "statistic" Then
100:                ElseIf mvReportSubType = "work" Then
101:                    If CDate(.Field("BeginDate")) > #1/1/1900# Then
102:                        mvYearFilter = mvYearFilter & " AND P.TrialPeriodEnd>=" & SQLDate(.Field("BeginDate"), False, True)
103:                    End If
104:                    If CDate(.Field("EndDate")) > #1/1/1900# Then
105:                        mvYearFilter = mvYearFilter & " AND P.TrialPeriodEnd<=" & SQLDate(.Field("EndDate"), False, True)
106:                    End If
107:                ElseIf mvReportSubType = "experience" Then
108:                    If CDate(.Field("BeginDate")) > #1/1/1900# Then
109:                        cd = .Field("BeginDate")
110:                    Else
111:                        cd = Today
112:                    End If
113:                    mvYearFilter = " AND P.WorkBeginDate<=" & SQLDate(cd, False, True) & " AND (P.WorkEndDate>=" & SQLDate(cd, False, True) & " OR cast(P.WorkEndDate as int)<2)"
114:                End If

115:                If mvReportSubType = "personnel" Or mvReportSubType = "personnel_stat" Or mvReportSubType = "dependent" Or
                            mvReportSubType = "education" Or mvReportSubType = "position" Or mvReportSubType = "experience" Then
116:                    If CDate(.Field("BeginDate")) > #1/1/1900# Then
117:                        mvBeforeFilter = " and X.BeginDate<=" & SQLDate(.Field("BeginDate"), False, True) & " and (X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(X.EndDate as int)<2)"
118:                    End If
119:                ElseIf mvReportSubType = "document" Or mvReportSubType = "sanction" Then
120:                    If CDate(.Field("WorkEndDate")) > #1/1/1900# Then
121:                        mvBeforeFilter = mvBeforeFilter & " and X.BeginDate<=" & SQLDate(.Field("WorkEndDate"), False, False) & " and (X.EndDate=cast('1899-12-30T00:00:00' as datetime) or X.EndDate>=" & SQLDate(.Field("WorkEndDate"), False, False) & ")"
122:                    End If
123:                ElseIf mvReportSubType = "employment" Then
124:                    If CDate(.Field("BeginDate")) > #1/1/1900# Then
125:                        mvBeforeFilter = " and X.BeginDate>=" & SQLDate(.Field("BeginDate"), False, True)
126:                    End If
127:                    If CDate(.Field("EndDate")) > #1/1/1900# Then
128:                        mvBeforeFilter = mvBeforeFilter & " and X.BeginDate<=" & SQLDate(.Field("EndDate"), False, True)
129:                    End If
130:                ElseIf mvReportSubType = "leaving" Then
131:                    If CDate(.Field("BeginDate")) > #1/1/1900# Then
132:                        mvBeforeFilter = " and X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True)
133:                    End If
134:                    If CDate(.Field("EndDate")) > #1/1/1900# Then
135:                        mvBeforeFilter = mvBeforeFilter & " and X.EndDate>cast('1899-12-30T00:00:00' as datetime) and X.EndDate<=" & SQLDate(.Field("EndDate"), False, True)
136:                    End If
137:                ElseIf mvReportSubType = "workload" Then
138:                    If CDate(.Field("EndDate")) > #1/1/1900# Then
139:                        mvBeforeFilter = " and X.BeginDate<=" & SQLDate(.Field("EndDate"), False, True)
140:                    ElseIf CDate(.Field("BeginDate")) > #1/1/1900# Then
141:                        mvBeforeFilter = " and X.BeginDate<=" & SQLDate(.Field("BeginDate"), False, True) & " and (X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " OR cast(X.EndDate as int)<2)"
142:                    End If
143:                ElseIf mvReportSubType = "birthday" Then
144:                    mvBeforeFilter = " and X.BeginDate<=" & SQLDate(.Field("BirthDateEnd"), False, True) & " and (X.EndDate>=" & SQLDate(.Field("BirthDateBegin"), False, True) & " or cast(X.EndDate as int)<2)"
145:                ElseIf mvReportSubType = "training" Or mvReportSubType = "supplies" Then
146:                    If CDate(.Field("WorkEndDate")) > #1/1/1900# Then
147:                        mvBeforeFilter = mvBeforeFilter & " and X.BeginDate<=" & SQLDate(.Field("WorkEndDate"), False, False) & " and (X.EndDate=cast('1899-12-30T00:00:00' as datetime) or X.EndDate>=" & SQLDate(.Field("WorkEndDate"), False, False) & ")"
148:                    End If
149:                ElseIf mvReportSubType = "activity" Then
150:                    If CDate(.Field("WorkEndDate")) > #1/1/1900# Then
151:                        mvBeforeFilter = mvBeforeFilter & " and W.BeginDate<=" & SQLDate(.Field("WorkEndDate"), False, False) & " and (W.EndDate=cast('1899-12-30T00:00:00' as datetime) or W.EndDate>=" & SQLDate(.Field("WorkEndDate"), False, False) & ")"
152:                    End If
153:                ElseIf mvReportSubType = "vacation" Or mvReportSubType = "disability" Then
154:                    If CDate(.Field("EndDate")) > #1/1/1900# Then
155:                        mvBeforeFilter = " and W.BeginDate<=" & SQLDate(.Field("EndDate"), False, True)
156:                    ElseIf CDate(.Field("BeginDate")) > #1/1/1900# Then
157:                        mvBeforeFilter = " and W.BeginDate<=" & SQLDate(.Field("BeginDate"), False, True) & " and (W.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(W.EndDate as int)<2)"
158:                    End If
159:                End If
160:                If mvReportSubType = "personnel" Then
161:                    If CDate(.Field("BirthDateBegin")) > #1/1/1900# Then
162:                        mvBirthFilter = " AND P.DateBirth>=" & SQLDate(.Field("BirthDateBegin"), False, True)
163:                    End If
164:                    If CDate(.Field("BirthDateEnd")) > #1/1/1900# Then
165:                        mvBirthFilter = mvBirthFilter & " AND P.DateBirth<=" & SQLDate(.Field("BirthDateEnd"), False, True)
166:                    End If
167:                ElseIf mvReportSubType = "dependent" Then
168:                    If CDate(.Field("BirthDateBegin")) > #1/1/1900# Then
169:                        mvBirthFilter = " AND A.DateBirth>=" & SQLDate(.Field("BirthDateBegin"), False, True)
170:                    End If
171:                    If CDate(.Field("BirthDateEnd")) > #1/1/1900# Then
172:                        mvBirthFilter = mvBirthFilter & " AND A.DateBirth<=" & SQLDate(.Field("BirthDateEnd"), False, True)
173:                    End If
174:                ElseIf mvReportSubType = "birthday" Then
175:                    If (CDate(.Field("BirthDateEnd")) - CDate(.Field("BirthDateBegin"))).Days > 364 Then
176:                        mvBirthFilter = " AND cast(P.DateBirth as int)>2"
177:                    Else
178:                        If CDate(.Field("BirthDateBegin")) < #1/1/1900# Then
179:                            mvBirthFilter = " AND cast(P.DateBirth as int)>2"
180:                        Else
181:                            mvBirthFilter = " AND cast(P.DateBirth as int)>2 AND ((MONTH(P.DateBirth)=" & Month(.Field("BirthDateBegin")) &
                                                " AND DAY(P.DateBirth)>=" & Day(.Field("BirthDateBegin")) &
                                                ") OR MONTH(P.DateBirth)>" & Month(.Field("BirthDateBegin")) & ")"
182:                        End If
183:                        If CDate(.Field("BirthDateEnd")) > #1/1/1900# Then
184:                            If CDate(.Field("BirthDateEnd")) < DateSerial(Year(.Field("BirthDateEnd")), Month(.Field("BirthDateBegin")), Day(.Field("BirthDateBegin"))) Then
185:                                mvBirthFilter = " AND (" & Mid(mvBirthFilter, 6) &
                                                    " OR ((cast(P.DateBirth as int)>2 and MONTH(P.DateBirth)=" & Month(.Field("BirthDateEnd")) &
                                                    " AND DAY(P.DateBirth)<=" & Day(.Field("BirthDateEnd")) &
                                                    ") OR MONTH(P.DateBirth)<" & Month(.Field("BirthDateEnd")) & "))"
186:                            Else
187:                                mvBirthFilter = mvBirthFilter & " AND ((MONTH(P.DateBirth)=" & Month(.Field("BirthDateEnd")) &
                                                    " AND DAY(P.DateBirth)<=" & Day(.Field("BirthDateEnd")) &
                                                    ") OR MONTH(P.DateBirth)<" & Month(.Field("BirthDateEnd")) & ")"
188:                            End If
189:                        End If
190:                    End If
191:                End If
192:                If mvReportSubType = "document" Or mvReportSubType = "training" Or mvReportSubType = "activity" Then
193:                    If CDate(.Field("BeginDurationEnd")) > #1/1/1900# Then
194:                        mvYearFilter = mvYearFilter & " AND (A.EndPeriod>=" & SQLDate(.Field("BeginDurationEnd"), False, True) & " OR A.EndPeriod=cast('1899-12-30T00:00:00' as datetime))"
195:                    End If
196:                    If CDate(.Field("EndDurationEnd")) > #1/1/1900# Then
197:                        mvYearFilter = mvYearFilter & " AND A.EndPeriod<=" & SQLDate(.Field("EndDurationEnd"), False, True)
198:                    End If
199:                    If CDate(.Field("BeginDurationBegin")) > #1/1/1900# Then
200:                        mvYearFilter = mvYearFilter & " AND (A.BeginPeriod>=" & SQLDate(.Field("BeginDurationBegin"), False, True) & " or A.BeginPeriod=cast('1899-12-30T00:00:00' as datetime))"
201:                    End If
202:                    If CDate(.Field("EndDurationBegin")) > #1/1/1900# Then
203:                        mvYearFilter = mvYearFilter & " AND A.BeginPeriod<=" & SQLDate(.Field("EndDurationBegin"), False, True)
204:                    End If
205:                ElseIf mvReportSubType = "work" Then
206:                    If CDate(.Field("BeginPeriod")) > #1/1/1900# Then
207:                        mvYearFilter = mvYearFilter & " AND A.BeginDate>=" & SQLDate(.Field("BeginPeriod"), False, True)
208:                    End If
209:                    If CDate(.Field("EndPeriod")) > #1/1/1900# Then
210:                        mvYearFilter = mvYearFilter & " AND A.BeginDate<=" & SQLDate(.Field("EndPeriod"), False, True)
211:                    End If
212:                    If CDate(.Field("BeginDurationEnd")) > #1/1/1900# And CDate(.Field("EndDurationEnd")) > #1/1/1900# Then
213:                        mvYearFilter = mvYearFilter & " and (A.EndDate between " & SQLDate(.Field("BeginDurationEnd"), False, False) & " and " & SQLDate(.Field("EndDurationEnd"), False, False) & ")"
214:                    ElseIf CDate(.Field("BeginDurationEnd")) > #1/1/1900# Then
215:                        mvYearFilter = mvYearFilter & " and (A.EndDate>=" & SQLDate(.Field("BeginDurationEnd"), False, False) & " or A.EndDate=cast('1899-12-30T00:00:00' as datetime))"
216:                    ElseIf CDate(.Field("EndDurationEnd")) > #1/1/1900# Then
217:                        mvYearFilter = mvYearFilter & " AND A.EndDate<=" & SQLDate(.Field("EndDurationEnd"), False, True)
218:                    End If
219:                ElseIf mvReportSubType = "supplies" Then
220:                    If CDate(.Field("BeginPeriod")) > #1/1/1900# Then
221:                        mvYearFilter = mvYearFilter & " AND (A.ReceiveDate>=" & SQLDate(.Field("BeginPeriod"), False, True) & " OR cast(A.ReceiveDate as int)<2)"
222:                    End If
223:                    If CDate(.Field("EndPeriod")) > #1/1/1900# Then
224:                        mvYearFilter = mvYearFilter & " AND (A.ReceiveDate<=" & SQLDate(.Field("EndPeriod"), False, True) & " and A.ReceiveDate>cast('1899-12-30T00:00:00' as datetime))"
225:                    End If
226:                    If CDate(.Field("BeginDurationEnd")) > #1/1/1900# Then
227:                        mvYearFilter = mvYearFilter & " and (A.EndDate>=" & SQLDate(.Field("BeginDurationEnd"), False, True) & " or A.EndDate=cast('1899-12-30T00:00:00' as datetime))"
228:                    End If
229:                    If CDate(.Field("EndDurationEnd")) > #1/1/1900# Then
230:                        mvYearFilter = mvYearFilter & " and A.EndDate<=" & SQLDate(.Field("EndDurationEnd"), False, True)
231:                    End If
232:                End If

233:                mFilter = " and P.ID=W.IDWRPerson"
234:                If mvReportSubType = "personnel" Or mvReportSubType = "employment" Or mvReportSubType = "leaving" Or mvReportSubType = "training" Or
                                    mvReportSubType = "education" Or mvReportSubType = "dependent" Or mvReportSubType = "sanction" Or mvReportSubType = "birthday" Or
                                    mvReportSubType = "document" Or mvReportSubType = "supplies" Or
                                    mvReportSubType = "experience" Or mvReportSubType = "workload" Then
235:                    If Trim(.Field("ERDivisionIDs")) <> "" Then
236:                        mvRegisterFilter = mvRegisterFilter & " AND EXISTS(SELECT * FROM WRPersonWork X WHERE P.ID=X.IDWRPerson AND X.IDERDivision IN (" & ReportIDList(.Field("ERDivisionIDs")) & ")" & mvBeforeFilter & ")"
237:                        mvRegisterFilter2 = mvRegisterFilter2 & " AND X.IDERDivision IN (" & ReportIDList(.Field("ERDivisionIDs")) & ")"
238:                    End If
239:                    If Trim(.Field("ERPositionIDs")) <> "" Then
240:                        mvRegisterFilter = mvRegisterFilter & " AND EXISTS(SELECT * FROM WRPersonWork X WHERE P.ID=X.IDWRPerson AND X.IDERPosition IN (" & ReportIDList(.Field("ERPositionIDs")) & ")" & mvBeforeFilter & ")"
241:                        mvRegisterFilter2 = mvRegisterFilter2 & " AND X.IDERPosition IN (" & ReportIDList(.Field("ERPositionIDs")) & ")"
242:                    End If
243:                ElseIf mvReportSubType = "position" Then
244:                    If Trim(.Field("ERDivisionIDs")) <> "" Then
245:                        mvRegisterFilter = mvRegisterFilter & " AND D.ID IN (" & ReportIDList(.Field("ERDivisionIDs")) & ")"
246:                    End If
247:                    If Trim(.Field("ERPositionIDs")) <> "" Then
248:                        mvRegisterFilter = mvRegisterFilter & " AND DP.IDERPosition IN (" & ReportIDList(.Field("ERPositionIDs")) & ")"
249:                    End If
250:                ElseIf mvReportSubType = "personnel_stat" Or mvReportSubType = "vacation" Or mvReportSubType = "activity" Or
                                    mvReportSubType = "disability" Or mvReportSubType = "work" Then
251:                    If Trim(.Field("ERDivisionIDs")) <> "" Then
252:                        mvRegisterFilter = mvRegisterFilter & " AND W.IDERDivision IN (" & ReportIDList(.Field("ERDivisionIDs")) & ")"
253:                    End If
254:                    If Trim(.Field("ERPositionIDs")) <> "" Then
255:                        mvRegisterFilter = mvRegisterFilter & " AND W.IDERPosition IN (" & ReportIDList(.Field("ERPositionIDs")) & ")"
256:                    End If
257:                    mvRegisterFilter2 = mvRegisterFilter & mvBeforeFilter
258:                    If Trim(.Field("ERDivisionIDs")) <> "" Then
259:                        mvRegisterFilter3 = " AND X.IDERDivision IN (" & ReportIDList(.Field("ERDivisionIDs")) & ")"
260:                    End If
261:                    If Trim(.Field("ERPositionIDs")) <> "" Then
262:                        mvRegisterFilter3 = mvRegisterFilter3 & " AND X.IDERPosition IN (" & ReportIDList(.Field("ERPositionIDs")) & ")"
263:                    End If
264:                End If
265:                If Trim(.Field("WRPersonIDs")) <> "" Then
266:                    mvPersonFilter = " AND P.ID IN (" & ReportIDList(.Field("WRPersonIDs")) & ")"
267:                End If
268:                If Trim(.Field("EREmployeeCatIDs")) <> "" Then
269:                    mvPersonFilter = mvPersonFilter & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee WHERE P.ID = WP.ID AND REL.IDEREmployeeCat IN (" & ReportIDList(.Field("EREmployeeCatIDs")) & "))"
270:                End If
271:                mTableFilter = Trim(GetTableFilter(mSAFConnect, "ERPerson", True, "", False))
272:                If mTableFilter <> "" Then
273:                    mvPersonFilter = mvPersonFilter & " AND P.ID IN (" & mTableFilter & ")"
274:                End If
275:                hasnofiltpers = False
276:                mTableFilter = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, hasnofiltpers))
277:                If mTableFilter <> "" Then
278:                    mvPersonFilter =
                            mvPersonFilter & " AND (" & "EXISTS (SELECT * FROM EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee WHERE P.ID = WP.ID AND REL.IDEREmployeeCat IN (" & mTableFilter & "))" &
                            If(hasnofiltpers, " OR NOT EXISTS(SELECT * FROM EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee WHERE P.ID = WP.ID)", "") & ")"
279:                End If
280:                If mvReportSubType = "position" Then
281:                    mvPersonFilter = Replace(mvPersonFilter, " P.ID ", " X.IDWRPerson ")
282:                End If

283:                mvBeforeFilter = mvBeforeFilter & " and X.EmplFreeze=0"
284:                If InStr(1, mvRegisterFilter2, " and X.EmplFreeze=0") = 0 Then
285:                    mvRegisterFilter2 = mvRegisterFilter2 & " and X.EmplFreeze=0"
286:                End If
287:                If mvReportSubType = "work" AndAlso CBool(.Field("ExtraWork")) Then
288:                ElseIf mvReportSubType <> "workload" Then
289:                    mvRegisterFilter2 = mvRegisterFilter2 & " and X.ExtraWork=0"
290:                End If

291:                If mvReportSubType = "personnel" Then
292:                    mSAFConnect.ExecuteSQL("insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPersonWork)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", P.ID, W.ID" & vbCrLf &
                            "from WRPerson P" & vbCrLf & "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter &
                            " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf & "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where 1=1" & mvRegisterFilter2 &
                            " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf & "where 1=1" & mvYearFilter & mvBirthFilter & mvRegisterFilter & mvPersonFilter,
                            SQLExecuteEnum.SAFSQL_Execute_Default)
293:                ElseIf mvReportSubType = "personnel_stat" Then
294:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDERDivision, IDERPosition" & vbCrLf &
                            "	, AvgCount, AvgCountM, AvgCountF, AvgAge, AvgAgeM, AvgAgeF)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", W.IDERDivision, W.IDERPosition" & vbCrLf &
                            "	, count(A.ID), sum(case A.Sex when N'M' then 1 else 0 end)" & vbCrLf &
                            "	, sum(case A.Sex when N'N' then 1 else 0 end)" & vbCrLf &
                            "	, case when sum(case when A.Age>0 then 1 else 0 end)>0 then sum(A.Age)/sum(case when A.Age>0 then 1 else 0 end) else 0 end" & vbCrLf &
                            "	, case when sum(case when A.Sex=N'M' and A.Age>0 then 1 else 0 end)>0 then sum(case A.Sex when N'M' then A.Age else 0 end)/sum(case when A.Sex=N'M' and A.Age>0 then 1 else 0 end) else 0 end" & vbCrLf &
                            "	, case when sum(case when A.Sex=N'N' and A.Age>0 then 1 else 0 end)>0 then sum(case A.Sex when N'N' then A.Age else 0 end)/sum(case when A.Sex=N'N' and A.Age>0 then 1 else 0 end) else 0 end" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select ID, Sex, case when cast(DateBirth as int)<2 then 0 else datediff(yy,DateBirth," & SQLDate(Today, False, True) & ") end as Age from WRPerson with (nolock)) A on A.ID=P.ID" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & vbCrLf &
                            "group by W.IDERDivision, W.IDERPosition"
295:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
296:                ElseIf mvReportSubType = "position" Then
297:                    mSAFConnect.ExecuteSQL("insert into EPPersonRow (IDEPPerson, IDERDivision, IDERPosition, Workload, WorkloadF, WorkloadU)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", D.ID, DP.IDERPosition" & vbCrLf &
                            "   , isnull(sum(DP.Workload),0), isnull(sum(W.Workload),0), isnull(sum(DP.Workload),0)-isnull(sum(W.Workload),0)" & vbCrLf &
                            "from ERDivision D" & vbCrLf &
                            "   left join ERDivisionPos DP on D.ID=DP.IDERDivision" & vbCrLf &
                            "   left join (select X.IDERDivision, X.IDERPosition, sum(X.WorkLoad) as WorkLoad" & vbCrLf &
                            "           from (select max(X.BeginDate) as mxBegin, X.IDWRPerson, X.ExtraWork" & vbCrLf &
                            "                   from WRPersonWork X with (nolock)" & vbCrLf &
                            "                   where 1=1" & mvPersonFilter & mvBeforeFilter & vbCrLf &
                            "                   group by X.IDWRPerson, X.ExtraWork) W1" & vbCrLf &
                            "               inner join WRPersonWork X on X.IDWRPerson=W1.IDWRPerson and X.BeginDate=W1.mxBegin and X.ExtraWork=W1.ExtraWork" & vbCrLf &
                            "           where 1=1" & mvPersonFilter & vbCrLf &
                            "           group by X.IDERDivision, X.IDERPosition) W on W.IDERDivision=DP.IDERDivision and W.IDERPosition=DP.IDERPosition" & vbCrLf &
                            "where DP.IDERPosition is not null" & mvRegisterFilter & vbCrLf &
                            "group by D.ID, DP.IDERDivision, DP.IDERPosition", SQLExecuteEnum.SAFSQL_Execute_Default)
298:                    If Trim(.Field("Type")) = "Filled" Then
299:                        mSAFConnect.ExecuteSQL("DELETE FROM EPPersonRow WHERE IDEPPerson=" & CStr(.Field("ID")) & " AND WorkloadU<>0", SQLExecuteEnum.SAFSQL_Execute_Default)
300:                    ElseIf Trim(.Field("Type")) = "UnFilled" Then
301:                        mSAFConnect.ExecuteSQL("DELETE FROM EPPersonRow WHERE IDEPPerson=" & CStr(.Field("ID")) & " AND WorkloadU=0", SQLExecuteEnum.SAFSQL_Execute_Default)
302:                    End If
303:                ElseIf mvReportSubType = "workload" Then
304:                    mSAFConnect.ExecuteSQL("insert into EPPersonRow (IDEPPerson, IDWRPerson, IDERDivision, IDERPosition, Workload)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", A.IDWRPerson, A.IDERDivision, A.IDERPosition, sum(A.Workload)" & vbCrLf &
                            "from (" & vbCrLf &
                            "   select W.IDWRPerson, W.IDERDivision, W.IDERPosition, W.Workload" & vbCrLf &
                            "   from WRPerson P" & vbCrLf &
                            "       inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "       inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "       inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "   where 1=1" & mvPersonFilter & mvYearFilter & vbCrLf &
                            "   union select W.IDWRPerson, W.IDERDivision, W.IDERPosition, W.Workload" & vbCrLf &
                            "   from WRPerson P" & vbCrLf &
                            "       inner join (select ID, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=1" & mvBeforeFilter & mvRegisterFilter2 & ") W2 on P.ID=W2.IDWRPerson" & vbCrLf &
                            "       inner join WRPersonWork W with (nolock) on W.ID=W2.ID" & vbCrLf &
                            "   where W.ExtraWork=1" & mvPersonFilter & mvYearFilter & vbCrLf &
                            "   ) A" & vbCrLf &
                            "group by A.IDWRPerson, A.IDERDivision, A.IDERPosition" & vbCrLf &
                            "order by A.IDWRPerson, A.IDERDivision, A.IDERPosition", SQLExecuteEnum.SAFSQL_Execute_Default)
305:                ElseIf mvReportSubType = "education" Then
306:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDERDivision, IDERPosition, IDWREducation, AvgCount)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", W.IDERDivision, W.IDERPosition, PE.IDWREducation, count(P.ID)" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(GraduationDate) as GDate, IDWRPerson" & vbCrLf &
                            "             from WRPersonEducation with (nolock)" & vbCrLf &
                            "             where 1=1" & (If(CDate(.Field("BeginDate")) > #12/30/1899#, " and GraduationDate<=" & SQLDate(.Field("BeginDate"), False, True), "")) &
                            (If(Trim(.Field("WREducationIDs")) <> "", " and IDWREducation in (" & ReportIDList(.Field("WREducationIDs")) & ")", "")) & vbCrLf &
                            "             group by IDWRPerson) PE1 on P.ID=PE1.IDWRPerson" & vbCrLf &
                            "	inner join WRPersonEducation PE on PE.IDWRPerson=PE1.IDWRPerson AND PE.GraduationDate=PE1.GDate" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where 1=1" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "where 1=1" & mvYearFilter & mvPersonFilter & vbCrLf &
                            "group by W.IDERDivision, W.IDERPosition, PE.IDWREducation"
307:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
308:                ElseIf mvReportSubType = "dependent" Then
309:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDWRPersonDependent, IDWRPerson, IDWRPersonWork, AvgAge)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", A.ID, P.ID, W.ID, case when cast(A.DateBirth as int)<2 then 0 else datediff(yy,A.DateBirth," & SQLDate(Today, False, False) & ") end" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "	inner join WRPersonDependent A with (nolock) on P.ID=A.IDWRPerson" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & mvBirthFilter
310:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
311:                ElseIf mvReportSubType = "training" Then
312:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDERTraining, IDERPersonTraining, IDWRPerson, Amount, HourCount, IDWRPersonWork)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", A.IDERTraining, A.ID, P.ID, A.Amount, A.HourCount, W.ID" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "	inner join ERPersonTraining A with (nolock) on P.ID=A.IDWRPerson" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & If(Trim(.Field("ERTrainingIDs")) = "", "", " and A.IDERTraining in (" & ReportIDList(.Field("ERTrainingIDs")) & ")")
313:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
314:                ElseIf mvReportSubType = "document" Then
315:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDERDocument, IDERPersonDocument, IDWRPerson, IDWRPersonWork)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", A.IDERDocument, A.ID, P.ID, W.ID" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "	inner join ERPersonDocument A with (nolock) on P.ID=A.IDWRPerson" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & If(Trim(.Field("ERDocumentIDs")) = "", "", " and A.IDERDocument in (" & ReportIDList(.Field("ERDocumentIDs")) & ")")
316:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
317:                ElseIf mvReportSubType = "employment" Then
318:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPersonWork)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", P.ID, W.ID" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson" & vbCrLf &
                            "			from WRPersonWork X with (nolock) left join ERWork Y with (nolock) on Y.ID=X.IDERWork" & vbCrLf &
                            "			where isnull(Y.IsContract,1)=1" & mvBeforeFilter & mvRegisterFilter2 & vbCrLf &
                            "			group by X.IDWRPerson, X.BeginDate) W2 on P.ID=W2.IDWRPerson" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & mvRegisterFilter & mvBirthFilter
319:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
320:                ElseIf mvReportSubType = "leaving" Then
321:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPersonWork)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", P.ID, W.ID" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) left join ERWork Y with (nolock) on Y.ID=X.IDERWork where isnull(Y.IsContract,1)=1" & mvBeforeFilter &
                            " group by X.IDWRPerson, X.BeginDate) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, isnull(X.IDFirst,X.ID) as IDFirst, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0 group by isnull(X.IDFirst,X.ID), X.IDWRPerson) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxID=W2.IDFirst" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & Replace(mvRegisterFilter2, "X.", "W.") & mvBirthFilter
322:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
323:                ElseIf mvReportSubType = "supplies" Then
324:                    If Trim(.Field("GRArticleIDs")) <> "" Then
325:                        mvRegisterFilter = mvRegisterFilter & " and A.IDGRArticle in (" & ReportIDList(.Field("GRArticleIDs")) & ")"
326:                    End If
327:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDGRArticle, IDERPersonSupplies, IDWRPerson, IDWRPersonWork)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", A.IDGRArticle, A.ID, P.ID, W.ID" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "	inner join ERPersonSupplies A with (nolock) on P.ID=A.IDWRPerson" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & mvRegisterFilter & mvBirthFilter
328:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
329:                ElseIf mvReportSubType = "vacationbalance" Then
330:                    ParamsValue(pParams, "PersonFilter") = mvPersonFilter
331:                    CalculateVacationYears(pParams, mvReportSubType)
332:                ElseIf mvReportSubType = "work" Then
333:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPersonWork, IDERWork, ExtraWork, IDERDivision, IDERPosition)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", P.ID, A.ID, A.IDERWork, A.ExtraWork" & vbCrLf &
                            "	, isnull(A.IDERDivision," & vbCrLf &
                            "			(select top 1 X.IDERDivision from WRPersonWork X with (nolock)" & vbCrLf &
                            "			where P.ID=X.IDWRPerson and X.BeginDate<=A.BeginDate and X.EmplFreeze=0 and X.ExtraWork=A.ExtraWork order by X.BeginDate desc, X.ID desc))" & vbCrLf &
                            "	, isnull(A.IDERPosition," & vbCrLf &
                            "			(select top 1 X.IDERPosition from WRPersonWork X with (nolock)" & vbCrLf &
                            "			where P.ID=X.IDWRPerson and X.BeginDate<=A.BeginDate and X.EmplFreeze=0 and X.ExtraWork=A.ExtraWork order by X.BeginDate desc, X.ID desc))" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join WRPersonWork A with (nolock) on P.ID=A.IDWRPerson" & vbCrLf &
                            "where 1=1" & Replace(mvRegisterFilter, " W.", " A.") & mvYearFilter & mvPersonFilter &
                            If(CBool(.Field("ExtraWork")), "", " and A.ExtraWork=0") & If(Trim(.Field("ERWorkIDs")) = "", "", " and A.IDERWork in (" & ReportIDList(.Field("ERWorkIDs")) & ")")
334:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
335:                ElseIf mvReportSubType = "activity" Then
336:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDERActivity, IDERPersonActivity, IDWRPerson, IDWRPersonWork, AvgCount, ExtraWork)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", A.IDERActivity, A.ID, P.ID, W.ID, 0, W.ExtraWork" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & Replace(mvBeforeFilter, "W.", "X.") &
                            " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf & "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & Replace(mvRegisterFilter2, "W.", "X.") &
                            " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "	inner join ERPersonActivity A with (nolock) on P.ID=A.IDWRPerson" & vbCrLf &
                            "where 1=1" & mvPersonFilter & mvYearFilter & If(Trim(.Field("ERActivityIDs")) = "", "", " and A.IDERActivity in (" & ReportIDList(.Field("ERActivityIDs")) & ")")
337:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
338:                ElseIf mvReportSubType = "vacation" Then
339:                    If CDate(.Field("BeginDate")) > #1/1/1900# And CDate(.Field("EndDate")) > #1/1/1900# Then
340:                        mvPersonFilter = mvPersonFilter & vbCrLf &
                                "   and exists(select * from WRPersonWork X where P.ID=X.IDWRPerson and X.BeginDate<=" & SQLDate(.Field("EndDate"), False, True) & " and (X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(X.EndDate as int)<2))"
341:                    ElseIf CDate(.Field("BeginDate")) > #1/1/1900# Then
342:                        mvPersonFilter = mvPersonFilter & vbCrLf &
                                "   and exists(select * from WRPersonWork X where P.ID=X.IDWRPerson and (X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(X.EndDate as int)<2))"
343:                    ElseIf CDate(.Field("EndDate")) > #1/1/1900# Then
344:                        mvPersonFilter = mvPersonFilter & vbCrLf &
                                "   and exists(select * from WRPersonWork X where P.ID=X.IDWRPerson and X.BeginDate<=" & SQLDate(.Field("EndDate"), False, True) & ")"
345:                    End If
346:                    ParamsValue(pParams, "HolidaysTaken") = Trim(.Field("HolidaysTaken"))
347:                    ParamsValue(pParams, "DateFilter") = mvYearFilter
348:                    ParamsValue(pParams, "PersonFilter") = mvPersonFilter
349:                    ParamsValue(pParams, "RegisterFilter") = mvRegisterFilter
350:                    ParamsValue(pParams, "RegisterFilter2") = mvRegisterFilter2
351:                    ParamsValue(pParams, "RegisterFilter3") = mvRegisterFilter3
352:                    CalculatePersonnelVacation(pParams)
353:                    CalculateVacationYears(pParams, mvReportSubType)
354:                ElseIf mvReportSubType = "disability" Then
355:                    If CDate(.Field("BeginDate")) > #1/1/1900# And CDate(.Field("EndDate")) > #1/1/1900# Then
356:                        mvPersonFilter = mvPersonFilter & vbCrLf &
                                "   and exists(select * from WRPersonWork X where P.ID=X.IDWRPerson and X.BeginDate<=" & SQLDate(.Field("EndDate"), False, True) & " and (X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(X.EndDate as int)<2))"
357:                    ElseIf CDate(.Field("BeginDate")) > #1/1/1900# Then
358:                        mvPersonFilter = mvPersonFilter & vbCrLf &
                                "   and exists(select * from WRPersonWork X where P.ID=X.IDWRPerson and (X.EndDate>=" & SQLDate(.Field("BeginDate"), False, True) & " or cast(X.EndDate as int)<2))"
359:                    ElseIf CDate(.Field("EndDate")) > #1/1/1900# Then
360:                        mvPersonFilter = mvPersonFilter & vbCrLf &
                                "   and exists(select * from WRPersonWork X where P.ID=X.IDWRPerson and X.BeginDate<=" & SQLDate(.Field("EndDate"), False, True) & ")"
361:                    End If

362:                    mvRegisterFilter2 = Replace(mvRegisterFilter2, " and X.ExtraWork=0", " and W.ExtraWork=0")
363:                    SQLCreate = "SELECT DISTINCT A.IDWRPerson, A.IDWRDisability, A.ID AS IDWRPersonDisability, A.BeginDate, A.EndDate" & vbCrLf &
                            "FROM (WRPerson P INNER JOIN WRPersonDisability A ON P.ID=A.IDWRPerson)" & vbCrLf &
                            "	LEFT JOIN WRPersonWork W ON A.IDWRPerson=W.IDWRPerson and W.EmplFreeze=0" & vbCrLf &
                            "WHERE 1=1" & mvRegisterFilter & mvYearFilter & mvPersonFilter & vbCrLf &
                            "ORDER BY A.IDWRDisability, A.BeginDate"
364:                    rstQ1 = mSAFConnect.Parent.InitObject(SQLCreate, "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)

365:                    mTempTableName = "tmpEPPerson_" & mvReportSubType & "_" & mSAFConnect.UserID
                        ' A failing DROP of a leftover table must not end the report, so errors
                        ' are ignored for this one statement.
                        On Error Resume Next
366:                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & mTempTableName & "', N'U') IS NOT NULL DROP TABLE " & mTempTableName, SQLExecuteEnum.SAFSQL_Execute_Default)
                        ' Errors again go to ExitProc before the table is created, so a failed
                        ' CREATE or any later step still ends with a message.
                        On Error GoTo ExitProc
367:                    mSAFConnect.ExecuteSQL("CREATE TABLE " & mTempTableName & " (IDWRPerson int, IDWRDisability int, IDWRPersonDisability int" &
                                ", IDERDivision int, IDERPosition int, AvgCount decimal(19,5), DayCount decimal(19,5), ExtraWork tinyint)", SQLExecuteEnum.SAFSQL_Execute_Default)
368:                    Do While Not rstQ1.EOF
369:                        mvPrevPeriodEnd = #12/30/1899#
370:                        SQLCreate = "select min(W.IDERDivision) as IDERDivision, min(W.IDERPosition) as IDERPosition, W.BeginDate, W.EndDate, 0 as ExtraWork" & vbCrLf &
                                                "from WRPersonWork W with (nolock)" & vbCrLf &
                                                "where W.IDWRPerson=" & CStr(rstQ1.Field("IDWRPerson")) & vbCrLf &
                                                Replace(mvRegisterFilter2, " and X.EmplFreeze=0", " and W.EmplFreeze=0") & vbCrLf &
                                                If(CDate(rstQ1.Field("BeginDate")) > #1/1/1900#, "   and (W.BeginDate<=" & SQLDate(rstQ1.Field("BeginDate"), False, True) &
                                                        " and (W.EndDate>=" & SQLDate(rstQ1.Field("BeginDate"), False, True) & " OR W.EndDate=cast('1899-12-30T00:00:00' as datetime)))" & vbCrLf, "") &
                                                If(CDate(rstQ1.Field("EndDate")) > #1/1/1900#, "   and W.BeginDate<=" & SQLDate(rstQ1.Field("EndDate"), False, True) & vbCrLf, "") &
                                                "   and not exists(select * from WRPersonWork X with (nolock)" & vbCrLf &
                                                "               where W.IDWRPerson=X.IDWRPerson and X.EmplFreeze=0 and X.ExtraWork=0" & vbCrLf &
                                                If(CDate(rstQ1.Field("BeginDate")) > #1/1/1900#, "                   and X.BeginDate<=" & SQLDate(rstQ1.Field("BeginDate"), False, True) & vbCrLf, "") &
                                                "                   and X.BeginDate>W.BeginDate" & vbCrLf &
                                                "                   and (X.EndDate>=" & SQLDate(rstQ1.Field("BeginDate"), False, True) & " or X.EndDate=cast('1899-12-30T00:00:00' as datetime))" & vbCrLf &
                                                "                   and (W.EndDate=cast('1899-12-30T00:00:00' as datetime) or W.EndDate>=" & SQLDate(rstQ1.Field("EndDate"), False, True) & "))" & vbCrLf &
                                                "group by W.BeginDate, W.EndDate" & vbCrLf &
                                                "order by W.BeginDate, W.EndDate"
371:                        rstQ2 = mSAFConnect.Parent.InitObject(SQLCreate, "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)

372:                        If rstQ2.EOF Then
373:                            rstQ3 = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM WRPersonWork WHERE IDWRPerson=" & CStr(rstQ1.Field("IDWRPerson")), "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
374:                            If CInt(rstQ3.Field("C")) = 0 Then
375:                                mSAFConnect.ExecuteSQL("INSERT INTO " & mTempTableName & " (IDWRPerson, IDWRDisability, IDWRPersonDisability, AvgCount)" & vbCrLf &
                                            "VALUES (" & CStr(rstQ1.Field("IDWRPerson")) & vbCrLf &
                                            "	, " & If(CInt(rstQ1.Field("IDWRDisability")) = 0, "NULL", CStr(rstQ1.Field("IDWRDisability"))) & vbCrLf &
                                            "	, " & If(CInt(rstQ1.Field("IDWRPersonDisability")) = 0, "NULL", CStr(rstQ1.Field("IDWRPersonDisability"))) & vbCrLf &
                                            "	, " & SQLDouble(DateDiff(DateInterval.Day, rstQ1.Field("BeginDate"), rstQ1.Field("EndDate")) + 1) & ")", SQLExecuteEnum.SAFSQL_Execute_None)
376:                            End If
377:                            rstQ3 = Nothing
378:                        End If
379:                        mvFirstData = #12/30/1899#
380:                        mvLastBeginDate = #12/30/1899#
381:                        Do Until rstQ2.EOF

382:                            If mvLastBeginDate < CDate(rstQ1.Field("EndDate")) Then
383:                                mvFirstData = rstQ1.Field("BeginDate")
384:                                mvLastBeginDate = rstQ1.Field("EndDate")

385:                                If CDate(.Field("BeginDate")) > CDate(rstQ1.Field("BeginDate")) Then
386:                                    mvFirstData = .Field("BeginDate")
387:                                End If
388:                                If CDate(.Field("EndDate")) > #1/1/1900# And CDate(.Field("EndDate")) < CDate(rstQ1.Field("EndDate")) Then
389:                                    mvLastBeginDate = .Field("EndDate")
390:                                End If

391:                                If mvPrevPeriodEnd < mvLastBeginDate And mvPrevPeriodEnd > mvFirstData Then
392:                                    mvFirstData = mvPrevPeriodEnd.AddDays(1)
393:                                    mvPrevPeriodEnd = #12/30/1899#
394:                                End If

395:                                If CDate(rstQ2.Field("EndDate")) > #1/1/1900# And CDate(rstQ2.Field("EndDate")) < mvLastBeginDate Then
396:                                    mvPrevPeriodEnd = rstQ2.Field("EndDate")
397:                                    mvLastBeginDate = rstQ2.Field("EndDate")
398:                                End If

399:                                If mvFirstData > mvLastBeginDate And CDate(rstQ2.Field("BeginDate")) = mvLastBeginDate Then
400:                                    mvFirstData = rstQ2.Field("BeginDate")
401:                                    mvAvgCount = 0
402:                                Else
403:                                    mvAvgCount = mvAvgCount + DateDiff(DateInterval.Day, mvFirstData, mvLastBeginDate) + 1
404:                                End If

405:                                If mvAvgCount > 0 Then
406:                                    SQLCreate = "insert into " & mTempTableName & " (IDWRPerson, IDWRDisability, IDWRPersonDisability" &
                                                ", IDERDivision, IDERPosition, AvgCount, DayCount, ExtraWork)" & vbCrLf &
                                            "select " & CStr(rstQ1.Field("IDWRPerson")) &
                                                ", " & If(CInt(rstQ1.Field("IDWRDisability")) = 0, "NULL", CStr(rstQ1.Field("IDWRDisability"))) &
                                                ", " & If(CInt(rstQ1.Field("IDWRPersonDisability")) = 0, "NULL", CStr(rstQ1.Field("IDWRPersonDisability"))) &
                                                ", " & If(CInt(rstQ2.Field("IDERDivision")) = 0, "NULL", CStr(rstQ2.Field("IDERDivision"))) &
                                                ", " & If(CInt(rstQ2.Field("IDERPosition")) = 0, "NULL", CStr(rstQ2.Field("IDERPosition"))) &
                                                ", " & SQLDouble(mvAvgCount) & ", A.C, " & If(CBool(rstQ2.Field("ExtraWork")), "1", "0") & vbCrLf &
                                            "from (select sum(X.workdays) as C from Q_PersonWorkdays X where X.IDWRPerson=" & CStr(rstQ1.Field("IDWRPerson")) &
                                                    " and X.SAFDate between " & SQLDate(mvFirstData, False, False) & " and " & SQLDate(mvLastBeginDate, False, False) & ") A"
407:                                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
408:                                    mvAvgCount = 0
409:                                End If
410:                            End If
411:                            rstQ2.NextRec()
412:                        Loop
413:                        rstQ1.NextRec()
414:                    Loop
415:                    rstQ1 = Nothing
416:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRDisability, IDWRPersonDisability, IDERDivision, IDERPosition, AvgCount, DayCount)" & vbCrLf &
                                "select " & CStr(.Field("ID")) & ", T.IDWRPerson, T.IDWRDisability, T.IDWRPersonDisability, T.IDERDivision, T.IDERPosition, sum(T.AvgCount), sum(T.DayCount)" & vbCrLf &
                                "from " & mTempTableName & " T" & vbCrLf &
                                "	inner join WRPersonDisability D with (nolock) on D.ID=T.IDWRPersonDisability" & vbCrLf &
                                "group by T.IDWRPerson, T.IDWRDisability, T.IDWRPersonDisability, T.IDERDivision, T.IDERPosition, D.BeginDate, D.EndDate"
417:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
418:                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & mTempTableName & "', N'U') IS NOT NULL DROP TABLE " & mTempTableName, SQLExecuteEnum.SAFSQL_Execute_None)
419:                ElseIf mvReportSubType = "sanction" Then
420:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDERSanction, IDERPersonSanction, IDWRPerson, IDWRPersonWork)" & vbCrLf &
                                "select " & CStr(.Field("ID")) & ", A.IDERSanction, A.ID, P.ID, W.ID" & vbCrLf &
                                "from WRPerson P with (nolock)" & vbCrLf &
                                "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                                "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                                "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                                "	inner join ERPersonSanction A with (nolock) on P.ID=A.IDWRPerson" & vbCrLf &
                                "where 1=1" & mvPersonFilter & mvYearFilter & If(Trim(.Field("ERSanctionIDs")) = "", "", " and A.IDERSanction in (" & ReportIDList(.Field("ERSanctionIDs")) & ")")
421:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
422:                ElseIf mvReportSubType = "birthday" Then
423:                    SQLCreate = "insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPersonWork, DayCount, MonthNum)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", P.ID, W.ID, day(P.DateBirth), month(P.DateBirth)" & vbCrLf &
                            "from WRPerson P with (nolock)" & vbCrLf &
                            "	inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "	inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "	inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "where 1=1" & mvYearFilter & mvBirthFilter & mvPersonFilter
424:                    mSAFConnect.ExecuteSQL(SQLCreate, SQLExecuteEnum.SAFSQL_Execute_Default)
425:                ElseIf mvReportSubType = "experience" Then
426:                    If CStr(.Field("ERWorkIDs")) <> "" Then
427:                        mvRegisterFilter2 = mvRegisterFilter2 & " and X.IDERWork in(" & ReportIDList(.Field("ERWorkIDs")) & ")"
428:                    End If

429:                    If ParamsValue(pParams, "UseWorkEndDate") Then
430:                        mSAFConnect.ExecuteSQL("insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPersonWork, IDERDivision, IDERPosition, YearNum, MonthNum, DayCount)" & vbCrLf &
                                "select " & CStr(.Field("ID")) & ", A.IDWRPerson, A.ID, A.IDERDivision, A.IDERPosition" & vbCrLf &
                                "   , A.ExperienceY+cast((mCount+cast(dCount/30 as int))/12 as int)" & vbCrLf &
                                "       , (mCount+cast(dCount/30 as int))%12" & vbCrLf &
                                "       , dCount%30" & vbCrLf &
                                "from (select P.ID as IDWRPerson, W.ID, W5.IDERDivision, W5.IDERPosition, W.ExperienceY, W.ExperienceM, W.ExperienceD" & vbCrLf &
                                "           , case when day(W.BeginDate)>day(P.WorkEndDate)" & vbCrLf &
                                "               then W.ExperienceM+datediff(mm,W.BeginDate,P.WorkEndDate)-1" & vbCrLf &
                                "               else W.ExperienceM+datediff(mm,W.BeginDate,P.WorkEndDate) end as mCount" & vbCrLf &
                                "           , case when day(W.BeginDate)>day(P.WorkEndDate)" & vbCrLf &
                                "               then W.ExperienceD+datediff(dd,dateadd(mm,datediff(mm,W.BeginDate,P.WorkEndDate)-1,W.BeginDate),P.WorkEndDate)" & vbCrLf &
                                "               else W.ExperienceD+datediff(dd,dateadd(mm,datediff(mm,W.BeginDate,P.WorkEndDate),W.BeginDate),P.WorkEndDate) end as dCount" & vbCrLf &
                                "       from WRPerson P" & vbCrLf &
                                "           inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) inner join ERWork Y with (nolock) on Y.ID=X.IDERWork where Y.IsContract=1 group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                                "           inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) inner join ERWork Y with (nolock) on Y.ID=X.IDERWork where Y.IsContract=1" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                                "           inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                                "           left join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where 1=1" & mvBeforeFilter & " group by X.IDWRPerson) W3 on P.ID=W3.IDWRPerson" & vbCrLf &
                                "           left join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where 1=1" & mvRegisterFilter2 & " group by X.IDWRPerson, X.BeginDate) W4 on W3.IDWRPerson=W4.IDWRPerson and W3.mxBegin=W4.BeginDate" & vbCrLf &
                                "           left join WRPersonWork W5 with (nolock) on W5.ID=W4.mxID" & vbCrLf &
                                "       where cast(P.WorkEndDate as int)>2" & mvPersonFilter & ") A",
                                SQLExecuteEnum.SAFSQL_Execute_None)
431:                        mvYearFilter = " and cast(P.WorkEndDate as int)<2"
432:                    End If

433:                    mSAFConnect.ExecuteSQL("insert into EPPersonRow (IDEPPerson, IDWRPerson, IDWRPersonWork, IDERDivision, IDERPosition, YearNum, MonthNum, DayCount)" & vbCrLf &
                            "select " & CStr(.Field("ID")) & ", A.IDWRPerson, A.ID, A.IDERDivision, A.IDERPosition" & vbCrLf & "   , A.ExperienceY+cast((mCount+cast(dCount/30 as int))/12 as int)" & vbCrLf &
                            "       , (mCount+cast(dCount/30 as int))%12" & vbCrLf &
                            "       , dCount%30" & vbCrLf &
                            "from (select P.ID as IDWRPerson, W.ID, W5.IDERDivision, W5.IDERPosition, W.ExperienceY, W.ExperienceM, W.ExperienceD" & vbCrLf &
                            "           , case when day(W.BeginDate)>day(" & SQLDate(cd, False, True) & ")" & vbCrLf &
                            "               then W.ExperienceM+datediff(mm,W.BeginDate," & SQLDate(cd, False, True) & ")-1" & vbCrLf &
                            "               else W.ExperienceM+datediff(mm,W.BeginDate," & SQLDate(cd, False, True) & ") end as mCount" & vbCrLf &
                            "           , case when day(W.BeginDate)>day(" & SQLDate(cd, False, True) & ")" & vbCrLf &
                            "               then W.ExperienceD+datediff(dd,dateadd(mm,datediff(mm,W.BeginDate," & SQLDate(cd, False, True) & ")-1,W.BeginDate)," & SQLDate(cd, False, True) & ")" & vbCrLf &
                            "               else W.ExperienceD+datediff(dd,dateadd(mm,datediff(mm,W.BeginDate," & SQLDate(cd, False, True) & "),W.BeginDate)," & SQLDate(cd, False, True) & ") end as dCount" & vbCrLf &
                            "       from WRPerson P" & vbCrLf &
                            "           inner join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) inner join ERWork Y with (nolock) on Y.ID=X.IDERWork where Y.IsContract=1" & mvBeforeFilter & " group by X.IDWRPerson) W1 on P.ID=W1.IDWRPerson" & vbCrLf &
                            "           inner join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) inner join ERWork Y with (nolock) on Y.ID=X.IDERWork where Y.IsContract=1" & mvRegisterFilter2 &
                            " group by X.IDWRPerson, X.BeginDate) W2 on W1.IDWRPerson=W2.IDWRPerson and W1.mxBegin=W2.BeginDate" & vbCrLf &
                            "           inner join WRPersonWork W with (nolock) on W.ID=W2.mxID" & vbCrLf &
                            "           left join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where 1=1" & mvBeforeFilter &
                            " group by X.IDWRPerson) W3 on P.ID=W3.IDWRPerson" & vbCrLf & "           left join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where 1=1" & mvRegisterFilter2 &
                            " group by X.IDWRPerson, X.BeginDate) W4 on W3.IDWRPerson=W4.IDWRPerson and W3.mxBegin=W4.BeginDate" & vbCrLf &
                            "           left join WRPersonWork W5 with (nolock) on W5.ID=W4.mxID" & vbCrLf & "       where 1=1" & mvPersonFilter & mvYearFilter & ") A",
                            SQLExecuteEnum.SAFSQL_Execute_Default)
434:                End If

435:                If Not objCallBack Is Nothing Then
436:                    If Not objCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing) Then GoTo CancelErr
437:                    If Not objCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing) Then GoTo CancelErr
438:                End If

439:                ParamsValue(pParams, "ReturnID") = .Field("ID")
440:            End With
441:            mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFTempTable) = "EPPersonRow"
442:            mInitialized = True
        End Select

' Reached on success by falling out of the Select, on early exits by GoTo, and on runtime errors.
' The label and error text are taken first, before cleanup runs.
ExitProc:
443:    mErrNum = Erl()
444:    mErrDescription = Err.Description

        ' Cleanup and notifications keep going even if releasing the recordset or a callback call
        ' fails.
        On Error Resume Next
445:    rstMain = Nothing

446:    If Not objCallBack Is Nothing Then
447:        objCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing)
448:        If Not mInitialized Then
449:            If mMsg = "" Then
450:                objCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & " (" & mErrNum & ")" & vbCrLf & mErrDescription,
                            SAFMsgBoxStyle.SAFMsgBoxTypeOk Or SAFMsgBoxStyle.SAFMsgBoxIconExclamation, "", "", 0)
451:            Else
452:                objCallBack.MsgBox(1001, mMsg, SAFMsgBoxStyle.SAFMsgBoxTypeOk Or SAFMsgBoxStyle.SAFMsgBoxIconExclamation, "", "", 0)
453:            End If
454:        End If
455:        objCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Exit, "", Nothing)
456:    End If

457:    Exit Function
' Reached only when a step Notify returns False. It flags "Cancelled" in pParams, and the function
' returns False without passing through ExitProc.
CancelErr:
458:    ParamsValue(pParams, "Cancelled") = True
    End Function

    ''' <summary>
    ''' Turns a comma-separated ID list from a report field into the text of an SQL IN list. Items
    ''' are trimmed, empty items are skipped, and each must parse as a signed 64-bit integer in the
    ''' invariant culture; anything else throws ArgumentException quoting the whole list. Values are
    ''' written back in canonical form, so " 12, ,+5 , 007" becomes "12,5,7", and an empty or
    ''' Nothing value yields an empty string.
    ''' </summary>
    Private Shared Function ReportIDList(ByVal pValue As Object) As String
        ' Collects the canonical IDs; a comma is put in front of an ID only when something is
        ' already collected.
        Dim mResult As String = ""
        ' Receives each parsed value; an item beyond the Long range fails to parse and throws.
        Dim mID As Long
        ' Splits on commas only; spaces around items are removed by the Trim below, so "1, 2" is
        ' accepted.
        For Each mItem As String In Split(Convert.ToString(pValue), ",")
            ' Skips blank items, so a trailing comma or ",," adds nothing.
            If Trim(mItem) <> "" Then
                ' AllowLeadingSign alone rejects decimals, group separators, exponents and inner
                ' spaces, so "1.5" and "1 2" fail. InvariantCulture keeps the accepted sign
                ' symbols the same in every locale.
                If Not Long.TryParse(Trim(mItem), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, mID) Then
                    ' Inside MakeReport this exception routes to ExitProc, and the message then
                    ' shows the offending field value.
                    Throw New ArgumentException("Invalid identifier list: " & Convert.ToString(pValue))
                End If
                ' InvariantCulture output contains only digits and an optional leading minus,
                ' never group separators.
                mResult = mResult & If(mResult = "", "", ",") & mID.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        ' Empty when the list had no non-blank items.
        Return mResult
    End Function
End Class
