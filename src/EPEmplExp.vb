' A COM-visible data object for the EPEmplExp table that wraps an inner ISAFObject and builds
' export rows of employment records for the current user. Assigning SAFConnect creates the inner
' object and defines the field layout, so it must happen before any other member is used. Most
' ISAFObject members pass straight through to that inner object. Execute, Field assignment,
' IsValid and some Attributes are handled here. MakeReport deletes the calling user's rows,
' inserts rows selected from WRPersonWork by date range and active filters, and reports progress
' through an optional callback.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' ClassInterfaceType.None means COM clients see only ISAFObject, so they can reach MakeReport only
''' through Execute("MakeReport").
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ProgId("EPEmplExp_NET.EPEmplExp"), System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> Public Class EPEmplExp
	Implements SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Set through the SAFConnect property. MakeReport and Execute use it without a Nothing check.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner implementation created on the first SAFConnect assignment. It is the delegation target
	''' for most interface members, and its Parent is this wrapper.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
	
	''' <summary>
	''' Filled when IsValid finds the inner object invalid and returned by the ErrorDescription
	''' attribute. A later valid check does not clear it.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' Needs BeginDate and EndDate in pParams, and accepts an optional CallBack. It replaces the
	''' current user's EPEmplExp rows with work records selected in sqlSelect. Type is N'R' when the
	''' record has no IDFirst, is not frozen, and is either open-ended or starts on or after
	''' BeginDate with a set end; otherwise it is N'M'. Frozen records put their dates into the
	''' Freeze columns, and FreezeFirstStart is the person's earliest frozen begin. ContractNo falls
	''' back to the BeginDoc of the person's latest non-frozen record active in the range.
	''' IDEREmploymentAct is null when the reported end is empty.
	''' </summary>
	Public Function MakeReport(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
		' Becomes True only after every step has run. ErrorCat is also reached by falling through,
		' and this flag tells it whether to show a message.
		Dim MakeReport_OK As Boolean
		' Stays Nothing when pParams has no CallBack, so every Notify and MsgBox call is guarded.
		Dim mCallBack As SAFTypeLibNET.ISAFCallback = Nothing
		' Set only by the user-count check. When non-empty, it is shown in place of the generic
		' report error.
		Dim errorStr As String = ""
		
		' Any runtime error jumps to ErrorCat. The numeric statement labels let Erl report which
		' step failed.
		On Error GoTo ErrorCat
1:		If pParams.Exists("CallBack") Then
2:			mCallBack = ParamsValue(pParams, "CallBack")
3:		End If
4:		If Not mCallBack Is Nothing Then
5:			mCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Caption, "", 5)
6:		End If
		
		' Rows are keyed by this user ID. The delete and the count below only touch this user's
		' output. The user-count check comes first, so when UsersCount is below
		' PersonnelUsersCount, no rows are deleted.
		Dim pUserID As Integer
7:		pUserID = mSAFConnect.UserID
		
8:		If CInt(mSAFConnect.Parent.Attributes(SAFTypeLibNET.SAFServerAttributeEnum.UsersCount)) < CInt(mSAFConnect.Parent.Attributes(SAFTypeLibNET.SAFServerAttributeEnum.PersonnelUsersCount)) Then
9:			errorStr = mSAFConnect.Parent.Translate("Err_PersonnelUsersCount", SAFLanguageEnum.SAFLanguageDescription, SAFLanguageEnum.SAFLanguageName)
10:			GoTo ErrorCat
11:		End If
		
12:		mSAFConnect.ExecuteSQL("DELETE FROM EPEmplExp WHERE IDSAFUser=" & CStr(pUserID), SQLExecuteEnum.Cascade Or SQLExecuteEnum.CacheRefresh)
		
13:		If Not mCallBack Is Nothing Then
14:			mCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing)
15:		End If
		
		' 12/30/1899 is treated as "no date" throughout. If either parameter holds it, control
		' jumps to ErrorCat with no error and an empty errorStr, so the generic message appears
		' with an empty description. By then the user's old rows are already deleted.
		Dim BeginDate As Date, EndDate As Date
