Namespace Main

    ''' <summary>Scope of a system lock (tsSysLocks.LockType).</summary>
    Public Enum wfEnumSysLockTypes
        wfSysLockRecord = 1
        wfSysLockGlobal = 2
    End Enum

End Namespace

''' <summary>
''' Enumerations of the main framework. A namespace, not a type: files that import both
''' dorrador.Sys.Data and dorrador.Sys.Main write PublicEnums.X for the data enums
''' (dorrador.Sys.Data.PublicEnums), which a second type named PublicEnums would make ambiguous.
''' Files reach these enums through Imports dorrador.Sys.Main.PublicEnums or the full name.
''' </summary>
Namespace Main.PublicEnums

    ''' <summary>
    ''' Which page size a list or report asks for. The names come from different reports; names
    ''' of the same kind share one value.
    ''' </summary>
    Public Enum wfEnumPageSize
        wfPageSizeClient = 0
        wfPageSizeReport = 1
        wfTabReportPreviewRows = 1
        wfRptPage = 1
        wfReportPageSize = 1
        wfIsReportPageSize = 1
        wfListReport = 1
        LIST_SIZE = 1
        PageSize1 = 1
        wfPageSizeDetails = 2
        wfPgPrintreport = 3
    End Enum

    ''' <summary>What Entities.gsGetEntityDesc returns of a record.</summary>
    Public Enum wfEnumEntityDescFlags
        wfEntityDescDefault = 0
        wfEntityDescNumberMatchcode = 4
    End Enum

End Namespace
