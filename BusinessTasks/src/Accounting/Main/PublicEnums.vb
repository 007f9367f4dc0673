Namespace Accounting.Main

    ''' <summary>Kind of account in a booking: 1 G/L account, 2 customer, 3 supplier.</summary>
    Public Enum wfEnumAccountTypes
        wfGLAccount = 1
        CostAccount = 1
        wfCustomerAccount = 2
        wfSupplierAccount = 3
    End Enum

    Public Enum wfEnumTaxTypes
        None = 0
        wfTaxGross = 1
        wfTaxNet = 2
    End Enum

    Public Enum wfEnumTaxDirections
        None = 0
        wfTaxSales = 1
        wfTaxPurchase = 2
    End Enum

    ''' <summary>Where a session position comes from (tdBookingSessionPos.SessionPosSource).</summary>
    Public Enum SessionPosSource
        SessionPosSource_Manual = 0
        ''' <summary>Posted by the cash book (its transfer); the cash-book mirror skips these.</summary>
        SessionPosSource_FMS = 5
    End Enum

    ''' <summary>Second name of SessionPosSource as the cash-book transfer writes it; same values.</summary>
    Public Enum wfEnumSessionPosSsource
        wfManual = SessionPosSource.SessionPosSource_Manual
        wfCashBookTransfer = SessionPosSource.SessionPosSource_FMS
    End Enum

    ''' <summary>tdBookingSessions.SessionType.</summary>
    Public Enum wfEnumAccountingSessionTypes
        wfManualSession = 0
        wfCashBookTransfer = 6
        wfPeriodicBooking = 7
    End Enum

    ''' <summary>tdBookingSessions.SessionMode.</summary>
    Public Enum wfEnumSessionModes
        wfAccountingManualSession = 1
        wfAccountingTransferSession = 2
    End Enum

End Namespace