16:		If CDate(ParamsValue(pParams, "BeginDate")) = #12/30/1899# OrElse CDate(ParamsValue(pParams, "EndDate")) = #12/30/1899# Then
17:			GoTo ErrorCat
18:		Else
19:			BeginDate = ParamsValue(pParams, "BeginDate")
20:			EndDate = ParamsValue(pParams, "EndDate")
21:		End If
		
		' Holds extra conditions that each start with AND. They are appended to both branches of
		' the union, and the record-state exclusion is always added last.
		Dim sqlSelectZ As String = ""
		' Holds the active ERPerson selection, trimmed and placed inside IN (...). When it is
		' empty, persons are not restricted.
		Dim filKeyStr As String
22:		filKeyStr = Trim(GetTableFilter(mSAFConnect, "ERPerson", True, "", False, False))
23:		If filKeyStr <> "" Then
24:			sqlSelectZ = sqlSelectZ & " AND P.ID IN (" & filKeyStr & ")"
25:		End If
		
		' It is cleared before the category filter call, which receives it. When it is True
		' afterwards, the condition also admits persons with no category relation. For example,
		' keys "3,7" with the flag set admit persons in category 3 or 7 and persons in no
		' category.
		Dim vbEmptyIDTemp As Boolean
26:		vbEmptyIDTemp = False
27:		filKeyStr = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, vbEmptyIDTemp))
28:		If filKeyStr <> "" Then 'There are selected EREmployeeCat filter keys
29:			sqlSelectZ = sqlSelectZ & " AND (EXISTS (SELECT * FROM EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee WHERE P.ID = WP.ID AND REL.IDEREmployeeCat IN (" & filKeyStr & "))" & If(vbEmptyIDTemp, " OR NOT EXISTS(SELECT * FROM EREmployeeCatRel REL INNER JOIN WRPerson WP ON WP.IDEREmployee=REL.IDEREmployee WHERE P.ID = WP.ID)", "") & ")"
30:		End If
		
31:		sqlSelectZ = sqlSelectZ & " and P.ERECORD_STATE<>N'A'"
		
		' Branch 1 takes exported, not-yet-begin-exported, non-extra work that starts inside the
		' range and has not ended before BeginDate, keeping its real dates. Branch 2 takes work
		' not yet end-exported that started before BeginDate and ends on or before EndDate, with
		' the begin blanked. Take a March range. Work from 10 Feb to 15 Mar gives branch 2 an
		' empty begin and a 15 Mar end. Open-ended work from 10 Feb gives both dates empty, so the
		' outer filter drops it. Work from 5 Mar to 20 Mar matches only branch 1.
		Dim sqlSelect As String
32:		sqlSelect = "select *" & vbCrLf & "       from (select 1 as SortNo, W.IDWRPerson, W.ID" & vbCrLf & "                   , W.BeginDate, W.EndDate" & vbCrLf & "              from WRPerson P with (nolock)" & vbCrLf & "                  inner join WRPersonWork W with (nolock) on P.ID=W.IDWRPerson" & vbCrLf & "              where W.EmplExport=1 and W.EmplExportedBegin=0 and W.ExtraWork=0" & sqlSelectZ & vbCrLf & "                  and W.BeginDate<=" & SQLDate(EndDate, False, True) & " and W.BeginDate>=" & SQLDate(BeginDate, False, True) & vbCrLf & "                  and (W.EndDate>=" & SQLDate(BeginDate, False, True) & " or W.EndDate='1899-12-30T00:00:00')" & vbCrLf & "              union select 2 as SortNo, W.IDWRPerson, W.ID" & vbCrLf & "                   , '1899-12-30T00:00:00', W.EndDate" & vbCrLf & "              from WRPerson P with (nolock)" & vbCrLf & "                  inner join WRPersonWork W with (nolock) on P.ID=W.IDWRPerson" & vbCrLf & "              where W.EmplExport=1 and W.EmplExportedEnd=0 and W.ExtraWork=0" & sqlSelectZ & vbCrLf & "                  and W.BeginDate<" & SQLDate(BeginDate, False, True) & vbCrLf & "                  and (W.EndDate>=" & SQLDate(BeginDate, False, True) & " or W.EndDate='1899-12-30T00:00:00') and W.EndDate<=" & SQLDate(EndDate, False, True) & vbCrLf & vbTab & vbTab & vbTab & vbTab & ") U" & vbCrLf & vbTab & vbTab & "where not (U.BeginDate=cast('1899-12-30T00:00:00' as datetime) and U.EndDate=cast('1899-12-30T00:00:00' as datetime))"
		
