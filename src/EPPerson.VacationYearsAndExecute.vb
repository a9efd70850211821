Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class EPPerson
	Implements ISAFObject

	''' <summary>
	''' Rebuilds the EPPersonVYear rows of one EPPerson definition, identified by the ID parameter.
	''' It reads that record's settings, builds per-day SQL over each employee's working period up
	''' to EndDate, and aggregates the result into a per-user work table. From that table it inserts
	''' one row per person, year and vacation type: accrued entitlement beside used days. Work
	''' tables are named per user, so users calculating at the same time do not share them.
	''' </summary>
	Private Function CalculateVacationYears(ByRef pParams As ISAFParams, ByRef SubType As String)
		' The PersonFilter fragment is spliced directly after an existing condition and later gets
		' " and ..." appended, so it must be empty or start with a connector such as " and".
		Dim whereClause As String = ""
		Dim StrSQL As String
		Dim VacationDayParams As String
		Dim EndDate As Date
		Dim WorkNormDayGenerationSQL As String
		Dim SocialPAccountIDs As String
		Dim WhereSocialPAccount As String = ""
		Dim ExtraPACategory As String
		Dim PaidPACategory As String
		Dim WhereSocialDayType As String = ""
		Dim IDEPPerson As Integer
		Dim tmpPVAC As String
		Dim SQLCalcGen As String = ""
		Dim IDWRPayAccountWhere As String = ""
		Dim ExtraPAccountWhere As String = ""
		Dim tmpVacations As String = ""
		Dim tmpVacalcall As String
		Dim BeginYear As Integer
		Dim rsEPPerson As ISAFObject
		Dim SQLVacationBalances As String
		Dim TempVacYear As String


		'1: Формируем условие выборки
		whereClause = ParamsValue(pParams, "PersonFilter")
		'2: Получение объекта данных:
		rsEPPerson = mSAFConnect.Parent.InitObject("SELECT * FROM EPPerson WHERE ID=" & CInt(ParamsValue(pParams, "ID", "1")))
		'3: With..
		With rsEPPerson
			'4: If..
			If Trim(.Field("WRPayAccountIDs")) <> "" Then
				'5: 
				IDWRPayAccountWhere = " when PVAC.IDWRPayAccount IN (" & Trim(.Field("WRPayAccountIDs")) & ") then N'V'" & vbCrLf
				'6: Else
			Else
				'7: If..
				If CInt(.Field("IDWRPayAccountCat")) <> 0 Then
					' Only a non-zero category is taken; with no ID list and category 0 the string
					' stays empty and no N'V' branch is added to the CASE.
					PaidPACategory = .Field("IDWRPayAccountCat")
				End If
				'8: If..
				If PaidPACategory <> "" Then
					'9: 
					IDWRPayAccountWhere = " when PVAC.IDWRPayAccount IN (select idwrpayaccount from wrpayaccountcatrel where idwrpayaccountcat=" & PaidPACategory & ") then N'V'" & vbCrLf
					'10: EndIf..
				End If
				'11: EndIf..
			End If
			'12: If..
			If Trim(.Field("ExtraPAccountIDs")) <> "" Then
				'13: 
				ExtraPAccountWhere = " when PVAC.IDWRPayAccount IN (" & Trim(.Field("ExtraPAccountIDs")) & ") then N'A'" & vbCrLf
				'14: Else
			Else
				'15: If..
				If CInt(.Field("IDExtraPACat")) <> 0 Then
					' Same rule as the paid category: an empty ID list and a category of 0 leave
					' the N'A' branch out.
					ExtraPACategory = .Field("IDExtraPACat")
				End If
				'16: If..
				If ExtraPACategory <> "" Then
					'17: 
					ExtraPAccountWhere = " when PVAC.IDWRPayAccount IN (select idwrpayaccount from wrpayaccountcatrel where idwrpayaccountcat=" & ExtraPACategory & ") then N'A'" & vbCrLf
					'18: EndIf..
				End If
				'19: EndIf..
			End If
			'20: If..
			If Trim(.Field("SocialPAccountIDs")) <> "" Then
				'21:
				SocialPAccountIDs = " and (v.IDWRPayAccount is null or v.IDWRPayAccount not IN (" & Trim(.Field("SocialPAccountIDs")) & "))"
				'22: 
				Dim whereSocialPAccountVD As String = " and (ev.IDWRPayAccount is null or ev.IDWRPayAccount not IN (" & Trim(.Field("SocialPAccountIDs")) & "))"
				'23: 
				WhereSocialPAccount = " and (pvac.IDWRPayAccount is null or PVAC.IDWRPayAccount not IN (" & Trim(.Field("SocialPAccountIDs")) & "))"
				'24: EndIf..
			End If
			'25:
			VacationDayParams = " case " & IDWRPayAccountWhere & ExtraPAccountWhere & " when pvac.idwrperson is not null then N'U'" & vbCrLf & " else N'' end"
			'26:
			IDEPPerson = CInt(.Field("ID"))
			'27:
			EndDate = CDate(.Field("EndDate"))
			'28:
			BeginYear = CInt(.Field("BeginYear"))
			'29: If..
			If BeginYear > 0 Then
				'30:
				BeginYear = BeginYear - 1
				'31:
			End If
			'32:
			whereClause = whereClause & " and (P.WorkEndDate>=" & SQLDate(.Field("EndDate"), False, True) & " or cast(P.WorkEndDate as int)<2)"
			'33: If..
			If .Field("VacationFromBalance") Then
				'34:
				WorkNormDayGenerationSQL = ", case when pvac.idwrperson is not null and isnull(pvac.addtoworkingyear, 0) <> 1 and hd.id is null then 1 else 0 end as isvacday" & vbCrLf
				'35:
				SQLCalcGen = ""
				'36: Else
			Else
				'37:
				WorkNormDayGenerationSQL = ", 0 as isvacday" & vbCrLf
				'38:
				tmpPVAC = "tmpPVAC2Period_" & CStr(mSAFConnect.UserID)
				' The drop only clears a leftover table from an earlier run, so a failure here is
				' ignored.
				On Error Resume Next
				'39: 
				mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpPVAC & "', N'U') IS NOT NULL drop table " & tmpPVAC)
				' From here any runtime error jumps to L0, where the work tables are dropped; the
				' same label is also reached on normal completion, so cleanup runs on both paths.
				On Error GoTo L0
				'40: 
				StrSQL = "create table " & tmpPVAC & " (ID int identity primary key, BeginDate datetime, EndDate datetime, IDWRPerson int, IDWRPayAccount int, YearNum int, VacDays int, Method nvarchar(1), EndDate1 datetime, BeginDate1 datetime)"
				'41: 
				StrSQL = StrSQL & vbCrLf & vbCrLf & "create index IX_IDWRPerson on " & tmpPVAC & " (IDWRPerson)"
				'42: 
				StrSQL = StrSQL & vbCrLf & vbCrLf & "insert into " & tmpPVAC & " (IDWRPerson, IDWRPayAccount, BeginDate, EndDate, YearNum, Method, VacDays, EndDate1, BeginDate1)" & vbCrLf & _
				"select V.IDWRPerson, V.IDWRPayAccount, V.BeginDate" & vbCrLf & _
				"   , isnull((select min(X.EndDate)" & vbCrLf & _
			   "       from WRPersonVacation X with (nolock)" & vbCrLf & _
			   "       where V.IDWRPerson=X.IDWRPerson And v.method=x.method and X.AddToWorkingYear=0 And X.EndDate>=V.BeginDate and V.YearNum=X.YearNum" & vbCrLf & _
			   "           and V.IDWRPayAccount=X.IDWRPayAccount" & WhereSocialDayType & vbCrLf & _
			   "           and not exists (select * from WRPersonVacation X2 with (nolock) where x.method=x2.method and X.IDWRPerson=X2.IDWRPerson and X.IDWRPayAccount=X2.IDWRPayAccount and X2.AddToWorkingYear=0" & Replace(WhereSocialDayType, " X.", " X2.") & " and X2.BeginDate=X.EndDate+1 and X2.YearNum=X.YearNum)),V.EndDate) as EndDate" & vbCrLf & _
				"    , case when V.YearNum=0 then year(V.BeginDate) else V.YearNum end" & vbCrLf & _
				"    , V.Method, 0, V.EndDate, V.BeginDate" & vbCrLf & _
				"from WRPersonVacation V with (nolock) inner join WRPerson P with (nolock) on P.ID=V.IDWRPerson" & vbCrLf & _
				"where V.AddToWorkingYear = 0" & Replace(WhereSocialDayType, " X.", " V.") & whereClause & vbCrLf & _
			   "   and not exists (select * from WRPersonVacation X with (nolock) where v.method=x.method and V.IDWRPerson=X.IDWRPerson and V.IDWRPayAccount=X.IDWRPayAccount and X.AddToWorkingYear=0" & WhereSocialDayType & " and X.EndDate=V.BeginDate-1 and V.YearNum=X.YearNum)"
				'43: 
				StrSQL = StrSQL & vbCrLf & vbCrLf & "insert into " & tmpPVAC & " (IDWRPerson, IDWRPayAccount, BeginDate, EndDate, YearNum, Method, VacDays)" & vbCrLf & _
				  "select IDWRPerson, IDWRPayAccount, dateadd(d,-datepart(dayofyear,EndDate)+1,EndDate), EndDate, year(EndDate), Method, VacDays" & vbCrLf & _
				  "from " & tmpPVAC & vbCrLf & _
				  "where year(EndDate)<>year(EndDate1) and year(EndDate1)<>YearNum"
				'44: 
				StrSQL = StrSQL & vbCrLf & vbCrLf & "update " & tmpPVAC & vbCrLf & _
							 "set EndDate=dateadd(d,-datepart(dayofyear,EndDate),EndDate)" & vbCrLf & _
							 "where year(EndDate)<>year(EndDate1) and year(EndDate1)<>YearNum"
				'45: 
				StrSQL = StrSQL & vbCrLf & vbCrLf & "update T" & vbCrLf & _
				"set VacDays=case T.Method when N'T'" & vbCrLf & _
				 "               then isnull((select -1*sum(CalendarDay) from Q_PersonCalendarDays X where T.IDWRPerson=X.IDWRPerson and X.SAFDate between T.BeginDate and T.EndDate),0)" & vbCrLf & _
				 "               else datediff(d,T.BeginDate,T.EndDate)+1-(select count(*) from WRHoliday X where X.BeginDate between T.Begindate and T.EndDate) end" & vbCrLf & _
				"from " & tmpPVAC & " T"
				'46: 
				StrSQL = StrSQL & vbCrLf & vbCrLf & "update T2" & vbCrLf & _
				"set BeginDate1=T1.BeginDate" & vbCrLf & _
				"from " & tmpPVAC & " T1" & vbCrLf & _
				"    inner join " & tmpPVAC & " T2 on T1.IDWRPerson=T2.IDWRPerson and T1.IDWRPayAccount=T2.IDWRPayAccount" & vbCrLf & _
				"where T2.BeginDate=dateadd(d,1,T1.EndDate1)"
				'47: 
				mSAFConnect.ExecuteSQL(StrSQL)
				'48: 
				SQLCalcGen = "       union all select p.id as iderperson, d.safdate, pvac.idwrpayaccount, year(d.safdate) as calyear" & vbCrLf & _
				"           , coalesce(case when isnull(pvac.yearnum, 0) = 0 then null else pvac.yearnum end, year(pvac.begindate), year(d.safdate)) as vacyear" & vbCrLf & _
				"           , 0 as tariffvacation, 0 as addvacation, 0 as tariffbalance, 0 as addbalance, null as idvbalance, 0 as iscalday" & vbCrLf & _
				"           , isnull(pvac.vacdays,0) as isvacday," & VacationDayParams & " as vactype" & vbCrLf & _
				"       from erperson p" & vbCrLf & _
				"           inner join (select idwrperson, min(begindate) as mindate from erpersonvbalance group by idwrperson) pbmin on pbmin.idwrperson = p.id" & vbCrLf & _
				"           inner join safday d on d.safdate between p.workbegindate and " & SQLDate(EndDate, False, True) & " and d.safdate >= pbmin.mindate" & vbCrLf & _
				"           inner join " & tmpPVAC & " pvac on pvac.idwrperson = p.id and pvac.BeginDate1 = d.safdate" & WhereSocialPAccount & vbCrLf & _
				"       where 1=1" & whereClause & vbCrLf
				'49:
				VacationDayParams = " N''"
				'50: EndIf..
			End If
			'51: 
		End With
		'52: 
		rsEPPerson = Nothing
		'53: 
		tmpVacalcall = "tmpVac_" & CStr(mSAFConnect.UserID)
		' Same pattern as for the period table: any leftover per-user table is dropped before
		' SELECT ... INTO recreates it.
		On Error Resume Next
		'54: 
		mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpVacalcall & "', N'U') IS NOT NULL DROP TABLE " & tmpVacalcall)
		' Errors again route to L0; the previous delete of this definition's year rows is not
		' undone there.
		On Error GoTo L0
		'55: 
		mSAFConnect.ExecuteSQL("delete from eppersonvyear where idepperson=" & IDEPPerson)
		'56: 
		tmpVacations = "		select d.safdate as begindate, d.safdate as enddate, ep.id as idwrperson" & vbCrLf & _
		"			, case when isnull(ev1.yearnum, ev2.yearnum) = 0 then year(isnull(ev1.begindate, ev2.begindate)) else isnull(ev1.yearnum, ev2.yearnum) end as yearnum" & vbCrLf & _
		"			, isnull(ev1.idwrpayaccount, ev2.idwrpayaccount) as idwrpayaccount" & vbCrLf & _
		"			, isnull(ev1.addtoworkingyear, ev2.addtoworkingyear) as addtoworkingyear" & vbCrLf & _
		"			, case when ev1.id is null then 0 else 1 end + case when ev2.id is null then 0 else -1 end as isvacday" & vbCrLf & _
		"		from erperson ep" & vbCrLf & _
		"			inner join safday d on d.safdate between ep.workbegindate and " & SQLDate(EndDate, False, True) & vbCrLf & _
		"			left join erpersonvacation ev1 on ev1.idwrperson=ep.id and ev1.method<>N'T' and d.safdate between ev1.begindate and ev1.enddate" & vbCrLf & _
		"			left join erpersonvacation ev2 on ev2.idwrperson=ep.id and ev2.method=N'T' and d.safdate between ev2.begindate and ev2.enddate" & vbCrLf & _
		"		where isnull(ev1.id, ev2.id) is not null" & vbCrLf & _
		"			and case when ev1.id is null then 0 else 1 end + case when ev2.id is null then 0 else -1 end <> 0"
		'57: 
		SQLVacationBalances = "		select b1.idwrperson, b1.id, b1.begindate" & vbCrLf & _
		"			, case when b2.begindate is not null then dateadd(d, -1, b2.begindate) else null end as enddate" & vbCrLf & _
		"			, b1.tariffvacation , b1.addvacation, b1.vacationbalance, b1.addvacationbalance" & vbCrLf & _
		"		from erpersonvbalance b1" & vbCrLf & _
		"			left join erpersonvbalance b2 on b2.idwrperson=b1.idwrperson and b2.begindate=(select min(begindate) from erpersonvbalance where begindate>b1.begindate and idwrperson=b1.idwrperson)"
		'58: 
		StrSQL = "select x.iderperson, x.calyear, x.vacyear, x.tariffvacation, x.addvacation, x.vactype, x.tariffbalance, x.addbalance" & vbCrLf & _
		"	, sum(x.iscalday) as caldays, sum(x.isvacday) as vacdays" & vbCrLf & _
		"	, case when x.calyear%4<>0 then 365 when x.calyear%400=0 then 366 when x.calyear%100=0 then 365 else 366 end as yeardays" & vbCrLf & _
		"into " & tmpVacalcall & vbCrLf & _
		"from (select P.id as iderperson, d.safdate, pvac.idwrpayaccount, year(d.safdate) as calyear" & vbCrLf & _
		"		, coalesce(case when isnull(pvac.yearnum, 0)=0 then null else pvac.yearnum end, year(pvac.begindate), year(d.safdate)) as vacyear" & vbCrLf & _
		"		, pbd.tariffvacation, pbd.addvacation" & vbCrLf & _
		"		, case when P.workbegindate=pbd.begindate or pbmin.mindate = pbd.begindate and year(pbd.begindate)=year(d.safdate) then pbd.vacationbalance else 0 end as tariffbalance" & vbCrLf & _
		"		, case when P.workbegindate=pbd.begindate or pbmin.mindate = pbd.begindate then pbd.addvacationbalance else 0 end as addbalance" & vbCrLf & _
		"		, pbd.id as idvbalance, 1-isnull(pvac.addtoworkingyear,0) as iscalday" & vbCrLf & _
		WorkNormDayGenerationSQL & ", " & VacationDayParams & " as vactype" & vbCrLf & _
		"		from ERPerson P" & vbCrLf & _
		"			inner join (select idwrperson, min(begindate) as mindate from erpersonvbalance group by idwrperson) pbmin on pbmin.idwrperson = p.id" & vbCrLf & _
		"			inner join safday d on d.safdate between P.workbegindate and " & SQLDate(EndDate, False, True) & " and d.safdate>=pbmin.mindate" & vbCrLf & _
		"			left join (" & vbCrLf & tmpVacations & vbCrLf & _
		"					) pvac on pvac.idwrperson = p.id and pvac.begindate >= p.workbegindate and d.safdate between pvac.begindate and pvac.enddate" & WhereSocialPAccount & vbCrLf & _
		"			left join (" & vbCrLf & SQLVacationBalances & vbCrLf & _
		"					) pbd on pbd.idwrperson=P.id and d.safdate between pbd.begindate and isnull(pbd.enddate, d.safdate)" & vbCrLf & _
		"			left join erholiday hd on hd.begindate=d.safdate" & vbCrLf & _
		"		where 1=1" & whereClause & " and isnull(pvac.addtoworkingyear, 0) <> 1" & vbCrLf & _
		SQLCalcGen & vbCrLf & _
		"		) x" & vbCrLf & _
		"group by x.iderperson, x.calyear, x.vacyear, x.idvbalance, x.tariffvacation, x.addvacation, x.tariffbalance, x.addbalance, x.vactype"
		'59: 
		mSAFConnect.ExecuteSQL(StrSQL)
		'60: 
		tmpVacations = "		select iderperson, vacyear, sum(vacdays) as vacationdays, vactype" & vbCrLf & _
		"		from " & tmpVacalcall & vbCrLf & _
		"		where vactype=N'V'" & vbCrLf & _
		"		group by iderperson, vacyear, vactype" & vbCrLf & _
		"		union all select iderperson, vacyear, sum(vacdays) as vacationdays, vactype" & vbCrLf & _
		"		from " & tmpVacalcall & vbCrLf & _
		"		where vactype = N'A'" & vbCrLf & _
		"		group by iderperson, vacyear, vactype" & vbCrLf & _
		 If(Not (SubType = "vacationbalance") Or ((IDWRPayAccountWhere & ExtraPAccountWhere) = ""), "		union all select iderperson, vacyear, sum(vacdays) as vacationdays, vactype" & vbCrLf & _
		"		from " & tmpVacalcall & vbCrLf & _
		"		where vactype=N'U'" & vbCrLf & _
		"		group by iderperson, vacyear, vactype", "")
		'61: 
		StrSQL = "insert into EPPersonVYear (IDWRPerson, Yearnum, Begindate, Enddate, Vacationtype, Tvacationdays, Vacationdays, ExpiredDays, Daycount, IDEPPerson, IDSAFUser)" & vbCrLf & _
		"select isnull(t.iderperson, v.iderperson) as iderperson, isnull(t.calyear, v.vacyear) as calyear" & vbCrLf & _
		"	, dateadd(yy,isnull(t.calyear,v.vacyear)-1900,'1900-01-01') as begindate" & vbCrLf & _
		"	, dateadd(yy,isnull(t.calyear,v.vacyear)-1900,'1900-12-31') as enddate" & vbCrLf & _
		"	, isnull(t.vactype, v.vactype) as vactype, round(isnull(t.tariffdays, 0),2) as tariffdays, round(isnull(v.vacationdays, 0),2) as vacationdays" & vbCrLf & _
		"	, isnull((select sum(X.DayCount) from WRPersonVacation X with (nolock)" & vbCrLf & _
		"			where X.IDWRPerson=isnull(T.IDERPerson,V.IDERPerson) and X.Method=N'A'" & vbCrLf & _
		"				and X.EndDate<" & SQLDate(EndDate, False, True) & vbCrLf & _
		"				and (X.YearNum=isnull(T.calyear,V.vacyear) or (X.YearNum=0 and X.EndDate between dateadd(yy,isnull(T.calyear,V.vacyear)-1900,'1900-01-01') and dateadd(yy,isnull(T.calyear,V.vacyear)-1900,'1900-12-31')))),0)" & vbCrLf & _
		"	, t.caldays as daycount, " & IDEPPerson & ", " & mSAFConnect.UserID & vbCrLf & _
		"from (select iderperson, calyear, sum(1e0 * tariffvacation * caldays / yeardays) + max(tariffbalance) as tariffdays, N'V' as vactype, sum(caldays) as caldays" & vbCrLf & _
		"		from " & tmpVacalcall & vbCrLf & _
		"		where tariffvacation<>0 or tariffbalance <> 0" & vbCrLf & _
		"		group by iderperson, calyear" & vbCrLf & _
		"		union all select iderperson, calyear, sum(1e0 * addvacation * caldays / yeardays) + max(addbalance) as tariffdays, N'A' as vactype, sum(caldays) as caldays" & vbCrLf & _
		"		from " & tmpVacalcall & vbCrLf & _
		"		where addvacation<>0 or addbalance <> 0" & vbCrLf & _
		"		group by iderperson, calyear) T" & vbCrLf & _
		"	full join (" & tmpVacations & ") v on t.iderperson=v.iderperson and t.calyear=v.vacyear and t.vactype=v.vactype" & vbCrLf & _
		"order by 1,2"
		'62: 
		mSAFConnect.ExecuteSQL(StrSQL)
		'63: 
		TempVacYear = "delete from eppersonvyear where tvacationdays = vacationdays and idepperson = " & IDEPPerson
		' Removes years whose accrued days equal the used days, including rows where both rounded
		' to 0, so only years with a difference remain.
		mSAFConnect.ExecuteSQL(TempVacYear, SQLExecuteEnum.sqlNoWaitCursor)
		'64: 
		mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpVacalcall & "', N'U') IS NOT NULL DROP TABLE " & tmpVacalcall, SQLExecuteEnum.sqlNoWaitCursor)
		'65: If..
		If BeginYear > 0 Then
			'66: 
			mSAFConnect.ExecuteSQL("delete from EPPersonVYear" & vbCrLf & _
								   "where YearNum<=" & BeginYear & " and IDEPPerson=" & IDEPPerson, SQLExecuteEnum.sqlNoWaitCursor)
			'67: EndIf..
		End If
' Cleanup target for both the error path and normal flow. An unset String is Nothing, which VB
' compares equal to "", so each drop runs only when its table name was built. The period table is
' built only when VacationFromBalance is off.
L0:
		'68: If..
		If tmpPVAC <> "" Then
			'69: 
			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpPVAC & "', N'U') IS NOT NULL drop table " & tmpPVAC)
			'70: EndIf..
		End If
		'71: If..
		If tmpVacalcall <> "" Then
			'72: 
			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpVacalcall & "', N'U') IS NOT NULL DROP TABLE " & tmpVacalcall)
			'73: EndIf..
		End If
	End Function


	''' <summary>
	''' Reloads the saved definition by its ID as an editable dynaset and regenerates its code
	''' texts. ReturnID is set only when FillCodes reports success. A missing record or a failed
	''' update leaves ReturnID untouched.
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
		Dim SAFTemp As ISAFObject

		' Opened as a dynaset because FillCodes writes fields and calls Update on this object.
		SAFTemp = mSAFConnect.Parent.InitObject(SAFType, , "ID=" & CInt(ParamsValue(pParams, "ID", "1")), , SAFRecordSetType.SAFRecordSetDynaset)
		If FillCodes(SAFTemp) Then _
			ParamsValue(pParams, "ReturnID") = SAFTemp.Field("ID")
		SAFTemp = Nothing
	End Function

	''' <summary>
	''' Fills each ...CODES text of the definition with the Codes of the records in its ...IDS list,
	''' in the order of the list, and saves the definition. An empty list gives an empty text.
	''' </summary>
	Private Function FillCodes(ByVal pObj As ISAFObject) As Boolean
		' Each row holds the ID-list field, the text field that receives the codes, and the
		' register type whose ID and CODE fields supply them. Three rows read the same
		' ERPayAccount register.
		Dim Pairs(,) As String = {{"ERACTIVITYIDS", "ACTIVITYCODES", "ERActivity"}, {"GRARTICLEIDS", "ARTICLECODES", "GRArticle"},
			{"ERDISABILITYIDS", "DISABILITYCODES", "ERDisability"}, {"ERDIVISIONIDS", "DIVISIONCODES", "ERDivision"},
			{"ERDOCUMENTIDS", "DOCUMENTCODES", "ERDocument"}, {"WREDUCATIONIDS", "EDUCATIONCODES", "WREducation"},
			{"EXTRAPACCOUNTIDS", "EXTRAPACCOUNTCODES", "ERPayAccount"}, {"WRPAYACCOUNTIDS", "PAYACCOUNTCODES", "ERPayAccount"},
			{"WRPDEPENDENTIDS", "PDEPENDENTCODES", "WRPDependent"}, {"ERPOSITIONIDS", "POSITIONCODES", "ERPosition"},
			{"ERSANCTIONIDS", "SANCTIONCODES", "ERSanction"}, {"SOCIALPACCOUNTIDS", "SOCIALPACCOUNTCODES", "ERPayAccount"},
			{"ERTRAININGIDS", "TRAININGCODES", "ERTraining"}, {"ERWORKIDS", "WORKCODES", "ERWork"}}
		' With no record there is nothing to fill, and Update is never called.
		If pObj.EOF Then Return False
		For i As Integer = 0 To Pairs.GetUpperBound(0)
			Dim Codes As String = ""
			' Example: "5, 3,9", where register 9 does not exist, yields "C5,C3" if 5 and 3 have
			' codes C5 and C3. Val ignores the leading space, an unknown ID is skipped, and a
			' repeated ID is written again.
			Dim IDs As String = Trim(CStr(pObj.Field(Pairs(i, 0))))
			If IDs <> "" Then
				' The whole register is read into memory once per non-empty list, then looked up
				' by ID instead of querying for each entry.
				Dim CodeOf As New Dictionary(Of Integer, String)
				Dim Register As ISAFObject = mSAFConnect.Parent.InitObject(Pairs(i, 2), "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
				Do While Not Register.EOF
					' The indexer overwrites, so if a register returned the same ID twice, the
					' later CODE is used.
					CodeOf(CInt(Register.Field("ID"))) = CStr(Register.Field("CODE"))
					Register.NextRec()
				Loop
				For Each ID As String In Split(IDs, ",")
					' Val turns a non-numeric entry into 0, so it is found only if the register
					' has a record with ID 0. The separator is added only between codes that were
					' found, so there is never a leading comma.
					If CodeOf.ContainsKey(CInt(Val(ID))) Then Codes = Codes & If(Codes = "", "", ",") & CodeOf(CInt(Val(ID)))
				Next
			End If
			' Written even when the list is empty, so a cleared list also clears its stale codes.
			pObj.Field(Pairs(i, 1)) = Codes
		Next
		' The Boolean result is what the update returns. All fields are saved in a single update
		' after the loop.
		Return pObj.Update()
	End Function

	''' <summary>
	''' Passes the request and its parameters straight through to the underlying data object.
	''' </summary>
	Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
		UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams)
	End Function

	''' <summary>
	''' Entry point for named commands. Because params is ByRef, parameters created here become
	''' visible to the caller.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			' A caller may pass only pID. A fresh parameter set then carries it as "ID", which
			' AfterUpdate reads. A pID of 0 adds no ID.
			params = mSAFConnect.Parent.newISAFParams()
			If (pID <> 0) Then _
				ParamsValue(params, "ID", "1") = pID
		End If
		' Under Option Compare Text, the command name is matched without regard to case.
		Select Case name
			Case "AfterUpdate"
				Return AfterUpdate(params)
			Case "UpdateTableStruc"
				Return UpdateTableStruc(params)
			Case "MakeReport"
				Return MakeReport(params)
			Case Else
				' Commands not handled by this class fall through to the data object with the same
				' parameters.
				Return mData.Execute(name, params)
		End Select
	End Function

End Class
