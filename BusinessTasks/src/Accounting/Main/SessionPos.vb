Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Namespace Accounting.Main

    ''' <summary>
    ''' One position of a booking session: a debit and a credit account with a gross amount
    ''' (BookingAmount, tax included in TaxAmount), optional cost-accounting, split and open-item
    ''' lines. A final save writes the position (tdBookingSessionPos) with its journal rows
    ''' (tdBookingJournalPos) and raises SessionPos/Save after it; bDelete raises SessionPos/Undo
    ''' before it removes a position. A handler rejects either by setting "Exit" = -1 (and "ErrText")
    ''' on the DynamicObject it receives, which holds the position as "SessionPos".
    ''' </summary>
    Public Class SessionPos

        ''' <summary>
        ''' Position columns in gbInsertMember form. BookingJournalID and PosStateText are members
        ''' but not columns here, so mWriteJournalRow takes BookingJournalID from the member, not
        ''' from the stored row.
        ''' </summary>
        Private Shared ReadOnly masColumns() As String = {"l:PosID", "l:SessionID", "l:DivisionNr", "s:DocumentNumber", "s:DocumentNumber2", _
            "d:DocumentDate", "d:BookingDate", "l:BookingPeriod", "s:UserName", "l:TemplateID", "l:DebitAccountType", "l:DebitAccount", _
            "l:CreditAccountType", "l:CreditAccount", "s:CurrUnit", "c:CurrRate", "c:BookingAmount", "c:TaxAmount", "l:TaxKey", "l:TaxType", _
            "l:TaxDirection", "s:BookingText", "s:BookingMemo", "l:OpenItemType", "l:BookingSplitNet", "l:BalanceCarry", "l:SessionPosSource"}
        ''' <summary>
        ''' Cost-accounting line columns: PosID is the line's own ID, and SessionPosID links it to
        ''' its position.
        ''' </summary>
        Private Shared ReadOnly masCostAccColumns() As String = {"l:PosID", "l:SessionPosID", "l:CostCenter", "l:CostObjective", "c:DebitAmount", "c:CreditAmount"}
        ''' <summary>
        ''' Split line columns: SplitPosID is the line's own ID, and SessionPosID links it to its
        ''' position.
        ''' </summary>
        Private Shared ReadOnly masSplitColumns() As String = {"l:SplitPosID", "l:SessionPosID", "l:AccountType", "l:Account", "c:BookingAmount", _
            "l:TaxKey", "c:TaxAmount", "s:BookingText"}

        ''' <summary>
        ''' The position's fields by column name, plus working values such as PosStateText, which
        ''' bSave sets after each attempt.
        ''' </summary>
        Private moMember As DynamicObject
        ''' <summary>
        ''' The line collections are replaced, not cleared, by bInit (and so by bLoad), so a
        ''' collection a caller took earlier stops being the position's.
        ''' </summary>
        Private moCostAccs As SessionPosItems(Of SessionPosCostAcc)
        Private moSplits As SessionPosItems(Of SessionPosSplit)
        Private moOpenItems As SessionPosItems(Of SessionPosOpenItem)

        ''' <summary>
        ''' Starting from bInit means oMember and the collections are never Nothing.
        ''' </summary>
        Public Sub New()
            bInit()
        End Sub

        Public ReadOnly Property oMember() As DynamicObject
            Get
                Return moMember
            End Get
        End Property

        Public ReadOnly Property oCostAccs() As SessionPosItems(Of SessionPosCostAcc)
            Get
                Return moCostAccs
            End Get
        End Property

        Public ReadOnly Property oSplits() As SessionPosItems(Of SessionPosSplit)
            Get
                Return moSplits
            End Get
        End Property

        Public ReadOnly Property oOpenItems() As SessionPosItems(Of SessionPosOpenItem)
            Get
                Return moOpenItems
            End Get
        End Property

        ''' <summary>Empties the position and its lines.</summary>
        Public Function bInit() As Boolean
            ' Fresh objects drop every value, including PosID, so a position can be refilled and
            ' saved as a new one.
            moMember = New DynamicObject
            moCostAccs = New SessionPosItems(Of SessionPosCostAcc)
            moSplits = New SessionPosItems(Of SessionPosSplit)
            moOpenItems = New SessionPosItems(Of SessionPosOpenItem)
            Return True
        End Function

        ''' <summary>Takes session, division, journal, booking date and period from the session.</summary>
        Public Function bInitSessionValues(ByVal oClientInfo As ClientInfo, ByVal lSessionID As Integer) As Boolean
            Dim oSession As New Session

            ' A missing session leaves the member unchanged.
            If Not oSession.bLoad(oClientInfo, lSessionID) Then Return False
            moMember.Prop("SessionID") = lSessionID
            moMember.Prop("DivisionNr") = oSession.oMember.lProp("DivisionNr", 0)
            moMember.Prop("BookingJournalID") = oSession.oMember.lProp("BookingJournalID", 0)
            ' The values come from the stored session row and overwrite what the position had;
            ' bRecalc and mWriteJournal rely on BookingDate, BookingPeriod and BookingJournalID
            ' set here.
            moMember.Prop("BookingDate") = oSession.oMember.dtProp("BookingDate")
            moMember.Prop("BookingPeriod") = oSession.oMember.lProp("BookingPeriod", 0)
            Return True
        End Function

        ''' <summary>
        ''' Applies booking template lTemplateID (tdBookingTemplates): its non-empty accounts, tax
        ''' settings and text. Template 0 changes nothing; an unknown template gives False.
        ''' </summary>
        Public Function bInitTemplateValues(ByVal oClientInfo As ClientInfo, ByVal lTemplateID As Integer) As Boolean
            Dim rs As Recordset

            ' Template 0 means no template; nothing is read and the position keeps its values.
            If lTemplateID = 0 Then Return True
            rs = AccData.grsQuery(oClientInfo, "SELECT * FROM tdBookingTemplates WHERE TemplateID=@p0", lTemplateID)
            If rs.EOF Then Return False

            moMember.Prop("TemplateID") = lTemplateID
            ' Only non-zero template values overwrite. A template with DebitAccount 1200 and
            ' CreditAccount 0 sets the debit account and leaves the credit account as it was.
            For Each sName As String In New String() {"DebitAccountType", "DebitAccount", "CreditAccountType", "CreditAccount", "TaxKey", "TaxType", "TaxDirection"}
                If rs(sName).lValue <> 0 Then moMember.Prop(sName) = rs(sName).lValue
            Next
            ' An empty template text likewise keeps the current BookingText.
            If rs("BookingText").sValue <> "" Then moMember.Prop("BookingText") = rs("BookingText").sValue
            Return True
        End Function

        ''' <summary>
        ''' Finds the booking template for the accounts already set and applies it; without one the
        ''' tax type follows the tax key. False when an account is missing.
        ''' </summary>
        Public Function bInitTemplateValuesFromAccounts(ByVal oClientInfo As ClientInfo) As Boolean
            Dim rs As Recordset

            If moMember.lProp("DebitAccount", 0) = 0 Or moMember.lProp("CreditAccount", 0) = 0 Then Return False
            ' If several templates share the account pair, ORDER BY makes the lowest TemplateID
            ' win.
            rs = AccData.grsQuery(oClientInfo, "SELECT TemplateID FROM tdBookingTemplates WHERE DebitAccount=@p0 AND CreditAccount=@p1 ORDER BY TemplateID", _
                moMember.lProp("DebitAccount", 0), moMember.lProp("CreditAccount", 0))
            If Not rs.EOF Then Return bInitTemplateValues(oClientInfo, rs(0).lValue)

            ' Without a template, TemplateID is cleared and the tax type follows the key: key 0
            ' gives None, and any other key gives Gross, matching a BookingAmount that includes
            ' the tax.
            moMember.Prop("TemplateID") = 0
            If moMember.lProp("TaxKey", 0) = 0 Then
                moMember.Prop("TaxType") = CInt(wfEnumTaxTypes.None)
            Else
                moMember.Prop("TaxType") = CInt(wfEnumTaxTypes.wfTaxGross)
            End If
            Return True
        End Function

        ''' <summary>Fills the currency and its rate where they are empty.</summary>
        Public Function bRecalc(ByVal oClientInfo As ClientInfo) As Boolean
            ' Only empty values are filled, so a currency or rate given by the caller is kept. The
            ' internal currency depends on BookingPeriod, so the period must be set before this
            ' runs.
            If moMember.sProp("CurrUnit", "") = "" Then
                moMember.Prop("CurrUnit") = Currencies.gsCurrUnitInternal(oClientInfo, moMember.lProp("BookingPeriod", 0))
            End If
            ' This runs after the currency is filled, so the rate is looked up for the currency
            ' actually stored, on BookingDate.
            If moMember.cProp("CurrRate", 0D) = 0D Then
                moMember.Prop("CurrRate") = Currencies.gdCurrRate(oClientInfo, moMember.dtProp("BookingDate"), moMember.sProp("CurrUnit", ""))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Stores a new position (PosID is drawn here) with its lines (bWithSub); a final save also
        ''' writes the journal and raises SessionPos/Save. On any failure PosID stays 0 and
        ''' PosStateText holds the reason.
        ''' </summary>
        Public Overridable Function bSave(ByVal oClientInfo As ClientInfo, ByVal bFinal As Boolean, ByVal bWithSub As Boolean) As Boolean
            Dim sError As String
            Dim lPosID As Integer
            Dim oParam As DynamicObject

            ' bRecalc runs before validation so msValidate sees the filled currency and rate; a
            ' rate that is still 0 stops the save.
            bRecalc(oClientInfo)
            sError = msValidate(oClientInfo)
            If sError = "" Then
                ' The ID is drawn only after validation. msValidate refuses a member that already
                ' has a PosID, so the same object is not stored twice.
                lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBookingSessionPos")
                moMember.Prop("PosID") = lPosID
                ' Every line, open-item row and journal row written below refers to lPosID.
                AccData.gbInsertMember(oClientInfo, "tdBookingSessionPos", moMember, masColumns)

                ' Without bWithSub, the lines in memory stay unsaved and no open item is opened or
                ' paid.
                If bWithSub Then
                    For Each oCostAcc As SessionPosCostAcc In moCostAccs
                        ' Each line gets its own new ID and the link to this position, written
                        ' back into the line's member so the caller sees the stored IDs.
                        oCostAcc.oMember.Prop("PosID") = RecordID.glGetNextRecordID(oClientInfo, "tdBookingSessionPosCostAcc")
                        oCostAcc.oMember.Prop("SessionPosID") = lPosID
                        AccData.gbInsertMember(oClientInfo, "tdBookingSessionPosCostAcc", oCostAcc.oMember, masCostAccColumns)
                    Next
                    For Each oSplit As SessionPosSplit In moSplits
                        oSplit.oMember.Prop("SplitPosID") = RecordID.glGetNextRecordID(oClientInfo, "tdBookingSessionPosSplit")
                        oSplit.oMember.Prop("SessionPosID") = lPosID
                        AccData.gbInsertMember(oClientInfo, "tdBookingSessionPosSplit", oSplit.oMember, masSplitColumns)
                    Next
                    ' Open items stop at the first failure; the ones already written are removed
                    ' by the bDelete below together with the position.
                    For Each oOpenItem As SessionPosOpenItem In moOpenItems
                        sError = msSaveOpenItem(oClientInfo, oOpenItem)
                        If sError <> "" Then Exit For
                    Next
                End If

                ' Journal rows and the Save event come only with a final save that has no error; a
                ' non-final save stores the position and its lines without journal rows.
                If sError = "" And bFinal Then
                    mWriteJournal(oClientInfo)
                    oParam = New DynamicObject
                    ' The handler gets this position object itself, so it can read every value of
                    ' the stored position.
                    oParam.Prop("SessionPos") = Me
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "SessionPos", "Save", "", oParam)
                    If oParam.lProp("Exit", 0) = -1 Then
                        sError = oParam.sProp("ErrText", "")
                        ' A rejection without ErrText gets a generic message, so sError is never
                        ' empty once a handler has rejected the booking.
                        If sError = "" Then sError = Dictionary.gsTranslate(oClientInfo, "Die Buchung wurde abgelehnt.")
                    End If
                End If

                ' bDelete removes the journal rows, lines, open-item entries and the row by PosID.
                ' PosID then goes back to 0 so that msValidate lets the same object be saved
                ' again.
                If sError <> "" Then
                    bDelete(oClientInfo, lPosID)
                    moMember.Prop("PosID") = 0
                End If
            End If

            ' Validation failures also end here, before any ID is drawn.
            If sError <> "" Then
                moMember.Prop("PosStateText") = sError
                oClientInfo.oErrors.bAdd(sError)
                Return False
            End If
            ' Cleared on success so that a text from an earlier failed attempt does not remain.
            moMember.Prop("PosStateText") = ""
            Return True
        End Function

        ''' <summary>Reads a position, with its cost-accounting and split lines when bWithSub.</summary>
        Public Overridable Function bLoad(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer, ByVal bWithSub As Boolean) As Boolean
            Dim rs As Recordset

            ' bInit runs before the query, so a missing position leaves an empty object and False.
            bInit()
            rs = AccData.grsQuery(oClientInfo, "SELECT * FROM tdBookingSessionPos WHERE PosID=@p0", lPosID)
            If rs.EOF Then Return False
            DynamicObjectTools.gbInit(moMember, rs)

            ' Open items are never loaded back; only cost-accounting and split lines are filled.
            If bWithSub Then
                rs = AccData.grsQuery(oClientInfo, "SELECT * FROM tdBookingSessionPosCostAcc WHERE SessionPosID=@p0", lPosID)
                Do Until rs.EOF
                    Dim oCostAcc As New SessionPosCostAcc
                    DynamicObjectTools.gbInit(oCostAcc.oMember, rs)
                    moCostAccs.bAdd(oCostAcc)
                    rs.MoveNext()
                Loop
                rs = AccData.grsQuery(oClientInfo, "SELECT * FROM tdBookingSessionPosSplit WHERE SessionPosID=@p0", lPosID)
                Do Until rs.EOF
                    Dim oSplit As New SessionPosSplit
                    DynamicObjectTools.gbInit(oSplit.oMember, rs)
                    moSplits.bAdd(oSplit)
                    rs.MoveNext()
                Loop
            End If
            Return True
        End Function

        Public Overridable Function bDeleteSplitPos(ByVal oClientInfo As ClientInfo, ByVal lSplitPosID As Integer) As Boolean
            ' Removes one split line by its own ID; the position row and its journal rows stay as
            ' they are, and the result is True whatever was deleted.
            AccData.glExec(oClientInfo, "DELETE FROM tdBookingSessionPosSplit WHERE SplitPosID=@p0", lSplitPosID)
            Return True
        End Function

        Public Overridable Function bDeleteCostAccPos(ByVal oClientInfo As ClientInfo, ByVal lCostPosID As Integer) As Boolean
            ' Removes one cost-accounting line by its own PosID, not by the position's ID; the
            ' result is True whatever was deleted.
            AccData.glExec(oClientInfo, "DELETE FROM tdBookingSessionPosCostAcc WHERE PosID=@p0", lCostPosID)
            Return True
        End Function

        ''' <summary>
        ''' Undoes a stored position: raises SessionPos/Undo first (a handler may refuse), then removes
        ''' its journal rows, lines, open-item entries and the position. False when it does not exist
        ''' or was refused.
        ''' </summary>
        Public Shared Function bDelete(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer) As Boolean
            Dim oPos As New SessionPos
            Dim oParam As New DynamicObject

            ' 0 is the PosID of a position that is unsaved or was rolled back by bSave.
            If lPosID = 0 Then Return False
            ' Only the row is loaded, without lines, to give the Undo handlers the position's
            ' values.
            If Not oPos.bLoad(oClientInfo, lPosID, False) Then Return False

            oParam.Prop("SessionPos") = oPos
            ' Either a False from raising the event or Exit = -1 stops the undo before anything is
            ' deleted.
            If Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SessionPos", "Undo", "", oParam) Then Return False
            If oParam.lProp("Exit", 0) = -1 Then Return False

            ' Dependent rows go first and the position row last, so the position exists until its
            ' journal rows, lines and open-item entries are gone.
            AccData.glExec(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE SessionPosID=@p0", lPosID)
            AccData.glExec(oClientInfo, "DELETE FROM tdBookingSessionPosCostAcc WHERE SessionPosID=@p0", lPosID)
            AccData.glExec(oClientInfo, "DELETE FROM tdBookingSessionPosSplit WHERE SessionPosID=@p0", lPosID)
            ' Both open-item tables are cleared, because the position may have opened or paid
            ' items for a customer or for a supplier.
            mDeleteOpenItems(oClientInfo, lPosID, "tdOpenItemsDebt")
            mDeleteOpenItems(oClientInfo, lPosID, "tdOpenItemsCred")
            AccData.glExec(oClientInfo, "DELETE FROM tdBookingSessionPos WHERE PosID=@p0", lPosID)
            Return True
        End Function

        ' The reason a position can't be saved, or "".
        Private Function msValidate(ByVal oClientInfo As ClientInfo) As String
            Dim lPeriod As Integer = moMember.lProp("BookingPeriod", 0)

            ' A non-zero PosID means an earlier bSave already stored this object.
            If moMember.lProp("PosID", 0) <> 0 Then Return Dictionary.gsTranslate(oClientInfo, "Die Position wurde bereits gebucht.")
            ' The session must exist in the database; a SessionID of 0 is never found.
            If Not AccData.gbExists(oClientInfo, "SELECT SessionID FROM tdBookingSessions WHERE SessionID=@p0", moMember.lProp("SessionID", 0)) Then
                Return Dictionary.gsTranslate(oClientInfo, "Die Buchungssitzung wurde nicht gefunden.")
            End If
            ' Or evaluates both checks; a period that is locked or closed refuses the posting.
            If Period.gbPeriodLocked(oClientInfo, lPeriod) Or Period.gbPeriodClosed(oClientInfo, lPeriod) Then
                Return Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist gesperrt oder abgeschlossen.")
            End If
            ' Type and number must match: type 2 with account 10001 needs a tdCustomers row with
            ' CustomerID 10001.
            If Not mbAccountExists(oClientInfo, moMember.lProp("DebitAccountType", 0), moMember.lProp("DebitAccount", 0)) Then
                Return Dictionary.gsTranslate(oClientInfo, "Das Sollkonto ist ungültig.")
            End If
            If Not mbAccountExists(oClientInfo, moMember.lProp("CreditAccountType", 0), moMember.lProp("CreditAccount", 0)) Then
                Return Dictionary.gsTranslate(oClientInfo, "Das Habenkonto ist ungültig.")
            End If
            ' Only a zero amount is refused; negative amounts pass.
            If moMember.cProp("BookingAmount", 0D) = 0D Then Return Dictionary.gsTranslate(oClientInfo, "Kein Buchungsbetrag angegeben.")
            If moMember.cProp("CurrRate", 0D) = 0D Then Return Dictionary.gsTranslate(oClientInfo, "Für die Währung ist kein Kurs hinterlegt.")
            Return ""
        End Function

        Private Shared Function mbAccountExists(ByVal oClientInfo As ClientInfo, ByVal lAccountType As Integer, ByVal lAccount As Integer) As Boolean
            ' Value 1 is also CostAccount, so it is checked against the G/L accounts; any other
            ' type, including 0 for an unset type, fails.
            Select Case lAccountType
                Case wfEnumAccountTypes.wfGLAccount
                    Return AccData.gbExists(oClientInfo, "SELECT AccountID FROM tdImpersonalAccounts WHERE AccountID=@p0", lAccount)
                Case wfEnumAccountTypes.wfCustomerAccount
                    Return AccData.gbExists(oClientInfo, "SELECT CustomerID FROM tdCustomers WHERE CustomerID=@p0", lAccount)
                Case wfEnumAccountTypes.wfSupplierAccount
                    Return AccData.gbExists(oClientInfo, "SELECT SupplierID FROM tdSuppliers WHERE SupplierID=@p0", lAccount)
            End Select
            Return False
        End Function

        ' One journal row per side; amounts are net (gross less tax), the tax travels on both rows.
        Private Sub mWriteJournal(ByVal oClientInfo As ClientInfo)
            ' BookingAmount 119 with TaxAmount 19 gives a net of 100: the debit row carries 100 as
            ' debit and the credit row 100 as credit, and both rows carry TaxAmount 19.
            Dim cNet As Decimal = moMember.cProp("BookingAmount", 0D) - moMember.cProp("TaxAmount", 0D)

            mWriteJournalRow(oClientInfo, "Debit", "Credit", cNet, 0D)
            mWriteJournalRow(oClientInfo, "Credit", "Debit", 0D, cNet)
        End Sub

        ''' <summary>
        ''' sSide and sContra are property prefixes: "Debit" reads DebitAccountType and DebitAccount
        ''' for the row's account and the other side's pair for the contra account.
        ''' </summary>
        Private Sub mWriteJournalRow(ByVal oClientInfo As ClientInfo, ByVal sSide As String, ByVal sContra As String, ByVal cDebit As Decimal, ByVal cCredit As Decimal)
            ' Each row draws its own journal ID and is linked by SessionPosID = PosID, which
            ' bDelete uses to remove it.
            AccData.glExec(oClientInfo, "INSERT INTO tdBookingJournalPos(JournalPosID, SessionPosID, SessionID, BookingJournalID, DivisionNr, " & _
                "AccountType, AccountID, ContraAccountType, ContraAccountID, BookingPeriod, BookingDate, DocumentNumber, BookingText, " & _
                "TaxKey, TaxAmount, DebitAmount, CreditAmount, CurrUnit, CurrRate) " & _
                "VALUES(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18)", _
                RecordID.glGetNextRecordID(oClientInfo, "tdBookingJournalPos"), moMember.lProp("PosID", 0), moMember.lProp("SessionID", 0), _
                moMember.lProp("BookingJournalID", 0), moMember.lProp("DivisionNr", 0), _
                moMember.lProp(sSide & "AccountType", 0), moMember.lProp(sSide & "Account", 0), _
                moMember.lProp(sContra & "AccountType", 0), moMember.lProp(sContra & "Account", 0), _
                moMember.lProp("BookingPeriod", 0), AccData.gvDate(moMember.dtProp("BookingDate")), moMember.sProp("DocumentNumber", ""), _
                moMember.sProp("BookingText", ""), moMember.lProp("TaxKey", 0), moMember.cProp("TaxAmount", 0D), cDebit, cCredit, _
                moMember.sProp("CurrUnit", ""), moMember.cProp("CurrRate", 0D))
        End Sub

        ' Opens (types 1, 3) or pays (2, 4) the open item of the customer or supplier side.
        Private Function msSaveOpenItem(ByVal oClientInfo As ClientInfo, ByVal oOpenItem As SessionPosOpenItem) As String
            Dim lType As Integer = oOpenItem.oMember.lProp("OpenItemType", 0)
            ' Types 1 and 2 are the customer side (tdOpenItemsDebt); every other type is the
            ' supplier side (tdOpenItemsCred).
            Dim bCustomer As Boolean = (lType = 1 Or lType = 2)
            Dim sTable As String = If(bCustomer, "tdOpenItemsDebt", "tdOpenItemsCred")
            Dim sPartner As String = If(bCustomer, "CustomerID", "SupplierID")
            Dim lPartnerType As Integer = If(bCustomer, wfEnumAccountTypes.wfCustomerAccount, wfEnumAccountTypes.wfSupplierAccount)
            Dim lPartnerID As Integer
            Dim lPosID As Integer = moMember.lProp("PosID", 0)
            ' A missing rate counts as 1 here; when called from bSave, validation has already
            ' required a non-zero rate.
            Dim cRate As Decimal = moMember.cProp("CurrRate", 1D)
            Dim cAmount As Decimal
            Dim lOpenItemID As Integer
            Dim dtDue As Date
            Dim rs As Recordset

            ' The partner is the credit account when the credit side has the partner's type,
            ' otherwise the debit account. For type 1 with CreditAccountType 2, the credit account
            ' is the customer.
            If moMember.lProp("CreditAccountType", 0) = lPartnerType Then
                lPartnerID = moMember.lProp("CreditAccount", 0)
            Else
                lPartnerID = moMember.lProp("DebitAccount", 0)
            End If

            ' Opening an item invoices the full gross BookingAmount, tax included.
            If lType = 1 Or lType = 3 Then
                cAmount = moMember.cProp("BookingAmount", 0D)
                dtDue = oOpenItem.oMember.dtProp("DueDate")
                ' A non-zero PaymentCondition replaces the given DueDate with the document date
                ' plus DueDays, for example 30 days after the document date.
                If oOpenItem.oMember.lProp("PaymentCondition", 0) <> 0 Then
                    dtDue = moMember.dtProp("DocumentDate").AddDays(oOpenItem.oMember.lProp("DueDays", 0))
                End If
                ' The ID is drawn for the Main table of the chosen side.
                lOpenItemID = RecordID.glGetNextRecordID(oClientInfo, sTable & "Main")
                ' BookingID = PosID with BookingSource 1 is how mDeleteOpenItems finds these rows
                ' again. Paid sums start at 0, and the internal amount is amount times rate: 119
                ' at rate 1.1 gives 130.9.
                AccData.glExec(oClientInfo, "INSERT INTO " & sTable & "Main(OpenItemID, OpenItemNr, BookingID, BookingSource, DivisionNr, " & _
                    "InitialDate, Period, " & sPartner & ", DocumentNr, DueDate, CurrUnit, SumInvoiced, SumPayed, SumCashDiscount, " & _
                    "SumInvoicedInternal, SumPayedInternal, Completed, WaitState, ReminderLevel) " & _
                    "VALUES(@p0, @p1, @p2, 1, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, 0, 0, @p11, 0, 0, 0, 0)", _
                    lOpenItemID, oOpenItem.oMember.sProp("OpenItemNumber", ""), lPosID, moMember.lProp("DivisionNr", 0), _
                    AccData.gvDate(moMember.dtProp("DocumentDate")), moMember.lProp("BookingPeriod", 0), lPartnerID, _
                    moMember.sProp("DocumentNumber", ""), AccData.gvDate(dtDue), moMember.sProp("CurrUnit", ""), cAmount, cAmount * cRate)
                ' Every item gets a matching invoice sub row, so the sub rows hold its full
                ' history.
                mInsertOpenItemSub(oClientInfo, sTable, lOpenItemID, cAmount, 0D, cRate)
            Else
                ' Paying an item books PayedAmount against the item found by OpenItemNumber and
                ' partner; if several match, the lowest OpenItemID is used.
                cAmount = oOpenItem.oMember.cProp("PayedAmount", 0D)
                rs = AccData.grsQuery(oClientInfo, "SELECT OpenItemID FROM " & sTable & "Main WHERE OpenItemNr=@p0 AND " & sPartner & "=@p1 ORDER BY OpenItemID", _
                    oOpenItem.oMember.sProp("OpenItemNumber", ""), lPartnerID)
                ' This text makes bSave stop the open-item loop and roll the whole position back.
                If rs.EOF Then Return Dictionary.gsTranslate(oClientInfo, "Der offene Posten wurde nicht gefunden.")
                lOpenItemID = rs(0).lValue
                mInsertOpenItemSub(oClientInfo, sTable, lOpenItemID, 0D, cAmount, cRate)
                ' The paid sums grow in both the item's currency and the internal currency, with
                ' the position's rate.
                AccData.glExec(oClientInfo, "UPDATE " & sTable & "Main SET SumPayed=SumPayed+@p0, SumPayedInternal=SumPayedInternal+@p1 WHERE OpenItemID=@p2", _
                    cAmount, cAmount * cRate, lOpenItemID)
                ' An item is marked completed (-1) once paid covers invoiced, overpayment
                ' included. Invoiced 119, then paid 100 and 19, completes the item with the second
                ' payment.
                AccData.glExec(oClientInfo, "UPDATE " & sTable & "Main SET Completed=-1 WHERE OpenItemID=@p0 AND SumPayed>=SumInvoiced", lOpenItemID)
            End If
            Return ""
        End Function

        Private Sub mInsertOpenItemSub(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal lOpenItemID As Integer, _
                ByVal cInvoiced As Decimal, ByVal cPayed As Decimal, ByVal cRate As Decimal)
            ' Each sub row links back by BookingID = PosID and BookingSource 1; the internal
            ' columns are the amounts times cRate, and CashDiscount is always 0.
            AccData.glExec(oClientInfo, "INSERT INTO " & sTable & "Sub(OpenItemSubID, OpenItemID, BookingID, BookingSource, DocumentNr, DocumentDate, " & _
                "BookingDate, Invoiced, Payed, CashDiscount, InvoicedInternal, PayedInternal) VALUES(@p0, @p1, @p2, 1, @p3, @p4, @p5, @p6, @p7, 0, @p8, @p9)", _
                RecordID.glGetNextRecordID(oClientInfo, sTable & "Sub"), lOpenItemID, moMember.lProp("PosID", 0), moMember.sProp("DocumentNumber", ""), _
                AccData.gvDate(moMember.dtProp("DocumentDate")), AccData.gvDate(moMember.dtProp("BookingDate")), cInvoiced, cPayed, cInvoiced * cRate, cPayed * cRate)
        End Sub

        ' Takes back the payments of a position and removes the open items it opened.
        Private Shared Sub mDeleteOpenItems(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer, ByVal sTable As String)
            ' Only this position's payment rows (Payed<>0) are taken back: their amounts are
            ' subtracted from the items they paid, and those items are set open again
            ' (Completed=0).
            Dim rs As Recordset = AccData.grsQuery(oClientInfo, "SELECT OpenItemID, Payed, PayedInternal FROM " & sTable & "Sub WHERE BookingSource=1 AND BookingID=@p0 AND Payed<>0", lPosID)

            Do Until rs.EOF
                AccData.glExec(oClientInfo, "UPDATE " & sTable & "Main SET SumPayed=SumPayed-@p0, SumPayedInternal=SumPayedInternal-@p1, Completed=0 WHERE OpenItemID=@p2", _
                    rs("Payed").cValue, rs("PayedInternal").cValue, rs("OpenItemID").lValue)
                rs.MoveNext()
            Loop
            ' Then all sub rows this position wrote are removed, invoices and payments alike.
            AccData.glExec(oClientInfo, "DELETE FROM " & sTable & "Sub WHERE BookingSource=1 AND BookingID=@p0", lPosID)
            ' Sub rows of items this position opened go next, including payments booked by other
            ' positions, so the items can be removed after them.
            AccData.glExec(oClientInfo, "DELETE FROM " & sTable & "Sub WHERE OpenItemID IN (SELECT OpenItemID FROM " & sTable & "Main WHERE BookingSource=1 AND BookingID=@p0)", lPosID)
            ' Last, the items this position opened are removed.
            AccData.glExec(oClientInfo, "DELETE FROM " & sTable & "Main WHERE BookingSource=1 AND BookingID=@p0", lPosID)
        End Sub

    End Class

End Namespace