33:		mSAFConnect.ExecuteSQL("insert into EPEmplExp(IDSAFUser, IDWRPerson, IDWRPersonWork, IDEREmplType, IDEREmplPlace, IDEREmplFreeze" & vbCrLf & "   , IDEREmploymentAct" & vbCrLf & "   , EmplRegCode, Type, WorkBeginDate, WorkEndDate, ContractNo, Profession, FreezeperiodStart, FreezePeriodEnd, FreezeFirstStart, EmplNote)" & vbCrLf & "select " & pUserID & ", P.ID, W.ID, W.IDEREmplType, W.IDEREmplPlace, W.IDEREmplFreeze" & vbCrLf & "   , case when WU.EndDate='1899-12-30T00:00:00' then null else W.IDEREmploymentAct end" & vbCrLf & "   , coalesce(nullif(W.EmplRegCode,N''),nullif(P.EmplRegCode,N''),N'')" & vbCrLf & "   , case when W.IDFirst is null and W.EmplFreeze=0 and (W.EndDate='1899-12-30T00:00:00' or (W.BeginDate>=" & SQLDate(BeginDate, False, True) & " and W.EndDate>'1899-12-30T00:00:00')) then N'R' else N'M' end" & vbCrLf & "   , case when W.EmplFreeze=0 then WU.BeginDate else '1899-12-30T00:00:00' end" & vbCrLf & "   , case when W.EmplFreeze=0 then WU.EndDate else '1899-12-30T00:00:00' end" & vbCrLf & "   , coalesce(nullif(W.BeginDoc,N''),nullif(W1.BeginDoc,N''),N'')" & vbCrLf & "   , isnull(J.Code,N'')" & vbCrLf & "   , case when W.EmplFreeze=0 then '1899-12-30T00:00:00' else WU.BeginDate end" & vbCrLf & "   , case when W.EmplFreeze=0 then '1899-12-30T00:00:00' else WU.EndDate end" & vbCrLf & "   , case when W.EmplFreeze=0 then '1899-12-30T00:00:00' else (select min(X.BeginDate) from WRPersonWork X with (nolock) where W.IDWRPerson=X.IDWRPerson and X.EmplFreeze=1) end" & vbCrLf & "   , W.EmplNote" & vbCrLf & "from (" & sqlSelect & ") WU" & vbCrLf & "   inner join WRPersonWork W with (nolock) on W.ID=WU.ID" & vbCrLf & "   inner join WRPerson P with (nolock) on P.ID=WU.IDWRPerson" & vbCrLf & "   left join (select max(X.BeginDate) as mxBegin, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0 and X.EmplFreeze=0 and X.BeginDate<=" & SQLDate(EndDate, False, True) & " and (X.EndDate>=" & SQLDate(BeginDate, False, True) & " or X.EndDate='1899-12-30T00:00:00') group by X.IDWRPerson) W01 on W.IDWRPerson=W01.IDWRPerson" & vbCrLf & "   left join (select max(X.ID) as mxID, X.BeginDate, X.IDWRPerson from WRPersonWork X with (nolock) where X.ExtraWork=0 and X.EmplFreeze=0 group by X.IDWRPerson, X.BeginDate) W02 on W01.IDWRPerson=W02.IDWRPerson and W01.mxBegin=W02.BeginDate" & vbCrLf & "   left join WRPersonWork W1 with (nolock) on W1.ID=W02.mxID" & vbCrLf & "   left join WRJob J with (nolock) on J.ID=W.IDWRJob" & vbCrLf & "order by W.IDWRPerson, WU.SortNo", SQLExecuteEnum.Cascade Or SQLExecuteEnum.CacheRefresh)
		
