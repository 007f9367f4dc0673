Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums
Imports dorrador.Sys.Xml.XmlFunctions

''' <summary>
''' Builds a paged warehouse valuation report for the reporting interface: a column header, a body
''' recordset of stock per warehouse and product (optionally per variant), a total for each
''' warehouse group and a grand-total footer. The body, the page count and the sums each rebuild the
''' same join of products, stock main, stock warehouses, warehouses and product stock info. All
''' three take their filter from msGetClause, so the counts and totals cover the rows the body
''' lists. The valuation type chosen in the dialog picks which stock-info price column is multiplied
''' with the summed quantity. Header, body and footers each recompute the variant flag from the
''' "WWS4" edition check and chkShowVariants, so their column counts stay in step.
''' </summary>
Public Class WarehouseValuation
    Implements IRptInterface

    ''' <summary>
    ''' The caption text goes through the dictionary twice: the already translated result is passed
    ''' to gsTranslate a second time.
    ''' </summary>
    Private Function gsGetRptCaption(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String Implements wfIRptInterface.IRptInterface.gsGetRptCaption
        Return Sys.Main.Dictionary.gsTranslate(oClientInfo, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Lagerbewertungsliste"))
    End Function

    ''' <summary>
    ''' Only a wfInfoString request produces text: the heading for each warehouse group. Every other
    ''' info string kind returns an empty string.
    ''' </summary>
    Private Function gsGetRptInfoString(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String Implements wfIRptInterface.IRptInterface.gsGetRptInfoString
        Dim sInfoString As String = ""
        Dim sWarehouse As String

        'Kopfzeile Lagerort
        If nInfoString = wfEnumRptInfoStrings.wfInfoString Then
            ' RptGroupValue holds the WarehouseID that the body selects as its group column.
            ' glCInt turns it into an integer before it is concatenated into the lookup condition.
            sWarehouse = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, _
                                                            "WarehouseDesc", _
                                                            "tdWarehouses", _
                                                            "WarehouseID=" & glCInt(gsGetXMLText(sParams, "RptGroupValue", "")), _
                                                            "")
            sInfoString = "$EntityWarehouses$" & Sys.Main.Dictionary.gsTranslate(oClientInfo, "Lagerort") & ": " & sWarehouse
        End If

        Return sInfoString
    End Function

    ''' <summary>
    ''' The header items follow the body's displayed fields in order: product number, match code,
    ''' optional variant, quantity, unit, single value and stock value. Adding or removing a column
    ''' here needs the same change in the body and both footers.
    ''' </summary>
    Private Function goGetRptHeader(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As clsRptHeader Implements wfIRptInterface.IRptInterface.goGetRptHeader
        Dim oHeader As clsRptHeader
        Dim bShowVariants As Boolean

        'Berechnen

        bShowVariants = (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS4") And _
                        gsGetXMLText(sParams, "chkShowVariants") = "-1")

        oHeader = New clsRptHeader
        oHeader.gAddItem("70", "Artikelnummer")
        oHeader.gAddItem("*", "Kurzbezeichnung")
        If bShowVariants Then
            oHeader.gAddItem("27%", "Variante")
        End If
        oHeader.gAddItem("50", "Menge", wfEnumAligns.wfRight)
        oHeader.gAddItem("35", "LME")
        oHeader.gAddItem("80", "Wert", wfEnumAligns.wfRight)
        oHeader.gAddItem("100", "Lagerwert", wfEnumAligns.wfRight)
        ' The descriptions are dictionary keys and are translated here in one pass, so every item
        ' must be added before this call.
        oHeader.gbTranslateDescriptions(oClientInfo)

        Return oHeader
    End Function

    ''' <summary>
    ''' Builds a grouped query for one page, fetches it, then rewrites each row. Quantities are
    ''' converted into the stock or base unit, prices are formatted as text, and in variant mode the
    ''' product columns of repeated product rows are blanked.
    ''' </summary>
    Private Function grsGetRptBody(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Sys.Data.Recordset Implements wfIRptInterface.IRptInterface.grsGetRptBody
        Dim rs As Recordset
        Dim rsPreview As Recordset
        Dim sFieldsSQL As String = ""
        Dim sPriceField As String = ""
        Dim sStockTable As String = ""
        Dim sClauseDiv As String = ""
        Dim lPageSize As Integer
        Dim sClause As String
        Dim sValuationType As String
        Dim bPrintAllDivs As Boolean
        Dim bShowVariants As Boolean
        Dim sFields As String
        Dim iShowZeroStock As Integer

        ' grsGetRptBody and glGetRptPageCount both read the same page-size setting, so the page
        ' numbers they work with agree.
        lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo)
        ' The valuation type code selects the price column; for example "2" gives
        ' AverageStockPrice and "1" gives MeanPurchasePrice. The same mapping is repeated in
        ' mcGetSum, so the footer totals only match the lines while both lists agree.
        sValuationType = gsGetXMLText(sParams, "cboValuationType", "")

        bShowVariants = (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS4") And _
                         gsGetXMLText(sParams, "chkShowVariants") = "-1")
        bPrintAllDivs = (gsGetXMLText(sParams, "chkAllDivisions", "") = "-1")

        ' Divisionstabelle einbauen
        If bPrintAllDivs Then
            sClauseDiv = gsClauseAnd(sClauseDiv, "DivisionNr=0")
        Else
            sClauseDiv = gsClauseAnd(sClauseDiv, "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
        End If

        ' Only the two wfEnumShowZeroStock values compared below add a HAVING filter. Any other
        ' value keeps lines with zero or negative stock.
        iShowZeroStock = glCInt(gsGetXMLText(sParams, "cboShowZeroStock"))
        Select Case sValuationType
            Case "0"
                sPriceField = "ValuationPrice"
            Case "2"
                sPriceField = "AverageStockPrice"
            Case "3"
                sPriceField = "LastPurchasePrice"
            Case "4"
                sPriceField = "AveragePurchasePrice"
            Case "1"
                sPriceField = "MeanPurchasePrice"
            Case "5"
                sPriceField = "CalcPurchasePrice"
            Case "6"
                sPriceField = "CalcPurchasePrice2"
        End Select

        ' Select aufbauen
        sFields = "w.WarehouseID AS RptGroupValue,"
        sFields = sFields & "p.ProductID AS EntityProducts,"
        sFields = sFields & "p.ProductNumber,"
        sFields = sFields & "p.Matchcode,"
        If bShowVariants Then
            sFields = sFields & "pv.VariantDesc, "
        End If
        sFields = sFields & "'' AS WarehouseQuantity, "
        sFields = sFields & "SUM(sw.WarehouseQuantity) AS HIDDENWarehouseQuantity, "
        sFields = sFields & "sw.WarehouseUnit, "
        ' In variant mode the variant's own price is used, and isnull falls back to the
        ' product-level (VariantID 0) price. For example, a missing variant price, a product price
        ' of 12.5 and a summed quantity of 4 give a single value of 12.5 and a sum of 50.
        If bShowVariants Then
            sFields = sFields & "isnull(psi." & sPriceField & ",psi1." & sPriceField & ") as HIDDENSingleValue,"
            sFields = sFields & "(isnull(psi." & sPriceField & ",psi1." & sPriceField & ") * SUM(sw.WarehouseQuantity)) as HIDDENSumValue,"
        Else
            sFields = sFields & "psi1." & sPriceField & " as HIDDENSingleValue,"
            sFields = sFields & "(psi1." & sPriceField & " * SUM(sw.WarehouseQuantity)) as HIDDENSumValue,"
        End If
        sFields = sFields & "cast('' as nvarchar(50)) AS SingleValue, "
        sFields = sFields & "cast('' as nvarchar(50)) AS Value, "
        sFields = sFields & "p.BaseUnit AS HIDDENBaseUnit, "
        sFields = sFields & "p.StockUnit AS HIDDENStockUnit"

        ' psi1 is the product-level stock-info row (VariantID 0) of the chosen division. As an
        ' inner join it drops products without such a row. The variant part is a left join, so
        ' stock rows without a matching variant or variant price stay in the result with psi
        ' empty.
        sStockTable = "tdProducts p"
        sStockTable = sStockTable & " INNER JOIN tdStockMain sm"
        sStockTable = sStockTable & "       INNER JOIN tdStockWarehouses sw"
        sStockTable = sStockTable & "           INNER JOIN tdWarehouses w ON sw.WarehouseID = w.WarehouseID"
        sStockTable = sStockTable & "       ON sm.StockMainID = sw.StockMainID"
        sStockTable = sStockTable & "       INNER JOIN tdProductStockInfo psi1"
        sStockTable = sStockTable & "       ON sm.ProductID = psi1.ProductID"
        sStockTable = sStockTable & "           AND psi1.VariantID=0"
        sStockTable = sStockTable & "           AND psi1." & sClauseDiv
        sStockTable = sStockTable & " ON p.ProductID = sm.ProductID"
        If bShowVariants Then
            sStockTable = sStockTable & "   LEFT OUTER JOIN tdProductVariants pv "
            sStockTable = sStockTable & "       inner JOIN tdProductStockInfo psi     "
            sStockTable = sStockTable & "               ON pv.ProductID = psi.ProductID"
            sStockTable = sStockTable & "               AND pv.MainVariantID = psi.VariantID"
            sStockTable = sStockTable & "       ON sw.VariantID = pv.VariantID "
            sStockTable = sStockTable & "           AND sm.ProductID=pv.ProductID "
            sStockTable = sStockTable & "           AND psi." & sClauseDiv
        End If

        ' The same clause feeds the page count and mcGetSum, so all three queries filter the same
        ' stock rows.
        sClause = msGetClause(oClientInfo, sParams)

        ' Group By in Clause einfügen
        sFieldsSQL = "w.WarehouseID, p.ProductID, p.ProductNumber, p.Matchcode, "
        If bShowVariants Then
            sFieldsSQL = sFieldsSQL & "pv.VariantDesc, "
        End If
        sFieldsSQL = sFieldsSQL & "sw.WarehouseUnit, "
        If Not sValuationType = "single" Then
            If bShowVariants Then
                sFieldsSQL = sFieldsSQL & "psi." & sPriceField & ", psi1." & sPriceField & ", "
            Else
                sFieldsSQL = sFieldsSQL & "psi1." & sPriceField & ", "
            End If
        End If
        sFieldsSQL = sFieldsSQL & "p.BaseUnit, p.StockUnit, w.WarehouseDesc"

        ' For example, rows of +5 and -5 for the same product and warehouse sum to 0 and are
        ' dropped by wfShowNoZeroStockLines. wfShowOnlyPositiveStock also drops a sum of -2.
        Select Case iShowZeroStock
            Case wfEnumShowZeroStock.wfShowNoZeroStockLines
                sFieldsSQL = sFieldsSQL & " HAVING (SUM(sw.WarehouseQuantity) <> 0) "
            Case wfEnumShowZeroStock.wfShowOnlyPositiveStock
                sFieldsSQL = sFieldsSQL & " HAVING (SUM(sw.WarehouseQuantity) > 0) "
        End Select

        ' cboOrder goes into ORDER BY as text: only a list of column names (ASC/DESC) passes.
        Dim sOrder As String = gsGetXMLText(sParams, "cboOrder")
        If Not StockChargeTrace.mbIsOrderByList(sOrder) Then sOrder = ""
        ' Ordering starts with the warehouse description, so each warehouse's rows stay together
        ' for the group footers and for the blanking loop below. The user's order only sorts
        ' within a warehouse.
        rs = grsGetDBRecordsetPage(oClientInfo, _
                                   lPage, _
                                   lPageSize, _
                                   sFields, _
                                   sStockTable, _
                                   sClause, _
                                   sFieldsSQL, _
                                   " w.WarehouseDesc" & IIf(sOrder <> "", ", " & sOrder, ""))

        ' The loop writes its formatted values into rsPreview, and that recordset is what the
        ' method returns.
        rsPreview = grsCopyRecordset(rs)
        Dim dblQuantityInBaseUnit As Decimal
        Dim sUnit As String
        ' lWarehouse and lProductNr hold the previous row's warehouse and the last product shown.
        ' Both start at 0, so the first row of every page counts as a new warehouse and shows its
        ' product.
        Dim lWarehouse As Integer
        Dim lProductNr As Integer

        While Not rsPreview.EOF
            ' The display unit is the product's stock unit when one is set, otherwise its base
            ' unit. The converted quantity that the call writes into dblQuantityInBaseUnit is then
            ' formatted with that same unit.
            If gsCStr(rsPreview.Fields("HIDDENStockUnit")) = "" Then
                sUnit = rsPreview.Fields("HIDDENBaseUnit").sValue
            Else
                sUnit = rsPreview.Fields("HIDDENStockUnit").sValue
            End If
            dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, rsPreview.Fields("HIDDENWarehouseQuantity").cValue, sUnit, rsPreview.Fields("EntityProducts").lValue, dblQuantityInBaseUnit)
            ' The unit column is overwritten with the chosen unit so that it matches the converted
            ' quantity shown beside it.
            rsPreview.Fields("WarehouseUnit").Value = sUnit
            rsPreview.Item("WarehouseQuantity").Value = dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gsFormatUnit(oClientInfo, rsPreview.Fields("EntityProducts").lValue, sUnit, dblQuantityInBaseUnit)

            ' Only neighbouring rows are compared. For example, in one warehouse the rows product
            ' 10 variant A, product 10 variant B, product 11 show the product on the first and
            ' third rows; on the second, product id, number and match code are cleared. The
            ' blanking relies on the ordering keeping a product's variants adjacent.
            If bShowVariants Then
                If lWarehouse <> rsPreview.Fields("RptGroupValue").lValue Then
                    lProductNr = rsPreview.Fields("EntityProducts").lValue
                ElseIf lProductNr = rsPreview.Fields("EntityProducts").lValue Then
                    rsPreview.Fields("EntityProducts").Value = 0
                    rsPreview.Fields("ProductNumber").Value = ""
                    rsPreview.Fields("Matchcode").Value = ""
                Else
                    lProductNr = rsPreview.Fields("EntityProducts").lValue
                End If
            End If

            ' Both prices are written as text with four decimals into the placeholder columns
            ' reserved in the select list.
            rsPreview.Fields("SingleValue").Value = gsFormatNumber(rsPreview.Fields("HIDDENSingleValue").sValue, 4)
            rsPreview.Fields("Value").Value = gsFormatNumber(rsPreview.Fields("HIDDENSumValue").cValue, 4)
            ' The warehouse is remembered only after the comparison above, so the next row is
            ' checked against this one.
            lWarehouse = rsPreview.Fields("RptGroupValue").lValue

            rsPreview.MoveNext()
        End While

        Return rsPreview
    End Function

    ''' <summary>
    ''' The grand total is computed by mcGetSum with warehouse 0, which adds no warehouse filter.
    ''' The empty items place the label under the match code column and the sum under the stock
    ''' value column. Variant mode adds one more pad so the sum stays in the last column.
    ''' sRepeatParam is left unchanged.
    ''' </summary>
    Private Function goGetRptFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptFooter
        Dim dblSum As Decimal
        Dim oFooter As clsRptFooter
        Dim bShowVariants As Boolean

        dblSum = mcGetSum(oClientInfo, sParams, 0)

        bShowVariants = (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS4") And _
                         gsGetXMLText(sParams, "chkShowVariants") = "-1")

        oFooter = New clsRptFooter
        oFooter.gAddItem("")
        oFooter.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamtsumme"), wfEnumAligns.wfRight)
        oFooter.gAddItem("")
        oFooter.gAddItem("")
        oFooter.gAddItem("")
        If bShowVariants Then
            oFooter.gAddItem("")
        End If
        oFooter.gAddItem(gsFormatNumber(dblSum, 4), wfEnumAligns.wfRight)

        Return oFooter
    End Function

    ''' <summary>
    ''' The group value is the warehouse id of the group just finished, and the sum is restricted to
    ''' that warehouse. A group value that converts to 0 would yield the grand total, because
    ''' mcGetSum treats 0 as no filter.
    ''' </summary>
    Private Function goGetRptGroupFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptGroupFooter
        Dim bShowVariants As Boolean = (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS4") And _
                                         gsGetXMLText(sParams, "chkShowVariants") = "-1")

        Dim dblGroupSum As Decimal
        dblGroupSum = mcGetSum(oClientInfo, sParams, glCInt(vntGroupValue))

        Dim oFooter As clsRptFooter
        oFooter = New clsRptFooter
        oFooter.gAddItem("")
        oFooter.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Summe"), wfEnumAligns.wfRight)
        oFooter.gAddItem("")
        oFooter.gAddItem("")
        oFooter.gAddItem("")
        If bShowVariants Then
            oFooter.gAddItem("")
        End If
        oFooter.gAddItem(gsFormatNumber(dblGroupSum, 4), wfEnumAligns.wfRight)

        Return oFooter
    End Function

    ''' <summary>
    ''' Counts the grouped lines by wrapping the full grouped SELECT as a derived table and dividing
    ''' by the page size, rounding up. For example, 101 lines at a page size of 50 give (100 \ 50) +
    ''' 1 = 3 pages. No lines leave the result at 0. sInfoText is not touched.
    ''' </summary>
    Private Function glGetRptPageCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements wfIRptInterface.IRptInterface.glGetRptPageCount
        Dim sFieldsSQL As String = ""
        Dim sClause As String
        Dim sSourceFields As String
        Dim sSourceTables As String
        Dim sCountFields As String
        Dim sStockTable As String = ""
        Dim lRecordCount As Integer
        Dim lPageSize As Integer
        Dim lPageCount As Integer
        Dim bPrintAllDivs As Boolean
        Dim bShowVariants As Boolean
        Dim iShowZeroStock As Integer
        Dim sClauseDiv As String = ""

        ' Seitenzahl berechnen

        bShowVariants = (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS4") And _
                                        gsGetXMLText(sParams, "chkShowVariants") = "-1")
        iShowZeroStock = glCInt(gsGetXMLText(sParams, "cboShowZeroStock"))
        bPrintAllDivs = (gsGetXMLText(sParams, "chkAllDivisions") = "-1")

        ' Divisionstabelle einbauen
        If bPrintAllDivs Then
            sClauseDiv = gsClauseAnd(sClauseDiv, "DivisionNr=0")
        Else
            sClauseDiv = gsClauseAnd(sClauseDiv, "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
        End If

        ' Felder zum gruppieren
        sCountFields = "p.ProductID,w.WarehouseID"
        If bShowVariants Then
            sFieldsSQL = sFieldsSQL & ",sw.VariantID"
        End If

        sStockTable = "tdProducts p"
        sStockTable = sStockTable & " INNER JOIN tdStockMain sm"
        sStockTable = sStockTable & "       INNER JOIN tdStockWarehouses sw"
        sStockTable = sStockTable & "           INNER JOIN tdWarehouses w ON sw.WarehouseID = w.WarehouseID"
        sStockTable = sStockTable & "       ON sm.StockMainID = sw.StockMainID"
        sStockTable = sStockTable & "       INNER JOIN tdProductStockInfo psi1"
        sStockTable = sStockTable & "       ON sm.ProductID = psi1.ProductID"
        sStockTable = sStockTable & "           AND psi1.VariantID=0"
        sStockTable = sStockTable & "           AND psi1." & sClauseDiv
        sStockTable = sStockTable & " ON p.ProductID = sm.ProductID"
        If bShowVariants Then
            sStockTable = sStockTable & "   LEFT OUTER JOIN tdProductVariants pv "
            sStockTable = sStockTable & "       inner JOIN tdProductStockInfo psi     "
            sStockTable = sStockTable & "               ON pv.ProductID = psi.ProductID"
            sStockTable = sStockTable & "               AND pv.MainVariantID = psi.VariantID"
            sStockTable = sStockTable & "       ON sw.VariantID = pv.VariantID "
            sStockTable = sStockTable & "           AND sm.ProductID=pv.ProductID "
            sStockTable = sStockTable & "           AND psi." & sClauseDiv
        End If

        ' append the clause for the user selection
        sClause = msGetClause(oClientInfo, sParams)

        ' One line is counted per product, warehouse and unit, plus variant in variant mode. The
        ' HAVING matches the body's filter, so zero-stock filtering affects the count in the same
        ' way.
        sFieldsSQL = "p.ProductID,w.WarehouseID,sw.WarehouseUnit"
        If bShowVariants Then
            sFieldsSQL = sFieldsSQL & ",PV.VariantID"
        End If
        Select Case iShowZeroStock
            Case wfEnumShowZeroStock.wfShowNoZeroStockLines
                sFieldsSQL = sFieldsSQL & " HAVING (SUM(sw.WarehouseQuantity) <> 0) "
            Case wfEnumShowZeroStock.wfShowOnlyPositiveStock
                sFieldsSQL = sFieldsSQL & " HAVING (SUM(sw.WarehouseQuantity) > 0) "
        End Select

        sSourceFields = "SELECT " & sCountFields
        sSourceFields = sSourceFields & " FROM " & sStockTable
        sSourceFields = sSourceFields & IIf(sClause = "", "", " WHERE " & sClause)
        sSourceFields = sSourceFields & " GROUP BY " & sFieldsSQL

        ' SQL Server requires an alias on a derived table in a FROM clause, which is why "temp" is
        ' added.
        sSourceTables = "(" & sSourceFields & ") as temp"

        lRecordCount = glGetDBCount(oClientInfo, sSourceTables)
        If lRecordCount > 0 Then
            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo)
            lPageCount = (lRecordCount - 1) \ lPageSize + 1
        End If

        Return lPageCount
    End Function

    ''' -----------------------------------------------------------------------------------
    ''' <summary>
    ''' Build clause out of user selection in dialog
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sParams">User selection</param>
    ''' <returns>Clause</returns>
    ''' -----------------------------------------------------------------------------------
    Private Function msGetClause(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                    ByVal sParams As String) As String

        ' Combines the warehouse range, product and match code ranges, the product group and the
        ' division's warehouse assignment. It then lets event handlers rewrite the result, and
        ' returns an empty string when nothing is selected and no handler adds a filter.
        Dim sClause As String = ""
        Dim bShowVariants As Boolean

        bShowVariants = (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS4") And _
                         gsGetXMLText(sParams, "chkShowVariants") = "-1")

        ' Lagerort
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML( _
                        "txtWarehouseFromExt:w.WarehouseDesc>='$1';" & _
                        "txtWarehouseToExt:w.WarehouseDesc<='$1'", sParams))

        ' Produkte
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML( _
                        "txtProductFromExt:p.ProductNumber>='$1';" & _
                        "txtProductToExt:p.ProductNumber<='$1';" & _
                        "txtMatchcodeFrom:p.Matchcode>='$1';" & _
                        "txtMatchcodeTo:p.Matchcode<='$1'", sParams))

        ' Product group with/without all subgroups
        Dim sProductGroup As String
        Dim sProductGroupTree As String
        Dim bIncludeSubGroups As Boolean

        ' Single quotes are doubled before the group name is placed inside the SQL literal. When
        ' chkSubProductGroups is empty, only the exact group matches. Otherwise every group whose
        ' ProductGroupTree starts with the chosen group's tree value is included. If the chosen
        ' group has no tree value, the filter falls back to the exact group name.
        sProductGroup = gsGetXMLText(sParams, "cboProductGroup")
        If sProductGroup <> "" Then
            sProductGroup = sProductGroup.Replace("'", "''")
            bIncludeSubGroups = (gsGetXMLText(sParams, "chkSubProductGroups") = "")
            If bIncludeSubGroups Then
                sClause = gsClauseAnd(sClause, "p.ProductGroup='" & sProductGroup & "'")
            Else
                sProductGroupTree = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & sProductGroup & "'", "")
                If sProductGroupTree <> "" Then
                    sClause = gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & _
                                          sProductGroupTree.Replace("'", "''") & "%')")
                Else
                    sClause = gsClauseAnd(sClause, "p.ProductGroup='" & sProductGroup & "'")
                End If
            End If
        End If

        ' Unless chkAllWarehouses is ticked, only warehouses assigned to the client's division
        ' pass, either directly or through their MainParentID.
        If gsGetXMLText(sParams, "chkAllWarehouses", "") <> "-1" Then
            sClause = gsClauseAnd(sClause, " EXISTS(SELECT wd.DivisionID FROM tdWarehouseDivisions wd  WHERE wd.DivisionID=" & oClientInfo.oClientProperties.lDivisionNr & _
                        "   AND (wd.WarehouseID=w.WarehouseID OR wd.WarehouseID=w.MainParentID))")
        End If

        'Add user clause
        Dim oDynPar As New Sys.Tools.DynamicObject
        ' The params and the clause built so far are passed to the "ReportClause" event under the
        ' report name read from the params. Whatever the handlers leave in the Clause property
        ' becomes the result, so a handler can narrow or replace the filter for the body, the page
        ' count and the sums at once.
        oDynPar.Prop("Params") = sParams
        oDynPar.Prop("Clause") = sClause

        Dim sReportName As String
        sReportName = gsGetXMLText(sParams, "Report")
        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReportName, "", oDynPar)
        sClause = oDynPar.sProp("Clause", "")

        Return sClause
    End Function

#Region "Helper Functions"

    ''' -----------------------------------------------------------------------------------
    ''' <summary>
    ''' Get sum of value
    ''' </summary>
    ''' -----------------------------------------------------------------------------------
    Private Function mcGetSum(ByVal oClientInfo As Sys.Data.ClientInfo, _
                              ByVal sParams As String, _
                              ByVal lWarehouse As Integer) As Decimal

        ' Returns the total of quantity times price over the same joins and filter as the body,
        ' optionally limited to one warehouse.
        Dim sValueString As String = ""
        Dim sClause As String
        Dim sStockTable As String
        Dim sClauseDiv As String = ""
        Dim bPrintAllDivs As Boolean
        Dim bShowVariants As Boolean
        Dim sValuationType As String
        Dim sSingleValue As String = ""

        bShowVariants = (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS4") And _
                        gsGetXMLText(sParams, "chkShowVariants") = "-1")
        sValuationType = gsGetXMLText(sParams, "cboValuationType", "")
        bPrintAllDivs = (gsGetXMLText(sParams, "chkAllDivisions", "") = "-1")

        If bPrintAllDivs Then
            sClauseDiv = gsClauseAnd(sClauseDiv, "DivisionNr=0")
        Else
            sClauseDiv = gsClauseAnd(sClauseDiv, "DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
        End If

        Select Case sValuationType
            Case "0"
                sSingleValue = "ValuationPrice"
            Case "2"
                sSingleValue = "AverageStockPrice"
            Case "3"
                sSingleValue = "LastPurchasePrice"
            Case "4"
                sSingleValue = "AveragePurchasePrice"
            Case "1"
                sSingleValue = "MeanPurchasePrice"
            Case "5"
                sSingleValue = "CalcPurchasePrice"
            Case "6"
                sSingleValue = "CalcPurchasePrice2"
        End Select

        'Sum Berechnen
        sValueString = sValueString & "SUM(sw.WarehouseQuantity * "
        If bShowVariants Then
            sValueString = sValueString & "isnull(psi." & sSingleValue & ",psi1." & sSingleValue & ")"
        Else
            sValueString = sValueString & "psi1." & sSingleValue & ""
        End If
        sValueString = sValueString & ")"

        ' Tabelleninhalt zusammensetzen
        sStockTable = "tdProducts p"
        sStockTable = sStockTable & " INNER JOIN tdStockMain sm"
        sStockTable = sStockTable & "       INNER JOIN tdStockWarehouses sw"
        sStockTable = sStockTable & "           INNER JOIN tdWarehouses w ON sw.WarehouseID = w.WarehouseID"
        sStockTable = sStockTable & "       ON sm.StockMainID = sw.StockMainID"
        sStockTable = sStockTable & "       INNER JOIN tdProductStockInfo psi1"
        sStockTable = sStockTable & "       ON sm.ProductID = psi1.ProductID"
        sStockTable = sStockTable & "           AND psi1.VariantID=0"
        sStockTable = sStockTable & "           AND psi1." & sClauseDiv
        sStockTable = sStockTable & " ON p.ProductID = sm.ProductID"
        If bShowVariants Then
            sStockTable = sStockTable & "   LEFT OUTER JOIN tdProductVariants pv "
            sStockTable = sStockTable & "       inner JOIN tdProductStockInfo psi     "
            sStockTable = sStockTable & "               ON pv.ProductID = psi.ProductID"
            sStockTable = sStockTable & "               AND pv.MainVariantID = psi.VariantID"
            sStockTable = sStockTable & "       ON sw.VariantID = pv.VariantID "
            sStockTable = sStockTable & "           AND sm.ProductID=pv.ProductID "
            sStockTable = sStockTable & "           AND psi." & sClauseDiv
        End If

        ' append the clause for the user selection
        sClause = msGetClause(oClientInfo, sParams)

        ' Warehouse 0 is the grand-total case and adds no warehouse condition.
        If lWarehouse <> 0 Then
            sClause = gsClauseAnd(sClause, "w.WarehouseID=" & lWarehouse)
        End If

        ' gcGetDBValue evaluates the single SUM expression over the joined tables with the clause
        ' and returns it as a Decimal. Assigning it to the function name makes it the return
        ' value.
        mcGetSum = gcGetDBValue(oClientInfo, sValueString, sStockTable, sClause)

    End Function

#End Region

End Class
