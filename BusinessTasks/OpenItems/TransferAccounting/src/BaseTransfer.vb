' Exports customer and supplier master data to the accounting interface that
' BatchTransfer.goGetInterface returns for the current division. The list functions build a
' comma-separated ID list from the XML filter parameters through mbGetCustomerList or
' mbGetSupplierList. Depending on the interface's transfer types, they either hand that list back
' to the caller or transfer each record themselves. The transfer functions skip the selection and
' push a caller-supplied ID list. A transfer run calls goInitTransfer, then gbStartTransfer where
' used, then one call per record, then gCloseTransfer, and finally mSaveDate on success. That
' stored LastCustDate/LastSuppDate stamp later limits selection to changed records when
' OnlyChangedBaseData is set.
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks

''' <summary>Stellt die Methoden für den Debitoren- und Kreditoren-Stammdatenexport zur Verfügung.</summary>
Public Class BaseTransfer
    ''' <summary>Liest die Stammdaten der zu übertragenden Kunden aus.</summary>
    Public Shared Function gsGetCustomerList(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                            ByVal sXmlParams As String) As String

        ' Overload without a target application; it forwards 0 as lTargetApp to the three-argument
        ' version.
        Return gsGetCustomerList(oClientInfo, sXmlParams, 0)

    End Function

    ''' <summary>Liest die Stammdaten der zu übertragenden Kunden aus.</summary>
    Public Shared Function gsGetCustomerList(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                            ByVal sXmlParams As String, _
                                            ByVal lTargetApp As Integer) As String

        Dim sMsg As String = ""
        Dim sTmp As String = ""
        Dim sAllowedTransfers As String = ""
        Dim sSingleTransferSuccess As String = ""
        ' Starts as False. The selected list always holds at least one ID, so the loop assigns it
        ' at least once before it is tested.
        Dim bSuccess As Boolean
        Dim vTrans As Object
        Dim oParams As DynamicObject
        Dim sCustomerList() As String
        Dim iCnt As Integer
        Dim oAccInterface As AccInterface

        'Exportecode abfragen:
        oAccInterface = BatchTransfer.goGetInterface(oClientInfo, -1, lTargetApp)
        ' With no interface nothing can be selected or transferred, so the translated message is
        ' the whole result.
        If oAccInterface Is Nothing Then
            sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Initialisieren der Übergabeschnittstelle")
            Return sMsg
        End If

        'Kunden aus Anfrage auslesen:
        If mbGetCustomerList(oClientInfo, sXmlParams, sTmp) = False Then Return sTmp

        'Check, if transfer is supported:
        Call oAccInterface.gbCheckTransferTypes(oClientInfo, sAllowedTransfers)
        ' Wraps the code list in semicolons so the InStr tests below match whole codes only, e.g.
        ' "13;5" becomes ";13;5;", which contains ";5;" but not ";3;".
        sAllowedTransfers = ";" & sAllowedTransfers & ";"

        'First do customer/supplier base data:
        If dorrador.Sys.Tools.StringFunctions.InStr(1, sAllowedTransfers, ";3;", True) > 0 Then Return "OK;" & sTmp
        ' Type 3 is tested first, so an interface offering both 3 and 5 gets the ID list back as
        ' "OK;12,15" and nothing is transferred here. Only type 5 makes this function run the
        ' transfer itself.
        If dorrador.Sys.Tools.StringFunctions.InStr(1, sAllowedTransfers, ";5;", True) > 0 Then

            'Init transfer:
            vTrans = oAccInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr)
            ' A failed init leaves nothing open, so the error text from oClientInfo.oErrors is
            ' returned without closing.
            If vTrans Is Nothing Then
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der Kunden")
                sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                        oClientInfo.oErrors.sErrText
                Return sMsg
            End If

            'Start transfer:
            oParams = New DynamicObject()
            ' The started transfer is flagged as type 3 (customer base data) even though this
            ' branch was chosen by type 5.
            oParams.Prop("TransferType") = 3
            If oAccInterface.gbStartTransfer(oClientInfo, vTrans, oParams, True) = False Then
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der Kunden")
                sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                        oClientInfo.oErrors.sErrText
                ' The transfer was already opened by goInitTransfer, so it is closed before the
                ' error is returned.
                oAccInterface.gCloseTransfer(oClientInfo, vTrans)
                Return sMsg
            End If

            'Enthaltene Kunden an Ablage übergeben/Kundendaten aktualisieren:
            sCustomerList = dorrador.Sys.Tools.StringFunctions.Split(sTmp, ",")
            ' Walks every selected ID in order and stops at the first one the interface rejects.
            For iCnt = 0 To dorrador.Sys.Tools.BasicFunctions.UBound(sCustomerList)

                ' Each list entry is converted with CInt, so the list must hold only numeric IDs.
                ' mbGetCustomerList fills it from the CustomerID column.
                bSuccess = oAccInterface.gbTransferCustomer(oClientInfo, vTrans, CInt(sCustomerList(iCnt)), sSingleTransferSuccess)
                If bSuccess = False Then
                    sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen des Kunden")
                    sMsg = sMsg & " " & sCustomerList(iCnt) & " "
                    sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                            oClientInfo.oErrors.sErrText

                    ' Later IDs are not attempted once one fails, and bSuccess stays False so the
                    ' date stamp is not saved.
                    Exit For
                End If

            Next

            'Übergabe beenden:
            oAccInterface.gCloseTransfer(oClientInfo, vTrans)

            'Übergabe beenden:
            oAccInterface.gCloseTransfer(oClientInfo, Nothing)

            'Save date:
            If bSuccess = True Then
                ' Stores the current time as LastCustDate. With OnlyChangedBaseData on, the next
                ' selection only includes customers or addresses changed or created since then.
                Call mSaveDate(oClientInfo, True)
                ' Returns the number of transferred records, e.g. the list "12,15,20" splits into
                ' a zero-based array with upper bound 2, giving "OK2;3".
                Return "OK2;" & _
                    CStr(dorrador.Sys.Tools.BasicFunctions.UBound(sCustomerList) + 1)
            End If

        Else
            ' Reached when the interface offers neither type 3 nor type 5.
            Return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Übertragen von Kunden wird von der ausgewählten Schnittstelle nicht unterstützt.")
        End If

        ' Only reached after a failed record, and then holds that record's error text.
        Return sMsg
    End Function

    ''' <summary>Überträgt die Stammdaten der angegebenen Kunden.</summary>
    Public Shared Function gsTransferCustomers(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                             ByVal sIDs As String) As String

        ' Overload without a target application; it forwards 0 as lTargetApp.
        Return gsTransferCustomers(oClientInfo, sIDs, 0)

    End Function

    ''' <summary>Überträgt die Stammdaten der angegebenen Kunden.</summary>
    Public Shared Function gsTransferCustomers(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                             ByVal sIDs As String, _
                                             ByVal lTargetApp As Integer) As String

        Dim sMsg As String = ""
        Dim sTmp As String = ""
        Dim bSuccess As Boolean
        Dim vTrans As Object
        Dim sCustomerList() As String
        Dim iCnt As Integer
        Dim oAccInterface As AccInterface

        'Exportecode abfragen:
        oAccInterface = BatchTransfer.goGetInterface(oClientInfo, -1, lTargetApp)
        If oAccInterface Is Nothing Then
            sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Initialisieren der Übergabeschnittstelle")
            Return sMsg
        End If

        'Init transfer:
        vTrans = oAccInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr)
        ' Unlike the list functions, this path does not check the supported transfer types and
        ' does not call gbStartTransfer before sending records.
        If vTrans Is Nothing Then
            sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der Kunden")
            sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                    oClientInfo.oErrors.sErrText
            Return sMsg
        End If

        'Enthaltene Kunden an Ablage übergeben/Kundendaten aktualisieren:
        sCustomerList = dorrador.Sys.Tools.StringFunctions.Split(sIDs, ",")
        ' Every ID is attempted even after a failure. There is no Exit For, so one bad record does
        ' not stop the rest.
        For iCnt = 0 To dorrador.Sys.Tools.BasicFunctions.UBound(sCustomerList)

            ' sIDs comes from the caller, so each comma-separated entry must convert with CInt.
            bSuccess = oAccInterface.gbTransferCustomer(oClientInfo, vTrans, CInt(sCustomerList(iCnt)), sTmp)
            If bSuccess = False Then
                ' sMsg is reassigned rather than appended, so after several failures only the last
                ' failing ID and its error text remain.
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen des Kunden")
                sMsg = sMsg & " " & sCustomerList(iCnt) & " "
                sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                        oClientInfo.oErrors.sErrText
            End If

        Next

        'Übergabe beenden:
        oAccInterface.gCloseTransfer(oClientInfo, vTrans)

        'Übergabe beenden:
        oAccInterface.gCloseTransfer(oClientInfo, Nothing)

        'Save date:
        If bSuccess = True AndAlso sMsg = "" Then
            ' bSuccess reflects only the last ID, so the empty sMsg check is what detects an
            ' earlier failure. The date is saved only when every ID succeeded.
            Call mSaveDate(oClientInfo, True)
            Return "OK"
        End If

        ' Holds the error text of the last failing ID. It is empty only if bSuccess was False
        ' without any message, which the loop cannot produce for a non-empty list.
        Return sMsg
    End Function

    ''' <summary>Liest die Stammdaten der zu übertragenden Lieferanten aus.</summary>
    Public Shared Function gsGetSupplierList(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                            ByVal sXmlParams As String) As String

        ' Overload without a target application; it forwards 0 as lTargetApp.
        Return gsGetSupplierList(oClientInfo, sXmlParams, 0)

    End Function

    ''' <summary>Liest die Stammdaten der zu übertragenden Lieferanten aus.</summary>
    Public Shared Function gsGetSupplierList(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                            ByVal sXmlParams As String, _
                                            ByVal lTargetApp As Integer) As String

        Dim sMsg As String = ""
        Dim sTmp As String = ""
        Dim sAllowedTransfers As String = ""
        Dim sSingleTransferSuccess As String = ""
        ' Starts as False. The selected supplier list is never empty, so the loop assigns it at
        ' least once.
        Dim bSuccess As Boolean
        Dim vTrans As Object
        Dim oParams As DynamicObject
        Dim sSupplierList() As String
        Dim iCnt As Integer
        Dim oAccInterface As AccInterface

        'Exportecode abfragen:
        oAccInterface = BatchTransfer.goGetInterface(oClientInfo, -1, lTargetApp)
        ' With no interface nothing can be selected or transferred, so the translated message is
        ' returned.
        If oAccInterface Is Nothing Then
            sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Initialisieren der Übergabeschnittstelle")
            Return sMsg
        End If

        'Lieferanten aus Anfrage auslesen:
        If mbGetSupplierList(oClientInfo, sXmlParams, sTmp) = False Then Return sTmp

        'Check, if transfer is supported:
        Call oAccInterface.gbCheckTransferTypes(oClientInfo, sAllowedTransfers)
        ' Semicolon wrapping lets InStr match whole codes only, e.g. "14;6" becomes ";14;6;",
        ' which matches ";6;" but not ";4;".
        sAllowedTransfers = ";" & sAllowedTransfers & ";"

        'First do customer/supplier base data:
        If dorrador.Sys.Tools.StringFunctions.InStr(1, sAllowedTransfers, ";4;", True) > 0 Then Return "OK;" & sTmp
        ' Type 4 is tested first. An interface offering both 4 and 6 gets "OK;" plus the ID list,
        ' and no transfer happens here.
        If dorrador.Sys.Tools.StringFunctions.InStr(1, sAllowedTransfers, ";6;", True) > 0 Then

            'Init transfer:
            vTrans = oAccInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr)
            ' A failed init has nothing to close, so the error text is returned at once.
            If vTrans Is Nothing Then
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der Lieferanten")
                sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                        oClientInfo.oErrors.sErrText
                Return sMsg
            End If

            'Start transfer:
            oParams = New DynamicObject()
            ' Flags the started transfer as type 4 (supplier base data), although this branch was
            ' selected by type 6.
            oParams.Prop("TransferType") = 4
            If oAccInterface.gbStartTransfer(oClientInfo, vTrans, oParams, True) = False Then
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der Lieferanten")
                sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                        oClientInfo.oErrors.sErrText
                ' Closes the transfer opened by goInitTransfer before returning the start error.
                oAccInterface.gCloseTransfer(oClientInfo, vTrans)
                Return sMsg
            End If

            'Enthaltene Lieferanten an Ablage übergeben/Lieferantendaten aktualisieren:
            sSupplierList = dorrador.Sys.Tools.StringFunctions.Split(sTmp, ",")
            ' Transfers the selected suppliers in order and stops at the first rejection.
            For iCnt = 0 To dorrador.Sys.Tools.BasicFunctions.UBound(sSupplierList)

                ' Each entry goes through CInt. mbGetSupplierList fills the list from the numeric
                ' SupplierID column.
                bSuccess = oAccInterface.gbTransferSupplier(oClientInfo, vTrans, CInt(sSupplierList(iCnt)), sSingleTransferSuccess)
                If bSuccess = False Then
                    sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen des Lieferanten")
                    sMsg = sMsg & " " & sSupplierList(iCnt) & " "
                    sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                            oClientInfo.oErrors.sErrText

                    ' Skips the remaining suppliers and leaves bSuccess False, so no date is
                    ' saved.
                    Exit For
                End If

            Next

            'Übergabe beenden:
            oAccInterface.gCloseTransfer(oClientInfo, vTrans)

            'Übergabe beenden:
            oAccInterface.gCloseTransfer(oClientInfo, Nothing)

            'Save date:
            If bSuccess = True Then
                ' False selects the LastSuppDate setting, which mbGetSupplierList uses as the
                ' lower bound for changed records.
                Call mSaveDate(oClientInfo, False)
                ' Returns the record count as upper bound plus one, e.g. "7,9" gives "OK2;2".
                Return "OK2;" & _
                    CStr(dorrador.Sys.Tools.BasicFunctions.UBound(sSupplierList) + 1)
            End If

        Else
            ' Reached when the interface offers neither type 4 nor type 6.
            Return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Übertragen von Lieferanten wird von der ausgewählten Schnittstelle nicht unterstützt.")
        End If

        ' Only reached after a failed supplier, holding its error text.
        Return sMsg
    End Function


    ''' <summary>Überträgt die Stammdaten der angegebenen Lieferanten.</summary>
    Public Shared Function gsTransferSuppliers(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                             ByVal sIDs As String) As String

        ' Overload without a target application; it forwards 0 as lTargetApp.
        Return gsTransferSuppliers(oClientInfo, sIDs, 0)

    End Function


    ''' <summary>Überträgt die Stammdaten der angegebenen Lieferanten.</summary>
    Public Shared Function gsTransferSuppliers(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                             ByVal sIDs As String, _
                                             ByVal lTargetApp As Integer) As String

        Dim sMsg As String = ""
        Dim sTmp As String = ""
        Dim bSuccess As Boolean
        Dim vTrans As Object
        Dim sSupplierList() As String
        Dim iCnt As Integer
        Dim oAccInterface As AccInterface

        'Exportecode abfragen:
        oAccInterface = BatchTransfer.goGetInterface(oClientInfo, -1, lTargetApp)
        If oAccInterface Is Nothing Then
            sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Initialisieren der Übergabeschnittstelle")
            Return sMsg
        End If

        'Init transfer:
        vTrans = oAccInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr)
        ' This path sends records straight after init, with no transfer-type check or
        ' gbStartTransfer call.
        If vTrans Is Nothing Then
            sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der Lieferanten")
            sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                    oClientInfo.oErrors.sErrText
            Return sMsg
        End If

        'Enthaltene Lieferanten an Ablage übergeben/Lieferantendaten aktualisieren:
        sSupplierList = dorrador.Sys.Tools.StringFunctions.Split(sIDs, ",")
        ' All IDs are attempted. A failure does not end the loop.
        For iCnt = 0 To dorrador.Sys.Tools.BasicFunctions.UBound(sSupplierList)

            bSuccess = oAccInterface.gbTransferSupplier(oClientInfo, vTrans, CInt(sSupplierList(iCnt)), sTmp)
            If bSuccess = False Then
                ' Each failure overwrites sMsg, so only the last failing supplier is reported.
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen des Lieferanten")
                sMsg = sMsg & " " & sSupplierList(iCnt) & " "
                sMsg = sMsg & dorrador.Sys.Tools.StringFunctions.vbCrLf & _
                        oClientInfo.oErrors.sErrText
            End If

        Next

        'Übergabe beenden:
        oAccInterface.gCloseTransfer(oClientInfo, vTrans)

        'Übergabe beenden:
        oAccInterface.gCloseTransfer(oClientInfo, Nothing)

        'Save date:
        If bSuccess = True AndAlso sMsg = "" Then
            ' bSuccess only reflects the last ID, so the empty sMsg check is what ensures that no
            ' earlier supplier failed before the date is saved.
            Call mSaveDate(oClientInfo, False)
            Return "OK"
        End If

        ' Error text of the last failing supplier.
        Return sMsg
    End Function

    ''' <summary>Liest die Stammdaten der zu übertragenden Kunden aus.</summary>
    Private Shared Function mbGetCustomerList(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                      ByVal sXmlParams As String, _
                                      ByRef sList As String) As Boolean

        Dim sClause As String = ""
        Dim sGrpClause As String
        Dim sGrpTree As String
        Dim sTable As String
        Dim dFromDate As DateTime
        Dim oRs As Recordset
        ' Read with default False, so the changed-only filter applies only when the division has
        ' an OnlyChangedBaseData setting that reads as True.
        Dim bExp As Boolean

        'Check if values should be exported only in case they have changed:
        bExp = dorrador.Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "SettingValue", _
                    "tdTransferAccountingSettings", "Setting='OnlyChangedBaseData' AND " & _
                    "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr, False, wfEnumDataSources.wfClient)

        'Build master clause:
        sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, _
                    dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML( _
                    "txtCustomerFromExt:CustomerNumber>='$1';" & _
                    "txtCustomerToExt:CustomerNumber<='$1'", sXmlParams))

        'Kundengruppe selektieren:
        sGrpClause = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sXmlParams, "cboCustomerGroup", "")
        ' Doubles single quotes so the group name can sit inside SQL string literals, e.g. O'Neil
        ' becomes O''Neil.
        sGrpClause = Replace(sGrpClause, "'", "''")
        ' An empty group selection adds no group condition, so all groups qualify.
        If sGrpClause <> "" Then
            'Subgroups?
            If dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sXmlParams, "chkSubGroups", "") = "" Then
                ' An empty chkSubGroups value means only the exact group is matched.
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "CustomerGroup='" & sGrpClause & "'")
            Else
                'Get tree:
                sGrpTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", _
                            "tdCustomerGroups", "CustomerGroupName='" & sGrpClause & "'", "", _
                            wfEnumDataSources.wfClient)
                ' The LIKE prefix match on the tree path selects the chosen group and every group
                ' whose path starts with it. An empty path would make LIKE '%' match every group,
                ' so that case falls back to the exact group.
                If sGrpTree <> "" Then
                    sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, _
                            "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups " & _
                            "WHERE CustomerGroupTree LIKE '" & Replace(sGrpTree, "'", "''") & "%')")
                Else
                    ' Group missing from tdCustomerGroups or without a tree path: exact match
                    ' only.
                    sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "CustomerGroup='" & sGrpClause & "'")
                End If
            End If
        End If

        'Divisions:
        sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(tdCustomers.Division IS NULL OR " & _
                    "tdCustomers.Division=0 OR tdCustomers.Division=" & oClientInfo.oClientProperties.lDivisionNr & ")")

        'Tables:
        sTable = "tdCustomers"

        'Only changed values:
        If bExp = True Then
            ' Reads the stamp that mSaveDate writes after a successful customer transfer. Nothing
            ' is the default when no row exists.
            dFromDate = dorrador.Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "SettingValue", _
                    "tdTransferAccountingSettings", "Setting='LastCustDate' AND " & _
                    "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr, _
                    Nothing, wfEnumDataSources.wfClient)
            ' Without a valid stored date, e.g. before the first successful transfer, no date
            ' filter is added and all matching customers are selected.
            If dorrador.Sys.Tools.DataTypeFunctions.gbDate(dFromDate) = True Then
                ' A customer qualifies if either the customer row or its address row was created
                ' or changed at or after the stamp.
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(" & _
                            "tdCustomers.ChangeDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & " OR " & _
                            "tdCustomers.CreationDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & " OR " & _
                            "tdAddresses.CreationDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & " OR " & _
                            "tdAddresses.ChangeDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & ")")
                'Join with address table:
                sTable &= " INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID "
            End If
        End If

        'Create recordset:
        oRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
                                                "CustomerID", sTable, sClause, "", _
                                                "CustomerNumber", wfEnumDataSources.wfClient)

        'Check no/no other recs:
        If oRs.EOF = True Then
            ' Here sList carries the translated message instead of IDs. Exit Function returns the
            ' Boolean default False, so the caller returns this text as its result.
            sList = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kein zu übertragender Kunde in der angegebenen Auswahl vorhanden.")
            oRs.Close()
            Exit Function
        End If

        'Read sys nr list:
        Do While oRs.EOF = False
            ' Prefixes every ID with a comma, e.g. IDs 12, 15, 20 give ",12,15,20".
            sList = sList & "," & oRs.Fields("CustomerID").sValue
            oRs.MoveNext()
        Loop
        oRs.Close()

        ' Strips the leading comma, e.g. ",12,15,20" becomes "12,15,20". Callers pass an empty
        ' sList, so nothing else is in front.
        sList = dorrador.Sys.Tools.StringFunctions.Mid(sList, 2)
        Return True
    End Function

    ''' <summary>Liest die Stammdaten der zu übertragenden Lieferanten aus.</summary>
    Private Shared Function mbGetSupplierList(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                      ByVal sXmlParams As String, _
                                      ByRef sList As String) As Boolean

        Dim sClause As String = ""
        Dim sGrpClause As String
        Dim sGrpTree As String
        Dim sTable As String
        Dim dFromDate As DateTime
        Dim oRs As Recordset
        ' Read with default False, so changed-only selection needs an OnlyChangedBaseData setting
        ' that reads as True for this division.
        Dim bExp As Boolean

        'Check if values should be exported only in case they have changed:
        bExp = dorrador.Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "SettingValue", _
                    "tdTransferAccountingSettings", "Setting='OnlyChangedBaseData' AND " & _
                    "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr, False, wfEnumDataSources.wfClient)

        'Build master clause:
        sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, _
                    dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML( _
                    "txtSupplierFromExt:SupplierNumber>='$1';" & _
                    "txtSupplierToExt:SupplierNumber<='$1'", sXmlParams))

        'Lieferantengruppe selektieren:
        sGrpClause = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sXmlParams, "cboSupplierGroup", "")
        ' Doubles single quotes so the group name is valid inside the SQL literals below.
        sGrpClause = Replace(sGrpClause, "'", "''")
        ' No group selected means no group condition.
        If sGrpClause <> "" Then
            'Subgroups?
            If dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sXmlParams, "chkSubGroups", "") = "" Then
                ' An empty chkSubGroups value matches only the named group.
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "SupplierGroup='" & sGrpClause & "'")
            Else
                'Get tree:
                sGrpTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", _
                            "tdSupplierGroups", "SupplierGroupName='" & sGrpClause & "'", "", _
                            wfEnumDataSources.wfClient)
                ' A non-empty tree path selects the group and its subgroups by prefix. An empty
                ' path falls back to the exact group, since LIKE '%' would match every group.
                If sGrpTree <> "" Then
                    sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, _
                            "SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups " & _
                            "WHERE SupplierGroupTree LIKE '" & Replace(sGrpTree, "'", "''") & "%')")
                Else
                    ' Group unknown in tdSupplierGroups or without a tree path: exact match only.
                    sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "SupplierGroup='" & sGrpClause & "'")
                End If
            End If
        End If

        'Divisions:
        sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(tdSuppliers.Division IS NULL OR " & _
                    "tdSuppliers.Division=0 OR tdSuppliers.Division=" & oClientInfo.oClientProperties.lDivisionNr & ")")

        'Tables:
        sTable = "tdSuppliers"

        'Only changed values:
        If bExp = True Then
            ' Reads the LastSuppDate stamp written by mSaveDate(oClientInfo, False). Nothing is
            ' the default when absent.
            dFromDate = dorrador.Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "SettingValue", _
                    "tdTransferAccountingSettings", "Setting='LastSuppDate' AND " & _
                    "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr, _
                    Nothing, wfEnumDataSources.wfClient)
            ' Without a valid stored date, all suppliers matching the other conditions are
            ' selected.
            If dorrador.Sys.Tools.DataTypeFunctions.gbDate(dFromDate) = True Then
                ' A supplier qualifies if either the supplier row or its address row was created
                ' or changed at or after the stamp. Because of the INNER JOIN, suppliers without a
                ' matching address row drop out in this mode.
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(" & _
                            "tdSuppliers.ChangeDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & " OR " & _
                            "tdSuppliers.CreationDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & " OR " & _
                            "tdAddresses.CreationDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & " OR " & _
                            "tdAddresses.ChangeDate>=" & dorrador.Sys.Data.DataTools.gsDateTime2Sql(dFromDate) & ")")
                'Join with address table:
                sTable &= " INNER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
            End If
        End If

        'Create recordset:
        oRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
                                                "SupplierID", sTable, sClause, "", _
                                                "SupplierNumber", wfEnumDataSources.wfClient)

        'Check no/no other recs:
        If oRs.EOF = True Then
            ' sList carries the message instead of IDs, and Exit Function yields False, so
            ' gsGetSupplierList returns this text.
            sList = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kein zu übertragender Lieferant in der angegebenen Auswahl vorhanden.")
            oRs.Close()
            Exit Function
        End If

        'Read sys nr list:
        Do While oRs.EOF = False
            ' Builds ",id1,id2,..." with a leading comma that is removed after the loop.
            sList = sList & "," & oRs.Fields("SupplierID").sValue
            oRs.MoveNext()
        Loop
        oRs.Close()

        ' Removes the leading comma, e.g. ",7,9" becomes "7,9".
        sList = dorrador.Sys.Tools.StringFunctions.Mid(sList, 2)
        Return True
    End Function

    ''' <summary>
    ''' Writes the current time into the LastCustDate (bCust True) or LastSuppDate (bCust False)
    ''' setting of the current division. The matching selection function later reads it back as the
    ''' lower bound for changed records.
    ''' </summary>
    Private Shared Sub mSaveDate(ByVal oClientInfo As ClientInfo, _
                                        ByVal bCust As Boolean)

        Dim sCol As String = "LastSuppDate"

        If bCust = True Then sCol = "LastCustDate"

        'Save/check:
        dorrador.Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "SettingValue", _
                    "tdTransferAccountingSettings", "Setting='" & sCol & "' AND " & _
                    "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr, _
                    Nothing, wfEnumDataSources.wfClient)

        'If not exists: do insert:
        If dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "SettingValue", _
            "tdTransferAccountingSettings", "Setting='" & sCol & "' AND " & _
            "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr, wfEnumDataSources.wfClient) = False Then
            ' Creates the setting row with an empty value when it is missing, so the following
            ' update always has a row to write to.
            dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTransferAccountingSettings" & _
                        "(Setting,DivisionNr) VALUES('" & sCol & "'," & oClientInfo.oClientProperties.lDivisionNr & ")")
        End If

        'Update:
        dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdTransferAccountingSettings", _
            "SettingValue='" & Date.Now.ToString & "'", "Setting='" & sCol & "' AND " & _
            "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
    End Sub

End Class
