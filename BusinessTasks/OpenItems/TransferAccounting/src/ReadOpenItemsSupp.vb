' Reads a supplier's open items from an external accounting interface as XML and copies them into
' tdOpenItemsCredMain and tdOpenItemsCredSub, as a batch server process. bOpenBatch gets two
' interface objects and a transfer handle and stores them in the shared oParams object.
' bGetItemList turns the filter parameters into a semicolon-separated list of SupplierID values.
' bProcessItem is then called once per ID: it fetches the XML through the second interface and
' inserts or updates each open item and its sub items. bCloseBatch closes the stored transfer, so
' bOpenBatch must succeed before bProcessItem or bCloseBatch can find their objects.
Imports dorrador.BusinessTasks.Accounting

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.PublicEnums

Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.Period
Imports dorrador.Sys.Main.Currencies

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions

Imports dorrador.Sys.Xml
Imports dorrador.Sys.Xml.XmlFunctions


''' <summary>
''' The class has no fields; everything one batch needs is passed between the IServerProcess calls
''' through oParams under the keys Interface, Interface2, Transfer and TargetApp.
''' </summary>
Public Class ReadOpenItemsSupp : Implements IServerProcess

#Region "open/close"
    ''' <summary>
    ''' Returns False and stores nothing in oParams as soon as either interface or the transfer
    ''' cannot be obtained. Only when all three exist are they saved for bProcessItem and
    ''' bCloseBatch.
    ''' </summary>
    Public Function bOpenBatch(ByVal oClientInfo As ClientInfo, _
                               ByVal sParams As String, _
                               ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bOpenBatch
        'bei Eröffnen Schnittstelle öffnen
        Dim lDivisionNr As Integer = oClientInfo.oClientProperties.lDivisionNr
        ' Starts at 0 and is handed to both interface lookups; whatever value it holds afterwards
        ' is the one stored under TargetApp.
        Dim lTargetApp As Integer

        Dim oInterface As AccInterface = BatchTransfer.moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
        If oInterface Is Nothing Then Exit Function
        Dim oInterface2 As AccInterface2 = BatchTransfer.moGetInterface2(oClientInfo, lDivisionNr, lTargetApp)
        If oInterface2 Is Nothing Then Exit Function
        ' The transfer is opened through the first interface, but bProcessItem reads data with it
        ' through the second one. Both interfaces come from the same division and target value.
        Dim oTransfer As Object = oInterface.goInitTransfer(oClientInfo, lDivisionNr)
        If oTransfer Is Nothing Then Exit Function

        'Params abspeichern
        oParams.Prop("Interface") = oInterface
        oParams.Prop("Interface2") = oInterface2
        oParams.Prop("Transfer") = oTransfer
        oParams.Prop("TargetApp") = lTargetApp
        '-----------------------------------------------------------------------------

        bOpenBatch = True
    End Function

    ''' <summary>
    ''' Hands the stored transfer back to the stored interface to close it. A Nothing oParams makes
    ''' the method return False without closing anything.
    ''' </summary>
    Public Function bCloseBatch(ByVal oClientInfo As ClientInfo, _
                                ByVal sParams As String, _
                                ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bCloseBatch
        'bei Abschliessen Schnittstelle schliessen
        If oParams Is Nothing Then Exit Function

        Dim oInterface As AccInterface = oParams.vntProp("Interface")
        Dim oTransfer As Object = oParams.vntProp("Transfer")
        oInterface.gCloseTransfer(oClientInfo, oTransfer)

        '-----------------------------------------------------------------------------

        bCloseBatch = True
    End Function

    ''' <summary>
    ''' The server-process open and close hooks do no work and report success; all setup and
    ''' teardown happens per batch.
    ''' </summary>
    Public Function bOpenServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As Boolean Implements IServerProcess.bOpenServerProcess
        bOpenServerProcess = True
    End Function

    Public Function bCloseServerProcess(ByVal oClientInfo As ClientInfo, _
                                        ByVal sParams As String, _
                                        ByVal bCancel As Boolean) As Boolean Implements IServerProcess.bCloseServerProcess
        bCloseServerProcess = True
    End Function

#End Region

#Region "Einzelverarbeitung"
    ''' <summary>
    ''' Builds a restriction from the supplier number range and the supplier group parameters, then
    ''' returns the matching SupplierID values in sItemList, separated by ";".
    ''' </summary>
    Public Function bGetItemList(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements IServerProcess.bGetItemList
        'Liste von Lieferantennummern erstellen

        Dim sRestrict As String = ""
        Dim oItemList As New FastString

        '---by div clauses
        Dim sClauseXML As String
        ' Each entry pairs a parameter field with a SupplierNumber comparison that has a $1
        ' placeholder. gsBuildClauseFromXML turns these into a restriction from the values found
        ' in sParams.
        sClauseXML = "txtSupplierFromExt:SupplierNumber>='$1';txtSupplierToExt:SupplierNumber<='$1'"

        Dim sAccGroup As String
        sRestrict = gsClauseAnd(sRestrict, gsBuildClauseFromXML(sClauseXML, sParams))
        '---by div clauses

        '---by supplier group

        sAccGroup = gsGetXMLText(sParams, "cboSupplierGroup")
        ' With no group selected, only the number range applies. With a group but an empty
        ' chkSubGroups, only suppliers in exactly that group match.
        If sAccGroup <> "" Then
            Dim sGroupTree As String
            If gsGetXMLText(sParams, "chkSubGroups") = "" Then
                sRestrict = gsClauseAnd(sRestrict, "SupplierGroup=" & gsStr2Sql(sAccGroup))
            Else
                ' For subgroups the group's SupplierGroupTree value is used as a prefix. A tree
                ' value T gives LIKE 'T%', which matches every group whose tree starts with T, the
                ' selected group included.
                sGroupTree = gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", _
                                              "SupplierGroupName=" & gsStr2Sql(sAccGroup))
                If sGroupTree <> "" Then
                    sRestrict = gsClauseAnd(sRestrict, _
                                            "SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups " & _
                                            "WHERE SupplierGroupTree LIKE " & gsStr2Sql(sGroupTree & "%") & ")")
                Else
                    ' A group without a tree value falls back to the exact-group match, so the
                    ' filter stays limited to that one group.
                    sRestrict = gsClauseAnd(sRestrict, "SupplierGroup=" & gsStr2Sql(sAccGroup))
                End If
            End If
        End If
        '---by supplier group

        Dim rsData As Recordset
        ' Ordering by SupplierNumber fixes the order in which items are processed. The list holds
        ' SupplierID values, not supplier numbers, and bProcessItem reads them back with glCInt.
        rsData = grsGetDBRecordset(oClientInfo, "SupplierID", "tdSuppliers", sRestrict, , "SupplierNumber")
        While Not rsData.EOF
            ' Every ID is prefixed with the separator, so the string always starts with one extra
            ' ";".
            oItemList.bAppend(";" & rsData(0).sValue)
            rsData.MoveNext()
        End While

        sItemList = oItemList.sString
        ' Mid from position 2 drops that leading separator: ";17;42" becomes "17;42". With no
        ' matching suppliers the list stays empty.
        sItemList = Mid(sItemList, 2)

        bGetItemList = True
    End Function

    ''' <summary>
    ''' Mirrors one supplier's open items. Each OpenItem node becomes an insert or an update of a
    ''' main row, and each of its SubItem nodes becomes an insert or an update of a sub row under
    ''' that main row's OpenItemID.
    ''' </summary>
    Public Function bProcessItem(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject, ByVal sItemID As String) As Boolean Implements IServerProcess.bProcessItem
        'XML zurückliefern

        Dim oInterface2 As AccInterface2 = oParams.vntProp("Interface2")
        Dim oTransfer As Object = oParams.vntProp("Transfer")

        ' This catches a batch whose bOpenBatch failed, because then oParams holds no interface or
        ' transfer.
        If oInterface2 Is Nothing Or oTransfer Is Nothing Then bProcessItem = False : Exit Function

        'io xml from BDE
        Dim sXMLSend As String
        ' sItemID is the SupplierID from bGetItemList. An empty answer counts as a read error, and
        ' the logged message ends with that ID.
        sXMLSend = oInterface2.gsXmlGetOpenItemsSupp(oClientInfo, oTransfer, glCInt(sItemID))
        If sXMLSend = "" Then
            oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Lesen der Offenen Posten für Lieferant ") _
                                         & sItemID, , wfErrorError)

            bProcessItem = False : Exit Function
        End If
        Dim xmlOpenItems As New XmlDocument
        ' Here loadXML reports parse failure as False. That failure is logged the same way as an
        ' empty answer and stops this supplier.
        If Not xmlOpenItems.loadXML(sXMLSend) Then
            oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Auswerten der Offenen Posten für Lieferant ") _
                                         & sItemID, , wfErrorError)
            bProcessItem = False : Exit Function
        End If

        Dim xnOpenItem, xnSubItem As XmlNode
        Dim sSQLInsert As String        'SQL-MainStatement "INSERT INTO tdOpenItemsCredMain(..) VALUES(...)"
        Dim sSQLInsCols As String       'InsertSpalten-Teil
        Dim sSQLInsVals As String       'InsertWerte-Teil
        Dim sSQLUpdate As String        'SQL-MainStatement "UPDATE tdOpenItemsCredMain SET ..."

        Dim lOpenItemID As Integer
        Dim lSupplierID As Integer
        Dim lAddressID As Integer
        Dim sDocumentNr As String
        Dim dtDueDate As Date
        Dim lPeriod As Integer
        Dim lTempPeriod As Integer

        Dim sCurrUnit As String
        Dim sCurrUnitExternal As String

        Dim bNew As Boolean

        ' Only direct OpenItem children of the root element are processed. The loop variables are
        ' reassigned for every item, except that sCurrUnitExternal from the current item carries
        ' into its sub items.
        For Each xnOpenItem In xmlOpenItems.documentElement.selectNodes("OpenItem")
            sDocumentNr = gsGetXMLSubNodeText(xnOpenItem, "Number")

            ' A missing item number is stored and looked up as "*", so all unnumbered items of one
            ' supplier resolve to the same main row.
            If sDocumentNr = "" Then
                sDocumentNr = "*"
            End If
            ' An existing row is identified by item number plus supplier. A result of 0 makes the
            ' item new.
            lOpenItemID = glGetDBValue(oClientInfo, "OpenItemID", _
                                             "tdOpenItemsCredMain", _
                                             "OpenItemNr=" & gsStr2Sql(sDocumentNr) & _
                                             " AND SupplierID=" & glCInt(sItemID), _
                                             0, _
                                             wfIBXRemote)

            bNew = lOpenItemID = 0
            If bNew Then 'neuer OpenItem
                '-------------------------------------------------------
                ' Insert tdOpenItemsCredMain --------------------------
                '-------------------------------------------------------

                'Offenen Posten zufügen
                lOpenItemID = glGetNextRecordID(oClientInfo, "tdOpenItemsCredMain")

                ' New main rows get BookingID 0, BookingSource 2 and the caller's division. The
                ' sub-row lookups below match on that same source value 2.
                sSQLInsCols = "OpenItemID, OpenItemNr, BookingID, BookingSource, DivisionNr"
                sSQLInsVals = lOpenItemID & _
                              "," & gsStr2Sql(sDocumentNr) & _
                              ",0,2," & _
                              oClientInfo.oClientProperties.lDivisionNr


                ' dtDueDate first holds the initial date and is reused later for the real due
                ' date. A missing or unparsable date falls back to the client's booking date.
                dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnOpenItem, "InitialDate"))
                If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate
                sSQLInsCols = sSQLInsCols & ",InitialDate"
                sSQLInsVals = sSQLInsVals & "," & gsDate2Sql(dtDueDate)

                'Genlp
                lPeriod = glCInt(gsGetXMLSubNodeText(xnOpenItem, "Period"))
                ' A missing or zero Period is derived from the initial date, not from the due
                ' date.
                If lPeriod = 0 Then lPeriod = glDate2Period(oClientInfo, dtDueDate)
                sSQLInsCols = sSQLInsCols & ",Period"
                sSQLInsVals = sSQLInsVals & "," & lPeriod
                ' The period is kept in lTempPeriod because lPeriod is reused further down for the
                ' reminder level, while the currency default still needs the period.
                lTempPeriod = lPeriod

                'Creditor accountNr
                lSupplierID = glCInt(sItemID)
                sSQLInsCols = sSQLInsCols & ",SupplierID"
                sSQLInsVals = sSQLInsVals & "," & lSupplierID

                'AddressID
                lAddressID = glGetDBValue(oClientInfo, "AddressID", _
                                                       "tdSuppliers", _
                                                       "SupplierID=" & lSupplierID, _
                                                       0, _
                                                       wfIBXRemote)
                sSQLInsCols = sSQLInsCols & ",AddressID"
                sSQLInsVals = sSQLInsVals & "," & lAddressID

                'Number
                sSQLInsCols = sSQLInsCols & ",DocumentNr"
                ' The DocumentNr column comes from its own DocumentNr element, separate from the
                ' Number element that fills OpenItemNr.
                sSQLInsVals = sSQLInsVals & "," & gsStr2Sql(gsGetXMLSubNodeText(xnOpenItem, "DocumentNr"))

                'CollectionType
                sSQLInsCols = sSQLInsCols & ",CollectionType"
                sSQLInsVals = sSQLInsVals & "," & gsStr2Sql(gsGetXMLSubNodeText(xnOpenItem, "CollectionType"))

                dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnOpenItem, "DueDate"))
                If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate
                sSQLInsCols = sSQLInsCols & ",DueDate"
                sSQLInsVals = sSQLInsVals & "," & gsDate2Sql(dtDueDate)

                sSQLInsCols = sSQLInsCols & ",DueDateCashDiscount1,DueDateCashDiscount2"
                ' Both cash-discount due dates are written as 0 here. The update branch never
                ' touches them.
                sSQLInsVals = sSQLInsVals & ",0,0"

                'CurrUnit = Hauptwährung
                sCurrUnit = gsGetXMLSubNodeText(xnOpenItem, "CurrUnit")
                ' A missing CurrUnit defaults to the internal currency of the item's period. The
                ' result is also kept in sCurrUnitExternal and written into every sub row of this
                ' item.
                If sCurrUnit = "" Then sCurrUnit = gsCurrUnitInternal(oClientInfo, lTempPeriod)
                sSQLInsCols = sSQLInsCols & ",CurrUnit"
                sSQLInsVals = sSQLInsVals & "," & gsStr2Sql(sCurrUnit)
                sCurrUnitExternal = sCurrUnit

                'Invoiced, payed
                sSQLInsCols = sSQLInsCols & ",SumInvoiced"
                ' Str always uses a period as decimal separator, whatever the locale, so the SQL
                ' literal stays valid. For example, 1234.5 becomes " 1234.5", with a leading space
                ' for non-negative values.
                sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumInvoiced")))

                sSQLInsCols = sSQLInsCols & ",SumPayed"
                sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumPayed")))

                sSQLInsCols = sSQLInsCols & ",SumCashDiscount"
                sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumCashDiscount")))

                'internal values
                sSQLInsCols = sSQLInsCols & ",SumInvoicedInternal"
                sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumInvoicedInternal")))

                sSQLInsCols = sSQLInsCols & ",SumPayedInternal"
                sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumPayedInternal")))

                sSQLInsCols = sSQLInsCols & ",Completed"
                ' Completed and WaitState are written as integers produced by glCInt from the
                ' element text, not as the raw text.
                sSQLInsVals = sSQLInsVals & "," & CStr(glCInt(gsGetXMLSubNodeText(xnOpenItem, "Completed")))

                sSQLInsCols = sSQLInsCols & ",WaitState"
                sSQLInsVals = sSQLInsVals & "," & CStr(glCInt(gsGetXMLSubNodeText(xnOpenItem, "WaitState")))

                ' lPeriod now carries the reminder level. Both reminder columns are only written
                ' when the level is nonzero, so a zero level leaves the column defaults on insert
                ' and the existing values on update.
                lPeriod = glCInt(gsGetXMLSubNodeText(xnOpenItem, "ReminderLevel"))
                If lPeriod <> 0 Then
                    sSQLInsCols = sSQLInsCols & ",ReminderLevel"
                    sSQLInsVals = sSQLInsVals & "," & CStr(lPeriod)

                    sSQLInsCols = sSQLInsCols & ",LastReminderDate"
                    sSQLInsVals = sSQLInsVals & "," & gsDate2Sql(gsGetXMLSubNodeText(xnOpenItem, "LastReminderDate"))
                End If

                'StatementStr
                sSQLInsert = "INSERT INTO tdOpenItemsCredMain(" & sSQLInsCols & ") " & _
                             "VALUES(" & sSQLInsVals & ")"

                'Insert ausführen
                If 0 = glDBExecute(oClientInfo, sSQLInsert) Then
                    ' The first failed write logs the supplier and returns False at once. Any
                    ' remaining open items and sub items of this supplier are then not processed.
                    oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Einfügen des Offenen Posten für Lieferant ") _
                                                 & sItemID, , wfErrorError)
                    bProcessItem = False : Exit Function
                End If
                '-------------------------------------------------------
                ' Insert tdOpenItemsCredMain --------------------------
                '-------------------------------------------------------
            Else
                '-------------------------------------------------------
                ' Update tdOpenItemsCredMain --------------------------
                '-------------------------------------------------------

                dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnOpenItem, "InitialDate"))
                ' On update, the initial date and period are computed only to find the currency
                ' default. OpenItemNr, SupplierID, AddressID, DocumentNr, InitialDate and Period
                ' keep their inserted values.
                If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate

                'Genlp
                lPeriod = glCInt(gsGetXMLSubNodeText(xnOpenItem, "Period"))
                If lPeriod = 0 Then lPeriod = glDate2Period(oClientInfo, dtDueDate)
                lTempPeriod = lPeriod

                'CurrUnit = Hauptwährung
                sCurrUnit = gsGetXMLSubNodeText(xnOpenItem, "CurrUnit")
                If sCurrUnit = "" Then sCurrUnit = gsCurrUnitInternal(oClientInfo, lTempPeriod)
                sCurrUnitExternal = sCurrUnit

                sSQLUpdate = "CollectionType=" & gsStr2Sql(gsGetXMLSubNodeText(xnOpenItem, "CollectionType"))

                dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnOpenItem, "DueDate"))
                If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate
                sSQLUpdate = sSQLUpdate & ",DueDate=" & gsDate2Sql(dtDueDate)

                ' CurrUnit is read again with the same default as above, so it yields the same
                ' value, and the column is overwritten on every run.
                sCurrUnit = gsGetXMLSubNodeText(xnOpenItem, "CurrUnit")
                If sCurrUnit = "" Then sCurrUnit = gsCurrUnitInternal(oClientInfo, lTempPeriod)
                sSQLUpdate = sSQLUpdate & ",CurrUnit=" & gsStr2Sql(sCurrUnit)

                sSQLUpdate = sSQLUpdate & ",SumInvoiced=" & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumInvoiced")))
                sSQLUpdate = sSQLUpdate & ",SumPayed=" & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumPayed")))
                sSQLUpdate = sSQLUpdate & ",SumCashDiscount=" & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumCashDiscount")))
                sSQLUpdate = sSQLUpdate & ",SumInvoicedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumInvoicedInternal")))
                sSQLUpdate = sSQLUpdate & ",SumPayedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(xnOpenItem, "SumPayedInternal")))

                sSQLUpdate = sSQLUpdate & ",Completed=" & CStr(glCInt(gsGetXMLSubNodeText(xnOpenItem, "Completed")))
                sSQLUpdate = sSQLUpdate & ",WaitState=" & CStr(glCInt(gsGetXMLSubNodeText(xnOpenItem, "WaitState")))

                lPeriod = glCInt(gsGetXMLSubNodeText(xnOpenItem, "ReminderLevel"))
                If lPeriod <> 0 Then
                    sSQLUpdate = sSQLUpdate & ",ReminderLevel=" & CStr(lPeriod)

                    sSQLUpdate = sSQLUpdate & ",LastReminderDate=" & gsDate2Sql(gsGetXMLSubNodeText(xnOpenItem, "LastReminderDate"))
                End If

                ' The update is keyed by the OpenItemID found earlier. A return value of 0 is
                ' treated as failure.
                If 0 = glDBUpdate(oClientInfo, "tdOpenItemsCredMain", sSQLUpdate, _
                                  "OpenItemID=" & lOpenItemID) Then
                    oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Aktualisieren des Offenen Posten für Lieferant ") _
                                                 & sItemID, , wfErrorError)
                    bProcessItem = False : Exit Function
                End If
                '-------------------------------------------------------
                ' ENDE Update tdOpenItemsCredMain ---------------------
                '-------------------------------------------------------
            End If

            'MemoText
            gbUpdateMemo(oClientInfo, "tdOpenItemsCredMain", "MemoText", _
                        gsGetXMLSubNodeText(xnOpenItem, "MemoText"), _
                        "OpenItemID=" & lOpenItemID)


            'SubItems
            Dim lBookingID As Integer
            Dim dcAmount As Decimal
            Dim lOpenItemSuppID As Integer
            Dim bNewSub As Boolean


            ' Each sub item is matched to an existing row in up to three steps: by BookingID, then
            ' by DocumentNr, then by invoiced amount. Only when all three steps yield 0 is a new
            ' row inserted.
            For Each xnSubItem In xnOpenItem.selectNodes("SubItem")
                lBookingID = glCInt(gsGetXMLSubNodeText(xnSubItem, "BookingID"))
                sDocumentNr = gsGetXMLSubNodeText(xnSubItem, "DocumentNr")

                ' A nonzero BookingID is matched only against rows this transfer wrote
                ' (BookingSource 2) under the same main row.
                If lBookingID <> 0 Then 'bereits verbucht
                    lOpenItemSuppID = glGetDBValue(oClientInfo, "OpenItemSubID", _
                                                              "tdOpenItemsCredSub", _
                                                              "BookingSource=2 AND BookingID=" & lBookingID & _
                                                              " AND OpenItemID=" & lOpenItemID, _
                                                              0, _
                                                              wfIBXRemote)
                Else
                    ' Without a BookingID, the document number is used instead, again restricted
                    ' to source 2 rows of this main row. With neither, the row starts as
                    ' unmatched.
                    If sDocumentNr <> "" Then

                        lOpenItemSuppID = glGetDBValue(oClientInfo, "OpenItemSubID", _
                                                                     "tdOpenItemsCredSub", _
                                                                     "BookingSource=2 AND DocumentNr=" & gsStr2Sql(sDocumentNr) & _
                                                                     " AND OpenItemID=" & lOpenItemID, _
                                                                     0, _
                                                                     wfIBXRemote)
                    Else

                        lOpenItemSuppID = 0

                    End If

                End If
                If lOpenItemSuppID = 0 Then
                    dcAmount = gcCCur(gsGetXMLSubNodeText(xnSubItem, "Invoiced"))

                    ' Fallback for unmatched sub items with a positive amount: a BookingSource 0
                    ' row with a nonzero BookingID and the same Invoiced value is reused. For
                    ' example, Invoiced 250.00 with no match so far picks an existing source 0 row
                    ' whose Invoiced equals 250. Zero or negative amounts skip this step and give
                    ' a new row.
                    If dcAmount > 0 Then
                        lOpenItemSuppID = glGetDBValue(oClientInfo, "OpenItemSubID", _
                                                                   "tdOpenItemsCredSub", _
                                                                   "BookingSource=0 AND BookingID<>0" & _
                                                                   " AND OpenItemID=" & lOpenItemID & _
                                                                   " AND Invoiced=" & Str(dcAmount), _
                                                                   0, _
                                                                   wfIBXRemote)
                    End If
                End If

                bNewSub = lOpenItemSuppID = 0
                If bNewSub Then 'neuer OpenItem
                    '-------------------------------------------------------
                    ' Insert tdOpenItemsCredSub --------------------------
                    '-------------------------------------------------------

                    'Offenen Posten zufügen
                    lOpenItemSuppID = glGetNextRecordID(oClientInfo, "tdOpenItemsCredSub")

                    ' New sub rows store the XML BookingID (0 when absent) and source 2, so the
                    ' next run can find them again by BookingID or DocumentNr.
                    sSQLInsCols = "OpenItemSubID, OpenItemID, BookingID, BookingSource"
                    sSQLInsVals = lOpenItemSuppID & _
                                  "," & lOpenItemID & _
                                  "," & lBookingID & _
                                  ",2"

                    'DocumentNr
                    sDocumentNr = gsGetXMLSubNodeText(xnSubItem, "DocumentNr")
                    sSQLInsCols = sSQLInsCols & ",DocumentNr"
                    sSQLInsVals = sSQLInsVals & "," & gsStr2Sql(sDocumentNr)

                    'DocumentDate
                    dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnSubItem, "DocumentDate"))
                    If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate
                    sSQLInsCols = sSQLInsCols & ",DocumentDate"
                    sSQLInsVals = sSQLInsVals & "," & gsDate2Sql(dtDueDate)


                    'BookingDate
                    dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnSubItem, "BookingDate"))
                    If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate
                    sSQLInsCols = sSQLInsCols & ",BookingDate"
                    sSQLInsVals = sSQLInsVals & "," & gsDate2Sql(dtDueDate)

                    'Invoiced, payed
                    sSQLInsCols = sSQLInsCols & ",Invoiced"
                    sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Invoiced")))

                    sSQLInsCols = sSQLInsCols & ",Payed"
                    sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Payed")))

                    sSQLInsCols = sSQLInsCols & ",CashDiscount"
                    sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "CashDiscount")))

                    'internal values
                    sSQLInsCols = sSQLInsCols & ",InvoicedInternal"
                    sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "InvoicedInternal")))

                    sSQLInsCols = sSQLInsCols & ",PayedInternal"
                    sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "PayedInternal")))

                    ' The external columns use the item's currency and the same Invoiced and Payed
                    ' values as the plain columns.
                    sSQLInsCols = sSQLInsCols & ",CurrUnitExternal"
                    sSQLInsVals = sSQLInsVals & "," & gsStr2Sql(sCurrUnitExternal)

                    sSQLInsCols = sSQLInsCols & ",InvoicedExternal"
                    sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Invoiced")))

                    sSQLInsCols = sSQLInsCols & ",PayedExternal"
                    sSQLInsVals = sSQLInsVals & "," & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Payed")))

                    'StatementStr
                    sSQLInsert = "INSERT INTO tdOpenItemsCredSub(" & sSQLInsCols & ") " & _
                                 "VALUES(" & sSQLInsVals & ")"

                    'Insert ausführen
                    If 0 = glDBExecute(oClientInfo, sSQLInsert) Then
                        oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Einfügen des Offenen Posten Satzes für Lieferant ") _
                                                     & sItemID, , wfErrorError)
                        bProcessItem = False : Exit Function
                    End If
                    '-------------------------------------------------------
                    ' Insert tdOpenItemsCredSub --------------------------
                    '-------------------------------------------------------
                Else
                    '-------------------------------------------------------
                    ' Update tdOpenItemsCredSub --------------------------
                    '-------------------------------------------------------

                    If lBookingID <> 0 Then sSQLUpdate = "BookingID=" & lBookingID & "," Else sSQLUpdate = ""

                    ' BookingID is prepended, with its own trailing comma, only when it is
                    ' nonzero, so a matched row keeps its existing booking link when the XML has
                    ' none. Otherwise DocumentNr opens the SET list.
                    sDocumentNr = gsGetXMLSubNodeText(xnSubItem, "DocumentNr")
                    sSQLUpdate = sSQLUpdate & "DocumentNr=" & gsStr2Sql(sDocumentNr)

                    dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnSubItem, "DocumentDate"))
                    If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate
                    sSQLUpdate = sSQLUpdate & ",DocumentDate=" & gsDate2Sql(dtDueDate)

                    dtDueDate = gdtCDate(gsGetXMLSubNodeText(xnSubItem, "BookingDate"))
                    If Not gbDate(dtDueDate) Then dtDueDate = oClientInfo.oClientProperties.dtBookingDate
                    sSQLUpdate = sSQLUpdate & ",BookingDate=" & gsDate2Sql(dtDueDate)

                    sSQLUpdate = sSQLUpdate & ",Invoiced=" & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Invoiced")))
                    sSQLUpdate = sSQLUpdate & ",Payed=" & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Payed")))
                    sSQLUpdate = sSQLUpdate & ",CashDiscount=" & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "CashDiscount")))

                    sSQLUpdate = sSQLUpdate & ",InvoicedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "InvoicedInternal")))
                    sSQLUpdate = sSQLUpdate & ",PayedInternal=" & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "PayedInternal")))

                    sSQLUpdate = sSQLUpdate & ",CurrUnitExternal=" & gsStr2Sql(sCurrUnitExternal)
                    sSQLUpdate = sSQLUpdate & ",InvoicedExternal=" & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Invoiced")))
                    sSQLUpdate = sSQLUpdate & ",PayedExternal=" & Str(gcCCur(gsGetXMLSubNodeText(xnSubItem, "Payed")))

                    ' The update is keyed by the matched OpenItemSubID. Even a row found through
                    ' the source 0 fallback keeps its BookingSource, because the SET list never
                    ' includes that column.
                    If 0 = glDBUpdate(oClientInfo, "tdOpenItemsCredSub", sSQLUpdate, _
                                      "OpenItemSubID=" & lOpenItemSuppID) Then
                        oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Fehler beim Aktualisieren des Offenen Posten Satzes für Lieferant ") _
                                                     & sItemID, , wfErrorError)
                        bProcessItem = False : Exit Function
                    End If
                    '-------------------------------------------------------
                    ' ENDE Update tdOpenItemsCredSub ---------------------
                    '-------------------------------------------------------
                End If
            Next xnSubItem

        Next xnOpenItem

        ' True is reached only after every open item and every sub item of the supplier has been
        ' written without a failed insert or update.
        bProcessItem = True
    End Function
#End Region
End Class
