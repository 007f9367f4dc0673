' Books recurring accounting positions into a booking session for one period. bProcess checks that
' the booking date falls in the requested period, selects the active positions of the client's
' division whose start/end range covers that period (optionally only one booking group), and hands
' each to bProcessPos. bProcessPos skips positions already journaled for the period or not due
' under their interval. Otherwise it creates, on first need, one session shared through
' oParams.lSessionID, copies the stored position into a new session position, saves it and writes
' a tdPeriodicBookingJournal row so later runs skip it.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main.Dictionary
''' <summary>
''' PeriodicBooking
''' </summary>

Public Class PeriodicBooking

''' <summary>
''' Returns False when the date and period disagree, or when any position fails; a failing position
''' does not stop the remaining ones.
''' </summary>
Public Shared Function bProcess(ByVal oClientInfo As ClientInfo, ByVal oParams As PeriodicBookingParams) As Boolean

    bProcess = True

    'Buchungsdatum und Periode abgleichen
    If dorrador.Sys.Main.Period.glDate2Period(oClientInfo, oParams.dtBookingDate) <> oParams.lBookingPeriod Then
        oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Das Buchungsdatum liegt außerhalb der angegebenen Periode"))
        bProcess = False
        Exit Function
    End If

    Dim sWhere As String
    Dim oPosRST As Recordset

    sWhere = "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr
    sWhere = gsClauseAnd(sWhere, "InActive=0")
    sWhere = gsClauseAnd(sWhere, "StartPeriod<=" & oParams.lBookingPeriod)
    ' A NULL EndPeriod means open-ended; bProcessPos checks the range again and treats an
    ' EndPeriod read as 0 the same way.
    sWhere = gsClauseAnd(sWhere, "(EndPeriod IS NULL OR EndPeriod>=" & oParams.lBookingPeriod & ")")
    If oParams.sBookingGroup<>"" Then
        ' An empty group selects positions of every group.
        sWhere = gsClauseAnd(sWhere, "PeriodicBookingGroup=" & gsStr2Sql(oParams.sBookingGroup))
    End If
    ' Cleared before the loop so the first due position opens a fresh session and all later
    ' positions of this run reuse it.
    oParams.lSessionID = 0

    oPosRST = grsGetDBRecordset(oClientInfo, "PosID", "tdPeriodicBookingPos", sWhere, "", "", wfEnumDataSources.Table)

    Do Until oPosRST.EOF

        If Not bProcessPos(oClientInfo, oPosRST(0).lValue, oParams) Then
            bProcess = False
        End If


        oPosRST.MoveNext()

    Loop

End Function

''' <summary>
''' Returns True both after booking and after deliberately skipping (already booked, outside range,
''' not due); every error path exits with the default False.
''' </summary>
Public Shared Function bProcessPos(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer, ByVal oParams As PeriodicBookingParams) As Boolean


    Dim lPeriodNB As Integer
    Dim lStartPeriodNB As Integer
    Dim lEndPeriod As Integer
    Dim lIntervalType As Integer

    Dim lStartPeriod As Integer
    Dim bBookingPosIsDue As Boolean

    Dim lDivisionNr As Integer


    Dim lPosIndex As Integer

    Dim lBookingJournalID As Integer

    Dim sSQL As String

    Dim oRST As Recordset

    Dim oSessionPos As Main.SessionPos
    Dim oOpenItem As Main.SessionPosOpenItem

    Dim oPeriodicBookingPos As Tools.PeriodicBookingPos

    Dim oCostAcc As Main.SessionPosCostAcc
    Dim oSessionPosCostAcc As Main.SessionPosCostAcc

    Dim oSplit As Main.SessionPosSplit
    Dim oBookingPosSplit As Main.SessionPosSplit

    Dim lBookingPosID As Integer
    Dim bCancel As Boolean

    'Init Properties
    oParams.lLastSessionPosID = 0

    'Buchungsdatum und Periode abgleichen
    If dorrador.Sys.Main.Period.glDate2Period(oClientInfo, oParams.dtBookingDate) <> oParams.lBookingPeriod Then
        oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Das Buchungsdatum liegt außerhalb der angegebenen Periode"))
        Exit Function
    End If

    'Check if Booking Pos already booked

    sSQL = "PosID=" & lPosID & " AND Period=" & oParams.lBookingPeriod
    ' One journal row per PosID and Period makes reruns for the same period book nothing twice.
    If gbDBExists(oClientInfo, "PosID", "tdPeriodicBookingJournal", sSQL, wfEnumDataSources.Table) Then
        bProcessPos = True
        Exit Function
    End If

    'Get PosParams
    oRST = grsGetDBRecordset(oClientInfo, "StartPeriod,EndPeriod,IntervalType", "tdPeriodicBookingPos", "PosID=" & lPosID, "", "", wfEnumDataSources.Table)
    If oRST.EOF Then
        oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Lesen der Position."))
        Exit Function
    End If

    lStartPeriod = oRST("StartPeriod").lValue
    lEndPeriod = oRST("EndPeriod").lValue
    lIntervalType = oRST("IntervalType").lValue

    If lStartPeriod > oParams.lBookingPeriod Then
        bProcessPos = True
        Exit Function
    End If

    ' An EndPeriod of 0 counts as no end.
    If lEndPeriod <> 0 And lEndPeriod < oParams.lBookingPeriod Then
        bProcessPos = True
        Exit Function
    End If

    'Check if Pos is Due
    lStartPeriodNB = lStartPeriod Mod 1000
    lPeriodNB = oParams.lBookingPeriod Mod 1000

    bBookingPosIsDue = False


    ' A position is due when its period number matches the start's number modulo the interval
    ' length. E.g. quarterly, start number 2: booking number 8 gives 8 Mod 3 = 2 = 2 Mod 3, due;
    ' number 9 gives 0, not due. Any other IntervalType stays not due and is skipped with True.
    Select Case lIntervalType
        Case 0 'Monatlich
            bBookingPosIsDue = True
        Case 1 '2-Monatlich
            bBookingPosIsDue = (lStartPeriodNB Mod 2 = lPeriodNB Mod 2)
        Case 2 '3-Monatlich
            bBookingPosIsDue = (lStartPeriodNB Mod 3 = lPeriodNB Mod 3)
        Case 3 '6-Monatlich
            bBookingPosIsDue = (lStartPeriodNB Mod 6 = lPeriodNB Mod 6)
        Case 4 '12-Monatlich
            bBookingPosIsDue = (lStartPeriodNB = lPeriodNB)
    End Select

    If Not bBookingPosIsDue Then
        bProcessPos = True
        Exit Function
    End If

    'Check Booking Sessions
    lDivisionNr = oClientInfo.oClientProperties.lDivisionNr

    ' The session is only created once a position is actually due, so a run with nothing due opens
    ' no session.
    If oParams.lSessionID = 0 Then

        ' The journal comes from the per-division setting; the default 0 means no setting exists
        ' and the position fails.
        lBookingJournalID = glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingJournalIDPeriodicBooking' AND DivisionNr=" & lDivisionNr, 0, wfEnumDataSources.Table)
        If lBookingJournalID = 0 Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Das Buchungsjournal für die Wiederkehrenden Buchungen ist nicht konfiguriert."))
            Exit Function
        End If

        bCancel = False
        oParams.lSessionID = Main.SessionMethods.glCreateNewSession(oClientInfo, gsTranslate(oClientInfo, "Wiederkehrende Buchungen"), 7, lDivisionNr, lBookingJournalID, oParams.dtBookingDate, oParams.lBookingPeriod, "", bCancel)
        If oParams.lSessionID = 0 Then Exit Function

        ' Stores the caller's process type on the newly created session row.
        DataMethods2.glDBUpdate(oClientInfo, "tdBookingSessions", "ProcessType=" & oParams.lProcessType, "SessionID=" & oParams.lSessionID)

    End If

    'Create Booking
    oSessionPos = New Main.SessionPos
    oPeriodicBookingPos = New Tools.PeriodicBookingPos
    If oPeriodicBookingPos.bLoad(oClientInfo, lPosID, True) = False Then
        oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Laden der Position."))
        Exit Function
    End If


    ' PosIndex counts the bookings of this position; with no journal rows the default 0 gives
    ' index 1. It suffixes the document number, so "R100" becomes "R100.1", then "R100.2".
    lPosIndex = glGetDBValue(oClientInfo, "MAX(PosIndex)", "tdPeriodicBookingJournal", "PosID=" & lPosID, 0, wfEnumDataSources.Table)
    lPosIndex += 1


    oSessionPos.bInitSessionValues(oClientInfo, oParams.lSessionID)

    oSessionPos.oMember.Prop("SessionID") = oParams.lSessionID
    oSessionPos.oMember.Prop("DivisionNr") = lDivisionNr
    oSessionPos.oMember.Prop("DocumentNumber") = oPeriodicBookingPos.oMember.sProp("DocumentNumber", "") & "." & lPosIndex
    oSessionPos.oMember.Prop("DocumentDate") = oParams.dtBookingDate
    oSessionPos.oMember.Prop("BookingDate") = oParams.dtBookingDate
    oSessionPos.oMember.Prop("BookingPeriod") = oParams.lBookingPeriod
    oSessionPos.oMember.Prop("UserName") = oClientInfo.oClientProperties.sCurrentUser

    oSessionPos.oMember.Prop("TemplateID") = oPeriodicBookingPos.oMember.lProp("TemplateID", 0)
    ' Template values are applied before the debit, credit, amount and tax fields below, so the
    ' position's stored values overwrite what the template sets.
    oSessionPos.bInitTemplateValues(oClientInfo, oPeriodicBookingPos.oMember.lProp("TemplateID", 0))
    oSessionPos.oMember.Prop("DebitAccountType") = oPeriodicBookingPos.oMember.lProp("DebitAccountType", 0)
    oSessionPos.oMember.Prop("DebitAccount") = oPeriodicBookingPos.oMember.lProp("DebitAccount", 0)
    oSessionPos.oMember.Prop("CreditAccountType") = oPeriodicBookingPos.oMember.lProp("CreditAccountType", 0)
    oSessionPos.oMember.Prop("CreditAccount") = oPeriodicBookingPos.oMember.lProp("CreditAccount", 0)
    oSessionPos.oMember.Prop("BookingAmount") = oPeriodicBookingPos.oMember.cProp("BookingAmount", 0D)

    ' The text is cut to 42 characters and gets the two-digit period number and the year part
    ' appended; e.g. "Rent" with period 12003 becomes "Rent 03 12".
    oSessionPos.oMember.Prop("BookingText") = StringFunctions.Left(oPeriodicBookingPos.oMember.sProp("BookingText", ""), 42) & " " & StringFunctions.Format(oParams.lBookingPeriod Mod 1000, "00") & " " & (oParams.lBookingPeriod \ 1000)
    oSessionPos.oMember.Prop("BookingMemo") = oPeriodicBookingPos.oMember.sProp("BookingMemo", "")

    oSessionPos.oMember.Prop("TaxType") = oPeriodicBookingPos.oMember.lProp("TaxType", 0)
    oSessionPos.oMember.Prop("TaxDirection") = oPeriodicBookingPos.oMember.lProp("TaxDirection", 0)
    oSessionPos.oMember.Prop("TaxKey") = oPeriodicBookingPos.oMember.lProp("TaxKey", 0)
    oSessionPos.oMember.Prop("TaxAmount") = oPeriodicBookingPos.oMember.cProp("TaxAmount", 0D)

    oSessionPos.oMember.Prop("OpenItemType") = oPeriodicBookingPos.oMember.lProp("OpenItemType", 0)
    oSessionPos.oMember.Prop("BookingSplitNet") = oPeriodicBookingPos.oMember.lProp("BookingSplitNet", 0)
    oSessionPos.oMember.Prop("BalanceCarry") = oPeriodicBookingPos.oMember.lProp("BalanceCarry", 0)

    ' Types 1 and 3 add an open item numbered with the PosIndex suffix, applying the position's
    ' payment condition only when one is set.
    If oSessionPos.oMember.lProp("OpenItemType", 0) = 1 Or oSessionPos.oMember.lProp("OpenItemType", 0) = 3 Then
        oOpenItem = New Main.SessionPosOpenItem
        oOpenItem.bInitCreation(oClientInfo, oSessionPos)
        oOpenItem.oMember.Prop("OpenItemNumber") = oPeriodicBookingPos.oMember.sProp("OpenItemNumber", "") & "." & lPosIndex

        If oPeriodicBookingPos.oMember.lProp("PaymentCondition", 0) <> 0 Then
            oOpenItem.bSetPaymentCondition(oClientInfo, oPeriodicBookingPos.oMember.lProp("PaymentCondition", 0))
        End If

        oSessionPos.oOpenItems.bAdd(oOpenItem, -1)
    End If

    ' Types 2 and 4 add an open item under the unsuffixed stored number with the full booking
    ' amount as PayedAmount.
    If oSessionPos.oMember.lProp("OpenItemType", 0) = 2 Or oSessionPos.oMember.lProp("OpenItemType", 0) = 4 Then
        oOpenItem = New Main.SessionPosOpenItem
        oOpenItem.bInitCreation(oClientInfo, oSessionPos)
        oOpenItem.oMember.Prop("OpenItemNumber") = oPeriodicBookingPos.oMember.sProp("OpenItemNumber", "")
        oOpenItem.oMember.Prop("PayedAmount") = oPeriodicBookingPos.oMember.cProp("BookingAmount", 0D)
        oSessionPos.oOpenItems.bAdd(oOpenItem, -1)
    End If

    'Kostenstellen
    For Each oCostAcc In oPeriodicBookingPos.oCostAccs
        oSessionPosCostAcc = New Main.SessionPosCostAcc
        ' Members are copied into new session objects, so the stored position's cost accounts are
        ' not attached to the session position.
        oSessionPosCostAcc.oMember.gbNew(oCostAcc.oMember)
        oSessionPos.oCostAccs.bAdd(oSessionPosCostAcc, -1)
    Next

    'Splits
    For Each oSplit In oPeriodicBookingPos.oSplits
        ' Splits are copied the same way as cost accounts.
        oBookingPosSplit = New Main.SessionPosSplit
        oBookingPosSplit.oMember.gbNew(oSplit.oMember)
        oSessionPos.oSplits.bAdd(oBookingPosSplit, -1)
    Next

    oSessionPos.oMember.Prop("CurrUnit") = oPeriodicBookingPos.oMember.sProp("CurrUnit", "")

    ' The new PosID is only read from the member after saving.
    oSessionPos.bSave(oClientInfo, True, True)

    lBookingPosID = oSessionPos.oMember.lProp("PosID", 0)
    oParams.lLastSessionPosID = lBookingPosID

    ' A PosID of 0 after saving writes no journal row and returns False, so the position is not
    ' marked booked and a later run tries it again.
    If lBookingPosID <> 0 Then

        ' This row is what the existence check at the top of bProcessPos finds, and its PosIndex
        ' feeds the MAX lookup for the next booking.
        sSQL = "INSERT INTO tdPeriodicBookingJournal(" & _
        "PosID" & _
        ",SessionPosID" & _
        ",Period" & _
        ",PosIndex)" & _
        "VALUES(" & _
        lPosID & _
        "," & lBookingPosID & _
        "," & oParams.lBookingPeriod & _
        "," & lPosIndex & _
        ")"

        glDBExecute(oClientInfo, sSQL)

        bProcessPos = True

    Else

        bProcessPos = False

    End If

End Function

End Class
