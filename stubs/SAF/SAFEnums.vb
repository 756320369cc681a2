' Stand-in of the host framework: the enums of its type library, with every member name that src/
' uses. Where behaviour depends on a value, all the names of one thing share one value.

Namespace SAFTypeLibNET

    Public Enum ISAFObjectAttributeEnum
        ' index list (params)
        saIndexes = 55
        ' dependents: rows {object, column, check-flag}
        saLinkedBOs = 39
        saErrorDescription = 1
        ' transaction mode, returned False
        saDoBeginTrans = 2
        saIsTemplate = 3
        ' class number
        saObjectClass = 4
        ' buffered update (set False on a rejected save)
        saBufferUpdate = 5
        ' update linked objects too (set True before a dotted Field set)
        saQueryUpdate = 6
        ' current row is new
        saIsNewRecord = 7
    End Enum

    Public Enum SAFDataType
        ' text
        SAFChar = 1
        SAFMemo = 1
        ' whole number
        SAFInteger = 2
        SAFLong = 2
        SAFBigInt = 2
        ' decimal
        SAFDouble = 3
        SAFCurrency = 3
        ' yes/no
        SAFBoolean = 4
        ' date
        SAFDateTime = 5
        ' link to another object
        SAFObject = 6
    End Enum

    Public Enum ISAFFieldAttributeEnum
        ATT_INDEX = 1
        ATT_MUSTENTER = 2
        ATT_MUSTSPECIFY = 3
        ATT_NULLABLE = 4
        ATT_UNIQUE = 5
        ISAFField_ForeignKey = 6
        ISAFField_Key = 7
        ISAFField_Optional = 8
        ISAFField_Searchable = 9
        ISAFField_Unique = 10
        ISAFFieldAttributeCached = 11
        ISAFFieldAttributeIndex = 12
        ISAFFieldAttributeUnique = 13
        ISAFFieldAttributeUTF8 = 14
        ISAFFieldAttributeVirtual = 15
        KEY = 16
        NOT_COMPARABLE = 17
        NOT_NULL = 18
        READ_ONLY = 19
        RELATION = 20
        SAF_FA_COMMONREADONLY = 21
        SAF_FA_DEFAULT = 22
        SAF_FA_LOCALIZEDREQUEST = 23
        SAF_FA_MANDATORY = 24
        SAF_FA_PRIMARYKEY = 25
        SAFAttrForeignKey = 26
        SAFAttrIndexed = 27
        SAFAttrNotNull = 28
        SAFAttrPopulated = 29
        SAFAttrUnique = 30
        SAFAutoValue = 31
        SAFCanBeNull = 32
        saFDAutoUpdate = 33
        saFDBlankValue = 34
        saFDNotNull = 35
        saFDParentID = 36
        saFDSystemField = 37
        SAFHasProperty = 38
        SAFHidden = 39
        SAFIsCompute = 40
        saFldInsert = 41
        saFldMandatory = 42
        saFldType = 43
        saFldUpdate = 44
        SAFMandatory = 45
        SAFPrimaryKey = 46
        SAFReadOnly = 47
        SAFRelation = 48
        SAFTemporary = 49
        sbiFieldAttributeAutonumber = 50
        sbiFieldAttributeCalculated = 51
        sbiFieldAttributeNull = 52
        sbiFieldAttributeRequired = 53
        sbiFieldAttributeSysFields = 54
        SYS_ALLOWNULL = 55
        SYS_EXPORTABLE = 56
        SYS_TEXTSEARCH = 57
        SYS_TOTALIZE = 58
        sysFLDBROWSABLE = 59
        sysFLDINDEXABLE = 60
        sysFLDREQUIRED = 61
        sysFLDUPDATABLE = 62
        xETAutoIncrement = 63
        xETHidden = 64
        xETMandatory = 65
        xETNoEditable = 66
        xETReadOnly = 67
    End Enum

    Public Enum IndexTypeEnum
        SAFPrimaryIndex = 1
        SAFUniqueIndex = 2
        SAFNonUniqueIndex = 3
    End Enum

    ' bit flags: links combine them with Or
    Public Enum LinkAttributeEnum As Long
        LATT_COMPOSITION = 1
        LATT_MASTER_DELETE = 2
        LATT_MEMBER_RECURSIVE = 4
        LATT_OWNER_RECURSIVE = 8
        LATT_USEringQuery = 16
        LINK_DEEP_QUERY = 32
        LINK_LAZY_INIT = 64
        LINK_MEMBER_QUERY = 128
        LINK_OWNER = 256
        LinkAttributeExtended = 512
        LinkAttributeMembers = 1024
        LinkAttributeMultiple = 2048
        LinkAttributeReadOnly = 4096
        LinkCanAdd = 8192
        LinkDeep = 16384
        LinkGetSelect = 32768
        LinkMemberQuery = 65536
        LinkReferenced = 131072
        lkChildAuto = 262144
        lkChildRequired = 524288
        lkMultiLink = 1048576
        saAutoDelete = 2097152
        SAF_LA_COMPOSITION = 4194304
        SAF_LA_LOCAL = 8388608
        SAF_LA_OBJECTAGGREGATION = 16777216
        SAF_LA_SERVERPARAM = 33554432
        SAFGenericCode = 67108864
        SAFLink_FullAutoUpdate = 134217728
        SAFLink_NoAutoDelete = 268435456
        SAFLink_NoAutoInsert = 536870912
        SAFLinkTypeManyToOne = 1073741824
        SAFLinkTypeOneToMany = 2147483648
        SAFMemberLink = 4294967296
        SAFReadColl = 8589934592
        SAFReadLink = 17179869184
        SAFReadWrite = 34359738368
        saLink11 = 68719476736
        saLink1N = 137438953472
        saLinkAll = 274877906944
        saLinkMaster = 549755813888
        saMemberrelation = 1099511627776
        sbiTypeFastExecute = 2199023255552
        sysLINKATTBROWSABLE = 4398046511104
        sysLINKATTEXTERNAL = 8796093022208
        sysLINKATTUPDATABLE = 17592186044416
        xLALookup = 35184372088832
    End Enum

    Public Enum LogActionEnum
        saLogUpdate = 1
    End Enum

    Public Enum SAFRecordSetType
        saReadOnly = 1
        SAFKeyset = 2
        SAFReadWrite = 3
    End Enum

    ' bit flags
    Public Enum SQLExecuteEnum
        SQL_EXECUTE_DEFAULT = 1
        SQLExecuteLocalOnly = 2
        SQLExecuteNoLog = 4
        SQLExecuteQuery = 8
    End Enum

    Public Enum ISAFConnectAttributeEnum
        ISAFConnect_LastTS = 1
    End Enum

    Public Enum enuSAFNotifies
        enuSAFInitProgress = 1
        enuSAFProgress = 2
        enuSAFSetMessage = 3
    End Enum

    ' the default, 0
    Public Enum SAFFindDirectionEnum
        saFindFirst = 0
    End Enum

    ' full audit, the level the business objects compare GetAudit with
    Public Enum SAFAuditEnum
        SAFAuditFull = 4
    End Enum

    Public Enum SAFLanguageEnum
        ' the language asked for first
        saLanguageCurrent = 2
        ' the language to fall back on
        saLanguageDefault = 1
    End Enum

End Namespace
