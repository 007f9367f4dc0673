Namespace Main

    ''' <summary>
    ''' Enumerations of the main framework. A Module, so files that import only dorrador.Sys.Main
    ''' reach the nested enums directly.
    ''' </summary>
    Public Module PublicEnums

        ''' <summary>Scope of a system lock (tsSysLocks.LockType).</summary>
        Public Enum wfEnumSysLockTypes
            wfSysLockRecord = 1
            wfSysLockGlobal = 2
        End Enum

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

    End Module

End Namespace
