Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ERPerson wraps a generic ISAFObject held in mData and adds the person field list, the checks in
''' IsValid, the unique-code check on Update and one Execute command. Every other member passes
''' straight through to mData. Because every interface member is Private and ClassInterfaceType.None
''' is set, COM clients reach this class only through ISAFObject. mData stays Nothing until
''' SAFConnect is first set, so that setter must run before any other member is used.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ProgId("ERPerson_NET.ERPerson"), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True)> _
Public Class ERPerson
	Implements ISAFObject
	
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Holds the records and does the actual work. Nearly every member here forwards to it.
	''' </summary>
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Holds the last message set by IsValid. Attributes(SAFObjectAttributeErrorDescription) returns it.
	''' </summary>
	Private mErrorDescription As String = ""
	
	
	''' <summary>
	''' Copies Code and DXCode from the linked EREmployee row onto this person. Called only from
	''' Update.
	''' </summary>
	Private Sub OnUpdate()
        Dim vRecord As ISAFObject

        ' A non-zero IDEREMPLOYEE means the person is linked to an employee. Zero skips the copy
        ' and keeps the codes already on the record.
        If Not IsDBNull(mData.Field("IDEREmployee")) AndAlso CInt(mData.Field("IDEREmployee")) Then
            ' CInt and then CStr turn the id into plain integer text before it is joined into the
            ' SQL.
            vRecord = mSAFConnect.Parent.InitObject("SELECT Code, DXCode FROM EREmployee WHERE ID=" & CStr(CInt(mData.Field("IDEREmployee"))), "", "", "", SAFRecordSetType.SAFRecordSetReadOnly)
            ' When no employee row has that id, Code and DXCode keep their current values.
            If Not vRecord.EOF Then
                ' The person's codes follow the employee's and overwrite whatever was entered on
                ' the person.
                mData.Field("code") = vRecord.Field("code")
                mData.Field("DXCode") = vRecord.Field("DXCode")
            End If
        End If
		
		vRecord = Nothing
	End Sub
	
	''' <summary>
	''' Runs the checks in order. The first failing check sets mErrorDescription and returns False.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			
			' The base object's checks run first. Its description is copied into mErrorDescription
			' because the SAFObjectAttributeErrorDescription getter below returns that field, not mData's.
			If Not mData.IsValid Then
				mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription))
				ISAFObject_IsValid = False
				Exit Property
			End If
			
			' With no current record there is nothing to check, so the remaining tests are skipped
			' and the result is valid.
			If mData.EOF Then
				ISAFObject_IsValid = True
				Exit Property
			End If
			
			' IsDBNull is tested first because CStr on DBNull.Value throws. OrElse keeps CStr from
			' ever running on a null.
			If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
				' The message is the translated field name followed by the translated "must have a
				' value" text.
				mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageCurrent, SAFLanguageEnum.SAFLanguageDefault)
				ISAFObject_IsValid = False
				Exit Property
			End If
			
			
			If CStr(mData.Field("ERecord_state")) <> "A" And CInt(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SrvAttr_PersonnelUsersCount)) < CInt(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SrvAttr_PersonnelUsersMaxCount)) Then
				mErrorDescription = mSAFConnect.Parent.Translate("Err_PersonnelUsersCount", SAFLanguageEnum.saflangBulgarian, SAFLanguageEnum.saflangEnglish)
				ISAFObject_IsValid = False
				Exit Property
			End If
			
			ISAFObject_IsValid = True
			
		End Get
	End Property
	
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			Dim fld As ISAFField
			Dim olfields As ISAFFields
			
			mSAFConnect = Value
			
			' The wrapped object is built only on the first assignment. Later assignments replace
			' mSAFConnect here but leave mData on the connection it was built with.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' Parent and SAFConnect are given to mData before InitFields runs, because
				' InitFields works on mData.Fields straight away.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
				' This extra field is added after InitFields on purpose. InitFields begins by
				' clearing mData.Fields, so a field added before it would be lost.
				olfields = mData.Execute("GetFields", Nothing, 0)
				
				fld = olfields.NewField()
				With fld
					.Name = "EREMPLOYEECATREL" '- Име на полето
					.FType = SAFDataType.saftypeObject '- Тип на полето
					.LinkObject = "EREMPLOYEECATREL" '- Име на обекта към който сочи
					.LinkAttributes = LinkAttributeEnum.LinkReverse
					' Rows here are matched on this person's IDEREMPLOYEE value, not on the
					' person's own ID.
					.LinkQuery = "IDEREMPLOYEE=<?>" '- Задължителен Query
					.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeEmbedded) = True
					.LinkProperty.Name = "IDEREMPLOYEE"
					.LinkProperty.Value = "IDEREMPLOYEE" '- Променлива /поле/ от които се взима стойността за Property-то
				End With
				olfields.Add(fld)
				fld = Nothing
				olfields = Nothing
				
			End If
		End Set
	End Property
	
    ''' <summary>
    ''' Runs the MakeReport command of an EPEmplExp object with the caller's params. COM callers
    ''' reach it through Execute("CalculateEmplExp").
    ''' </summary>
    Public Function CalculateEmplExp(ByRef pParams As ISAFParams) As Object
        Dim rs As SAFTypeLibNET.ISAFObject

        Dim vRet As Object = Nothing

        ' The condition 0=1 is never true, so the object opens without loading any rows before
        ' MakeReport runs.
        rs = mSAFConnect.Parent.InitObject("EPEmplExp", "", "0=1", "", SAFRecordSetType.SAFRecordSetForwardOnly)

        rs.Execute("MakeReport", pParams, 0)

        rs = Nothing

        Return vRet
    End Function

    ''' <summary>
    ''' Runs a named command. Only CalculateEmplExp is handled here and every other name goes to
    ''' mData. Under Option Compare Text the name is matched without regard to case.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a caller that passed Nothing gets back the params object created
        ' here.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is stored only when the caller passed no params and pID is non-zero. A caller's
            ' own params never get the ID added.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "CalculateEmplExp" : ISAFObject_Execute = CalculateEmplExp(params)
            Case Else
                ' mData always receives 0 as pID. The id, when there is one, travels only inside
                ' params.
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function


    ''' <summary>
    ''' Rebuilds mData's field list and sets the storage query and the load query. Plain columns
    ''' come first, then the id columns, then the object links. Each link reads its id from one of
    ''' the columns above through LinkProperty.Value.
    ''' </summary>
    Private Sub InitFields()
		
		
		Dim fld As ISAFField
		Dim olfields As ISAFFields
		
		
		
		
		
		olfields = mData.Fields
		' Clear comes first, so a second call replaces the list instead of adding duplicates.
		olfields.Clear()
		
		fld = olfields.NewField()
		With fld
			.Name = "ID" '- Име на полето
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeAutoIncrement) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			' ID is the primary key, which matches "Primary" = "ID" in SAFObjectAttributeIndexes.
			.IndexType = IndexTypeEnum.IndexPrimary '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "SYS_FLAGS" '- Име на полето
			.FType = SAFDataType.saftypeInteger '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "RECORD_STATE" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 1 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ACCOUNTOWNER" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ACCOUNTOWNER2" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ACCOUNTOWNER3" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "BANKACCNO" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 35 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "BANKACCNO2" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 35 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "BANKACCNO3" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 35 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "CDOCDATE" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "CODE" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
			' CODE is unique and, through IsValid, required. OnUpdate may replace it with the
			' linked employee's code.
			.IndexType = IndexTypeEnum.IndexUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "COUNTRYCODE" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 3 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "COUNTSOCIALSPAYMENT" '- Име на полето 
			.FType = SAFDataType.saftypeBoolean '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "DATEBIRTH" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "DESCRIPTION" '- Име на полето 
			.FType = SAFDataType.saftypeMemo1 '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "DXCODE" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
			' DXCODE is unique. IsValid checks only Code, not DXCODE.
			.IndexType = IndexTypeEnum.IndexUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "E_MAIL" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EMAILEDTS" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EMPLFREEZEDATE" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EMPLREGCODE" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			' IsValid reads this field as "ERecord_state".
			.Name = "ERECORD_STATE" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 1 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EXPERIENCED" '- Име на полето 
			.FType = SAFDataType.saftypeInteger '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EXPERIENCEEND" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EXPERIENCEM" '- Име на полето 
			.FType = SAFDataType.saftypeInteger '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EXPERIENCEY" '- Име на полето 
			.FType = SAFDataType.saftypeInteger '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EXPORTCODE" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "FILELINK" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 255 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ICDATEEXPIRY" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ICDATEISSUE" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ICISSUEDBY" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ICNAME" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ICNUMBER" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ISFIRED" '- Име на полето 
			.FType = SAFDataType.saftypeBoolean '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ISRESIDENT" '- Име на полето
			.FType = SAFDataType.saftypeBoolean '- Тип на полето
			' Boolean defaults are given as the text "TRUE". Of the boolean fields, only
			' ISRESIDENT, ISTAXFREEINCOME and LABOURCONTRACT get a default.
			.DefaultValue = "TRUE" '- Дефаулт стойност
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ISTAXFREEINCOME" '- Име на полето
			.FType = SAFDataType.saftypeBoolean '- Тип на полето
			.DefaultValue = "TRUE" '- Дефаулт стойност
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "JOBCODE" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "LABOURCONTRACT" '- Име на полето
			.FType = SAFDataType.saftypeBoolean '- Тип на полето
			.DefaultValue = "TRUE" '- Дефаулт стойност
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "NOPAYOUT" '- Име на полето 
			.FType = SAFDataType.saftypeBoolean '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "PAIDLEAVEWITHWAGES" '- Име на полето 
			.FType = SAFDataType.saftypeBoolean '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "RESIDENCEPERMITCNTR" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 3 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "RESIDENCEPERMITDATE" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "SEX" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 1 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "TARIFF" '- Име на полето 
			.FType = SAFDataType.saftypeCurrency '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "TARIFFTYPE" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 1 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "TRIALPERIODEND" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "TS" '- Име на полето
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "UNIONNAME" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "UNIONREGNO" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "VACATIONBEGIN" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKBEGINDATE" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKBEGINFILE" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 255 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKBEGININFO" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKDAYHOURS" '- Име на полето 
			.FType = SAFDataType.saftypeDouble '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKDAYS" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKENDDATE" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKENDFILE" '- Име на полето 
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 255 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKENDINFO" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKLOAD" '- Име на полето 
			.FType = SAFDataType.saftypePercent '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKPERMITDATE" '- Име на полето 
			.FType = SAFDataType.saftypeDate '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WORKTIMETYPE" '- Име на полето
			.FType = SAFDataType.saftypegString '- Тип на полето
			.Size = 127 '- Размер
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRequired) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUserData) = True '- Заключено поле
		End With
		olfields.Add(fld)
		
		' OnUpdate treats a null or 0 here as no linked employee.
		fld = olfields.NewField()
		With fld
			.Name = "IDEREMPLOYEE" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDWRJOB" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDERPOSITION" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDERDIVISION" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDWREDUCATION" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDSAFFILE" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDWORKER" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGAREGISTER1" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGAREGISTER2" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGAREGISTER3" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGAREGISTER4" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGAREGISTER5" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGBREGISTER1" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGBREGISTER2" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGBREGISTER3" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGBREGISTER4" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGBREGISTER5" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDDRSTORE" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGRDEPARTMENT" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGRPROJECT" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDEXPENSEACCOUNT" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGRCOMPANY" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGRBANK" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGRBANK2" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDGRBANK3" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDWRSCHEDULE" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDEREMPLOYMENTACT" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDEREMPLFREEZE" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
			.IndexType = IndexTypeEnum.IndexNonUnique '-Индекс 0-няма,1-уникален,2-клъстер,3-уникален и клъстер
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDWRPAYHOLDBACK" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDWRPAYHOLDBACK2" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "IDWRPAYHOLDBACK3" '- Име на полето 
			.FType = SAFDataType.saftypeLong '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeForeignKey) = True '- Може да бъде NULL
		End With
		olfields.Add(fld)
		
		' Looks up the EREMPLOYEE row whose ID equals IDEREMPLOYEE. This is the only field here
		' with linkFindOrInsert.
		fld = olfields.NewField()
		With fld
			.Name = "EREMPLOYEE" '- Име на полето 
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "EREMPLOYEE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkFindOrInsert '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLOYEE" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRJOB" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRJOB" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRJOB" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' ERJOB and WRJOB both take their id from IDWRJOB, so changing that column moves both
		' links.
		fld = olfields.NewField()
		With fld
			.Name = "ERJOB" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERJOB" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRJOB" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPOSITION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERPOSITION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDERPOSITION" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			' The rows on the other side hold this person's ID in IDWRPERSON. This is the reverse
			' of the ID=<?> links above, where this record holds the other row's id.
			.Name = "WRPERSONWORK" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONWORK" '- Име на обекта към който сочи
			' Joining flags with + gives the same result as Or only while the two enum values
			' share no bits.
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERDIVISION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERDIVISION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDERDIVISION" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' WRDIVISION and ERDIVISION both read IDERDIVISION.
		fld = olfields.NewField()
		With fld
			.Name = "WRDIVISION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "WRDIVISION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDERDIVISION" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONDEPENDENT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONDEPENDENT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONSANCTION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERPERSONSANCTION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONLANGUAGE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERPERSONLANGUAGE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONACTIVITY" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERPERSONACTIVITY" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONDOCUMENT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERPERSONDOCUMENT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONTRAINING" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERPERSONTRAINING" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONSUPPLIES" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "ERPERSONSUPPLIES" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONEDUCATION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONEDUCATION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WREDUCATION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WREDUCATION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWREDUCATION" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "SAFFILE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "SAFFILE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFFILE" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONVBALANCE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONVBALANCE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONVACATION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONVACATION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONDISABILITY" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONDISABILITY" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' WDOCUMENTROW, WRSCHEDULEPERSON and WRSCHEDULEREC are the reverse links keyed on this
		' person's ID.
		fld = olfields.NewField()
		With fld
			.Name = "WDOCUMENTROW" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WDOCUMENTROW" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkReverse '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' WORKER is a second link to EREMPLOYEE, keyed by IDWORKER and separate from the
		' EREMPLOYEE field keyed by IDEREMPLOYEE.
		fld = olfields.NewField()
		With fld
			.Name = "WORKER" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "EREMPLOYEE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWORKER" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONTIMESHEET" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONTIMESHEET" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONHOLDBACK" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONHOLDBACK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONACCOUNT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONACCOUNT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GAREGISTER1" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GAREGISTER1" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER1" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GAREGISTER2" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GAREGISTER2" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER2" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GAREGISTER3" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GAREGISTER3" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER3" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GAREGISTER4" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GAREGISTER4" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER4" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GAREGISTER5" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GAREGISTER5" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER5" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GBREGISTER1" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GBREGISTER1" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER1" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GBREGISTER2" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GBREGISTER2" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER2" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GBREGISTER3" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GBREGISTER3" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER3" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GBREGISTER4" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GBREGISTER4" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER4" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GBREGISTER5" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GBREGISTER5" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER5" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "DRSTORE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "DRSTORE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDDRSTORE" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GRDEPARTMENT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GRDEPARTMENT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRDEPARTMENT" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GRPROJECT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GRPROJECT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRPROJECT" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' The field is named EXPENSEACCOUNT but links to the BRACCOUNT object.
		fld = olfields.NewField()
		With fld
			.Name = "EXPENSEACCOUNT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "BRACCOUNT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEXPENSEACCOUNT" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GRCOMPANY" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GRCOMPANY" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GRBANK" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GRBANK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRBANK" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' GRBANK2 and GRBANK3 point at the same GRBANK object as GRBANK, each through its own id
		' column.
		fld = olfields.NewField()
		With fld
			.Name = "GRBANK2" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GRBANK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRBANK2" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "GRBANK3" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "GRBANK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRBANK3" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRSCHEDULE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRSCHEDULE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRSCHEDULE" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONAUTO" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONAUTO" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRSCHEDULEPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRSCHEDULEPERSON" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkReverse '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRSCHEDULEREC" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRSCHEDULEREC" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkReverse '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EREMPLOYMENTACT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "EREMPLOYMENTACT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLOYMENTACT" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "EREMPLFREEZE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "EREMPLFREEZE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLFREEZE" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' WRPOSITION and ERPOSITION both read IDERPOSITION.
		fld = olfields.NewField()
		With fld
			.Name = "WRPOSITION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "WRPOSITION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDERPOSITION" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' WREMPLFREEZE and EREMPLFREEZE both read IDEREMPLFREEZE.
		fld = olfields.NewField()
		With fld
			.Name = "WREMPLFREEZE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "WREMPLFREEZE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLFREEZE" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' WREMPLOYMENTACT and EREMPLOYMENTACT both read IDEREMPLOYMENTACT.
		fld = olfields.NewField()
		With fld
			.Name = "WREMPLOYMENTACT" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "WREMPLOYMENTACT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLOYMENTACT" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPAYHOLDBACK" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPAYHOLDBACK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPAYHOLDBACK" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' WRPAYHOLDBACK2 and WRPAYHOLDBACK3 point at the same WRPAYHOLDBACK object, each through
		' its own id column.
		fld = olfields.NewField()
		With fld
			.Name = "WRPAYHOLDBACK2" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPAYHOLDBACK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPAYHOLDBACK2" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPAYHOLDBACK3" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPAYHOLDBACK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.LinkForward '- Аттрибут на линка
			.LinkQuery = "ID=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPAYHOLDBACK3" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONINFEDUCATION" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONINFEDUCATION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONHOLDBACKRATE" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.LinkObject = "WRPERSONHOLDBACKRATE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		' The _WRPERSON fields repeat links to objects above with SAFFieldAttributeRetrieveOnly set. Here
		' WRPERSONWORK uses linkMultiField2, where the earlier WRPERSONWORK field uses
		' linkMultiField.
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONWORK_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "WRPERSONWORK" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONDEPENDENT_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "WRPERSONDEPENDENT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONSANCTION_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONSANCTION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONLANGUAGE_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONLANGUAGE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONACTIVITY_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONACTIVITY" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONDOCUMENT_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONDOCUMENT" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			' ERPERSONDISABILITY, ERPERSONVACATION and ERPERSONVBALANCE appear only in these
			' _WRPERSON fields. The earlier fields for disability, vacation and balance point at
			' the WR objects.
			.Name = "ERPERSONDISABILITY_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONDISABILITY" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONVACATION_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONVACATION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONVBALANCE_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONVBALANCE" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "WRPERSONEDUCATION_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "WRPERSONEDUCATION" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONTRAINING_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONTRAINING" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		fld = olfields.NewField()
		With fld
			.Name = "ERPERSONSUPPLIES_WRPERSON" '- Име на полето
			.FType = SAFDataType.saftypeObject '- Тип на полето
			.Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeRetrieveOnly) = True
			.LinkObject = "ERPERSONSUPPLIES" '- Име на обекта към който сочи
			.LinkAttributes = LinkAttributeEnum.linkIndependent + LinkAttributeEnum.linkMultiField2 '- Аттрибут на линка
			.LinkQuery = "IDWRPERSON=<?>" '- Задължителен Query
			With .LinkProperty
				.Name = "IDWRPERSON"
				.Value = "ID" '- Променлива /поле/ от които се взима стойността за Property-то
			End With
		End With
		olfields.Add(fld)
		
		mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeStorageQuery) = "SELECT * FROM WRPerson"
		mData.Query = "SELECT * FROM ERPERSON"
	End Sub

	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			' The same text appears as the ERPerson part of the index names in SAFObjectAttributeIndexes.
			ISAFObject_SAFType = "ERPerson"
		End Get
	End Property
	
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Dim vRet As Boolean
		vRet = mData.AddNew()
		Return vRet
	End Function
	
	''' <summary>
	''' Saves the current record only when no unique field clashes.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim vRet As Boolean


        ' OnUpdate runs before the unique check, so the codes that get checked and saved are the
        ' ones copied from the linked employee.
        OnUpdate()

        Dim vRs As String

        ' A non-empty result is the conflict text and "" means no clash. CODE and DXCODE are the
        ' two fields this class declares unique.
        vRs = SAFServFunctions.CheckUniqueFields(mData)
        If vRs <> "" Then
            ' On a clash the pending edit is cancelled and mData.Update never runs, so nothing is
            ' written. The text is left in mData's error description.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValid) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = vRs
            Return False
        End If
        vRet = mData.Update()

        Return vRet
    End Function
	
	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function
	
	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete()
	End Function
	
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function
	
	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec()
	End Function
	
	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec()
	End Function
	
	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec()
	End Function
	
	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec()
	End Function
	
	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property
	
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function
	
	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property
	
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
            Return mData.Fields
        End Get
    End Property
	
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Object references go through the Field set path. IsReference is also true for
			' strings, so strings are excluded here and take the let_Field path with other plain
			' values.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				' Sub-property access is switched on before the linked object is read, and it
				' stays on afterwards.
				mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSubPropertyAccess, True)
				Dim i As Integer
				Dim mySAF As SAFTypeLibNET.ISAFObject
				i = InStr(1, pIndex, ".", CompareMethod.Binary)
				' The part before the dot must name an object field such as ERJOB. Any other value
				' cannot be cast to ISAFObject and throws.
				mySAF = mData.Field(Left(pIndex, i - 1))
				mySAF.Field(Mid(pIndex, i + 1)) = Value
			Else
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property
	
	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			Return mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			Return mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
            Return mData.EOF
        End Get
    End Property
	
	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
	
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
            Dim vFindFields As ISAFParams
            Dim vIndex(,) As Object
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    ' Index definitions: ID is clustered and primary, CODE and
                    ' DXCODE are unique, and there are nine plain indexes. The nine I_ entries are
                    ' exactly the fields given IndexNonUnique in InitFields, and the two U_ entries are
                    ' the IndexUnique ones, so change both places together.
                    vFindFields = mSAFConnect.Parent.newISAFParams
                    ParamsValue(vFindFields, "Clustered") = "ID"
                    ParamsValue(vFindFields, "Primary") = "ID"
                    ParamsValue(vFindFields, "U_ERPerson_CODE", "Unique") = True
                    ParamsValue(vFindFields, "U_ERPerson_CODE", "Field_1") = "CODE"
                    ParamsValue(vFindFields, "U_ERPerson_DXCODE", "Unique") = True
                    ParamsValue(vFindFields, "U_ERPerson_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(vFindFields, "I_ERPerson_IDEREMPLOYEE", "Field_1") = "IDEREMPLOYEE"
                    ParamsValue(vFindFields, "I_ERPerson_IDERDIVISION", "Field_1") = "IDERDIVISION"
                    ParamsValue(vFindFields, "I_ERPerson_IDWORKER", "Field_1") = "IDWORKER"
                    ParamsValue(vFindFields, "I_ERPerson_IDDRSTORE", "Field_1") = "IDDRSTORE"
                    ParamsValue(vFindFields, "I_ERPerson_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    ParamsValue(vFindFields, "I_ERPerson_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
                    ParamsValue(vFindFields, "I_ERPerson_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
                    ParamsValue(vFindFields, "I_ERPerson_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(vFindFields, "I_ERPerson_IDEREMPLFREEZE", "Field_1") = "IDEREMPLFREEZE"
                    ISAFObject_Attributes = vFindFields
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildren
                ' VB bounds are inclusive, so this is 45 rows of 3 columns. Each row holds an
                ' object name, the column in that object that stores this person's ID, and a flag.
                ' Adding a row means raising 44, or the new assignment throws. The list also names
                ' objects that have no link field in InitFields, such as WDocument and the WP
                ' rows.
                ReDim vIndex(44, 2)
                vIndex(0, 0) = "WRPersonWork"
                vIndex(0, 1) = "IDWRPERSON"
                vIndex(0, 2) = False
                vIndex(1, 0) = "WRPersonDependent"
                vIndex(1, 1) = "IDWRPERSON"
                vIndex(1, 2) = False
                vIndex(2, 0) = "ERPersonSanction"
                vIndex(2, 1) = "IDWRPERSON"
                vIndex(2, 2) = False
                vIndex(3, 0) = "ERPersonLanguage"
                vIndex(3, 1) = "IDWRPERSON"
                vIndex(3, 2) = False
                vIndex(4, 0) = "ERPersonActivity"
                vIndex(4, 1) = "IDWRPERSON"
                vIndex(4, 2) = False
                vIndex(5, 0) = "ERPersonDocument"
                vIndex(5, 1) = "IDWRPERSON"
                vIndex(5, 2) = False
                vIndex(6, 0) = "ERPersonTraining"
                vIndex(6, 1) = "IDWRPERSON"
                vIndex(6, 2) = False
                vIndex(7, 0) = "ERPersonSupplies"
                vIndex(7, 1) = "IDWRPERSON"
                vIndex(7, 2) = False
                vIndex(8, 0) = "WRPersonEducation"
                vIndex(8, 1) = "IDWRPERSON"
                vIndex(8, 2) = False
                vIndex(9, 0) = "EPPersonVacation"
                vIndex(9, 1) = "IDWRPERSON"
                vIndex(9, 2) = False
                vIndex(10, 0) = "EPPersonRow"
                vIndex(10, 1) = "IDWRPERSON"
                vIndex(10, 2) = False
                vIndex(11, 0) = "EPPersonVYear"
                vIndex(11, 1) = "IDWRPERSON"
                vIndex(11, 2) = False
                vIndex(12, 0) = "WRPersonVBalance"
                vIndex(12, 1) = "IDWRPERSON"
                vIndex(12, 2) = False
                vIndex(13, 0) = "WRPersonVacation"
                vIndex(13, 1) = "IDWRPERSON"
                vIndex(13, 2) = False
                vIndex(14, 0) = "WRPersonDisability"
                vIndex(14, 1) = "IDWRPERSON"
                vIndex(14, 2) = False
                vIndex(15, 0) = "WDocumentRow"
                vIndex(15, 1) = "IDWRPERSON"
                ' The flag is True only for WDocumentRow, WDocument, WRSchedulePerson and
                ' WRScheduleRec. Three of these are the LinkReverse fields in InitFields.
                vIndex(15, 2) = True
                vIndex(16, 0) = "WRPersonTimeSheet"
                vIndex(16, 1) = "IDWRPERSON"
                vIndex(16, 2) = False
                vIndex(17, 0) = "WRPersonHoldback"
                vIndex(17, 1) = "IDWRPERSON"
                vIndex(17, 2) = False
                vIndex(18, 0) = "WRPersonAccount"
                vIndex(18, 1) = "IDWRPERSON"
                vIndex(18, 2) = False
                vIndex(19, 0) = "WDocument"
                vIndex(19, 1) = "IDWRPERSON"
                vIndex(19, 2) = True
                vIndex(20, 0) = "WQReportRow"
                vIndex(20, 1) = "IDWRPERSON"
                vIndex(20, 2) = False
                vIndex(21, 0) = "WPStatmAmount"
                vIndex(21, 1) = "IDWRPERSON"
                vIndex(21, 2) = False
                vIndex(22, 0) = "WPStatementRow"
                vIndex(22, 1) = "IDWRPERSON"
                vIndex(22, 2) = False
                vIndex(23, 0) = "WRPersonAuto"
                vIndex(23, 1) = "IDWRPERSON"
                vIndex(23, 2) = False
                vIndex(24, 0) = "WPINF14Row"
                vIndex(24, 1) = "IDWRPERSON"
                vIndex(24, 2) = False
                vIndex(25, 0) = "WPPayoutRow"
                vIndex(25, 1) = "IDWRPERSON"
                vIndex(25, 2) = False
                vIndex(26, 0) = "WPPayrollTaxRow"
                vIndex(26, 1) = "IDWRPERSON"
                vIndex(26, 2) = False
                vIndex(27, 0) = "WPTaxReturnRow"
                vIndex(27, 1) = "IDWRPERSON"
                vIndex(27, 2) = False
                vIndex(28, 0) = "WPTaxRetINF1Row_09"
                vIndex(28, 1) = "IDWRPERSON"
                vIndex(28, 2) = False
                vIndex(29, 0) = "WPTaxReturnINF1"
                vIndex(29, 1) = "IDWRPERSON"
                vIndex(29, 2) = False
                vIndex(30, 0) = "WPVacationYear"
                vIndex(30, 1) = "IDWRPERSON"
                vIndex(30, 2) = False
                vIndex(31, 0) = "WPVacationMonth"
                vIndex(31, 1) = "IDWRPERSON"
                vIndex(31, 2) = False
                vIndex(32, 0) = "WPVacationRow"
                vIndex(32, 1) = "IDWRPERSON"
                vIndex(32, 2) = False
                vIndex(33, 0) = "WPVacationAmount"
                vIndex(33, 1) = "IDWRPERSON"
                vIndex(33, 2) = False
                vIndex(34, 0) = "WRSchedulePerson"
                vIndex(34, 1) = "IDWRPERSON"
                vIndex(34, 2) = True
                vIndex(35, 0) = "WRScheduleRec"
                vIndex(35, 1) = "IDWRPERSON"
                vIndex(35, 2) = True
                vIndex(36, 0) = "EPEmplExp"
                vIndex(36, 1) = "IDWRPERSON"
                vIndex(36, 2) = False
                vIndex(37, 0) = "WPTSDL1_15"
                vIndex(37, 1) = "IDWRPERSON"
                vIndex(37, 2) = False
                vIndex(38, 0) = "WPTSDL2_15"
                vIndex(38, 1) = "IDWRPERSON"
                vIndex(38, 2) = False
                vIndex(39, 0) = "WPReportRow"
                vIndex(39, 1) = "IDWRPERSON"
                vIndex(39, 2) = False
                vIndex(40, 0) = "WRPersonINFEducation"
                vIndex(40, 1) = "IDWRPERSON"
                vIndex(40, 2) = False
                vIndex(41, 0) = "WPINF14Education"
                vIndex(41, 1) = "IDWRPERSON"
                vIndex(41, 2) = False
                vIndex(42, 0) = "WPTSDL1B_15"
                vIndex(42, 1) = "IDWRPERSON"
                vIndex(42, 2) = False
                vIndex(43, 0) = "WPTSDL2B_15"
                vIndex(43, 1) = "IDWRPERSON"
                vIndex(43, 2) = False
                vIndex(44, 0) = "WRPersonHoldbackRate"
                vIndex(44, 1) = "IDWRPERSON"
                vIndex(44, 2) = False
                ISAFObject_Attributes = vIndex
                Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
                    ' Returns the text kept by IsValid, not mData's own description.
                    ISAFObject_Attributes = mErrorDescription
                ' ForeignKeyAutoDelete and AutoTranslate are answered False here whatever mData
                ' holds, and SAFObjectAttributeClassID is answered with a fixed value.
                Case ISAFObjectAttributeEnum.saObjAttrForeignKeyAutoDelete
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saObjAttrAutoTranslate
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeClassID
                    ISAFObject_Attributes = 3089
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same split between references and plain values as the Field setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
	
	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	''' <summary>
	''' mData.Parent is set to this wrapper once, in SAFConnect. This property only keeps the
	''' wrapper's own parent and never passes it down.
	''' </summary>
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
