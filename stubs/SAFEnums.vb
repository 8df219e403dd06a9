' Stand-in for the SAF framework's enums (Mellaria.SAF.SAFTypeLibNET): the members that the
' Manufacturing module uses. The field attributes and the object attributes that each class
' answers itself keep each file's own words, since nothing reads them; each has a value of its own.
Namespace Mellaria.SAF.SAFTypeLibNET

    ' Field types. The numbers are those of the classic database engine; 1000 marks a link to other records.
    Public Enum SAFDataType
        SAFBoolean = 1
        SAFShort = 3
        SAFLong = 4
        SAFCurrency = 5
        SAFDouble = 7
        SAFDate = 8
        SAFText = 10
        SAFMemo = 12
        SAFGUID = 15
        SAFDecimal = 20
        SAFLink = 1000
    End Enum

    ' Object attributes: the ones the engine reads share their value across the files; the others each
    ' class answers itself.
    Public Enum ISAFObjectAttributeEnum
        DeleteOnCascade = 100
        Transient = 101
        SAFOIsDirty = 7
        SAFOIsNew = 4
        oaDate = 106
        ISAFObjectAttributeEnablePreviewGrid = 107
        ISAFObjectAttributeEnableModify = 108
        ISAFObjectAttributePreviewGridFormat = 109
        SAF_oaCanSubst = 110
        SAF_oaCanLink = 111
        SAFRelations = 2
        SAFDeleteReadOnly = 112
        SAFSecClassField = 113
        SAFStdForm = 114
        ObjectIsModified = 115
        ObjectCanBeEmpty = 116
        CheckQueries = 117
        saObjectModified = 118
        saObjectUpdatable = 119
        SAFAOBJECTREADONLY = 120
        SAFAOBJECTMULTIROWINIT = 121
        SAFPrototypeObjAttrEnum = 122
        SAFShowNewLoadedFieldsAttribute = 123
        SAF_FORCE_LINK = 768
        SAF_INDEXES = 1
        EDITOR_EDIT = 124
        EDITOR_INSERT = 125
        EDITOR_FLAGS = 126
        SAFErrorDescription = 37
        SAFObjAttFields = 127
        SAFObjAttTransactions = 128
        SAFObjAttrIsValid = 5
        SAFObjAttrMapGetByIndex = 129
        SAFObjAttrMapClearBeforeUpdate = 130
        SAFObjAttrTypeVersionNumber = 131
        SAFObject_Virtual = 132
        SAFObject_Cached = 133
        SAFOAREJECTINDEX = 134
        SAFOADEFERREDUPDATE = 135
        SAFNeedingChildRefreshed = 136
        SAFRowsConsistent = 137
        SAFUpdating = 138
        SAFExists = 139
        SAF_ObjectIsEmpty = 8
        SAF_ATTRIBUTE_SELECTALL = 142
        SAF_ATTRIBUTE_ISDOCUMENT = 143
        SAF_ATTRIBUTE_HELPCONTEXTID = 144
        isafObjectAttributeAlwaysSeparate = 145
        isafObjectAttributePartialObject = 146
        isafObjectRegisterFlags = 147
        SAF_OA_SHOWNULLS = 148
        SAF_OA_SAVEONESPATH = 149
        CanDelete = 150
        CanUpdate = 151
        ShowMessage = 152
        SAFObjectBOF = 153
        SAFObjectEOF = 154
    End Enum

    Public Enum ISAFFieldAttributeEnum
        [ReadOnly] = 100
        AutoInc = 101
        WasChanged = 102
        AllowNull = 103
        SAFISAutoIncrement = 104
        SAFIIsPrimaryKey = 105
        SAFINotNullable = 106
        SAFIIsRequired = 107
        faKey = 108
        faHidden = 109
        faClientScr = 110
        faRepositoryHidden = 111
        faTrackChangesHidden = 112
        ISAFFieldAttributeReadOnly = 113
        ISAFFieldAttributeHidden = 114
        ISAFFieldAttributeMandatory = 115
        ISAFFieldAttributeIndispensable = 116
        ISAFFieldAttributeInternal = 117
        SAF_fdClusteredIndex = 118
        SAF_fdPrimaryKey = 119
        SAF_fdSearched = 120
        SAF_fdNotNull = 121
        SAF_fdHidden = 122
        SAFKey = 123
        SAFNotNull = 124
        SAFSystem = 125
        SAFSysLanguageDependence = 126
        SAFRequired = 127
        Indexed = 128
        SysField = 129
        CanBeEmpty = 130
        NotNull = 131
        ForeignKey = 132
        saFieldKey = 133
        saFieldUpdatable = 134
        saFieldNondefault = 135
        saFieldRequired = 136
        SAFFIELDKEY = 137
        SAFFIELDMANDATORY = 138
        SAFFIELDSAVEHISTORY = 139
        SAFFIELDINDEXED = 140
        SAFKeyFieldAttribute = 141
        SAFNOTEDITABLEFieldAttribute = 142
        SAFFieldIsNotPersistent = 143
        SAFNOTNULLFieldAttribute = 144
        READ_ONLY = 145
        NO_WRITE = 146
        NULL_VALUE = 147
        COLUMN_EDITABLE = 148
        NOT_NULL = 149
        SAFKeyField = 150
        SAFClusterKeyField = 151
        SAFUpdatableField = 152
        SAFMandatoryField = 153
        SAFForeignKeyField = 154
        SAFFldAttrPrimaryKey = 155
        SAFFldAttrIndexed = 156
        SAFFldAttrProtectedOnInsert = 157
        SAFFldAttrMustHaveValue = 158
        SAFFieldAttribute_ReadOnly = 159
        SAFFieldAttribute_Clustered = 160
        SAFFieldAttribute_UserField = 161
        SAFFieldAttribute_Concatenated = 162
        SAFFieldAttribute_Queriable = 163
        SAFFieldAttributeProtected = 164
        SAFFieldAttributeInternal = 165
        SAFFieldAttributeCalculable = 166
        SAFFieldAttributeUpdatable = 167
        SAFFieldAttributePersistent = 168
        SAFReadOnly = 169
        SAFSys_Field = 170
        SAFMapped = 171
        SAFIndexed = 172
        SAFAutoIncrement = 173
        SAFHidden = 174
        SAFNullable = 175
        SAFUnique = 176
        SAF_FieldIsClusterKey = 177
        SAF_FieldIsSystem = 178
        SAF_FieldCanDisplay = 179
        SAF_FieldIsRequired = 180
        SAF_ATTRIBUTE_VISIBLE = 181
        SAF_ATTRIBUTE_UNIQUE = 182
        SAF_ATTRIBUTE_KERNELVIEW = 183
        SAF_ATTRIBUTE_REQUIRED = 184
        SAF_ATTRIBUTE_NOTNULL = 185
        SAF_FA_READONLY = 186
        SAF_FA_NODELETE = 187
        SAF_FA_CALCULATED = 188
        SAF_FA_SERVERCALC = 189
        SAF_FA_HIDDEN = 190
        isafFieldAttributeDoNotSave = 191
        isafFieldAttributeDoNotTranslate = 192
        isafFieldAttributeKey = 193
        DBKeyField = 194
        ReadOnlyField = 195
        RequiredField = 196
        ResourceField = 197
        SAFFieldAutoIncrement = 198
        SAFFieldPrimaryKey = 199
        SAFFieldReadOnly = 200
        SAFFieldSynthetic = 201
    End Enum

    Public Enum IndexTypeEnum
        SAFPrimaryIndex = 2
        SAFUniqueIndex = 115
        SAFNormalIndex = 116
    End Enum

    Public Enum LinkAttributeEnum
        laLookup = 105
        LinkClustered = 147
        LinkMembers = 148
        LinkOwned = 149
    End Enum

    Public Enum SAFFindDirectionEnum
        SAFFindForward = 0
    End Enum

    Public Enum SAFRecordSetType
        SAFForwardRecordSet = 102
        SAFDynaset = 103
        SAFSnapshot = 104
    End Enum

    Public Enum SAFTransactionType
        SAF_transNestedTrans = 100
    End Enum

    Public Enum SAFServerAttributeEnum
        SAF_saModuleManufacturing = 100
        SAF_saModuleManufacturingAdvanced = 101
    End Enum

    Public Enum ISAFConnectAttributeEnum
        CacheCleanEntity = 100
    End Enum

    Public Enum SAFLanguageEnum
        SAFUserLanguage = 102
        SAFSystemLanguage = 103
    End Enum

    Public Enum DBTypeEnum
        SAF_dbMicrosoftAzure = 100
        SAF_dbSQLite = 101
    End Enum

    Public Enum LogActionEnum
        SAFLogUpdate = 100
    End Enum

    Public Enum SAFRegisterFlagsEnum
        safregAudit = 100
        safregID = 101
        safregDeepDescription = 102
        safregComposition = 103
        safregDXCode = 104
    End Enum

    Public Enum enuSAFNotifies
        Analyzing = 103
        Executing = 104
        Executed = 105
    End Enum

    Public Enum SQLExecuteEnum
        sqlExecuteNoRecords = 4
        SAF_sqlDefault = 0
        SQLInsUpdDelExec = 100
        SQLInterconnectionExec = 101
        ieAdoExecute = 102
        ieAdoCommandNoWait = 103
    End Enum

    Public Enum ISAFAccessControl
        SAFAdmin = 0
    End Enum

    ''' <summary>The stand-in's own attribute: the values of a query's @p0, @p1... (InitObject's params as an array).</summary>
    Public Module SAFRoles
        Public Const QueryArgs As ISAFObjectAttributeEnum = 6
    End Module

End Namespace
