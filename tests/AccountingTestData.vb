Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

' Rows the accounting tests (parts 005 and 011) make: a client of division 1, the periods of 2001 (the first
' stored periods; later dates use calendar months), accounts and cash books.
Public Module AccountingTestData
    ''' <summary>
    ''' This is a process-wide flag: periods and EUR are inserted once per test run, however many
    ''' test instances call gMakePeriods.
    ''' </summary>
    Private mbPeriodsMade As Boolean

    Public Function goDivisionClient() As ClientInfo
        Return Tools.goLoginUser(CoreFixture.gsAdminUser, CoreFixture.gsAdminPassword, CoreFixture.gsCustomerDatabase, "dorrador", 1, Date.MinValue, 0)
    End Function

    Public Function glExec(ByVal oCI As ClientInfo, ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Integer
        Return DataParams.glParamExecute(oCI, sSQL, PublicEnums.glDataSourceCustomer, avValues)
    End Function

    Public Function gvValue(ByVal oCI As ClientInfo, ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        ' Nothing is passed as the default value, and the Assert.Null checks of the tests expect
        ' Nothing when the query finds no row.
        Return DataParams.gvntGetParamValue(oCI, sSQL, PublicEnums.glDataSourceCustomer, Nothing, avValues)
    End Function

    Public Sub gMakePeriods(ByVal oCI As ClientInfo)
        ' The lock is on the module's type, so parallel test classes cannot both see the flag
        ' unset and insert the rows twice.
        SyncLock GetType(AccountingTestData)
            If mbPeriodsMade Then Return
            For lMonth As Integer = 1 To 12
                Dim dtStart As New Date(2001, lMonth, 1)
                ' PeriodID is 2001000 plus the month, e.g. April is 2001004, running from 1 to 30
                ' April 2001. The end date is the first of the next month minus one day.
                glExec(oCI, "INSERT INTO tdPeriods (PeriodID, PeriodDesc, StartDate, EndDate, IsClosed, IsLocked) VALUES (@p0, @p1, @p2, @p3, 0, 0)",
                       2001000 + lMonth, "Periode " & lMonth & "/2001", dtStart, dtStart.AddMonths(1).AddDays(-1))
            Next
            ' EUR counts as internal from the first stored period, 2001001.
            glExec(oCI, "INSERT INTO tdCurrencies (CurrUnit, CurrDesc, InternalFromPeriod) VALUES ('EUR', 'Euro', 2001001)")
            mbPeriodsMade = True
        End SyncLock
    End Sub

    Public Sub gAddAccount(ByVal oCI As ClientInfo, ByVal lID As Integer)
        ' The account number is the ID as text, e.g. 5970 gets number 5970 and the text Konto
        ' 5970.
        glExec(oCI, "INSERT INTO tdImpersonalAccounts (AccountID, AccountNumber, AccountDesc, AccountType) VALUES (@p0, @p1, @p2, 1)", lID, CStr(lID), "Konto " & lID)
    End Sub

    ''' <summary>A cash book on its own G/L account lID (and contra account lID + 1), in EUR.</summary>
    Public Sub gAddCashBook(ByVal oCI As ClientInfo, ByVal lID As Integer, ByVal lMode As Integer)
        gAddAccount(oCI, lID)
        gAddAccount(oCI, lID + 1)
        ' The cash book's AccountID is its own ID, so callers space cash book IDs by at least 2 to
        ' keep lID + 1 free. lMode goes into FMSBookingMode.
        glExec(oCI, "INSERT INTO tdCashBooks (CashBookID, CashBookDesc, DivisionNr, BookingPrefix, AccountID, CurrUnit, FMSBookingMode) VALUES (@p0, @p1, 1, 'KB', @p0, 'EUR', @p2)",
               lID, "Kasse " & lID, lMode)
    End Sub

    Public Function glAddSession(ByVal oCI As ClientInfo, ByVal lPeriod As Integer) As Integer
        Dim bCancel As Boolean
        ' bCancel is filled by the call but not looked at. The new session's ID is returned.
        Return dorrador.BusinessTasks.Accounting.Main.SessionMethods.glCreateNewSession(oCI, "Test", 0, 1, 1,
            Period.gdtPeriod2Date(oCI, lPeriod, True), lPeriod, "", bCancel)
    End Function
End Module