34:		If Not mCallBack Is Nothing Then
35:			mCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing)
36:			mCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing)
37:		End If
		' Counts the user's inserted rows whose EmplRegCode stayed empty after falling back from
		' the work record to the person, excluding N'R' rows with a begin date. Any such row adds
		' a translated warning to pParams("ErrorMessage") without failing the report.
		Dim RECSET As SAFTypeLibNET.ISAFObject
38:		RECSET = mSAFConnect.Parent.InitObject("select count(*) as C" & vbCrLf & "from EPEmplExp E with (nolock)" & vbCrLf & "where E.IDSAFUser=" & CStr(pUserID) & " and not (E.Type=N'R' and E.WorkBeginDate>'1899-12-30T00:00:00') and E.EmplRegCode=N''", "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
39:		If CInt(RECSET.Field("C")) > 0 Then
40:			ParamsValue(pParams, "ErrorMessage") = mSAFConnect.Parent.Translate("Err_EmplRegCodeMissing", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
41:		End If
42:		RECSET = Nothing
		
43:		MakeReport_OK = True
		
' Reached after success by falling through, or by a jump after an error or a failed check. In both
' cases the callback receives a final Step and then Exit.
ErrorCat: 
		' Erl is 0 when this label is reached without a runtime error, for example through a GoTo.
		Dim thisBlockLine As Integer
		' Both values are read before the next On Error statement, because that statement clears
		' Err.
		Dim thisBlockError As String
44:		thisBlockLine = Erl()
45:		thisBlockError = Err.Description
		' Failures in translation or in the callback while reporting are ignored, so the method
		' always returns normally from here.
		On Error Resume Next
		
46:		If Not mCallBack Is Nothing Then
47:			mCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Step, "", Nothing)
48:			If Not MakeReport_OK Then
49:				If errorStr = "" Then
50:					mCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & " (" & CStr(thisBlockLine) & ")" & vbCrLf & thisBlockError, SAFMsgBoxStyle.SAFMsgBoxTypeOk Or SAFMsgBoxStyle.SAFMsgBoxIconExclamation, "", "", 0)
51:				Else
52:					mCallBack.MsgBox(1001, errorStr, SAFMsgBoxStyle.SAFMsgBoxTypeOk Or SAFMsgBoxStyle.SAFMsgBoxIconExclamation, "", "", 0)
53:				End If
54:			End If
55:			mCallBack.Notify(1001, enuSAFNotifies.SAFNotify_Exit, "", Nothing)
56:		End If
		
	End Function
	
	''' <summary>
	''' When params is Nothing, a new one is created, and a nonzero pID is stored under "ID"/"1".
	''' Because params is ByRef, the caller gets it back. When params is supplied, pID is ignored.
	''' For example, ("X", Nothing, 42) forwards a params holding 42 with pID 0, while ("X", p, 42)
	''' forwards p unchanged.
	''' </summary>
	Private Function mData_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If
		
		Select Case name
			Case "MakeReport"
				mData_Execute = MakeReport(params)

			Case Else
				' Every command other than MakeReport goes to the inner object.
				mData_Execute = mData.Execute(name, params, 0)
		End Select
	End Function
	
	''' <summary>
	''' Defines the EPEmplExp layout on the inner object. Its columns match those written by
	''' MakeReport's insert. Clear first means the list holds only these fields. It runs only once,
	''' on the first SAFConnect assignment.
	''' </summary>
	Private Sub InitFields()
		Dim f As SAFTypeLibNET.ISAFField
		With mData.Fields
			.Clear()
			' Each field follows the same pattern: take a new field, configure it, then add it to
			' the collection.
			f = .newField
			With f
				.Name = "ID"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				' ID is the auto-increment system primary key, which matches the Primary and
				' Clustered entries in the Indexes attribute.
				.IndexType = SAFTypeLibNET.IndexTypeEnum.IndexPrimary
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "SYS_FLAGS"
				.FType = SAFDataType.SAF_I2
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "WORKENDDATE"
				.FType = SAFDataType.SAF_DATE
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "WORKBEGINDATE"
				.FType = SAFDataType.SAF_DATE
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "TYPE"
				.FType = SAFDataType.SAF_CHAR
				.Size = 1
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "PROFESSION"
				.FType = SAFDataType.SAF_CHAR
				.Size = 127
				' PROFESSION, EMPLREGCODE and CONTRACTNO are marked required. MakeReport fills
				' them with N'' rather than null when no value is found.
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "FREEZEPERIODSTART"
				.FType = SAFDataType.SAF_DATE
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "FREEZEPERIODEND"
				.FType = SAFDataType.SAF_DATE
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "FREEZEFIRSTSTART"
				.FType = SAFDataType.SAF_DATE
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "EMPLREGCODE"
				.FType = SAFDataType.SAF_CHAR
				.Size = 127
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "EMPLNOTE"
				.FType = SAFDataType.SAF_CHAR
				.Size = 255
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "CONTRACTNO"
				.FType = SAFDataType.SAF_CHAR
				.Size = 127
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDWRPERSON"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
				' IDWRPERSON and IDWRPERSONWORK get non-unique indexes, which matches the named
				' indexes the Indexes attribute reports.
				.IndexType = SAFTypeLibNET.IndexTypeEnum.IndexNonUnique
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDEREMPLTYPE"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDEREMPLPLACE"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDEREMPLFREEZE"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDSAFUSER"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDEREMPLOYMENTACT"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDWRPERSONWORK"
				.FType = SAFDataType.SAF_I4
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.IndexNonUnique
			End With
			.Add(f)
			
			' Each STRUCT field links forward to another object by putting the value of the named
			' ID field into the "ID=<?>" query.
			f = .newField
			With f
				.Name = "WRPERSON"
				.FType = SAFDataType.SAF_STRUCT
				.LinkObject = "WRPERSON"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWRPERSON"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				' ERPERSON resolves through the same IDWRPERSON key as WRPERSON but is
				' retrieve-only.
				.Name = "ERPERSON"
				.FType = SAFDataType.SAF_STRUCT
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
				.LinkObject = "ERPERSON"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWRPERSON"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "EREMPLTYPE"
				.FType = SAFDataType.SAF_STRUCT
				.LinkObject = "EREMPLTYPE"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDEREMPLTYPE"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "EREMPLPLACE"
				.FType = SAFDataType.SAF_STRUCT
				.LinkObject = "EREMPLPLACE"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDEREMPLPLACE"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "EREMPLFREEZE"
				.FType = SAFDataType.SAF_STRUCT
				.LinkObject = "EREMPLFREEZE"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDEREMPLFREEZE"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "SAFUSER"
				.FType = SAFDataType.SAF_STRUCT
				.LinkObject = "SAFUSER"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDSAFUSER"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "EREMPLOYMENTACT"
				.FType = SAFDataType.SAF_STRUCT
				.LinkObject = "EREMPLOYMENTACT"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDEREMPLOYMENTACT"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "WRPERSONWORK"
				.FType = SAFDataType.SAF_STRUCT
				.LinkObject = "WRPERSONWORK"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkForward
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWRPERSONWORK"
				End With
			End With
			.Add(f)
		End With
		' The base query covers every user's rows. Narrowing to one user is left to Filter or
		' Query.
		mData.Query = "SELECT * FROM EPEMPLEXP"
	End Sub
	
	Private ReadOnly Property mData_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
		Get
			' This fixed type name identifies the object to the framework.
			mData_SAFType = "EPEmplExp"
		End Get
	End Property
	
	''' <summary>
	''' From here on, each member without a comment forwards to the inner object unchanged.
	''' </summary>
	Private Function mData_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
		mData_Init = mData.Init
	End Function
	
	Private Function mData_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		Dim addNew_Result As Boolean = mData.AddNew
		
		mData_AddNew = addNew_Result
	End Function
	
	Private Function mData_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		Dim update_Result As Boolean = mData.Update
		
		mData_Update = update_Result
	End Function
	
	Private Function mData_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		mData_CancelUpdate = mData.CancelUpdate
	End Function
	
	Private Function mData_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		mData_Delete = mData.Delete
	End Function
	
	Private Function mData_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		mData_Move = mData.Move(off, start)
	End Function
	
	Private Function mData_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		mData_FirstRec = mData.FirstRec
	End Function
	
	Private Function mData_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		mData_LastRec = mData.LastRec
	End Function
	
	Private Function mData_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		mData_PrevRec = mData.PrevRec
	End Function
	
	Private Function mData_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		mData_NextRec = mData.NextRec
	End Function
	
	Private ReadOnly Property mData_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
		Get
			mData_Count = mData.Count
		End Get
	End Property
	
	Private Function mData_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		mData_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function mData_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		mData_Find = mData.Find(vFind, direction)
	End Function
	
	Private Function mData_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		mData_ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property mData_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			mData_LinkProperty = mData.LinkProperty
		End Get
	End Property
	
	Private Function mData_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		mData_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property mData_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			mData_Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Reference values other than strings are assigned as objects. A name such as "A.B" is split
	''' at its first dot and turns on SAFObjectAttributeSubPropertyAccess, then field B is written on the object held in field
	''' A, so "A.B.C" hands "B.C" to that object.
	''' </summary>
	Private Property mData_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			mData_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Objects other than strings are assigned by reference. Strings and plain values take
			' the let_Field path or the dotted sub-object path.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
					' The sub-property attribute is set on the inner object, and nothing here
					' turns it back off.
					mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
					Dim point As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
					' The part before the first dot must name a field holding an ISAFObject, or
					' the cast fails.
					Dim subObject As SAFTypeLibNET.ISAFObject = CType(mData.Field(Left(pIndex, point - 1)), SAFTypeLibNET.ISAFObject)
					subObject.Field(Mid(pIndex, point + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property
	
	Private Property mData_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			mData_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property mData_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			mData_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property mData_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
		Get
			mData_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property mData_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
		Get
			mData_BOF = mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property mData_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			mData_EOF = mData.EOF
		End Get
	End Property
	
	Private ReadOnly Property mData_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
			' An invalid result stores the inner object's error description, so the
			' ErrorDescription attribute can report it later.
			mData_IsValid = mData.IsValid
			If Not mData_IsValid Then
				mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				Exit Property
			End If
			If mData.EOF Then mData_IsValid = True
		End Get
	End Property
	
	Private Property mData_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			mData_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	''' <summary>
	''' SAFObjectAttributeIndexes puts a clustered primary key on ID and indexes on IDWRPERSON and
	''' IDWRPERSONWORK. ReadOnly and Private always report False here.
	''' </summary>
	Private Property mData_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			Select Case index
				Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
					' A new params object is built on every read, so changing it does not affect
					' later reads.
					Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(params, "Clustered") = "ID"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_EPEmplExp_IDWRPERSON", "Field_1") = "IDWRPERSON"
					ParamsValue(params, "I_EPEmplExp_IDWRPERSONWORK", "Field_1") = "IDWRPERSONWORK"
					mData_Attributes = params
				Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					mData_Attributes = mErrorDescription
				Case ISAFObjectAttributeEnum.SAF_ReadOnly
					mData_Attributes = False
				Case ISAFObjectAttributeEnum.SAF_Private
					mData_Attributes = False
				Case Else
					mData_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' This follows the same split as Field: objects are assigned directly, while strings
			' and plain values use let_Attributes.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property
	
	Private Property mData_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			mData_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	Private Property mData_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			mData_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			' Only the first assignment creates the inner object. Later assignments replace
			' mSAFConnect, but the inner object keeps the connection it was given first.
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' The inner object gets this wrapper as its parent and the connection before
				' InitFields defines the fields through it.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	Private Property mData_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			mData_Parent = mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			' The value is only stored, never passed to the inner object.
			mParent = Value
		End Set
	End Property
End Class
