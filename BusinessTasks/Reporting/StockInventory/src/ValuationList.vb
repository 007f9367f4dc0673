' Builds a stock valuation list, grouped by warehouse, that compares each inventory position's
' book quantity and opening price with its counted quantity and closing price. The report host
' calls the interface methods. The page count and the body share the filter from msGetClause and
' the same joins. The body returns one page of rows whose display columns are filled from hidden
' raw values, and the group and report footers recompute totals in SQL over that filter. The
' cboOrder parameter is read in every query method, because ordering by supplier matchcode needs
' the supplier and address joins in each FROM clause alike.
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Xml.XmlFunctions
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.Sys.Data.PublicEnums
Imports Dictionary = dorrador.Sys.Main.Dictionary


Public Class ValuationList
    Implements IRptInterface

    ' The counted quantity in base units for the footers, converted as the rows convert it
    ' (ProductUnit: a unit without a tdProductUnits row counts as the base unit).
    Private Const msBalanceCountBase As String = "balanceCount * ISNULL((SELECT UnitConversion FROM tdProductUnits WHERE tdProductUnits.ProductID = tdInventoryPos.ProductID" _
        & " AND tdProductUnits.Unit = ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit)), 1)"

    ''' <summary>
    ''' Die Methode liefert die Überschrift des Reports.
    ''' </summary>
    ''' <param name="oClientInfo">enthält Datenbank- und Benutzerinformationen</param>
    ''' <param name="sParams">XML-String mit benutzerdefinierten Parametern</param>
    ''' <returns>Reportüberschrift</returns>
    Private Function gsGetRptCaption(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption
        ' Returns the translated fixed caption; neither parameter affects the result.
        Dim sRet As String = Dictionary.gsTranslate(oClientInfo, "Bewertungsliste")
        Return sRet
    End Function

    ''' <summary>
    ''' Die Methode übernimmt die Parameterübergabe vom Client (verpackt in einen XML-String), 
    ''' die Datenselektion und die Rückgabe des Ergebnisses in Form eines wfClassRecordset.
    ''' Die zusammenfassende Datenbereitstellung wird von der übergeordneten DLL übernommen.
    ''' </summary>
    ''' <param name="oClientInfo">enthält Datenbank- und Benutzerinformationen</param>
    ''' <param name="lPage">Seite, für die Daten angefordert werden</param>
    ''' <param name="sParams">XML-String mit benutzerdefinierten Parametern</param>
    ''' <returns>Datensatz mit Seitendaten</returns>
    Private Function grsGetRptBody(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Recordset Implements IRptInterface.grsGetRptBody
        Dim sFields As String
        Dim sFrom As String
        Dim sClause As String
        Dim sOrder As String
        Dim sOrderParam As String
        Dim lPageSize As Integer
        Dim rs As Recordset
        Dim rsData As Recordset
        Dim lRet As Integer
        Dim decConvertedQuantity As Decimal
        Dim sJoinOrder As String

        ' Stays empty unless the order parameter asks for the supplier matchcode; in that case
        ' tdAddresses must be joined, otherwise the ORDER BY would name a table that is not in the
        ' FROM clause.
        sJoinOrder = ""
        lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfListReport)

        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sJoinOrder = "LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " _
                       & "LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If

        ' The display columns start as empty VARCHAR placeholders and are filled per row in the
        ' loop below from the HIDDEN columns, which carry the raw numbers. RptGroupValue carries
        ' the warehouse ID that the group header and group footer later receive back.
        ' HIDDENInventoryUnit falls back to the system unit when no inventory unit was recorded.
        sFields = "tdInventoryPos.WarehouseID AS RptGroupValue, " _
                & " tdProducts.ProductID AS EntityProducts, " _
                & " tdProducts.ProductNumber, " _
                & " CAST(tdProducts.Matchcode AS VARCHAR(255)) AS Matchcode, " _
                & " tdProducts.BaseUnit, " _
                & " CAST('' AS VARCHAR(100)) AS BalanceSystem, " _
                & " CAST('' AS VARCHAR(100)) AS PriceOpen, " _
                & " CAST('' AS VARCHAR(100)) AS PriceOpenSum, " _
                & " tdInventoryPos.BalanceSystem AS HIDDENBalanceSystem , " _
                & " tdInventoryPos.PriceOpen AS HIDDENPriceOpen, " _
                & " CAST('' AS VARCHAR(100)) AS BalanceCount, " _
                & " CAST('' AS VARCHAR(100)) AS PriceClose, " _
                & " CAST('' AS VARCHAR(100)) AS PriceCloseSum, " _
                & " tdInventoryPos.BalanceCount as HIDDENBalanceCount, " _
                & " tdInventoryPos.PriceClose AS HIDDENPriceClose, " _
                & " CAST(0 AS VARCHAR(100)) AS Difference, " _
                & " tdInventoryPos.Unit AS HIDDENSystemUnit, ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit) AS HIDDENInventoryUnit "

        ' The tdProductGroups and tdWarehouses joins are needed even though no column is selected
        ' from them, because msGetClause filters on their columns and the order starts with the
        ' warehouse description.
        sFrom = "tdInventoryPos" _
                & " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " _
                & " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " _
                & sJoinOrder _
                & " INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID"
        sClause = msGetClause(oClientInfo, sParams)
        sOrderParam = gsGetXMLText(sParams, "cboOrder")
        ' The order value is spliced into SQL text, so it is accepted only if it consists of
        ' letters, digits, underscores, dots, commas and whitespace; anything else, including an
        ' empty value, falls back to ordering by product number.
        If Not Regex.IsMatch(sOrderParam, "^[A-Za-z0-9_.,\s]+$") Then
            sOrderParam = "tdProducts.ProductNumber"
        End If
        ' The warehouse description comes first in every ordering, so rows of one warehouse are
        ' contiguous within the list.
        sOrder = " tdWarehouses.WarehouseDesc, " & sOrderParam

        ' Fetches only page lPage of lPageSize rows; the page size comes from the same list-report
        ' setting that glGetRptPageCount divides by, so both agree on where pages break.
        rs = grsGetDBRecordsetPage(oClientInfo,
                                   lPage,
                                   lPageSize,
                                   sFields,
                                   sFrom,
                                   sClause,
                                   "",
                                   sOrder)

        ' The loop below writes into rsData, and rsData is what the method returns.
        rsData = grsCopyRecordset(rs)

        Do While Not rsData.EOF
            ' Reset on each row so each row's formatting calls start from the same value.
            lRet = -1
            ' The book quantity is shown in the product's base unit, like the counted quantity
            ' further down.
            rsData.Fields("BalanceSystem").Value = ProductUnit.gsFormatUnit(oClientInfo,
                                                                            rsData.Item("EntityProducts").lValue,
                                                                            rsData.Item("BaseUnit").sValue,
                                                                            rsData.Fields("HIDDENBalanceSystem").cValue,
                                                                            lRet)
            ' Prices and totals use four decimals. Example: opening price 2.5 and book quantity 10
            ' give PriceOpenSum 25.
            rsData.Fields("PriceOpen").Value = gsFormatNumber(rsData.Fields("HIDDENPriceOpen").cValue, 4)
            rsData.Fields("PriceOpenSum").Value = gsFormatNumber(rsData.Fields("HIDDENPriceOpen").cValue _
                                                                 * rsData.Fields("HIDDENBalanceSystem").cValue, 4)
            ' Umrechnung BME - Inventurmengeneinheit in Basismengeneinheit!
            ProductUnit.gbConvertToBaseUnit(oClientInfo,
                                            rsData.Fields("HIDDENBalanceCount").cValue,
                                            rsData.Fields("HIDDENInventoryUnit").sValue,
                                            rsData.Item("EntityProducts").lValue,
                                            decConvertedQuantity)
            ' Overwriting the hidden count here makes BalanceCount, PriceCloseSum and Difference
            ' below use the base-unit quantity; moving this line after them would compute them
            ' from the unconverted count.
            rsData.Fields("HIDDENBalanceCount").Value = decConvertedQuantity
            ' Hier gibt es noch keine Formatierung in die Inventurmengeneinheit, weil der Client
            ' nicht die Werte in einer anderen als der eingegebenen Einheit anzeigen will
            rsData.Fields("BalanceCount").Value = ProductUnit.gsFormatUnit(oClientInfo,
                                                                           rsData.Item("EntityProducts").lValue,
                                                                           rsData.Item("BaseUnit").sValue,
                                                                           rsData.Fields("HIDDENBalanceCount").cValue,
                                                                           lRet)
            ' Continuing the example: a counted 8 base units at closing price 2.5 give
            ' PriceCloseSum 20.
            rsData.Fields("PriceClose").Value = gsFormatNumber(rsData.Fields("HIDDENPriceClose").cValue, 4)
            rsData.Fields("PriceCloseSum").Value = gsFormatNumber(rsData.Fields("HIDDENPriceClose").cValue _
                                                                  * rsData.Fields("HIDDENBalanceCount").cValue, 4)
            ' Counted value minus book value; with the example numbers this is 20 - 25 = -5.
            rsData.Fields("Difference").Value = gsFormatNumber((rsData.Fields("HIDDENPriceClose").cValue _
                                                                  * rsData.Fields("HIDDENBalanceCount").cValue) _
                                                                  - (rsData.Fields("HIDDENPriceOpen").cValue _
                                                                  * rsData.Fields("HIDDENBalanceSystem").cValue), 4)
            rsData.MoveNext()
        Loop
        ' rsData is returned positioned past its last row.
        Return rsData
    End Function

    ''' <summary>
    ''' Die Methode stellt Informationen zum Report entsprechend Enum "wfEnumRptInfoStrings" bereit.
    ''' </summary>
    ''' <param name="oClientInfo">enthält Datenbank- und Benutzerinformationen</param>
    ''' <param name="sParams">XML-String mit benutzerdefinierten Parametern</param>
    ''' <param name="nInfoString">Typ des benötigten Parameters</param>
    ''' <returns>Informationsstring</returns>
    Private Function gsGetRptInfoString(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
        ' Only the group header request yields text; every other info string kind returns an empty
        ' string.
        Dim sRet As String = ""
        Dim sWarehouse As String
        If nInfoString = wfEnumRptInfoStrings.wfGroupHeader Then

            ' RptGroupValue is the warehouse ID from the body's first column; glCInt turns it into
            ' an integer before it is put into the WHERE text.
            sWarehouse = gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" & CStr(glCInt(gsGetXMLText(sParams, "RptGroupValue"))))
            ' The header carries the $EntityWarehouses$ marker, the translated label and the
            ' warehouse description, and ends with the $PageBreak$ marker only when
            ' chkNewWarehousePage is "-1".
            sRet = "$EntityWarehouses$" & Dictionary.gsTranslate(oClientInfo, "Lager") _
                    & ": " & sWarehouse _
                    & BasicFunctions.IIf(gsGetXMLText(sParams, "chkNewWarehousePage") = "-1", "$PageBreak$", "")
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Die Methode übernimmt die Definition der Tabellenüberschriften (im Allgemeinen nur die
    ''' HIDDEN-Markierung aus dem Datensatz) und gibt eine Datenstruktur in der Klasse clsRptHeader
    ''' zurück.
    ''' Die Informationen über die Feldinhalte werden im Client in die clsRptHeader-Klasse eingetragen.
    ''' </summary>
    ''' <returns>Felder in Tabelle</returns>
    Private Function goGetRptHeader(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
        Dim oRptHeader As New clsRptHeader()

        ' The ten captions match, in order, the ten non-HIDDEN fields of the body after
        ' RptGroupValue and EntityProducts: ProductNumber, Matchcode, BaseUnit, book quantity,
        ' price and total, counted quantity, price and total, and Difference. Adding or moving a
        ' body column needs the same change here and in both footers.
        oRptHeader.gAddItem("80", "Artikel")
        oRptHeader.gAddItem("*", "Kurzbezeichnung")
        oRptHeader.gAddItem("30", "BME")

        oRptHeader.gAddItem("60", "Buchbestand", AddItemAlign:=wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("60", "Buchwert", AddItemAlign:=wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("60", "Gesamt", AddItemAlign:=wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("60", "Istbestand", AddItemAlign:=wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("60", "Istwert", AddItemAlign:=wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("60", "Gesamt", AddItemAlign:=wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("60", "Differenz", AddItemAlign:=wfEnumAligns.wfAlignRight)

        oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*")

        Return oRptHeader
    End Function

    ''' <summary>
    ''' Die Methode übernimmt die Bereitstellung des Gruppenabschlusses 
    ''' in Form einer Datenstruktur (clsRptFooter).
    ''' </summary>
    ''' <param name="oClientInfo">Verbindungsstring</param>
    ''' <param name="sParams">XML-Parameter</param>
    ''' <param name="vntGroupValue">Wert des CurGroupEntityKeys</param>
    ''' <returns>Abschlusswerte für den ausgewählten Zeitraum</returns>
    Private Function goGetRptGroupFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter
        Dim oRptFooter As New clsRptFooter()
        Dim rs As Recordset
        Dim sClause As String
        Dim sJoinOrder As String

        sJoinOrder = ""
        ' The filter equals the body's plus this group's warehouse, so the sums cover exactly that
        ' warehouse's rows across all pages, not only the page being shown.
        sClause = msGetClause(oClientInfo, sParams)
        sClause = gsClauseAnd(sClause, "tdInventoryPos.WarehouseID=" _
                              & CStr(glCInt(vntGroupValue)))
        ' The supplier joins are added under the same condition as in the body, so the FROM clause
        ' stays identical to the body's.
        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sJoinOrder = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If

        ' The sums come from SQL over all matching rows, not from the formatted page. SumOpen uses
        ' the stored book quantity, while SumClose uses msBalanceCountBase. Example: rows with
        ' open values 25 and 40 and closing values 20 and 44 give SumOpen 65, SumClose 64 and a
        ' difference of -1.
        rs = grsGetDBRecordset(oClientInfo,
                               "sum(balanceSystem * PriceOpen) as SumOpen , sum(" & msBalanceCountBase & " * PriceClose) as SumClose",
                               "tdInventoryPos " _
                               & " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " _
                               & " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " _
                               & sJoinOrder _
                               & "INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID", sClause)

        ' Ten cells, one per header column: the label goes under Artikel, SumOpen under the first
        ' Gesamt, SumClose under the second Gesamt and their difference under Differenz; the other
        ' cells stay blank.
        oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe:"), wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(gsFormatNumber(rs.Item("SumOpen").cValue, 4), wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(gsFormatNumber(rs.Item("SumClose").cValue, 4), wfEnumAligns.wfAlignRight)
        ' Same sign as the row Difference: closing value minus opening value.
        oRptFooter.gAddItem(gsFormatNumber(rs.Item("SumClose").cValue - rs.Item("SumOpen").cValue, 4), wfEnumAligns.wfAlignRight)

        Return oRptFooter
    End Function

    ''' <summary>
    ''' Die Methode liefert den Summen-Abschluss des Reports, der im Allgemeinen zusätzliche
    ''' Kennzahlen enthält (Abbruch, Berechnung, Doku usw.).
    ''' Der Standaloneclient baut die ByRef-Parameter entsprechend zusammen.
    ''' Ggf. gibt es nichts zu tun (Randbedingung in der BaseReporting) und die Dummy
    ''' Parameter können mit nothing übergeben werden.
    ''' </summary>
    ''' <param name="oClientInfo">Verbindungsstring</param>
    ''' <param name="sParams">XML-Parameter</param>
    ''' <param name="sRepeatParam">Abschlusszeile bei Mehrseitigkeit nur auf letzter Seite</param>
    ''' <returns>Summenabschluss des Reports</returns>
    Private Function goGetRptFooter(ByVal oClientInfo As ClientInfo,
                                    ByVal sParams As String,
                                    ByRef sRepeatParam As String
                                    ) As clsRptFooter Implements IRptInterface.goGetRptFooter
        Dim oRptFooter As New clsRptFooter()
        Dim rs As Recordset
        Dim sClause As String
        Dim sJoinOrder As String

        sJoinOrder = ""
        ' Same aggregation as the group footer but without a warehouse condition, so the totals
        ' span all warehouses in the filter; sRepeatParam is not changed.
        sClause = msGetClause(oClientInfo, sParams)
        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sJoinOrder = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If
        rs = grsGetDBRecordset(oClientInfo,
                               "sum(balanceSystem * PriceOpen) as SumOpen , sum(" & msBalanceCountBase & " * PriceClose) as SumClose",
                               "tdInventoryPos " _
                               & " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " _
                               & " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " _
                               & sJoinOrder _
                               & "INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID", sClause)

        ' The cells follow the same ten-column layout as the group footer.
        oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe:"), wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(gsFormatNumber(rs.Item("SumOpen").cValue, 4), wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(gsFormatNumber(rs.Item("SumClose").cValue, 4), wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(gsFormatNumber(rs.Item("SumClose").cValue - rs.Item("SumOpen").cValue, 4), wfEnumAligns.wfAlignRight)
        Return oRptFooter
    End Function

    ''' <summary>
    ''' Die Methode dient der Bereitstellung der für die einzelnen Reportarten benötigten Seitenzahl. 
    ''' </summary>
    ''' <param name="oClientInfo">enthält Datenbank- und Benutzerinformationen</param>
    ''' <param name="sParams">XML-String mit benutzerdefinierten Parametern</param>
    ''' <param name="sInfoText">Infotext für Clientausgabe (Hinweis auf Optimale Seitennummer bei Automaticmode)</param>
    ''' <returns>Seitenzahl oder 0 für Automaticmode</returns>
    Private Function glGetRptPageCount(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount
        Dim lPageSize As Integer
        Dim lItemCount As Integer
        Dim lPageCount As Integer
        Dim sClause As String
        Dim sJoinOrder As String

        sJoinOrder = ""
        ' Counts with the body's FROM clause and filter, so the page count matches the pages
        ' grsGetDBRecordsetPage serves for the same parameters.
        sClause = msGetClause(oClientInfo, sParams)
        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sJoinOrder = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If
        lItemCount = glGetDBCount(oClientInfo,
                                  "tdInventoryPos " _
                                  & " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " _
                                  & " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " _
                                  & sJoinOrder _
                                  & "INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID",
                                  sClause)
        ' With no matching rows, lPageCount keeps its default of 0 and sInfoText is left unset.
        ' Otherwise the result is the item count divided by the page size, rounded up: 250 items
        ' at page size 100 give (249 \ 100) + 1 = 3, and 200 items give (199 \ 100) + 1 = 2.
        If lItemCount > 0 Then
            lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfListReport)
            lPageCount = ((lItemCount - 1) \ lPageSize) + 1
        End If
        Return lPageCount
    End Function

    ''' <summary>
    ''' Die Methode bereitet den Datenselektionsstring entsprechend der übergebenen Parameter auf.
    ''' </summary>
    ''' <param name="oClientInfo">enthält Datenbank- und Benutzerinformationen</param>
    ''' <param name="sParams">XML-String mit benutzerdefinierten Parametern</param>
    ''' <returns>Clause</returns>
    Private Function msGetClause(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String
        Dim sClause As String
        Dim sTemplate As String

        ' Positions without a counted quantity are excluded from the body, the page count and both
        ' footers, since all of them use this filter.
        sClause = "(tdInventoryPos.BalanceCount IS NOT NULL)"

        ' Each template entry has the form parameter:condition, entries are separated by
        ' semicolons, and $1 marks where the parameter's value goes. The warehouse range compares
        ' descriptions as text, not IDs, so it follows the text order of the descriptions.
        sTemplate = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc>='$1';" _
                  & "txtWarehouseToExt:tdWarehouses.WarehouseDesc<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sTemplate, sParams))

        ' The product range likewise compares product numbers as text.
        sTemplate = "txtProductFromExt:tdProducts.ProductNumber>='$1';" _
                  & "txtProductToExt:tdProducts.ProductNumber<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sTemplate, sParams))

        ' The product group matches by name through the tdProductGroups join, which every caller's
        ' FROM clause includes.
        sTemplate = "cboProductGroup:tdProductGroups.ProductGroupName='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sTemplate, sParams))

        ' The inventory condition is added only when cboInventory is not empty; its value passes
        ' through glCInt before it goes into the clause.
        Dim sInventory As String = gsGetXMLText(sParams, "cboInventory")
        If sInventory <> "" Then
            sClause = gsClauseAnd(sClause, "tdInventoryPos.InventoryID=" & CStr(glCInt(sInventory)))
        End If

        ' Because the clause names tdWarehouses and tdProductGroups columns, every caller must
        ' join both tables.
        Return sClause
    End Function

End Class
