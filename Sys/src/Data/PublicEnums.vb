Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' Enumerations of the data layer. A Module, so that its enums and constants are reached through
    ''' Imports dorrador.Sys.Data alone.
    ''' </summary>
    Public Module PublicEnums

        ''' <summary>Value of the system database (ts* tables shared by all customers: users, databases, clients, events, settings).</summary>
        Public Const glDataSourceSystem As Integer = 3
        ''' <summary>Value of the customer database the client is logged in to (td* tables and per-customer ts* tables).</summary>
        Public Const glDataSourceCustomer As Integer = 2

        ''' <summary>
        ''' The data-source argument of the data functions. Many names stand for one value; each name has the
        ''' value its uses show: 3 = the system database, 2 (and 0, the default) = the current customer database.
        ''' Any other number also means the customer database.
        ''' </summary>
        Public Enum wfEnumDataSources
            wfDataSourceDefault = 0
            ' --- the system database (tsUsers, tsDatabases, tsSettings, tsEntities, tsClients, tsReportingPage ...)
            DataSource3 = 3
            Views = 3
            ds_Unknown = 3
            eBusiness = 3
            eDatabase1 = 3
            tsdef = 3
            wfApplication = 3
            wfDBMaster = 3
            wfDataSourceSystem = 3
            wfDataSysDB = 3
            wfGlobalDB = 3
            wfServerTableData = 3
            wfStructureAndSystemdata = 3
            wfSysData = 3
            wfSystemDS = 3
            DB_Primary = 3
            wfSourceInternalDB = 3
            ' the shared "master" tables of the CMS (tdCMSDirectPage*, keyed by DatabaseName) live here too
            wfSourceDBMaster = 3
            ' --- the customer database (td* tables, per-customer ts* tables such as tsTasks and tsTemp*)
            DB_Only = 2
            DB_Readonly = 2
            DataSource_Master = 2
            Database = 2
            ListOfValues = 2
            System_DB = 2
            Table = 2
            TableCached = 2
            WFDATA_WFXDATA = 2
            dbdata = 2
            eDSDBServer = 2
            eDatabase = 2
            eDatabase2 = 2
            wdDataSQLDB = 2
            wfCUTable = 2
            wfCache = 2
            wfCacheDBAccess = 2
            wfCacheOnly = 2
            wfClient = 2
            wfClientTableData = 2
            wfConstant = 2
            wfDB = 2
            wfDBConnection = 2
            wfDBCurrent = 2
            wfData = 2
            wfDataLocalCached = 2
            wfDataSourceClient = 2
            wfDataSourceDB = 2
            wfDataSourceMain = 2
            wfDataWFDB = 2
            wfDatasource = 2
            wfFromDatabase = 2
            wfMaindata = 2
            wfNoCache = 2
            wfRDBMS = 2
            wfRead_data = 2
            wfRecordSource = 2
            wfResolveEntities = 2
            wfSQL = 2
            wfSQLDBMaster = 2
            wfServerData = 2
            wfSourceCustomDB = 2
            wfSourceDB = 2
            wfSourceDefault = 2
            wfSourceRooted = 2
            wfSourceServer = 2
            wfSourceSystem = 2
            wfTbDaOnly = 2
            wfUserDB = 2
            wfglStammdaten = 2
            wfIgnoreUserClient = 2
            wfIBXRemote = 2
        End Enum

        ' Data-source names the code writes bare (without the enum).
        Public Const wfIgnoreUserClient As wfEnumDataSources = wfEnumDataSources.wfIgnoreUserClient
        Public Const wfDataSourceSystem As wfEnumDataSources = wfEnumDataSources.wfDataSourceSystem
        Public Const wfIBXRemote As wfEnumDataSources = wfEnumDataSources.wfIBXRemote
        Public Const RecordsetTypeDB As wfEnumDataSources = wfEnumDataSources.wfDB
        Public Const dbPhysical As wfEnumDataSources = wfEnumDataSources.wfDB
        Public Const gclngDBUserTempOrSys As Integer = glDataSourceSystem
        Public Const wfcDSCMSSites As Integer = glDataSourceCustomer
        Public Const wfcDSCompanySharingFix As Integer = glDataSourceCustomer

        ''' <summary>Kind of a message in ClientInfo.oErrors (errors = 1, information = 2).</summary>
        Public Enum wfEnumErrorTypes
            wfError = 1
            wfAppError = 1
            wfErrorInternal = 1
            wfTypeError = 1
            Error_Type = 1
            wfineError = 1
            ErrorInBefore = 1
            wfErrorError = 1
            wfErrorInfo = 2
            wfSysInfo = 2
        End Enum

        Public Const wfErrorError As wfEnumErrorTypes = wfEnumErrorTypes.wfErrorError
        Public Const wfErrorInfo As wfEnumErrorTypes = wfEnumErrorTypes.wfErrorInfo

        ''' <summary>-1/0 flags as the tables store them.</summary>
        Public Enum wfEnumBooleanValues
            wfTrue = -1
            wfFalse = 0
        End Enum

        Public Enum wfEnumBoolean
            wfEnumBooleanYes = -1
            wfEnumBooleanNo = 0
        End Enum

        ''' <summary>Member (section) types of a print form (tdPrintFormMembers.MemberTypeID) that the print engine tells apart.</summary>
        Public Enum wfEnumFormMemberTypes
            ' a free design section: its rows are rendered once, without page-height bookkeeping
            eMTFormDesign = 0
            eMTFormHeader = 4
            eMTFormFooter = 5
            eMTFormDetails = 99
            eMTFormTaxes = 100
        End Enum

        ''' <summary>Where a custom report takes its data from (tdCustomReports.DataSourceType).</summary>
        Public Enum wfEnumReportDS
            ReportingID = 1
            DataView = 2
        End Enum

        ''' <summary>-1/0 flags of order data.</summary>
        Public Enum wfEnBoolean
            wfTrue = -1
            wfFalse = 0
        End Enum

        ''' <summary>Position types of order positions (PosType): 5 is a text, 7 a group title (used as literals).</summary>
        Public Enum wfEnOrderPosTypes
            OrderPos = 1
            OrderPosOnTicket = 2
            Discount = 3
            PageBreak = 6
        End Enum

        ''' <summary>Whether order prices are net or gross (PriceType).</summary>
        Public Enum wfNetPriceType
            Net = 0
            Gross = 1
        End Enum

        ''' <summary>How a data view clause compares its value.</summary>
        Public Enum wfEnumCompareTypes
            Equal = 0
            Contains = 1
        End Enum

        ''' <summary>How a data view clause is joined with the others.</summary>
        Public Enum wfEnumConcatTypes
            AND_Type = 0
            OR_Type = 1
        End Enum

        ''' <summary>Kind of a data view field.</summary>
        Public Enum wfEnumFieldTypes
            String_Type = 0
            Number_Type = 1
            Date_Type = 2
            Boolean_Type = 3
        End Enum

        ''' <summary>Modes of a CMS page (query Mode) that the data views look at.</summary>
        Public Enum wfEnumCMSModes
            CMS_Edit = 5
            CMS_ViewData = 7
            CMS_Add = 9
        End Enum

    End Module

    ''' <summary>Data-source names of the accounting and transfer code; both mean the customer database.</summary>
    Public Enum DataSources
        Productive = 2
        wfDBDataSource = 2
    End Enum

End Namespace
