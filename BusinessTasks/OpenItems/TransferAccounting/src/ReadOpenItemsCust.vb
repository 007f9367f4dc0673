' Imports customer open items from an accounting interface into tdOpenItemsDebtMain and
' tdOpenItemsDebtSub as a server process. bGetItemList selects the customer IDs to work on from a
' customer number range and an optional customer group. bOpenBatch obtains the accounting
' interface and opens a transfer object. bProcessItem fetches each customer's open items as XML
' from that interface and inserts or updates head and sub rows, and bCloseBatch closes the
' transfer. The interface and transfer objects are shared only through the oParams DynamicObject
' under the keys Interface and Transfer, so bOpenBatch has to succeed before bProcessItem or
' bCloseBatch can do anything.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Xml.XmlFunctions

Public Class ReadOpenItemsCust : Implements IServerProcess

    ''' <summary>
    ''' Closes the transfer that bOpenBatch stored in oParams, using the interface stored with it; a
    ''' missing oParams returns False without closing anything.
    ''' </summary>
    Public Function bCloseBatch(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As dorrador.Sys.Tools.DynamicObject) As Boolean Implements dorrador.Sys.Main.IServerProcess.bCloseBatch
        If oParams Is Nothing Then Exit Function

        Dim oInterface As AccInterface
        Dim oTransfer As Object

        oInterface = oParams.vntProp("Interface")
        oTransfer = oParams.vntProp("Transfer")
        oInterface.gCloseTransfer(oClientInfo, oTransfer)

        bCloseBatch = True
    End Function

    ''' <summary>
    ''' Returns True and does no cleanup, because the transfer object is closed per batch in
    ''' bCloseBatch.
    ''' </summary>
    Public Function bCloseServerProcess(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements dorrador.Sys.Main.IServerProcess.bCloseServerProcess
        bCloseServerProcess = True
    End Function

    ''' <summary>
    ''' Builds sItemList as the semicolon-separated CustomerIDs of all customers matching the number
    ''' range and group filters in sParams, ordered by CustomerNumber.
    ''' </summary>
    Public Function bGetItemList(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements dorrador.Sys.Main.IServerProcess.bGetItemList
        Dim sClause As String, oReturns As dorrador.Sys.Data.Recordset, sCriteria As String
        Dim oList As FastString
        Dim sCustomerGroup As String, sTemp As String

        sClause = ""

        oList = New FastString

        ' The two criteria pair the from and to fields of sParams with a lower and an upper
        ' CustomerNumber bound, with $1 standing for the field value; gsBuildClauseFromXML turns
        ' them into a clause that is ANDed onto sClause.
        sCriteria = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCriteria, sParams))

        'Kundengruppe (Baum)
        sCustomerGroup = gsGetXMLText(sParams, "cboCustomerGroup")
        If sCustomerGroup <> "" Then
            ' An empty chkSubGroups value restricts the list to exactly the selected group.
            If gsGetXMLText(sParams, "chkSubGroups") = "" Then
                sClause = gsClauseAnd(sClause, "CustomerGroup=" & gsStr2Sql(sCustomerGroup))
            Else
                ' With subgroups, the group's CustomerGroupTree value is used as a LIKE prefix, so
                ' a tree value "0102" also matches groups whose tree is "010203"; an empty tree
                ' value falls back to the exact group match.
                sTemp = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" & gsStr2Sql(sCustomerGroup), "")
                If sTemp <> "" Then
                    sClause = gsClauseAnd(sClause, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " & gsStr2Sql(sTemp & "%") & ")")
                Else
                    sClause = gsClauseAnd(sClause, "CustomerGroup=" & gsStr2Sql(sCustomerGroup))
                End If
            End If
        End If

        ' Only CustomerID is selected, so Item(0) in the loop below is that ID.
        oReturns = grsGetDBRecordset(oClientInfo, "CustomerID", "tdCustomers", sClause, "", "CustomerNumber")

        ' Each ID is prefixed with ";", giving e.g. ";12;15;40"; Mid$ from position 2 then drops
        ' the first separator to yield "12;15;40", and an empty result stays empty.
        While Not oReturns.EOF
            oList.bAppend(";" & oReturns.Item(0).sValue)
            oReturns.MoveNext()
        End While

        sItemList = oList.sString
        sItemList = Mid$(sItemList, 2)

        bGetItemList = True
    End Function

    ''' <summary>
    ''' Opens the transfer for the client's current division and stores Interface, Transfer and
    ''' TargetApp in oParams for the later calls; returns False and stores nothing if either the
    ''' interface or the transfer cannot be obtained.
    ''' </summary>
    Public Function bOpenBatch(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As dorrador.Sys.Tools.DynamicObject) As Boolean Implements dorrador.Sys.Main.IServerProcess.bOpenBatch
        Dim lTargetApp As Integer
        Dim lDivisionNr As Integer
        Dim oInterface As AccInterface
        Dim oTransfer As Object

        lDivisionNr = oClientinfo.oClientProperties.lDivisionNr

        oInterface = BatchTransfer.moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
        If oInterface Is Nothing Then Exit Function

        'Buchungsliste Transferobjekt öffnen
        oTransfer = oInterface.goInitTransfer(oClientinfo, lDivisionNr)
        If oTransfer Is Nothing Then Exit Function

        oParams.set_Prop("Interface", oInterface)
        oParams.set_Prop("Transfer", oTransfer)
        oParams.set_Prop("TargetApp", lTargetApp)

        bOpenBatch = True
    End Function

    ''' <summary>
    ''' Returns True without any process-wide setup; all per-batch state is created in bOpenBatch.
    ''' </summary>
    Public Function bOpenServerProcess(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As Boolean Implements dorrador.Sys.Main.IServerProcess.bOpenServerProcess
        bOpenServerProcess = True
    End Function

    ''' <summary>
    ''' Imports the open items of the one customer whose CustomerID is sItemID: each OpenItem node
    ''' of the XML creates or updates one tdOpenItemsDebtMain head, and each of its SubItem nodes
    ''' one tdOpenItemsDebtSub row. The first failing step logs an error to oClientInfo.oErrors and
    ''' returns False, and rows already written for earlier nodes are not rolled back here.
    ''' </summary>
    Public Function bProcessItem(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As dorrador.Sys.Tools.DynamicObject, ByVal sItemID As String) As Boolean Implements dorrador.Sys.Main.IServerProcess.bProcessItem
        Dim oInterface As AccInterface
        Dim oTransfer As Object
        Dim sXML As String, oDoc As XmlDocument, oNode As XmlNode, oSubnode As XmlNode
        Dim bNew As Boolean
        Dim sClause As String, sName1 As String, sItems As String
        Dim lOpenItemID As Integer, lPeriod As Integer, lTemp As Integer
        Dim lBookingID As Integer, lOpenItemSubID As Integer
        Dim dtTemp As Date
        Dim sCurrUnitInternal As String, sCurrUnitExternal As String, sCurrUnit As String
        Dim cAmount As Decimal

        oInterface = oParams.vntProp("Interface")
        oTransfer = oParams.vntProp("Transfer")
        ' Both objects come from bOpenBatch; if either is missing the item fails with no error
        ' logged.
        If oInterface Is Nothing Or oTransfer Is Nothing Then Exit Function

        'XML-Nachricht vom Finanzen Modul abholen
        sXML = oInterface.gsXmlGetOpenItemsCust(oClientInfo, oTransfer, glCInt(sItemID))

        ' An empty reply from the interface and XML that does not parse are both reported as
        ' errors for this customer and end the item with False.
        If sXML = "" Then
            oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Lesen der Offenen Posten für Kunde ") & sItemID, "", wfEnumErrorTypes.wfError, 0)
            Exit Function
        End If

        'Daten dekodieren
        oDoc = New XmlDocument
        If oDoc.loadXML(sXML) = False Then
            oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Auswerten der Offenen Posten für Kunde ") & sItemID, "", wfEnumErrorTypes.wfError, 0)
            Exit Function
        End If

        ' A document with no OpenItem nodes writes nothing and still returns True.
        For Each oNode In oDoc.documentElement.selectNodes("OpenItem")
            'Offenen Posten Haupt suchen
            sName1 = gsGetXMLSubNodeText(oNode, "Number", "")
            ' Items without a Number share the head numbered "*", so several such items of one
            ' customer all write to the same head row.
            If sName1 = "" Then sName1 = "*"
            ' Heads are matched per customer by OpenItemNr; a result of 0 means no match and leads
            ' to an insert with a fresh ID.
            lOpenItemID = glGetDBValue(oClientInfo, "OpenItemID", "tdOpenItemsDebtMain", "OpenItemNr=" & gsStr2Sql(sName1) & " AND CustomerID=" & glCInt(sItemID))

            bNew = (lOpenItemID = 0)
            If bNew = True Then 'Neuen Satz einfügen
                lOpenItemID = glGetNextRecordID(oClientInfo, "tdOpenItemsDebtMain")
                sItems = "OpenItemID, OpenItemNr, BookingID, BookingSource, DivisionNr"
                ' New heads get BookingID 0, BookingSource 2 and the division of the current
                ' client.
                sClause = lOpenItemID & "," & gsStr2Sql(sName1) & ",0,2," & oClientInfo.oClientProperties.lDivisionNr

                'Buchungsdatum OP und Buchungsjahr
                dtTemp = gdtCDate(gsGetXMLSubNodeText(oNode, "InitialDate", ""))
                ' A missing or invalid date falls back to the client's booking date; the same rule
                ' is applied to every date column below except LastReminderDate.
                If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate
                sItems = sItems & ",InitialDate"
                sClause = sClause & "," & gsDate2Sql(dtTemp)

                lPeriod = glCInt(gsGetXMLSubNodeText(oNode, "Period", ""))
                ' A missing or zero Period is derived from the initial date, so it agrees with the
                ' InitialDate written when the XML gives no period.
                If lPeriod = 0 Then lPeriod = glDate2Period(oClientInfo, dtTemp)
                sItems = sItems & ",Period"
                sClause = sClause & "," & lPeriod

                'Kunde
                lTemp = glCInt(sItemID)
                sItems = sItems & ",CustomerID"
                sClause = sClause & "," & lTemp
                lTemp = glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lTemp)
                sItems = sItems & ",AddressID"
                sClause = sClause & "," & lTemp

                'Rechnungsnummer, Mahnverfahren
                sItems = sItems & ",DocumentNr"
                sClause = sClause & "," & gsStr2Sql(gsGetXMLSubNodeText(oNode, "DocumentNr", ""))
                sItems = sItems & ",CollectionType"
                sClause = sClause & "," & gsStr2Sql(gsGetXMLSubNodeText(oNode, "CollectionType", ""))

                'Fälligkeit
                dtTemp = gdtCDate(gsGetXMLSubNodeText(oNode, "DueDate", ""))
                If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate
                sItems = sItems & ",DueDate"
                sClause = sClause & "," & gsDate2Sql(dtTemp)
                sItems = sItems & ",DueDateCashDiscount1,DueDateCashDiscount2"
                ' The cash discount due dates are written as 0 on insert, and the update branch
                ' never touches them.
                sClause = sClause & ",0,0"

                'Währungen
                sCurrUnit = gsGetXMLSubNodeText(oNode, "CurrUnit", "")
                ' A missing CurrUnit falls back to the internal currency of the period; the chosen
                ' unit is kept in sCurrUnitInternal because the sub rows of this head store it as
                ' CurrUnitExternal.
                If sCurrUnit = "" Then sCurrUnit = gsCurrUnitInternal(oClientInfo, lPeriod)
                sItems = sItems & ",CurrUnit"
                sClause = sClause & "," & gsStr2Sql(sCurrUnit)
                sCurrUnitInternal = sCurrUnit

                'Summen
                sItems = sItems & ",SumInvoiced"
                ' Str always formats with a period as the decimal separator, so 1234.5 becomes "
                ' 1234.5" in any locale and stays a valid SQL number literal.
                sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumInvoiced", "")))
                sItems = sItems & ",SumPayed"
                sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumPayed", "")))
                sItems = sItems & ",SumCashDiscount"
                sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumCashDiscount", "")))

                sItems = sItems & ",SumInvoicedInternal"
                sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumInvoicedInternal", "")))
                sItems = sItems & ",SumPayedInternal"
                sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumPayedInternal", "")))

                sItems = sItems & ",Completed"
                sClause = sClause & "," & glCInt(gsGetXMLSubNodeText(oNode, "Completed", ""))

                sItems = sItems & ",WaitState"
                sClause = sClause & "," & glCInt(gsGetXMLSubNodeText(oNode, "WaitState", ""))

                'Mahnstufe, letztes Mahndatum
                lTemp = glCInt(gsGetXMLSubNodeText(oNode, "ReminderLevel", ""))
                ' Reminder level and last reminder date are written only when the level is
                ' nonzero; a level of 0 leaves both columns at their defaults on insert and
                ' unchanged on update.
                If lTemp <> 0 Then
                    sItems = sItems & ",ReminderLevel"
                    sClause = sClause & "," & lTemp
                    sItems = sItems & ",LastReminderDate"
                    sClause = sClause & "," & gsDate2Sql(gsGetXMLSubNodeText(oNode, "LastReminderDate", ""))
                End If

                sClause = "INSERT INTO tdOpenItemsDebtMain(" & sItems & ") VALUES(" & sClause & ")"
                ' A return of 0 from glDBExecute is treated as a failed insert.
                If glDBExecute(oClientInfo, sClause) = 0 Then
                    oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Einfügen des Offenen Posten für Kunde ") & sItemID, "", wfEnumErrorTypes.wfError, 0)
                    Exit Function
                End If
            Else 'Satz aktualisieren
                ' In the update branch InitialDate and Period are computed only to choose the
                ' fallback currency; neither column is rewritten, and neither are OpenItemNr,
                ' DocumentNr or AddressID.
                dtTemp = gdtCDate(gsGetXMLSubNodeText(oNode, "InitialDate", ""))
                If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate

                lPeriod = glCInt(gsGetXMLSubNodeText(oNode, "Period", ""))
                If lPeriod = 0 Then lPeriod = glDate2Period(oClientInfo, dtTemp)

                sCurrUnit = gsGetXMLSubNodeText(oNode, "CurrUnit", "")
                If sCurrUnit = "" Then sCurrUnit = gsCurrUnitInternal(oClientInfo, lPeriod)
                sCurrUnitInternal = sCurrUnit

                sClause = "CollectionType=" & gsStr2Sql(gsGetXMLSubNodeText(oNode, "CollectionType", ""))
                dtTemp = gdtCDate(gsGetXMLSubNodeText(oNode, "DueDate", ""))
                If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate
                sClause = sClause & ",DueDate=" & gsDate2Sql(dtTemp)

                'Währungen
                sCurrUnit = gsGetXMLSubNodeText(oNode, "CurrUnit", "")
                If sCurrUnit = "" Then sCurrUnit = gsCurrUnitInternal(oClientInfo, lPeriod)
                sClause = sClause & ",CurrUnit=" & gsStr2Sql(sCurrUnit)

                'Summen
                sClause = sClause & ",SumInvoiced=" & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumInvoiced", "")))
                sClause = sClause & ",SumPayed=" & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumPayed", "")))
                sClause = sClause & ",SumCashDiscount=" & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumCashDiscount", "")))

                sClause = sClause & ",SumInvoicedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumInvoicedInternal", "")))
                sClause = sClause & ",SumPayedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(oNode, "SumPayedInternal", "")))

                sClause = sClause & ",Completed=" & glCInt(gsGetXMLSubNodeText(oNode, "Completed", ""))
                sClause = sClause & ",WaitState=" & glCInt(gsGetXMLSubNodeText(oNode, "WaitState", ""))

                'Mahnstufe, letztes Mahndatum
                lTemp = glCInt(gsGetXMLSubNodeText(oNode, "ReminderLevel", ""))
                If lTemp <> 0 Then
                    sClause = sClause & ",ReminderLevel=" & lTemp
                    sClause = sClause & ",LastReminderDate=" & gsDate2Sql(gsGetXMLSubNodeText(oNode, "LastReminderDate", ""))
                End If

                ' The update is keyed on the OpenItemID found above; a return of 0 is treated as
                ' failure.
                If glDBUpdate(oClientInfo, "tdOpenItemsDebtMain", sClause, "OpenItemID=" & lOpenItemID) = 0 Then
                    oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Aktualisieren des Offenen Posten für Kunde ") & sItemID, "", wfEnumErrorTypes.wfError, 0)
                    Exit Function
                End If
            End If

            'MemoFeld schreiben
            gbUpdateMemo(oClientInfo, "tdOpenItemsDebtMain", "MemoText", gsGetXMLSubNodeText(oNode, "MemoText", ""), "OpenItemID=" & lOpenItemID)

            'Unterpositionen
            For Each oSubnode In oNode.selectNodes("SubItem")
                ' Sub rows are looked up under this head in order: by BookingID among
                ' BookingSource 2 rows, else by DocumentNr among BookingSource 2 rows, else not at
                ' all; sCurrUnitExternal holds the sub node's DocumentNr here.
                lBookingID = glCInt(gsGetXMLSubNodeText(oSubnode, "BookingID", ""))
                sCurrUnitExternal = gsGetXMLSubNodeText(oSubnode, "DocumentNr", "")

                If lBookingID <> 0 Then
                    lOpenItemSubID = glGetDBValue(oClientInfo, "OpenItemSubID", "tdOpenItemsDebtSub", "BookingSource=2 AND BookingID=" & lBookingID & " AND OpenItemID=" & lOpenItemID)
                ElseIf sCurrUnitExternal <> "" Then
                    lOpenItemSubID = glGetDBValue(oClientInfo, "OpenItemSubID", "tdOpenItemsDebtSub", "BookingSource=2 AND DocumentNr=" & gsStr2Sql(sCurrUnitExternal) & " AND OpenItemID=" & lOpenItemID)
                Else
                    lOpenItemSubID = 0
                End If

                ' Last fallback: a positive Invoiced amount may match a sub-entry with
                ' BookingSource 0 and a nonzero BookingID under the same head. The update
                ' below keeps its BookingID and leaves BookingSource at 0.
                If lOpenItemSubID = 0 Then
                    cAmount = gcCCur(gsGetXMLSubNodeText(oSubnode, "Invoiced", ""))
                    If cAmount > 0 Then
                        lOpenItemSubID = glGetDBValue(oClientInfo, "OpenItemSubID", "tdOpenItemsDebtSub", "BookingSource=0 AND BookingID<>0 AND OpenItemID=" & lOpenItemID & " AND Invoiced=" & Str(cAmount))
                    End If
                End If

                bNew = (lOpenItemSubID = 0)
                If bNew = True Then 'Neuen Satz einfügen
                    ' New sub rows keep the XML BookingID, which may be 0, and get BookingSource
                    ' 2, which is what the first two lookups search for. As long as BookingID or
                    ' DocumentNr is set, a repeated import therefore updates the row instead of
                    ' inserting it again.
                    lOpenItemSubID = glGetNextRecordID(oClientInfo, "tdOpenItemsDebtSub")
                    sItems = "OpenItemSubID, OpenItemID, BookingID, BookingSource"
                    sClause = lOpenItemSubID & "," & lOpenItemID & "," & lBookingID & ",2"

                    sCurrUnitExternal = gsGetXMLSubNodeText(oSubnode, "DocumentNr", "")
                    sItems = sItems & ",DocumentNr"
                    sClause = sClause & "," & gsStr2Sql(sCurrUnitExternal)

                    dtTemp = gdtCDate(gsGetXMLSubNodeText(oSubnode, "DocumentDate", ""))
                    If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate
                    sItems = sItems & ",DocumentDate"
                    sClause = sClause & "," & gsDate2Sql(dtTemp)

                    dtTemp = gdtCDate(gsGetXMLSubNodeText(oSubnode, "BookingDate", ""))
                    If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate
                    sItems = sItems & ",BookingDate"
                    sClause = sClause & "," & gsDate2Sql(dtTemp)

                    sItems = sItems & ",Invoiced"
                    sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Invoiced", "")))
                    sItems = sItems & ",Payed"
                    sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Payed", "")))
                    sItems = sItems & ",CashDiscount"
                    sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "CashDiscount", "")))

                    sItems = sItems & ",InvoicedInternal"
                    sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "InvoicedInternal", "")))
                    sItems = sItems & ",PayedInternal"
                    sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "PayedInternal", "")))

                    sItems = sItems & ",CurrUnitExternal"
                    ' CurrUnitExternal takes the head's currency from sCurrUnitInternal, and
                    ' InvoicedExternal and PayedExternal repeat the Invoiced and Payed values of
                    ' the sub node.
                    sClause = sClause & "," & gsStr2Sql(sCurrUnitInternal)
                    sItems = sItems & ",InvoicedExternal"
                    sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Invoiced", "")))
                    sItems = sItems & ",PayedExternal"
                    sClause = sClause & "," & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Payed", "")))

                    sClause = "INSERT INTO tdOpenItemsDebtSub(" & sItems & ") VALUES(" & sClause & ")"
                    If glDBExecute(oClientInfo, sClause) = 0 Then
                        oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Einfügen des Offenen Posten Satzes für Kunde ") & sItemID, "", wfEnumErrorTypes.wfError, 0)
                        Exit Function
                    End If
                Else
                    ' A BookingID of 0 in the XML keeps the entry's own BookingID.
                    If lBookingID <> 0 Then sClause = "BookingID=" & lBookingID & "," Else sClause = ""
                    ' sClause either is empty or ends in a comma at this point, so DocumentNr can
                    ' always follow directly. The update rewrites the same columns as the insert
                    ' except OpenItemID and BookingSource.
                    sCurrUnitExternal = gsGetXMLSubNodeText(oSubnode, "DocumentNr", "")
                    sClause = sClause & "DocumentNr=" & gsStr2Sql(sCurrUnitExternal)

                    dtTemp = gdtCDate(gsGetXMLSubNodeText(oSubnode, "DocumentDate", ""))
                    If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate
                    sClause = sClause & ",DocumentDate=" & gsDate2Sql(dtTemp)

                    dtTemp = gdtCDate(gsGetXMLSubNodeText(oSubnode, "BookingDate", ""))
                    If gbDate(dtTemp) = False Then dtTemp = oClientInfo.oClientProperties.dtBookingDate
                    sClause = sClause & ",BookingDate=" & gsDate2Sql(dtTemp)

                    sClause = sClause & ",Invoiced=" & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Invoiced", "")))
                    sClause = sClause & ",Payed=" & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Payed", "")))
                    sClause = sClause & ",CashDiscount=" & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "CashDiscount", "")))

                    sClause = sClause & ",InvoicedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "InvoicedInternal", "")))
                    sClause = sClause & ",PayedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "PayedInternal", "")))

                    sClause = sClause & ",CurrUnitExternal=" & gsStr2Sql(sCurrUnitInternal)
                    sClause = sClause & ",InvoicedExternal=" & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Invoiced", "")))
                    sClause = sClause & ",PayedExternal=" & Str(gcCCur(gsGetXMLSubNodeText(oSubnode, "Payed", "")))

                    ' The update is keyed on OpenItemSubID; a return of 0 is treated as failure.
                    If glDBUpdate(oClientInfo, "tdOpenItemsDebtSub", sClause, "OpenItemSubID=" & lOpenItemSubID) = 0 Then
                        oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Aktualisieren des Offenen Posten Satzes für Kunde ") & sItemID, "", wfEnumErrorTypes.wfError, 0)
                        Exit Function
                    End If
                End If
            Next oSubnode

        Next oNode

        ' Reached only after every head and sub row of the document has been written.
        bProcessItem = True
    End Function

End Class
