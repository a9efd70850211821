' Stand-in for the host framework: its type library's enums. Every enum member that the personnel classes use,
' with the values of ../shared/enums.md; each role has one name, except where use does not show the meaning and in
' the messages of the user-count licence checks, which keep theirs.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum ISAFObjectAttributeEnum
        AllowAddNew = 3
        eAudit = 3
        EOF_OR_BOF = 3
        giSAFObjectAttribIsFromTable = 3
        HAS_DEFAULT_VALUES = 3
        isTransient = 3
        Modified = 3
        OBJATTR_FILLINHERITANCE = 3
        OBJECT_ATTR_MOVECONTENT = 3
        propAudit = 3
        SAF_ATTR_ADD_MODE = 3
        SAF_ReadOnly = 3
        safAtHasInvalids = 3
        SAFAttrAutoIncrement = 3
        SAFCalculated = 3
        SAFIsChild = 3
        safNulls = 3
        SAFObjAttr_SupportCompare = 3
        safObjAttributesIndividual = 3
        SAFObjectAttributeDBType = 3
        SAFObjectAttributeLazyFields = 3
        SAFObjectReadOnly = 3
        SAFSelectable = 3
        saLocalQuery = 3
        saObjAllowZoom = 3
        saObjAttrForeignKeyAutoDelete = 3
        saObjAttrNoCreate = 3
        sattrDeletable = 3
        sbjIsREADONLY = 3
        sfUseBilled = 3
        AllowUpdate = 6
        BOF_TO_EOF = 6
        eDelete = 6
        giSAFObjectAttribIsLinkOptimized = 6
        isUseFieldsCollection = 6
        multiline = 6
        OBJATTR_MODIFIED = 6
        OBJECT_ATTR_MOVEDIRECTORY = 6
        propOnlyNewFields = 6
        SAF_ATTR_UPD_MODE = 6
        SAF_Private = 6
        SAFAttrCalculated = 6
        safAtWantsUndo = 6
        SAFDeletable = 6
        SAFIsHidden = 6
        SAFObjAttr_VirtualClass = 6
        safObjAttributesActiveInfo = 6
        SAFObjectAttributeAggregate = 6
        SAFObjectAttributeIsEnabled = 6
        SAFObjectForeign = 6
        SAFStoreColumnWidth = 6
        safUndeletable = 6
        saObjAttrAutoTranslate = 6
        saObjAttrNoDelete = 6
        saObjHasAttachment = 6
        sattrUndeletable = 6
        saUseCursor = 6
        sbjInTransaction = 6
        sfUseCode = 6
        SYS_CONFIDENTIAL = 6
        SAFObjectAttributeSubPropertyAccess = 7
        SAFObjectAttributeStorageQuery = 21
        SAFObjectAttributeClassID = 28
        SAFObjectAttributeErrorDescription = 37
        SAFObjectAttributeChildren = 39
        SAFObjectAttributeIndexes = 55
        SAFObjectAttributeValid = 100
    End Enum

    Public Enum ISAFConnectAttributeEnum
        SAFTempTable = 100
    End Enum

    Public Enum SAFServerAttributeEnum
        SAFServer_Attributes = 100
        SrvAttr_PersonnelUsersCount = 100
        UsersCount = 100
        PersonnelUsersCount = 101
        SAFServer_Attributes_Max = 101
        SrvAttr_PersonnelUsersMaxCount = 101
    End Enum

    Public Enum SAFDataType
        giSAFDataBoolean = 1
        SAFBoolean = 1
        saftBoolean = 1
        saftypeBoolean = 1
        sfBoolean = 1
        varBoolean = 1
        dtInteger = 3
        SAF_I2 = 3
        SAFDataTypeInteger = 3
        SAFField_INTEGER = 3
        SAFInt2Type = 3
        SAFIntegerDT = 3
        SAFSmallInt = 3
        SAFSMALLINTEGER = 3
        saftypeInteger = 3
        sfShort = 3
        ATPostgreLong = 4
        DB_INTEGER = 4
        dtInt4 = 4
        dtLong = 4
        giSAFDataInteger = 4
        [Integer] = 4
        sadInteger = 4
        SAF_I4 = 4
        saf_int = 4
        SAF_TYPE_INTEGER = 4
        SAFDataType_Int = 4
        SAFDataTypeLong = 4
        safDTInteger = 4
        SAFField_LONG = 4
        SAFInt4Type = 4
        SAFInteger = 4
        SAFLongDT = 4
        SAFLongInt = 4
        SAFLONGINTEGER = 4
        saftInteger = 4
        saftypeLong = 4
        saInt = 4
        saInteger = 4
        saLong = 4
        sdtInteger = 4
        sfInt = 4
        sfInteger = 4
        varInteger = 4
        ATDateTime = 8
        [Date] = 8
        DB_DATETIME = 8
        dtDate = 8
        dtTimestamp = 8
        giSAFDataDate = 8
        saDate = 8
        saDateTime = 8
        sadDateTime = 8
        SAF_DATE = 8
        SAF_TYPE_TIME = 8
        SAFDataType_DateTime = 8
        SAFDate = 8
        SAFDateDT = 8
        SAFDATETIME = 8
        SAFDateType = 8
        safDTDatetime = 8
        SAFField_DATE = 8
        saftDate = 8
        saftypeDate = 8
        sdtDate = 8
        sfDate = 8
        sfDateTime = 8
        varDate = 8
        ATVarChar = 10
        DB_STRING = 10
        dtChar = 10
        dtString = 10
        giSAFDataString = 10
        sadVarChar = 10
        SAF_CHAR = 10
        SAF_TYPE_STRING = 10
        SAFCHARACTER = 10
        SAFDataType_String = 10
        SAFDataTypeString = 10
        safDTChar = 10
        SAFField_STRING = 10
        safString = 10
        SAFStringType = 10
        SAFText = 10
        saftString = 10
        saftypegString = 10
        saString = 10
        saVarchar = 10
        sdtString = 10
        sfString = 10
        sfStrings = 10
        varString = 10
        ATDecimal = 20
        dtDecimal = 20
        giSAFDataExt = 20
        SAF_TYPE_DOUBLE = 20
        SAFDecimal = 20
        saFloat = 20
        SAFSingle = 20
        saftypePercent = 20
        saNumeric = 20
        sdtDouble = 20
        varDouble = 20
        ATLongVarChar = 100
        DB_MEMO = 100
        sadMemo = 100
        SAFLongText = 100
        SAFMemo = 100
        saftypeMemo1 = 100
        saMemo = 100
        sdtMemo = 100
        varMemo = 100
        giSAFDataDouble = 101
        saf_double = 101
        saftypeDouble = 101
        sfDouble = 101
        ATCurrency = 102
        saftypeCurrency = 102
        sfCurrency = 102
        varCurrency = 102
        ATLink = 1000
        DB_OBJECT = 1000
        dtLink = 1000
        giSAFDataObject = 1000
        [Object] = 1000
        sadObject = 1000
        SAF_STRUCT = 1000
        SAF_TYPE_OBJECT = 1000
        SAFDataType_Object = 1000
        safDTObject = 1000
        SAFExtObject = 1000
        SAFLinkedObject = 1000
        SAFLinkObject = 1000
        SAFObjectDT = 1000
        SAFObjectType = 1000
        saftypeObject = 1000
        saLink = 1000
        saLinkObject = 1000
        sdtByRef = 1000
        sfLink = 1000
        varObject = 1000
    End Enum

    Public Enum ISAFFieldAttributeEnum
        SAFFieldAttributeRequired = 1
        SAFFieldAttributeAutoIncrement = 2
        SAFFieldAttributeSystem = 3
        SAFFieldAttributeForeignKey = 4
        SAFFieldAttributeUserData = 5
        SAFFieldAttributeRetrieveOnly = 21
        SAFFieldAttributeEmbedded = 100
    End Enum

    Public Enum IndexTypeEnum
        IndexNonUnique = 1
        IndexPrimary = 2
        IndexUnique = 100
    End Enum

    Public Enum LinkAttributeEnum
        LinkAttr_OneWay = 2
        linkMultiField = 4
        linkMultiField2 = 8
        LinkCascadeDelete = 32
        LinkReverse = 8192
        linkIndependent = 8208
        LinkForward = 16384
        linkFindOrInsert = 16385
    End Enum

    Public Enum SAFLanguageEnum
        SAFLanguageDefault = 1
        SAFLanguage_English = 1
        saflangEnglish = 1
        SAFLanguageName = 1
        SAFLanguageCurrent = 2
        saflangBulgarian = 2
        SAFLanguage_Russian = 2
        SAFLanguageDescription = 2
    End Enum

    Public Enum SAFFindDirectionEnum
        SAFFindForward = 0
    End Enum

    Public Enum SAFRecordSetType
        SAFRecordSetReadOnly = 1
        SAFRecordSetDefault = 100
        SAFRecordSetForwardOnly = 101
        SAFRecordSetDynaset = 102
    End Enum

    Public Enum LogActionEnum
        LogActionUpdate = 100
    End Enum

    Public Enum LogActivityEnum
        LogActivityAggregate = 4
    End Enum

    Public Enum SQLExecuteEnum
        CacheRefresh = 1
        SAFSQL_Execute_None = 1
        sqlNoWaitCursor = 1
        Cascade = 4
        SAFSQL_Execute_Default = 5
    End Enum

    Public Enum SAFMsgBoxStyle
        SAFMsgBoxTypeOk = 0
        SAFMsgBoxIconExclamation = 48
    End Enum

    Public Enum enuSAFNotifies
        SAFNotify_Caption = 100
        SAFNotify_Step = 101
        SAFNotify_Exit = 102
    End Enum

End Namespace
