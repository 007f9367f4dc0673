' Builds two paged stock reports on the IRptInterface contract: a list of stock per product and
' warehouse, and a trace of stock movements per product variant (batch). Each interface call
' (caption, info string, header, body page, footers and page count) is answered separately and
' rebuilds its own SQL from the XML parameter string sParams. Within each class, msGetClause
' supplies the shared filter, so the body and the page count select the same rows. In the stock
' list, the body exposes the product as RptGroupValue, and that value comes back for the info
' string and the group footer. The header, body, footer and page count each recompute the variant
' flag, so their columns and row counts stay in step.
Option Explicit On

Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.Sys.Data
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataMethods
Imports System.Text.RegularExpressions

#Region " Artikelbestandsliste "

''' <summary>
''' Shows summed stock per product and warehouse, optionally split by variant, with one group per
''' product and a total row in its group footer.
''' </summary>
Public Class StockProductList
    Implements IRptInterface

#Region " Interface-Implementation "

    Private Function gsGetRptCaption(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption

        Dim sRptCaption As String

        sRptCaption = gsTranslate(oClientInfo, "Artikelbestandsliste")

        gsGetRptCaption = gsTranslate(oClientInfo, sRptCaption)

    End Function

    ''' <summary>
    ''' Only wfInfoString1 yields text; any other info string, or a product ID with no matching row,
    ''' returns an empty string.
    ''' </summary>
    Private Function gsGetRptInfoString(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As wfIRptInterface.PublicEnums.wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
        Dim sRptInfo As String = "" ' Rückgabewert
        Dim lProductID As Integer
        Dim rs As Sys.Data.Recordset
        Dim sFields() As String

        If nInfoString = wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfInfoString1 And sRptInfo = "" Then
            ' RptGroupValue carries the p.ProductID that grsGetRptBody selects under that alias,
            ' so the line describes the product group being rendered.
            lProductID = glCInt(gsGetXMLText(sParams, "RptGroupValue"))
            ' Datensatz einlesen
            rs = grsGetDBRecordset(oClientInfo, "ProductNumber,Matchcode", "tdProducts", "ProductID=" & lProductID)
            ' Info zusammenbauen, falls Daten vorhanden
            If Not rs.EOF Then
                sFields = {"Artikelnummer", "Matchcode"}
                ' gbTranslateArray localizes the labels in the array, so the result reads like
                ' "Artikelnummer: 1001; Matchcode: XYZ" in the user's language, after the
                ' $EntityProducts$ prefix.
                gbTranslateArray(oClientInfo, sFields)
                sRptInfo = sFields(0) & ": " & rs.Fields("ProductNumber").sValue & "; " & sFields(1) & ": " & rs.Fields("Matchcode").sValue
                sRptInfo = "$EntityProducts$" & sRptInfo
            End If
        End If

        gsGetRptInfoString = sRptInfo

    End Function

    Private Function goGetRptHeader(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As wfIRptInterface.clsRptHeader Implements IRptInterface.goGetRptHeader

        Dim oRptHeader As clsRptHeader
        Dim bShowVariants As Boolean

        oRptHeader = New clsRptHeader

        ' The variant column needs one of the two editions and chkShowVariants equal to "-1" (VB
        ' True as text); the same expression appears in the body, group footer and page count and
        ' must stay identical there.
        bShowVariants = (gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")) _
                            And gsGetXMLText(sParams, "chkShowVariants") = "-1"

        ' The header order follows the body's visible columns WarehouseDesc, VariantDesc
        ' (optional), NewQuantity and WarehouseUnit.
        oRptHeader.gAddItem("*", "Lagerbeschreibung", wfEnumAligns.wfAlignLeft)
        If bShowVariants Then oRptHeader.gAddItem("27%", "Variante", wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("30", "Menge", wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("20", "LME", wfEnumAligns.wfAlignLeft)

        ' Alle Titel übersetzen
        oRptHeader.gbTranslateDescriptions(oClientInfo)

        goGetRptHeader = oRptHeader

    End Function

    ''' <summary>
    ''' Fetches one page of rows grouped by product, warehouse and optionally variant, then fills
    ''' the unit and formatted quantity on a copy and blanks warehouse data repeated within a
    ''' product.
    ''' </summary>
    Private Function grsGetRptBody(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Sys.Data.Recordset Implements IRptInterface.grsGetRptBody

        Dim rs, rsSum As Sys.Data.Recordset, sFields, sFrom, sWhere, sOrderBy, sGroupBy, sUnit As String
        Dim intPageSize, lBDec, lPrevious, iPrevious, lLP_BaseDec, lLP_BaseUnitID As Integer
        Dim bShowVariants, bHideZeroStock As Boolean
        Dim cQuantity, cQuantitySum As Decimal

        lLP_BaseUnitID = -1

        intPageSize = glGetPageSize(oClientInfo)

        ' Methoden- und Berechtigungscheck
        bShowVariants = (gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")) _
                            And gsGetXMLText(sParams, "chkShowVariants") = "-1"

        ' Only when chkShowZeroStock reads false is the HAVING clause added below, so setting it
        ' keeps groups whose summed quantity is zero.
        bHideZeroStock = gbCBool(gsGetXMLText(sParams, "chkShowZeroStock"))

        ' SQL-Komponenten zusammenbauen()
        sFields = "p.ProductID AS RptGroupValue, " &
            " w.WarehouseID AS EntityWarehouses, " &
            " w.WarehouseDesc, " &
            IIf(bShowVariants, "pv.VariantDesc, ", "") &
            " SUM(sw.WarehouseQuantity) AS HIDDENQuantity, " &
            " CAST('' AS VARCHAR(20)) AS NewQuantity, " &
            " CAST('' AS VARCHAR(10)) AS WarehouseUnit, " &
            " p.BaseDecimals AS HIDDENBDec, " &
            " p.BaseUnit AS HIDDENBaseUnit, " &
            " p.StockUnit AS HIDDENStockUnit "

        ' Nested joins: stock warehouses and warehouses attach to tdStockMain first, and the final
        ' ON links that whole block to the product.
        sFrom = "tdProducts p"
        sFrom = sFrom & _
               "    INNER JOIN tdStockMain sm"
        sFrom = sFrom & _
               "        INNER JOIN tdStockWarehouses sw" & _
            "            INNER JOIN tdWarehouses as w on sw.WarehouseID = w.WarehouseID" & _
               "        ON sm.StockMainID = sw.StockMainID"
        ' The outer join keeps stock rows whose VariantID has no variant of this product; they
        ' group under an empty VariantDesc.
        If bShowVariants Then
            sFrom = sFrom & _
               "        LEFT OUTER JOIN tdProductVariants pv ON sw.VariantID = pv.VariantID " & _
            "               and sm.ProductID=pv.ProductID"
        End If

        sFrom = sFrom &
                "    ON p.ProductID = sm.ProductID"

        sWhere = msGetClause(oClientInfo, sParams)

        ' GROUP BY must list every non-aggregated selected column, so VariantDesc is added exactly
        ' when sFields contains it.
        sGroupBy = " p.ProductID, " & IIf(bShowVariants, "pv.VariantDesc, ", "") &
            " w.WarehouseID, " &
            " w.WarehouseDesc, " &
            " p.BaseDecimals, " &
            " p.BaseUnit, " &
            " p.StockUnit "
        ' The HAVING condition travels inside the group-by text and so follows GROUP BY in the
        ' final statement.
        If Not bHideZeroStock Then sGroupBy = sGroupBy & " HAVING (SUM(sw.WarehouseQuantity) <> 0) "

        ' Sorting by product and then warehouse keeps equal warehouses of one product adjacent,
        ' which the blanking in the loop below depends on.
        sOrderBy = " RptGroupValue, EntityWarehouses" & IIf(bShowVariants, ", VariantDesc", "")

        ' Recordset ergänzen und Weitere Berechnungen durchführen
        rs = grsGetDBRecordsetPage(oClientInfo, lPage, intPageSize, sFields, sFrom, sWhere, sGroupBy, sOrderBy)

        ' The loop edits and returns the copy. NewQuantity and WarehouseUnit come from SQL as
        ' empty VARCHAR placeholders that each row fills here.
        rsSum = grsCopyRecordset(rs)

        While Not rsSum.EOF

            ' Mengenfeld hinzufügen mit StockUnit oder BaseUnit
            sUnit = IIf(rsSum.Fields("HIDDENStockUnit").sValue <> "", rsSum.Fields("HIDDENStockUnit").sValue, rsSum.Fields("HIDDENBaseUnit").sValue)
            ' The stock unit wins when present: stock unit "KRT" with base "STK" gives KRT, and an
            ' empty stock unit falls back to STK.
            rsSum.Fields("WarehouseUnit").Value = sUnit

            ' positiven Zugangsbetrag
            gbConvertToTargetUnit(oClientInfo, rsSum.Fields("HIDDENQuantity").cValue, sUnit, rsSum.Fields("RptGroupValue").lValue, cQuantity, rsSum.Fields("HIDDENBaseUnit").sValue, 0, lLP_BaseUnitID)

            ' iPrevious starts at 0, so the first row always starts a product. Example rows
            ' (P1,W1),(P1,W1),(P1,W2),(P2,W1): the second row is blanked, the third keeps W2, the
            ' fourth starts P2 and keeps W1.
            If iPrevious <> rsSum.Fields("RptGroupValue").lValue Then
                ' lPrevious keeps the real warehouse ID and is not overwritten by the blanked 0,
                ' so a third row in the same warehouse is blanked too.
                lPrevious = rsSum.Fields("EntityWarehouses").lValue
            Else
                ' Lagerdaten (falls gleich wie vorhergehender Artikel) ausblenden
                If lPrevious = rsSum.Fields("EntityWarehouses").lValue Then
                    rsSum.Fields("EntityWarehouses").Value = 0
                    rsSum.Fields("WarehouseDesc").Value = ""
                Else
                    lPrevious = rsSum.Fields("EntityWarehouses").lValue
                End If
            End If

            ' Menge formatieren
            rsSum.Fields("NewQuantity").Value = gsFormatUnit(oClientInfo, rsSum.Fields("RptGroupValue").lValue, sUnit, cQuantity)

            ' vorhergehende Werte merken
            iPrevious = rsSum.Fields("RptGroupValue").lValue

            rsSum.MoveNext()
        End While

        ' Datensätze zurückgeben
        grsGetRptBody = rsSum

    End Function

    ''' <summary>
    ''' There is no report-wide footer; totals exist only per product in goGetRptGroupFooter.
    ''' </summary>
    Private Function goGetRptFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As wfIRptInterface.clsRptFooter Implements IRptInterface.goGetRptFooter
        Return Nothing
    End Function

    ''' <summary>
    ''' Sums the product's stock over all warehouses and variants. Only the ProductID condition
    ''' applies, not the ranges of msGetClause or the zero-stock HAVING.
    ''' </summary>
    Private Function goGetRptGroupFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As wfIRptInterface.clsRptFooter Implements IRptInterface.goGetRptGroupFooter

        Dim rs As Sys.Data.Recordset, sFields, sWhere, sFrom, sUnit, sQuantity, sGroupBy As String
        Dim oRptFooter As clsRptFooter
        Dim cQuantity As Decimal
        Dim bShowVariants As Boolean

        ' Methoden- und Berechtigungscheck
        bShowVariants = (gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")) _
                            And gsGetXMLText(sParams, "chkShowVariants") = "-1"
        oRptFooter = New clsRptFooter

        ' SQL-Komponenten zusammenbauen()
        sFields = "SUM(sw.WarehouseQuantity) AS wqSum,BaseUnit,StockUnit, BaseDecimals, isnull(p.StockUnit,p.BaseUnit) AS WarehouseUnit"

        sFrom = "tdProducts p"
        sFrom = sFrom & _
            "    INNER JOIN tdStockMain sm"
        sFrom = sFrom & _
                "        INNER JOIN tdStockWarehouses sw" &
            "            INNER JOIN tdWarehouses as w on sw.WarehouseID = w.WarehouseID" & _
                "        ON sm.StockMainID = sw.StockMainID"
        If bShowVariants Then
            sFrom = sFrom &
                "        LEFT OUTER JOIN tdProductVariants pv ON sw.VariantID = pv.VariantID " &
                "               and sm.ProductID=pv.ProductID"
        End If
        sFrom = sFrom &
                "    ON p.ProductID = sm.ProductID"

        sWhere = "p.ProductID = " & glCInt(vntGroupValue)

        ' The grouping columns all belong to the product, so the single ProductID gives one result
        ' row, which is read without moving.
        sGroupBy = "BaseUnit,StockUnit, BaseDecimals"
        rs = grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere, sGroupBy)

        ' Mengenfeld hinzufügen mit StockUnit oder BaseUnit
        sUnit = IIf(rs.Fields("StockUnit").sValue <> "", rs.Fields("StockUnit").sValue, rs.Fields("BaseUnit").sValue)

        ' positiven Zugangsbetrag
        gbConvertToTargetUnit(oClientInfo, rs.Fields("wqSum").cValue, sUnit, glCInt(vntGroupValue), cQuantity, rs.Fields("BaseUnit").sValue)

        ' formatierte Menge abfüllen

        sQuantity = gsFormatUnit(oClientInfo, CInt(vntGroupValue), sUnit, cQuantity)

        ' With variants, an empty first cell pushes "Gesamt" under Variante so the quantity and
        ' unit land under Menge and LME; without variants, "Gesamt" sits under Lagerbeschreibung.
        If bShowVariants Then oRptFooter.gAddItem("", wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(sQuantity, wfEnumAligns.wfAlignRight)
        oRptFooter.gAddItem(sUnit, wfEnumAligns.wfAlignLeft)

        goGetRptGroupFooter = oRptFooter

    End Function

    ''' <summary>
    ''' Counts the grouped rows in a derived table with the body's joins and filter, then turns that
    ''' count into pages.
    ''' </summary>
    Private Function glGetRptPageCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount

        Dim lPageCount As Integer
        Dim lRecordCount As Integer
        Dim lPageSize As Integer
        Dim sFrom, sWhere, sGroupBy, sGroupByExt As String
        Dim bShowVariants, bHideZeroStock As Boolean

        ' Methoden- und Berechtigungscheck
        bShowVariants = (gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")) _
                            And gsGetXMLText(sParams, "chkShowVariants") = "-1"
        bHideZeroStock = gbCBool(gsGetXMLText(sParams, "chkShowZeroStock"))

        sFrom = "tdProducts p"
        sFrom = sFrom &
               "    INNER JOIN tdStockMain sm"
        sFrom = sFrom &
               "        INNER JOIN tdStockWarehouses sw" &
               "            INNER JOIN tdWarehouses as w on sw.WarehouseID = w.WarehouseID" &
               "        ON sm.StockMainID = sw.StockMainID"
        If bShowVariants Then
            sFrom = sFrom &
                    "        LEFT OUTER JOIN tdProductVariants pv ON sw.VariantID = pv.VariantID " &
                    "               and sm.ProductID=pv.ProductID"
        End If
        sFrom = sFrom &
                "    ON p.ProductID = sm.ProductID"

        sWhere = msGetClause(oClientInfo, sParams)

        sGroupBy = " p.ProductID, w.WarehouseID "
        If bShowVariants Then sGroupBy = sGroupBy & ",PV.VariantID"

        ' sGroupByExt keeps only the key columns for the derived table's SELECT list, before
        ' HAVING is appended to sGroupBy.
        sGroupByExt = sGroupBy
        If Not bHideZeroStock Then sGroupBy = sGroupBy & " HAVING (SUM(sw.WarehouseQuantity) <> 0) "

        ' The result reads like "(SELECT p.ProductID, w.WarehouseID FROM … WHERE … GROUP BY
        ' p.ProductID, w.WarehouseID HAVING …) as temp", and glGetDBCount counts its rows.
        sFrom = "(SELECT " & sGroupByExt & " FROM " & sFrom & _
                IIf(sWhere = "", "", " WHERE " & sWhere) & _
                " GROUP BY " & sGroupBy & ") as temp"


        ' Anzahl Datensätze zurückgeben
        lRecordCount = glGetDBCount(oClientInfo, sFrom)

        ' Anzahl Seiten anhand Busy-Event berechnen
        If lRecordCount > 0 Then
            lPageSize = glGetPageSize(oClientInfo)
            ' Ceiling division: 45 rows at page size 20 gives 44\20+1 = 3 pages, and 40 rows gives
            ' 39\20+1 = 2. With zero rows lPageCount stays 0.
            lPageCount = (lRecordCount - 1) \ lPageSize + 1
        End If

        glGetRptPageCount = lPageCount

    End Function

#End Region

#Region " Interne Funktionen "

    ''' <summary>
    ''' ANDs together the warehouse description range, the product number and matchcode ranges and
    ''' the product group filter; with none set the clause stays empty.
    ''' </summary>
    Private Function msGetClause(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String

        Dim sClause As String = "", sParamMapping As String

        ' Filter gemass XML-String zusammenbauen
        sParamMapping = "txtWarehouseFromExt:w.WarehouseDesc>='$1';" & _
                        "txtWarehouseToExt:w.WarehouseDesc<='$1'"

        ' Each mapping entry is "parameter:condition", and $1 marks where the parameter's value
        ' goes.
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sParamMapping, sParams))

        ' Filter gemass XML-String zusammenbauen
        sParamMapping = "txtProductFromExt:p.ProductNumber>='$1';" & _
                        "txtProductToExt:p.ProductNumber<='$1';" & _
                        "txtMatchcodeFrom:p.Matchcode>='$1';" & _
                        "txtMatchcodeTo:p.Matchcode<='$1'"

        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sParamMapping, sParams))

        Dim sProductGroupName As String = gsGetXMLText(sParams, "cboProductGroup")
        If sProductGroupName <> "" Then
            ' An empty chkSubProductGroups means an exact group match. Otherwise the group's tree
            ' path is looked up, and every group whose ProductGroupTree starts with it is
            ' included.
            If (gsGetXMLText(sParams, "chkSubProductGroups") = "") Then
                ' Doubling single quotes keeps the name inside the SQL literal, e.g. Men's becomes
                ' 'Men''s'.
                sClause = gsClauseAnd(sClause, "p.ProductGroup='" & Replace(sProductGroupName, "'", "''") & "'")
            Else
                Dim sProductGroupTree As String = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & Replace(sProductGroupName, "'", "''") & "'")
                ' A group without a tree value falls back to the exact match.
                If sProductGroupTree <> "" Then
                    sClause = gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & Replace(sProductGroupTree, "'", "''") & "%')")
                Else
                    sClause = gsClauseAnd(sClause, "p.ProductGroup='" & Replace(sProductGroupName, "'", "''") & "'")
                End If
            End If
        End If

        msGetClause = sClause

    End Function

#End Region

End Class

#End Region

#Region " Artikel-Chargenverfolgung "

''' <summary>
''' Lists stock journal movements per product and variant (batch), grouped by "ProductID;VariantID",
''' for products that have batch-type dimensions.
''' </summary>
Public Class StockChargeTrace
    Implements IRptInterface

#Region " Interface-Implementation "

    Private Function gsGetRptCaption(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption

        Dim sRptCaption As String

        sRptCaption = gsTranslate(oClientInfo, "Artikel-Chargenverfolgung")
        gsGetRptCaption = gsTranslate(oClientInfo, sRptCaption)

    End Function

    ''' <summary>
    ''' Info string 1 describes the current batch group with its stock status. Info string 0 carries
    ''' the input validation messages shown when no product or no batch dimension is given.
    ''' </summary>
    Private Function gsGetRptInfoString(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As wfIRptInterface.PublicEnums.wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString

        Dim sRptInfo As String
        Dim sProductData() As String
        Dim cQuantity As Decimal
        Dim rs As Recordset
        Dim sFields() As String
        Dim sStateInfo As String
        Dim sRptInfoFields() As String

        sRptInfo = ""

        If nInfoString = wfEnumRptInfoStrings.wfInfoString1 Then

            ' RptGroupValue has the form "ProductID;VariantID" built in grsGetRptBody, e.g. "12;3"
            ' gives product 12 and variant 3.
            sProductData = Split(gsGetXMLText(sParams, "RptGroupValue"), ";")

            rs = grsGetDBRecordset(oClientInfo, "p.ProductNumber, p.Matchcode, pv.VariantDesc", "tdProducts p INNER JOIN tdProductVariants pv ON p.ProductID = pv.ProductID", _
                                   "pv.VariantID = " & glCInt(sProductData(1)) & " AND pv.ProductID = " & glCInt(sProductData(0)))

            ' The status uses the batch's quantity summed over all warehouses: above 0 is in
            ' stock, below 0 is in stock (negative), and exactly 0 is removed.
            cQuantity = gcGetDBValue(oClientInfo, "sum(WarehouseQuantity)", "tdStockMain inner join tdStockWarehouses on tdStockWarehouses.StockMainID = tdStockMain.StockMainID", _
                                     "ProductID=" & glCInt(sProductData(0)) & " and VariantID = " & glCInt(sProductData(1)))

            Select Case cQuantity
                Case Is > 0
                    sStateInfo = gsTranslate(oClientInfo, "Auf Lager")
                Case Is < 0
                    sStateInfo = gsTranslate(oClientInfo, "Auf Lager (negativ)")
                Case Else
                    sStateInfo = gsTranslate(oClientInfo, "Entnommen")
            End Select
            sStateInfo = "; " & gsTranslate(oClientInfo, "Status:") & " " & sStateInfo

            sRptInfoFields = New String() {gsTranslate(oClientInfo, "Artikelnummer"), gsTranslate(oClientInfo, "Matchcode"), gsTranslate(oClientInfo, "Charge")}

            sRptInfo = "$EntityProducts$" & sRptInfoFields(0) & ": " & rs.Fields("ProductNumber").sValue & _
                       "; " & sRptInfoFields(1) & ": " & rs.Fields("Matchcode").sValue & _
                       "; " & sRptInfoFields(2) & ": " & rs.Fields("VariantDesc").sValue & _
                       sStateInfo
        End If
        If nInfoString = wfEnumRptInfoStrings.wfInfoString0 Then
            If gsGetXMLText(sParams, "txtProductNumber") = "" Then
                sRptInfo = gsTranslate(oClientInfo, "Sie müssen eine gültige Artikelnummer angeben.")
            ElseIf mlGetDimensionCount(oClientInfo, CInt(gsGetXMLText(sParams, "txtProductNumber", "0"))) <= 0 Then
                sRptInfo = gsTranslate(oClientInfo, "Sie müssen einen Artikel angeben, der Dimensionen vom Typ " & Chr(34) & "Charge" & Chr(34) & " besitzt.")
            End If
        End If

        gsGetRptInfoString = sRptInfo

    End Function

    ''' <summary>
    ''' The six headers match, in order, MovementDesc, MovementDate, QuantityAdded, QuantityRemoved,
    ''' BaseUnit and WarehouseDesc from the body query.
    ''' </summary>
    Private Function goGetRptHeader(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As wfIRptInterface.clsRptHeader Implements IRptInterface.goGetRptHeader

        Dim oRptHeader As clsRptHeader

        oRptHeader = New clsRptHeader

        oRptHeader.gAddItem("*", "Bew.Art.", wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("100", "Datum", wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("120", "Menge Zugang", wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("120", "Menge Abgang", wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("70", "Einheit", wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("120", "Lager", wfEnumAligns.wfAlignLeft)

        ' Alle Titel übersetzen
        oRptHeader.gbTranslateDescriptions(oClientInfo)

        goGetRptHeader = oRptHeader

    End Function

    ''' <summary>
    ''' Returns one page of journal rows with no post-processing. The HIDDEN columns carry the
    ''' product and variant IDs alongside the combined group key.
    ''' </summary>
    Private Function grsGetRptBody(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Sys.Data.Recordset Implements IRptInterface.grsGetRptBody

        Dim rs As Sys.Data.Recordset, sFields, sFrom, sWhere, sOrderBy As String
        Dim intPageSize As Integer


        intPageSize = glGetPageSize(oClientInfo)

        ' SQL-Komponenten zusammenbauen
        sFields = "CAST(tdProductVariants.ProductID AS VARCHAR(255)) + ';' + CAST(tdProductVariants.VariantID AS VARCHAR(255)) AS RptGroupValue, " & _
                  " MovementDesc, " & _
                  " tdStockJournalMain.MovementDate, tdStockJournalWarehouse.QuantityAdded ,  tdStockJournalWarehouse.QuantityRemoved ,  tdProducts.BaseUnit, WarehouseDesc, tdProductVariants.ProductID as HIDDENProductID, tdProductVariants.VariantID as HIDDENVariantID"

        sFrom = "tdStockJournalMain inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID " & _
                "inner join tdProducts on tdStockJournalMain.ProductID = tdProducts.ProductID " & _
                "inner join tdProductVariants on tdProductVariants.VariantID = tdStockJournalWarehouse.VariantID and tdProductVariants.ProductID = tdStockJournalMain.ProductID " & _
                "inner join tdStockSessionPos on tdStockSessionPos.PosID = tdStockJournalMain.PosID " & _
                "inner join tdStockMovementTypes on tdStockMovementTypes.MovementID = tdStockSessionPos.Movementtype " & _
                "inner join tdWarehouses on tdWarehouses.WarehouseID = tdStockJournalWarehouse.WarehouseID"

        sOrderBy = gsGetXMLText(sParams, "cboOrder")
        ' User-supplied sort text enters ORDER BY only if it passes mbIsOrderByList; otherwise it
        ' is dropped.
        If Not mbIsOrderByList(sOrderBy) Then sOrderBy = ""

        sWhere = msGetClause(oClientInfo, sParams)

        ' Product and variant always sort first so each batch group stays together; e.g.
        ' "MovementDate DESC" becomes
        ' "tdProductVariants.ProductID,tdProductVariants.VariantID,MovementDate DESC".
        sOrderBy = "tdProductVariants.ProductID,tdProductVariants.VariantID" & IIf(sOrderBy = "", "", "," & sOrderBy)

        rs = grsGetDBRecordsetPage(oClientInfo, lPage, intPageSize, sFields, sFrom, sWhere, "", sOrderBy)

        grsGetRptBody = rs

    End Function

    Private Function goGetRptFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As wfIRptInterface.clsRptFooter Implements IRptInterface.goGetRptFooter

        goGetRptFooter = Nothing

    End Function

    Private Function goGetRptGroupFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As wfIRptInterface.clsRptFooter Implements IRptInterface.goGetRptGroupFooter

        goGetRptGroupFooter = Nothing

    End Function

    ''' <summary>
    ''' Counts the filtered journal rows, but reports pages only when the given product has at least
    ''' one batch-type dimension.
    ''' </summary>
    Private Function glGetRptPageCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount

        Dim lPageCount, lRecordCount, lPageSize, lDimensionCount As Integer
        Dim sFrom, sWhere As String

        sFrom = "tdStockJournalMain inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID " & _
                "inner join tdProducts on tdStockJournalMain.ProductID = tdProducts.ProductID " & _
                "inner join tdProductVariants on tdProductVariants.VariantID = tdStockJournalWarehouse.VariantID and tdProductVariants.ProductID = tdStockJournalMain.ProductID " & _
                "inner join tdStockSessionPos on tdStockSessionPos.PosID = tdStockJournalMain.PosID " & _
                "inner join tdStockMovementTypes on tdStockMovementTypes.MovementID = tdStockSessionPos.Movementtype"

        sWhere = msGetClause(oClientInfo, sParams)

        ' Anzahl Datensätze einlesen
        lRecordCount = glGetDBCount(oClientInfo, sFrom, sWhere)

        lDimensionCount = mlGetDimensionCount(oClientInfo, CInt(gsGetXMLText(sParams, "txtProductNumber", "0")))

        ' Anzahl Seiten anhand Busy-Event berechnen

        If lDimensionCount <= 0 Then Exit Function

        If lRecordCount > 0 Then

            lPageSize = glGetPageSize(oClientInfo)
            lPageCount = (lRecordCount - 1) \ lPageSize + 1
        End If

        glGetRptPageCount = lPageCount

    End Function

#End Region

#Region " Interne Funktionen "

    ''' <summary>
    ''' Builds the filter from the stock state, the exact product number and the user's
    ''' movement-type permissions, joined with AND.
    ''' </summary>
    Private Function msGetClause(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String

        Dim sClause, sEntityClause As String
        Dim sParamMapping As String
        Dim sSerialState As String


        ' The correlated subquery sums the stock of the outer row's variant and refers to
        ' tdProductVariants, so the calling FROM must join that table under its full name, as both
        ' callers do.
        sClause = "(select isnull(sum(WarehouseQuantity) ,0) from tdStockMain inner join tdStockWarehouses on tdStockWarehouses.StockMainID = tdStockMain.StockMainID where tdProductVariants.ProductID=tdStockMain.ProductID and tdProductVariants.VariantID = tdStockWarehouses.VariantID)"

        sSerialState = gsGetXMLText(sParams, "cboSerialState")
        ' cboSerialState 1, 2 and 3 compare that sum with > 0, = 0 and < 0; 0 or an empty value
        ' drops the condition entirely.
        If sSerialState = "0" Or sSerialState = "" Then
            sClause = ""
        ElseIf sSerialState = "1" Then
            sClause = sClause & " > 0"
        ElseIf sSerialState = "2" Then
            sClause = sClause & " = 0"
        ElseIf sSerialState = "3" Then
            sClause = sClause & " < 0"
        End If

        ' Filter gemass XML-String zusammenbauen
        sParamMapping = "txtProductNumberExt:tdProducts.ProductNumber='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sParamMapping, sParams))

        ' Adds the permission clause returned for the StockMovementTypes entity, limiting rows to
        ' the movement types it allows.
        sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "StockMovementTypes")
        sClause = gsClauseAnd(sClause, sEntityClause)

        msGetClause = sClause

    End Function

    Friend Shared Function mbIsOrderByList(ByVal sOrderBy As String, Optional ByVal sColumns As String = "[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)*") As Boolean
        ' One item is a dotted identifier with optional ASC or DESC and surrounding spaces.
        ' Items are separated by commas and the whole string must match. "MovementDate DESC,
        ' tdWarehouses.WarehouseDesc" passes; anything with semicolons, quotes or brackets
        ' fails. An empty string fails too and is then dropped. The other stock reports name
        ' their own columns in sColumns (a regular expression), so only those pass.
        Dim sItem As String = "\s*(" & sColumns & ")(\s+(ASC|DESC))?\s*"
        ' IgnoreCase lets "asc" and "desc" pass in any letter case.
        Return Regex.IsMatch(sOrderBy, "^" & sItem & "(," & sItem & ")*$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Counts the product's dimensions whose type has IsCharge = -1 (VB True); a product with two
    ''' such dimensions returns 2, and one with none returns 0.
    ''' </summary>
    Private Function mlGetDimensionCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer) As Integer

        Dim lDimensionCount As Integer

        lDimensionCount = glGetDBValue(oClientInfo, "COUNT(pd.ProductID) AS DimCount",
                "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID = d.DimensionID INNER JOIN " &
                "tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID", "(dt.IsCharge = - 1) AND (pd.ProductID = " & lProductID & ")")

        mlGetDimensionCount = lDimensionCount
    End Function

#End Region

End Class

#End Region
