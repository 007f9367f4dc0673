Imports System.IO
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Accounting.Main
Imports dorrador.BusinessTasks.Accounting.Tools
Imports Xunit

' Part 005 as library calls, and its event handlers through the booking engine. Rows use keys 5000-5999.
<Collection("Core")>
Public Class AccountingToolsTests
    Private ReadOnly moCore As CoreFixture
    Private ReadOnly moCI As ClientInfo

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        moCI = goDivisionClient()
        ' This runs for every test instance but inserts only the first time.
        gMakePeriods(moCI)
    End Sub

    ' A position of the session from debit to credit account (gross amount, tax included).
    Private Function moNewPos(ByVal lSessionID As Integer, ByVal lDebit As Integer, ByVal lCredit As Integer, ByVal cAmount As Decimal, ByVal cTax As Decimal) As SessionPos
        Dim oPos As New SessionPos
        ' Session defaults are loaded first, and the fields set below override them.
        oPos.bInitSessionValues(moCI, lSessionID)
        oPos.oMember.Prop("DocumentNumber") = "B" & lSessionID
        oPos.oMember.Prop("DebitAccountType") = 1
        oPos.oMember.Prop("DebitAccount") = lDebit
        oPos.oMember.Prop("CreditAccountType") = 1
        oPos.oMember.Prop("CreditAccount") = lCredit
        oPos.oMember.Prop("BookingAmount") = cAmount
        oPos.oMember.Prop("TaxAmount") = cTax
        ' Tax key 3 with 119 gross and 19 tax is the figure set the cash posting theory books.
        oPos.oMember.Prop("TaxKey") = 3
        oPos.oMember.Prop("BookingText") = "Einlage"
        Return oPos
    End Function

    ''' <summary>
    ''' In the first row the open book in mode 0 takes the posting. In the second, mode 1 refuses
    ''' direct postings on the book's account. In the third, the book is closed for April 2001. IDs
    ''' step by 10, leaving room for each book's contra account lID + 1.
    ''' </summary>
    <Theory>
    <InlineData(5201, 0, False, True, "")>
    <InlineData(5211, 1, False, False, "Das Konto kann nicht direkt bebucht werden, da es als Kassenbuch geführt wird.")>
    <InlineData(5221, 0, True, False, "Die Buchung wurde abgelehnt.")>
    Public Sub CashPostingIsMirroredIntoCashBook(ByVal lCashBookID As Integer, ByVal lMode As Integer, ByVal bClosed As Boolean, ByVal bSaved As Boolean, ByVal sState As String)
        gAddCashBook(moCI, lCashBookID, lMode)
        ' The book is closed while still empty, so the posting then falls into a closed cash book
        ' period.
        If bClosed Then CashBookFunctions.gbCloseCashBook(moCI, lCashBookID, 2001004)
        Dim lSessionID As Integer = glAddSession(moCI, 2001004)
        ' The cash book's account is the debit account and its contra account the credit one.
        Dim oPos As SessionPos = moNewPos(lSessionID, lCashBookID, lCashBookID + 1, 119D, 19D)

        Assert.Equal(bSaved, oPos.bSave(moCI, True, True))

        Dim lPosID As Integer = oPos.oMember.lProp("PosID")
        If bSaved Then
            Dim rs As Recordset = DataParams.grsGetParamRecordset(moCI, "SELECT BookingAmount, BookingDirection, BookingPeriod FROM tdCashBookPos WHERE BookingPosID=@p0", PublicEnums.glDataSourceCustomer, lPosID)
            Assert.Equal(119D, rs("BookingAmount").cValue)
            ' Direction 1 is what a debit on the cash book's account gives here. The mirrored
            ' amount is the gross 119, not the net 100.
            Assert.Equal(1, rs("BookingDirection").lValue)
            Assert.Equal(2001004, rs("BookingPeriod").lValue)
            ' Undoing the position removes its mirrored line.
            Assert.True(SessionPos.bDelete(moCI, lPosID))
            Assert.Null(gvValue(moCI, "SELECT PosID FROM tdCashBookPos WHERE BookingPosID=@p0", lPosID))
        Else
            ' On refusal the position's state text carries the reason, and no position of the
            ' session is stored.
            Assert.Equal(sState, oPos.oMember.sProp("PosStateText"))
            ' Equal with bClosed checks both ways: the closed-book message must appear for 5221
            ' and must not appear for 5211.
            Assert.Equal(bClosed, moCI.oErrors.sErrText.Contains("Das Kassenbuch für diese Periode wurde bereits abgeschlossen"))
            Assert.Null(gvValue(moCI, "SELECT PosID FROM tdBookingSessionPos WHERE SessionID=@p0", lSessionID))
        End If
    End Sub

    <Fact>
    Public Sub CashBookClosesWithBalanceAndReopens()
        gAddCashBook(moCI, 5301, 0)
        ' February holds +50 (direction 1) and -20 (direction 0), and March holds +10.
        For Each avLine As Object() In {New Object() {5301, 2001002, 50D, 1}, New Object() {5302, 2001002, 20D, 0}, New Object() {5303, 2001003, 10D, 1}}
            glExec(moCI, "INSERT INTO tdCashBookPos (PosID, CashBookID, BookingPeriod, PosNumber, BookingAmount, BookingDirection) VALUES (@p0, 5301, @p1, '1', @p2, @p3)", avLine)
        Next

        ' Closing fails while the lines have no BookingPosID. Setting one on all of them lets the
        ' close go through.
        Assert.False(CashBookFunctions.gbCloseCashBook(moCI, 5301, 2001002))
        glExec(moCI, "UPDATE tdCashBookPos SET BookingPosID=1 WHERE CashBookID=5301")
        Assert.True(CashBookFunctions.gbCloseCashBook(moCI, 5301, 2001002))

        Assert.True(CashBookFunctions.gbCashBookClosed(moCI, 5301, 2001002))
        ' 30 = 50 - 20, from the February lines only.
        Assert.Equal(30D, CDec(gvValue(moCI, "SELECT CashBookBalance FROM tdCashBookClose WHERE CashBookID=5301")))
        Assert.Equal(30D, CashBookFunctions.gcGetCashBookStartBalance(moCI, 5301, 2001003))
        ' March starts at the February close of 30 and ends at 30 + 10 = 40.
        Assert.Equal(40D, CashBookFunctions.gcGetCashBookEndBalance(moCI, 5301, 2001003))
        Assert.True(CashBookFunctions.gbReOpenCashBook(moCI, 5301, 2001002))
        Assert.False(CashBookFunctions.gbCashBookClosed(moCI, 5301, 2001002))
    End Sub

    <Theory>
    <InlineData(5311, 2001011, "IsLocked")>
    <InlineData(5313, 2001012, "IsClosed")>
    Public Sub CashBookStaysClosedInClosedOrLockedPeriod(ByVal lCashBookID As Integer, ByVal lPeriod As Integer, ByVal sFlag As String)
        ' 5311 uses accounts 5311 and 5312, so the second row starts at 5313. Periods 11 and 12
        ' stay flagged in the shared database, and no other test here books into them.
        gAddCashBook(moCI, lCashBookID, 0)
        Assert.True(CashBookFunctions.gbCloseCashBook(moCI, lCashBookID, lPeriod))
        ' -1 is the True value that the flag columns take.
        glExec(moCI, "UPDATE tdPeriods SET " & sFlag & "=-1 WHERE PeriodID=@p0", lPeriod)

        ' Reopening is refused once the period is locked or closed, so the book stays closed.
        Assert.False(CashBookFunctions.gbReOpenCashBook(moCI, lCashBookID, lPeriod))
        Assert.True(CashBookFunctions.gbCashBookClosed(moCI, lCashBookID, lPeriod))
    End Sub

    <Fact>
    Public Sub CashBookLineTakesTemplateAndIsSaved()
        gAddCashBook(moCI, 5401, 0)
        ' The template has tax key 2, contra account 5402 (made by gAddCashBook), direction 0 and
        ' the text Porto.
        glExec(moCI, "INSERT INTO tdCashBookTemplates (TemplateID, TaxKey, ContraAccountID, BookingDirection, BookingText) VALUES (5401, 2, 5402, 0, 'Porto')")
        Dim oLine As New CashBookPos
        ' bInit prepares a new line for book 5401 in May 2001, with the next position number.
        oLine.bInit(moCI, 5401, 2001005)
        Assert.True(oLine.bSetTemplate(moCI, 5401))
        oLine.oMember.Prop("BookingAmount") = 4.5D
        Assert.True(oLine.bSave(moCI))

        ' Position numbers are stored with a leading space, as bInit writes them.
        glExec(moCI, "INSERT INTO tdCashBookPos (PosID, CashBookID, BookingPeriod, PosNumber) VALUES (5409, 5401, 2001005, ' 9')")
        glExec(moCI, "INSERT INTO tdCashBookPos (PosID, CashBookID, BookingPeriod, PosNumber) VALUES (5410, 5401, 2001005, ' 10')")
        Dim oNext As New CashBookPos
        ' Numbers count on numerically past 9 (" 9" and " 10" as bInit writes them).
        oNext.bInit(moCI, 5401, 2001005)
        ' As text, " 9" sorts above " 10" because 9 > 1 after the common space, so the highest
        ' value by text would give " 10" again. Counting numerically gives " 11".
        Assert.Equal(" 11", oNext.oMember.sProp("PosNumber"))
        ' bLoad fills the same object with the saved first line, replacing the values of the new
        ' line.
        Assert.True(oNext.bLoad(moCI, oLine.oMember.lProp("PosID")))
        Assert.Equal("Porto", oNext.oMember.sProp("BookingText"))
        oNext.oMember.Prop("BookingText") = "Briefmarken"
        Assert.True(oNext.bSave(moCI))
        Assert.Equal("Briefmarken", CStr(gvValue(moCI, "SELECT BookingText FROM tdCashBookPos WHERE PosID=@p0", oLine.oMember.lProp("PosID"))))
    End Sub

    <Fact>
    Public Sub RecurringBookingsArePostedOncePerPeriod()
        gAddAccount(moCI, 5801)
        gAddAccount(moCI, 5802)
        ' The setting is inserted only if missing, since
        ' RecurringBookingOpensAndPaysDebtorOpenItem inserts the same setting into the shared
        ' database. Journal 4 is checked below.
        glExec(moCI, "INSERT INTO tdTransferAccountingSettings (Setting, DivisionNr, SettingValue) SELECT 'BookingJournalIDPeriodicBooking', 1, '4' WHERE NOT EXISTS (SELECT * FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDPeriodicBooking')")
        Dim oTemplate As New PeriodicBookingPos
        oTemplate.bInitBaseValues(moCI)
        With oTemplate.oMember
            ' The template starts in January 2002. IntervalType 2 is quarterly, so it is due in
            ' January, April, July and October.
            .Prop("StartPeriod") = 2002001
            .Prop("IntervalType") = 2
            .Prop("PeriodicBookingGroup") = "Miete"
            .Prop("PeriodicBookingDesc") = "Büromiete"
            .Prop("DocumentNumber") = "M"
            .Prop("DebitAccount") = 5801
            .Prop("CreditAccount") = 5802
            .Prop("BookingAmount") = 800D
            .Prop("BookingText") = "Miete"
            .Prop("InActive") = 0
        End With
        ' The cost accounting line puts the 800 on cost center 12, which is expected again on the
        ' session position.
        Dim oCostAcc As New SessionPosCostAcc
        oCostAcc.oMember.Prop("CostCenter") = 12
        oCostAcc.oMember.Prop("DebitAmount") = 800D
        oTemplate.oCostAccs.bAdd(oCostAcc)
        Assert.True(oTemplate.bSave(moCI, False, True))
        Dim lTemplateID As Integer = oTemplate.oMember.lProp("PosID")

        ' 2002004 is April, a due month. The same params object is run twice.
        Dim oParams As New PeriodicBookingParams With {.lBookingPeriod = 2002004, .dtBookingDate = New Date(2002, 4, 15), .sBookingGroup = "Miete", .lProcessType = 1}
        Assert.True(PeriodicBooking.bProcess(moCI, oParams))
        Dim lSessionPosID As Integer = oParams.lLastSessionPosID
        ' The second run must post nothing new, so the journal keeps one row for the template.
        Assert.True(PeriodicBooking.bProcess(moCI, oParams))

        Assert.Equal(1, CInt(gvValue(moCI, "SELECT COUNT(*) FROM tdPeriodicBookingJournal WHERE PosID=@p0", lTemplateID)))
        Dim rs As Recordset = DataParams.grsGetParamRecordset(moCI, "SELECT DocumentNumber, BookingText, SessionID FROM tdBookingSessionPos WHERE PosID=@p0", PublicEnums.glDataSourceCustomer, lSessionPosID)
        ' DocumentNumber M gets .1 appended, and the booking text gets month and year of the
        ' period, 04 2002.
        Assert.Equal("M.1", rs("DocumentNumber").sValue)
        Assert.Equal("Miete 04 2002", rs("BookingText").sValue)
        Assert.Equal(4, CInt(gvValue(moCI, "SELECT BookingJournalID FROM tdBookingSessions WHERE SessionID=@p0", rs("SessionID").lValue)))
        Assert.Equal(800D, CDec(gvValue(moCI, "SELECT DebitAmount FROM tdBookingJournalPos WHERE SessionPosID=@p0 AND AccountID=5801", lSessionPosID)))
        Assert.Equal(12, CInt(gvValue(moCI, "SELECT CostCenter FROM tdBookingSessionPosCostAcc WHERE SessionPosID=@p0", lSessionPosID)))
        ' Quarterly from January: May is not due.
        oParams = New PeriodicBookingParams With {.lBookingPeriod = 2002005, .dtBookingDate = New Date(2002, 5, 15), .sBookingGroup = "Miete"}
        Assert.True(PeriodicBooking.bProcess(moCI, oParams))
        ' No session is made when nothing is due, so lSessionID stays 0.
        Assert.Equal(0, oParams.lSessionID)
    End Sub

    <Fact>
    Public Sub RecurringBookingTemplateIsCopiedAndDeleted()
        Dim oTemplate As New PeriodicBookingPos
        oTemplate.bInitBaseValues(moCI)
        oTemplate.oMember.Prop("DocumentNumber") = "4711"
        oTemplate.oMember.Prop("PeriodicBookingDesc") = "Leasing"
        Dim oSplit As New SessionPosSplit
        oSplit.oMember.Prop("Account") = 5811
        oTemplate.oSplits.bAdd(oSplit)
        Assert.True(oTemplate.bSave(moCI, False, True))

        ' The copy gets a new PosID, its description with * appended, and copies of the splits
        ' under the new ID.
        Dim lCopyID As Integer = PeriodicBookingPos.lCopyPeriodicBookingPos(moCI, oTemplate.oMember.lProp("PosID"))

        Assert.NotEqual(0, lCopyID)
        Assert.Equal("Leasing*", CStr(gvValue(moCI, "SELECT PeriodicBookingDesc FROM tdPeriodicBookingPos WHERE PosID=@p0", lCopyID)))
        Assert.Equal(5811, CInt(gvValue(moCI, "SELECT Account FROM tdPeriodicBookingPosSplit WHERE SessionPosID=@p0", lCopyID)))
        ' Deleting the copy removes only its own split rows. The original's split must remain.
        Assert.True(PeriodicBookingPos.bDeletePeriodicBookingPos(moCI, lCopyID))
        Assert.Null(gvValue(moCI, "SELECT SplitPosID FROM tdPeriodicBookingPosSplit WHERE SessionPosID=@p0", lCopyID))
        Assert.NotNull(gvValue(moCI, "SELECT SplitPosID FROM tdPeriodicBookingPosSplit WHERE SessionPosID=@p0", oTemplate.oMember.lProp("PosID")))
    End Sub

    <Fact>
    Public Sub CashBookPeriodIsTransferredIntoOneSession()
        gAddCashBook(moCI, 5501, 0)
        ' The setting is stored for division 0. The transfer is expected to book into journal 6.
        glExec(moCI, "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, DivisionNr, FiscalYear) VALUES ('BookingJournalIDCashBooks', '6', 0, 0)")
        ' Template 5501 puts cost center 7 on the lines that use it.
        glExec(moCI, "INSERT INTO tdCashBookTemplates (TemplateID, TaxKey, ContraAccountID, BookingDirection, BookingText, CostCenter, CostObjective, BookingTemplateID) VALUES (5501, 3, 5502, 1, 'Tanken', 7, 0, 0)")
        For Each avLine As Object() In {New Object() {5501, 5502, "Tanken"}, New Object() {5502, 5599, "Unbekannt"}}
            ' Both lines are 119 gross, 19 tax, tax key 3, direction 1, dated 5 June 2001 in
            ' period 2001006. PosNumber reuses the PosID.
            glExec(moCI, "INSERT INTO tdCashBookPos (PosID, CashBookID, BookingPeriod, PosNumber, UserName, BookingDate, BookingAmount, TaxAmount, TaxKey, TemplateID, ContraAccountID, BookingDirection, BookingText) " &
                   "VALUES (@p0, 5501, 2001006, @p0, 'ADMIN', '2001-06-05', 119, 19, 3, 5501, @p1, 1, @p2)", avLine)
        Next
        ' The process class is created by name and run through the server process page with cash
        ' book and period as "5501;2001006".
        Dim sClass As String = "dorrador.BusinessTasks.Accounting.Tools.CashBookTransfer"

        Dim sHtml As String = dorrador.Web.ServerProcessPage.gsRunProcess(moCI, CType(BasicFunctions.CreateObject("", sClass), IServerProcess), sClass, "5501;2001006", 0)
        ' The second run shows that an already transferred line gets no new session or posting.
        dorrador.Web.ServerProcessPage.gsRunProcess(moCI, CType(BasicFunctions.CreateObject("", sClass), IServerProcess), sClass, "5501;2001006", 0)

        Assert.Contains("data-ok=""1""", sHtml)
        Dim lPosID As Integer = CInt(gvValue(moCI, "SELECT BookingPosID FROM tdCashBookPos WHERE PosID=5501"))
        ' Net 100 = 119 - 19 is debited to the cash book account 5501 and credited on cost center
        ' 7.
        Assert.Equal(100D, CDec(gvValue(moCI, "SELECT DebitAmount FROM tdBookingJournalPos WHERE SessionPosID=@p0 AND AccountID=5501", lPosID)))
        Assert.Equal(100D, CDec(gvValue(moCI, "SELECT CreditAmount FROM tdBookingSessionPosCostAcc WHERE SessionPosID=@p0 AND CostCenter=7", lPosID)))
        ' The transferred line is not mirrored back into the cash book; the failed one waits with its reason.
        Assert.Equal(2, CInt(gvValue(moCI, "SELECT COUNT(*) FROM tdCashBookPos WHERE CashBookID=5501")))
        Assert.Null(gvValue(moCI, "SELECT BookingPosID FROM tdCashBookPos WHERE PosID=5502"))
        Assert.Equal("Das Habenkonto ist ungültig.", CStr(gvValue(moCI, "SELECT ErrorText FROM tdCashBookPos WHERE PosID=5502")))
        ' Both runs booked into the one session of this cash book, journal and period.
        Assert.Equal(1, CInt(gvValue(moCI, "SELECT COUNT(*) FROM tdBookingSessions WHERE SessionType=6 AND ReferenceID=5501 AND BookingPeriod=2001006 AND BookingJournalID=6")))
        ' The client value holds the info of the last run, which found nothing new to transfer.
        Assert.Contains("0 Buchungen übertragen", ClientValues.gsGetClientValue(moCI, "CashBookTransferInfo"))
    End Sub

    ' A recurring booking template of group "OP" on customer 5851.
    Private Function mlAddOpenItemTemplate(ByVal lOpenItemType As Integer, ByVal sNumber As String, ByVal lPaymentCondition As Integer) As Integer
        Dim oTemplate As New PeriodicBookingPos
        oTemplate.bInitBaseValues(moCI)
        With oTemplate.oMember
            .Prop("StartPeriod") = 2002001
            ' IntervalType 0 with a January 2002 start lets the template post in the June 2002 run
            ' below.
            .Prop("IntervalType") = 0
            .Prop("PeriodicBookingGroup") = "OP"
            .Prop("DocumentNumber") = "R"
            ' Debit account type 2 makes 5851 a customer, whose open item the template opens or
            ' pays.
            .Prop("DebitAccountType") = 2
            .Prop("DebitAccount") = 5851
            .Prop("CreditAccount") = 5852
            .Prop("BookingAmount") = 50D
            .Prop("OpenItemType") = lOpenItemType
            .Prop("OpenItemNumber") = sNumber
            .Prop("PaymentCondition") = lPaymentCondition
        End With
        oTemplate.bSave(moCI, False, True)
        Return oTemplate.oMember.lProp("PosID")
    End Function

    <Fact>
    Public Sub RecurringBookingOpensAndPaysDebtorOpenItem()
        gAddAccount(moCI, 5852)
        glExec(moCI, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (5851, 'K5851', 0)")
        glExec(moCI, "INSERT INTO tdPaymentConditions (PaymentConditionID, PaymentConditionDesc, DueDays) VALUES (5851, '14 Tage', 14)")
        glExec(moCI, "INSERT INTO tdTransferAccountingSettings (Setting, DivisionNr, SettingValue) SELECT 'BookingJournalIDPeriodicBooking', 1, '4' WHERE NOT EXISTS (SELECT * FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDPeriodicBooking')")
        ' Type 1 opens item R, stored as R.1, with the 14-day payment condition 5851. Type 2 names
        ' R.1 and pays it.
        mlAddOpenItemTemplate(1, "R", 5851)
        mlAddOpenItemTemplate(2, "R.1", 0)

        ' Both templates are in group OP and run in one pass for June 2002, dated the 15th.
        Assert.True(PeriodicBooking.bProcess(moCI, New PeriodicBookingParams With {.lBookingPeriod = 2002006, .dtBookingDate = New Date(2002, 6, 15), .sBookingGroup = "OP"}))

        Dim rs As Recordset = DataParams.grsGetParamRecordset(moCI, "SELECT SumInvoiced, SumPayed, Completed, DueDate, BookingSource FROM tdOpenItemsDebtMain WHERE OpenItemNr='R.1' AND CustomerID=5851", PublicEnums.glDataSourceCustomer)
        Assert.Equal(50D, rs("SumInvoiced").cValue)
        Assert.Equal(50D, rs("SumPayed").cValue)
        Assert.Equal(-1, rs("Completed").lValue)
        ' Invoiced and paid are 50 each, so the item is completed (-1). It is due 15 June + 14
        ' days = 29 June.
        Assert.Equal(New Date(2002, 6, 29), rs("DueDate").dtValue)
        Assert.Equal(1, rs("BookingSource").lValue)
    End Sub
End Class
