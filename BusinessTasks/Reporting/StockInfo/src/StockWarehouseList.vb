' Builds a warehouse stock list that sums stock quantities per warehouse and product, optionally
' split by variant and by warehouse unit. Lines whose sum is zero are dropped, and each remaining
' sum is shown converted into the unit chosen in cboShowUnit. grsGetRptBody and glGetRptPageCount
' share msGetClause and the same joins, and the count groups on matching keys so its page count
' follows the body's lines. The variant column depends on edition WWS4 or WWS2 together with
' chkShowVariants, a test repeated in header, body, count and clause. msGetClause can expand a
' warehouse range into all child warehouses through the recursive mGetSubWarehouses.
Option Strict Off
Option Explicit On

Imports [dorrador].Sys.Permissions.Editions
Imports [dorrador].Sys.Data
Imports [dorrador].Sys.Tools
Imports [dorrador].Sys.Tools.StringFunctions
Imports [dorrador].Sys.Main.Dictionary
Imports [dorrador].Sys.Xml.XmlFunctions
Imports [dorrador].Sys.Permissions.EntityPermissions
Imports [dorrador].Sys.Data.DataMethods
Imports [dorrador].Sys.Data.DataTools
Imports [dorrador].BusinessTasks.Base.ProductUnits.ProductUnit
Imports [dorrador].BusinessTasks.Base.ProductUnits
Public Class StockWarehouseList
    Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface

#Region "IRptInterface"

    Private Function gsGetRptCaption(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String) As String Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption
        gsGetRptCaption = gsTranslate(oClientInfo, gsTranslate(oClientInfo, "Lagerbestandsliste"))
    End Function

    Private Function gsGetRptInfoString(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As [dorrador].BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings) As String Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString
        Dim sInfo As String
        Dim sVal As String
        sInfo = ""

        Select Case nInfoString
            Case [dorrador].BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.grRptGroupInfoText
                ' RptGroupValue is the warehouse ID set by the body, so the group heading shows
                ' that warehouse's description.
                sVal = gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" & glCInt(gsGetXMLText(sParams, "RptGroupValue")))

                sInfo = "$EntityWarehouses$" & gsTranslate(oClientInfo, "Lagerort") & ": " & sVal

        End Select


        gsGetRptInfoString = sInfo
    End Function

    Private Function goGetRptHeader(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String) As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptHeader Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptHeader
        Dim oHeader As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptHeader
        Dim bShowV As Boolean

        ' The variant column needs edition WWS4 or WWS2 and chkShowVariants set to -1.
        ' grsGetRptBody evaluates the same condition, which keeps the header columns in step with
        ' the body's fields.
        bShowV = gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")

        bShowV = bShowV And (gsGetXMLText(sParams, "chkShowVariants") = "-1")

        'build fixed Header (no format)
        oHeader = New [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptHeader

        oHeader.gAddItem("70", "Artikelnummer")
        oHeader.gAddItem("*", "Kurzbezeichnung")
        If bShowV Then
            oHeader.gAddItem("27%", "Variante")
        End If
        oHeader.gAddItem("50", "Menge", [dorrador].BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfRight)
        oHeader.gAddItem("35", "ME")

        oHeader.gbTranslateDescriptions(oClientInfo, , "*")

        goGetRptHeader = oHeader
    End Function

    Private Function grsGetRptBody(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As [dorrador].Sys.Data.Recordset Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.grsGetRptBody
        Dim lPageSize As Integer, lTargetUnit As Integer
        Dim bShowV As Boolean
        Dim sClause As String, sTables As String
        Dim sFields As String, sGroupBy As String, sOrder As String
        Dim oRs As [dorrador].Sys.Data.Recordset, oRsMain As [dorrador].Sys.Data.Recordset
        Dim dblQuant As Decimal, sTargetField As String
        Dim lOldWarehouse As Integer, lOldProduct As Integer
        Dim sUnit As String

        lPageSize = [dorrador].Sys.Main.Settings.glGetPageSize(oClientInfo, [dorrador].Sys.Main.PublicEnums.wfEnumPageSize.PageSize1)

        bShowV = gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")

        bShowV = bShowV And (gsGetXMLText(sParams, "chkShowVariants") = "-1")

        ' cboShowUnit picks the display unit: 0 is the base unit, 1 is the stock unit (or the base
        ' unit when none is set), and 2 is the unit stored on each warehouse row. The Select below
        ' handles only these three values.
        lTargetUnit = glCInt(gsGetXMLText(sParams, "cboShowUnit"))
        sTargetField = ""

        ' The raw sum is kept in HIDDENWarehouseQuantity. WarehouseQuantity starts as an empty
        ' nvarchar(50) so the loop can write formatted text into it.
        sFields = "w.WarehouseID AS RptGroupValue, " & _
                    " p.ProductID AS EntityProducts, " & _
                    " p.ProductNumber, " & _
                    " p.Matchcode, " & _
                              IIf(bShowV, "pv.VariantDesc, ", "") & _
                        " SUM(sw.WarehouseQuantity) AS HIDDENWarehouseQuantity, " & _
                        " CONVERT(nVarchar(50),'') AS WarehouseQuantity, "
        Select Case lTargetUnit
            Case 0
                sTargetField = "p.BaseUnit"
            Case 1
                sTargetField = "isnull(p.StockUnit,p.BaseUnit)"
            Case 2
                sTargetField = "sw.WarehouseUnit"
        End Select
        sFields = sFields & sTargetField & " as Showunit, "

        sFields = sFields & " p.BaseUnit AS HIDDENBaseUnit, " & _
                    " p.StockUnit AS HIDDENStockUnit "

        ' Stock main and warehouse rows are inner-joined, so only products with stock records
        ' appear. The variant join is added only when variants are shown, because pv.VariantDesc
        ' is selected only then.
        sTables = "tdProducts p" & _
        "    INNER JOIN tdStockMain sm" & _
        "        INNER JOIN tdStockWarehouses sw" & _
        "            INNER JOIN tdWarehouses as w on sw.WarehouseID = w.WarehouseID" & _
        "        ON sm.StockMainID = sw.StockMainID"
        If bShowV Then
            sTables = sTables & _
        "        LEFT OUTER JOIN tdProductVariants pv ON sw.VariantID = pv.VariantID " & _
        "               and sm.ProductID=pv.ProductID"
        End If
        sTables = sTables & _
        "    ON p.ProductID = sm.ProductID"

        sClause = msGetClause(oClientInfo, sParams)

        ' Every selected non-aggregate column must be grouped. With unit 2, sw.WarehouseUnit is
        ' selected and grouped, so a product gets one line per warehouse unit; otherwise
        ' quantities of all units are summed together. w.WarehouseDesc is grouped because the
        ' ordering uses it.
        If lTargetUnit = 2 Then
            sGroupBy = " w.WarehouseID, p.ProductID, p.ProductNumber, p.Matchcode, " & _
                           IIf(bShowV, "pv.VariantDesc, ", "") & _
                        "sw.WarehouseUnit, p.BaseUnit, p.StockUnit, w.WarehouseDesc"
        Else
            sGroupBy = " w.WarehouseID, p.ProductID, p.ProductNumber, p.Matchcode, " & _
                           IIf(bShowV, "pv.VariantDesc, ", "") & _
                                          "p.BaseUnit, p.StockUnit, w.WarehouseDesc"
        End If
        ' The HAVING is appended to the group-by text and drops lines whose quantities net to
        ' zero, for example +5 and -5 of one product in one warehouse.
        sGroupBy = sGroupBy & " HAVING SUM(sw.WarehouseQuantity) <> 0"

        Dim sOrderBy As String
        sOrderBy = gsGetXMLText(sParams, "cboOrder")
        ' cboOrder is accepted only if it consists of letters, digits, underscores, dots, commas
        ' and spaces; anything else, or no value, sorts by product number.
        If sOrderBy Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(sOrderBy, "^[A-Za-z0-9_., ]+$") Then sOrderBy = "p.ProductNumber"
        ' Warehouse description comes first so each warehouse's rows stay together. ProductID
        ' comes last so rows of one product sit next to each other and the order is fixed between
        ' pages.
        sOrder = " w.WarehouseDesc, " & sOrderBy & ",p.ProductID"

        oRsMain = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, sGroupBy, sOrder)

        ' The loop below edits the copied recordset, and the paged recordset is released.
        oRs = grsCopyRecordset(oRsMain)
        oRsMain = Nothing

        While Not oRs.EOF

            ' The raw sum is converted into the row's ShowUnit for that product. gsFormatUnit then
            ' turns the converted number into the text shown in WarehouseQuantity.
            gbConvertToTargetUnit(oClientInfo, oRs("HIDDENWarehouseQuantity").cValue, oRs("ShowUnit").sValue, oRs("EntityProducts").lValue, dblQuant)
            oRs("WarehouseQuantity").Value = gsFormatUnit(oClientInfo, oRs("EntityProducts").lValue, oRs("ShowUnit").sValue, dblQuant, -1, oRs("HIDDENBaseUnit").sValue)

            ' Within one warehouse, consecutive rows of the same product (several variants or
            ' warehouse units) keep product number and match code only on the first row; later
            ' rows are blanked and EntityProducts is set to 0. For rows warehouse 3/product 10/red
            ' followed by warehouse 3/product 10/blue, the blue row is blanked. Both trackers
            ' start at 0 on every call, so the first row of each page shows its product again.
            If lOldWarehouse <> oRs("RptGroupValue").lValue Then
                lOldProduct = oRs("EntityProducts").lValue
            Else
                If lOldProduct = oRs("EntityProducts").lValue Then
                    oRs("EntityProducts").Value = 0
                    oRs("ProductNumber").Value = ""
                    oRs("Matchcode").Value = ""
                Else
                    lOldProduct = oRs("EntityProducts").lValue
                End If
            End If

            lOldWarehouse = oRs("RptGroupValue").lValue
            oRs.MoveNext()

        End While

        grsGetRptBody = oRs

    End Function

    ''' <summary>
    ''' The report has no footer and no group footers; both methods return Nothing.
    ''' </summary>
    Private Function goGetRptFooter(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptFooter Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptFooter

        goGetRptFooter = Nothing
    End Function

    Private Function goGetRptGroupFooter(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptFooter Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter

        goGetRptGroupFooter = Nothing
    End Function

    Private Function glGetRptPageCount(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount
        Dim lPages As Integer, lCount As Integer, lPageSize As Integer
        Dim sClause As String, bShowV As Boolean, sFields As String
        Dim sTables As String, sGroupBy As String


        sGroupBy = ""

        sClause = msGetClause(oClientInfo, sParams)

        bShowV = gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")

        bShowV = bShowV And (gsGetXMLText(sParams, "chkShowVariants") = "-1")

        Dim lTargetUnit As Integer
        lTargetUnit = glCInt(gsGetXMLText(sParams, "cboShowUnit"))
        sFields = "p.ProductID,w.WarehouseID"
        If bShowV Then sGroupBy &= ",PV.VariantID"
        sTables = "tdProducts p" & _
            "    INNER JOIN tdStockMain sm" & _
            "        INNER JOIN tdStockWarehouses sw" & _
            "            INNER JOIN tdWarehouses as w on sw.WarehouseID = w.WarehouseID" & _
            "        ON sm.StockMainID = sw.StockMainID"
        If bShowV Then
            sTables = sTables & _
            "        LEFT OUTER JOIN tdProductVariants pv ON sw.VariantID = pv.VariantID " & _
            "               and sm.ProductID=pv.ProductID"
        End If
        sTables = sTables & _
            "    ON p.ProductID = sm.ProductID"
        sClause = msGetClause(oClientInfo, sParams)

        ' The grouping keys mirror the body's: product and warehouse, plus the variant when
        ' variants are shown and the warehouse unit when unit 2 is chosen.
        sGroupBy = "p.ProductID,w.WarehouseID"
        If bShowV Then sGroupBy &= ",PV.VariantID"
        If lTargetUnit = 2 Then sGroupBy &= ",sw.WarehouseUnit"

        ' The same HAVING as in the body keeps zero-sum lines out of the count.
        sGroupBy = sGroupBy & " HAVING SUM(sw.WarehouseQuantity) <> 0"

        ' The grouped query is wrapped as a derived table named temp and passed as the table
        ' argument, so glGetDBCount counts grouped lines rather than raw stock rows.
        Dim sSQL As String = "SELECT " & sFields & " FROM " & sTables & _
            IIf(sClause = "", "", " WHERE " & sClause) & _
            " GROUP BY " & sGroupBy
        sSQL = "(" & sSQL & ") as temp"
        lCount = [dorrador].Sys.Data.DataMethods.glGetDBCount(oClientInfo, sSQL, , , [dorrador].Sys.Data.PublicEnums.wfEnumDataSources.wfNoCache)
        If lCount > 0 Then
            lPageSize = [dorrador].Sys.Main.Settings.glGetPageSize(oClientInfo, [dorrador].Sys.Main.PublicEnums.wfEnumPageSize.PageSize1)
            ' For example, 101 lines with a page size of 50 give (100 \ 50) + 1 = 3 pages; 0 lines
            ' leave lPages at its default of 0.
            lPages = ((lCount - 1) \ lPageSize) + 1
        End If
        glGetRptPageCount = lPages
    End Function
#End Region


    ''' <summary>
    ''' Joins with gsClauseAnd the warehouse selection, the product and match code ranges, the
    ''' product group, the main supplier and the optional expiry filter; both grsGetRptBody and
    ''' glGetRptPageCount use the result.
    ''' </summary>
    Private Function msGetClause(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String) As String
        Dim sClause As String
        Dim sWarehouse As String, sMainWarehouse As String
        Dim sFilter As String, sWWSClause As String
        Dim oRs As [dorrador].Sys.Data.Recordset
        Dim bPrintVariants As Boolean, bChooseSubs As Boolean
        Dim sProductGroupTree As String
        Dim lMainSupplier As Integer
        Dim sWhere As String

        sClause = ""
        sWhere = ""
        sMainWarehouse = ""

        bPrintVariants = (gbCheckUserEditions(oClientInfo, "WWS4") Or gbCheckUserEditions(oClientInfo, "WWS2")) And _
            (gsGetXMLText(sParams, "chkShowVariants") = "-1")

        ' When chkSubWarehouses is -1, the description range selects parent warehouses, and each
        ' parent expands into itself and all its descendants as an ID list. For warehouse 5 with
        ' child 7 and grandchild 9, the list is '5,7,9'. A warehouse that is in range and also
        ' reached through its parent appears twice, which IN tolerates.
        bChooseSubs = (gsGetXMLText(sParams, "chkSubWarehouses") = "-1")
        If bChooseSubs Then
            sFilter = "txtWarehouseFromExt:w.WarehouseDesc>='$1';txtWarehouseToExt:w.WarehouseDesc<='$1'"
            sWhere = gsClauseAnd(sWhere, gsBuildClauseFromXML(sFilter, sParams))

            Dim oRsWh As Recordset
            oRsWh = grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses as w", sWhere)
            Do While Not oRsWh.EOF
                If sMainWarehouse <> "" Then sMainWarehouse &= ","
                sMainWarehouse &= oRsWh("WarehouseID").sValue
                mGetSubWarehouses(oClientInfo, oRsWh("WarehouseID").lValue, sMainWarehouse)
                oRsWh.MoveNext()
            Loop

            ' An empty list becomes IN (NULL), which matches no row, so a range without warehouses
            ' yields an empty report rather than an unrestricted one.
            sClause = gsClauseAnd(sClause, "w.WarehouseID in (" & IIf(sMainWarehouse = "", "NULL", sMainWarehouse) & ")")

        Else
            ' Without sub-warehouses, the range applies directly to the description of each stock
            ' row's warehouse.
            sFilter = "txtWarehouseFromExt:w.WarehouseDesc>='$1';txtWarehouseToExt:w.WarehouseDesc<='$1'"
            sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sFilter, sParams))

        End If

        sFilter = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';" & _
            "txtMatchcodeFrom:p.Matchcode>='$1';txtMatchcodeTo:p.Matchcode<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sFilter, sParams))

        ' sWarehouse holds the product group name. When chkSubProductGroups is -1, the filter
        ' widens to every group whose tree value starts with the selected group's tree value; a
        ' group without a tree value falls back to the exact match.
        sWarehouse = gsGetXMLText(sParams, "cboProductGroup", "")
        If sWarehouse <> "" Then
            sWarehouse = sWarehouse.Replace("'", "''")
            If gsGetXMLText(sParams, "chkSubProductGroups") <> "-1" Then
                sClause = gsClauseAnd(sClause, "p.ProductGroup='" & sWarehouse & "'")
            Else
                sProductGroupTree = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & sWarehouse & "'")
                If sProductGroupTree <> "" Then
                    sClause = gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & sProductGroupTree.Replace("'", "''") & "%')")
                Else
                    sClause = gsClauseAnd(sClause, "p.ProductGroup='" & sWarehouse & "'")
                End If
            End If
        End If

        lMainSupplier = glCInt(gsGetXMLText(sParams, "txtMainSupplier"))
        ' A supplier value of 0 adds no filter.
        If lMainSupplier <> 0 Then
            sClause = gsClauseAnd(sClause, "p.MainSupplier=" & lMainSupplier)
        End If

        Dim sClauseVariant As String
        ' When chkOnlyNotExpired is -1, a stock row is excluded if its variant is flagged expired
        ' or any of that variant's dimension values is. The subquery correlates on the sm and sw
        ' aliases, which both the body and the count join. Rows whose VariantID matches no variant
        ' of the product stay in.
        If gsGetXMLText(sParams, "chkOnlyNotExpired") = "-1" Then
            sClauseVariant = " not exists"
            sClauseVariant &= "("
            sClauseVariant &= " Select pv.VariantID"
            sClauseVariant &= " from tdProductVariants as pv"
            sClauseVariant &= " inner join tdDimensionCombinations as dc on dc.Variantid = pv.Variantid"
            sClauseVariant &= " left join tdDimensionValues  as dv on dv.DimensionID = dc.DimensionID and dv.ValueID = dc.DimensionValueID"
            sClauseVariant &= " left join tdDimensions as d on d.DimensionID = dc.DimensionID"
            sClauseVariant &= " where"
            sClauseVariant &= " pv.ProductID = sm.ProductID"
            sClauseVariant &= " and pv.VariantID=sw.VariantID"
            sClauseVariant &= " and (pv.isExpired = -1 or dv.isExpired = -1)"
            sClauseVariant &= ")"

            sClause = gsClauseAnd(sClause, sClauseVariant)
        End If

        msGetClause = sClause
    End Function

    ''' <summary>
    ''' Appends a comma and the ID of every warehouse whose ParentID is lWarehouse, recursing depth
    ''' first so grandchildren follow their parent. sVal is ByRef and grows in place. The recursion
    ''' ends only at warehouses without children, so the ParentID chain must not loop back on
    ''' itself.
    ''' </summary>
    Private Sub mGetSubWarehouses(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal lWarehouse As Integer, ByRef sVal As String)
        Dim oRs As [dorrador].Sys.Data.Recordset

        oRs = grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", "ParentID=" & lWarehouse)
        While Not oRs.EOF
            sVal = sVal & "," & oRs(0).lValue
            mGetSubWarehouses(oClientInfo, oRs(0).lValue, sVal)
            oRs.MoveNext()
        End While

    End Sub

End Class
