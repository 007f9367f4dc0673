' Lists warehouse devices (warehouses with a device type set) in one of two modes, chosen by the
' chkShowProducts value in the XML parameter string. Without products, the report lists each
' device with its type, parent warehouse and main warehouse. With products, it sums stock per
' device, product, unit and, optionally, variant. The header, body and page-count methods each
' re-read the same parameters and all build their filter through msGetClause, so their modes,
' joins and table aliases (w, wmp, p) must stay in step. Group captions come from the info-string
' method, which turns a device ID back into readable text.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools

Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.ErrorHandling
Imports dorrador.Sys.Main.Dictionary

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.IO
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.IO.FileApi
Imports dorrador.Sys.Tools.StringBuilder

Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums
Imports dorrador.BusinessTasks.Base.ProductUnits.ProductUnit

Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Permissions.Editions

Public Class WarehouseDevices
    Implements IRptInterface
   
    ''' <summary>
    ''' Returns the fixed report caption, passed through the client's translation.
    ''' </summary>
    Private Function IRptInterface_gsGetRptCaption(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption
        Return gsTranslate(oClientInfo, gsTranslate(oClientInfo, "Lagermittelverzeichnis"))
    End Function

    ''' <summary>
    ''' Only info string 1 is answered; any other value returns an empty string.
    ''' </summary>
    Private Function IRptInterface_gsGetRptInfoString(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
        Dim lWarehouse As Integer
        Dim lDeviceType As Integer
        Dim sDeviceType As String

        Dim sTemp As String = ""

        If nInfoString = 1 Then
            ' The group value is read as a warehouse ID, matching the w.WarehouseID column the
            ' product-mode body returns as RptGroupValue.
            lWarehouse = glCInt(gsGetXMLText(sParams, "RptGroupValue"))
            sTemp = gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" & lWarehouse)
            ' Looks up the device's type ID first, then its description, so the caption shows the
            ' device description followed by its type name in parentheses, with no space between
            ' them.
            lDeviceType = glGetDBValue(oClientInfo, "WarehouseDeviceType", "tdWarehouses", "WarehouseID=" & lWarehouse)
            sDeviceType = gsGetDBValue(oClientInfo, "DeviceTypeDesc", "tdWarehouseDeviceTypes", "DeviceType=" & lDeviceType)
            sTemp = sTemp & "(" & sDeviceType & ")"
        End If

        Return sTemp
    End Function

    Private Function goGetRptHeader(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
        Dim bShowProducts As Boolean
        Dim bShowVariants As Boolean


        ' A checkbox counts as checked only when its value is exactly "-1"; a missing or other
        ' value means unchecked.
        bShowProducts = (gsGetXMLText(sParams, "chkShowProducts") = "-1")

        ' Variants need both the WWS4 edition and the checkbox, the same test the body and page
        ' count use, so the header and body columns agree.
        bShowVariants = gbCheckUserEditions(oClientInfo, "WWS4") And (gsGetXMLText(sParams, "chkShowVariants") = "-1")

        goGetRptHeader = New clsRptHeader

        ' These columns follow the order of ProductNumber, Matchcode, optional VariantDesc,
        ' WarehouseQuantity and WarehouseUnit in the product-mode body.
        If bShowProducts Then

            goGetRptHeader.gAddItem _
                ("70", "Artikelnummer")

            goGetRptHeader.gAddItem _
                ("*", "Kurzbezeichnung")

            If bShowVariants Then
                goGetRptHeader.gAddItem _
                    ("27%", "Variante")
            End If

            goGetRptHeader.gAddItem _
                ("50", "Menge", wfEnumAligns.wfAlignRight)

            goGetRptHeader.gAddItem _
                ("35", "ME")

        Else
            ' These four columns follow the order of the device, type, parent and main-warehouse
            ' descriptions selected by the non-product body.
            goGetRptHeader.gAddItem _
                ("120", "Lagermittel")

            goGetRptHeader.gAddItem _
                ("120", "Typ")

            goGetRptHeader.gAddItem _
                ("120", "Lagerplatz")

            goGetRptHeader.gAddItem _
                ("*", "Lagerort")

        End If

        goGetRptHeader.gbTranslateDescriptions _
            (oClientInfo, , "*")

    End Function

    Private Function grsGetRptBody(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Sys.Data.Recordset Implements IRptInterface.grsGetRptBody
        Dim bShowVariants As Boolean
        Dim bShowProducts As Boolean

        Dim lPageSize As Integer

        Dim sFields As String
        Dim sTables As String
        Dim sGroupBy As String

        Dim sClause As String
        Dim sOrderby As String

        Dim rs As Sys.Data.Recordset
        Dim nWarehouseQuantity As Decimal

        Dim lLastW As Integer
        Dim lLastP As Integer

        ' The page size read here must be the same one the page count divides by, or the pages
        ' will not line up.
        lPageSize = glGetPageSize(oClientInfo)

        bShowVariants = gbCheckUserEditions(oClientInfo, "WWS4") And (gsGetXMLText(sParams, "chkShowVariants") = "-1")
         
        bShowProducts = (gsGetXMLText(sParams, "chkShowProducts") = "-1")
        ' Device-only mode returns the paged recordset unchanged and skips the unit formatting
        ' loop below.
        If Not bShowProducts Then


            sFields = "w.WarehouseDesc, wdt.DeviceType AS EntityWarehouseDeviceTypes," & _
                       "wdt.DeviceTypeDesc,wp.WarehouseDesc, wmp.WarehouseID as EntityMainWarehouses, " & _
                       "wmp.WarehouseDesc "

            ' The wmp join is required because msGetClause filters on wmp.WarehouseDesc. The wp
            ' and wdt joins supply the parent and type columns.
            sTables = "tdWarehouses w " & _
                            " INNER JOIN tdWarehouses wp ON w.ParentID=wp.WarehouseID " & _
                            " INNER JOIN tdWarehouses wmp ON w.MainParentID=wmp.WarehouseID " & _
                            " INNER JOIN tdWarehouseDeviceTypes wdt ON w.WarehouseDeviceType=wdt.DeviceType "

            sClause = msGetClause(oClientInfo, sParams)

            sOrderby = "w.WarehouseDesc"
             
            grsGetRptBody = grsGetDBRecordsetPage _
                               (oClientInfo, lPage, lPageSize, sFields, sTables, _
                                sClause, "", sOrderby)
            Exit Function

        End If

        ' HIDDENWarehouseQuantity carries the raw SQL sum. WarehouseQuantity starts as an empty
        ' 50-character text column so the loop can write a formatted string into it.
        sFields = "w.WarehouseID AS RptGroupValue, " & _
                  " p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, " & _
                  IIf(bShowVariants, "pv.VariantDesc, ", "") & _
                  " SUM(sw.WarehouseQuantity) AS HIDDENWarehouseQuantity, " & _
                  " CONVERT(nVarchar(50),'') AS WarehouseQuantity, " & _
                  " sw.WarehouseUnit, p.BaseUnit AS HIDDENBaseUnit, " & _
                  " p.StockUnit AS HIDDENStockUnit "

        sTables = "tdProducts p " & _
                  "  INNER JOIN tdStockMain sm ON p.ProductID = sm.ProductID " & _
                  "  INNER JOIN tdStockWarehouses sw ON sm.StockMainID = sw.StockMainID " & _
                  "  INNER JOIN tdWarehouses as w on sw.WarehouseID = w.WarehouseID " & _
                  "  INNER JOIN tdWarehouses wmp ON w.MainParentID=wmp.WarehouseID "

        ' The variant join is a LEFT OUTER JOIN, so stock rows without a matching variant still
        ' appear, with an empty VariantDesc.
        If bShowVariants Then
            sTables = sTables & _
            "        LEFT OUTER JOIN tdProductVariants pv ON sw.VariantID = pv.VariantID " & _
            "               AND sm.ProductID=pv.ProductID"
        End If


        sClause = msGetClause(oClientInfo, sParams)

        ' Grouping includes the warehouse unit and, when variants are shown, the variant, so one
        ' product can give several rows in the same device.
        sGroupBy = " w.WarehouseDesc, w.WarehouseID, p.ProductID, p.ProductNumber, p.Matchcode, " & _
                              IIf(bShowVariants, "pv.VariantDesc, ", "") & _
                   "sw.WarehouseUnit, p.BaseUnit, p.StockUnit"
        ' Sorting by device, then product number, keeps repeated rows of one product next to each
        ' other, which the duplicate blanking below depends on.
        sOrderby = " w.WarehouseDesc, RptGroupValue, ProductNumber"

        rs = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, _
                                   sClause, sGroupBy, sOrderby)

        ' lLastW and lLastP start at 0 on every call, so the first row of each page always shows
        ' its product.
        While Not rs.EOF

            ' The summed quantity is passed with the row's unit and product; nWarehouseQuantity,
            ' the last argument, is the value later formatted into the text column.
            gbConvertToTargetUnit _
                (oClientInfo, rs("HIDDENWarehouseQuantity").cValue, _
                 rs.Fields("WarehouseUnit").sValue, rs("EntityProducts").lValue, nWarehouseQuantity)

            ' A new device resets the remembered product. Example: device 5 with product 12 in two
            ' units gives two rows, and the second row gets its product ID, number and matchcode
            ' cleared.
            If lLastW <> rs("RptGroupValue").lValue Then
                lLastP = rs("EntityProducts").lValue
            Else
                If lLastP = rs("EntityProducts").lValue Then

                    rs("EntityProducts").Value = 0
                    rs("ProductNumber").Value = ""
                    rs("Matchcode").Value = ""

                Else
                    lLastP = rs("EntityProducts").lValue

                End If
            End If


            ' The formatted text uses the row's EntityProducts, which is already 0 on a blanked
            ' repeat row, together with the base unit from the hidden column.
            rs("WarehouseQuantity").Value = gsFormatUnit(oClientInfo, _
                                                         rs("EntityProducts").lValue, _
                                                         rs.Fields("WarehouseUnit").sValue, _
                                                         nWarehouseQuantity, _
                                                         , _
                                                         rs("HIDDENBaseUnit").sValue)

            lLastW = rs("RptGroupValue").lValue

            rs.MoveNext()
        End While


        grsGetRptBody = rs
    End Function


    ''' <summary>
    ''' No report footer is produced.
    ''' </summary>
    Private Function IRptInterface_goGetRptFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter
        Return Nothing
    End Function

    ''' <summary>
    ''' No per-group footer is produced either.
    ''' </summary>
    Private Function IRptInterface_goGetRptGroupFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter
        Return Nothing
    End Function

    Private Function IRptInterface_glGetRptPageCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount
        Dim lPageSize As Integer
        Dim lRecordCount As Integer
        Dim lPageCount As Integer

        Dim sTables As String
        Dim sGroupBy As String
        Dim sClause As String

        Dim bShowVariants As Boolean
        Dim bShowProducts As Boolean

        sClause = msGetClause(oClientInfo, sParams)

        bShowVariants = gbCheckUserEditions(oClientInfo, "WWS4") And (gsGetXMLText(sParams, "chkShowVariants") = "-1")
         
        bShowProducts = (gsGetXMLText(sParams, "chkShowProducts") = "-1")

        ' Each branch must count over the same joins and filter as the matching body query.
        If Not bShowProducts Then

            ' Only the wmp join is needed here, because the clause refers just to w and wmp.
            sTables = "tdWarehouses w " & _
                            " INNER JOIN tdWarehouses wmp ON w.MainParentID=wmp.WarehouseID "

            sClause = msGetClause(oClientInfo, sParams)


            lRecordCount = glGetDBCount(oClientInfo, sTables, sClause)

        Else
            sTables = "tdProducts p " & _
                      "  INNER JOIN tdStockMain sm ON p.ProductID = sm.ProductID " & _
                      "  INNER JOIN tdStockWarehouses sw ON sm.StockMainID = sw.StockMainID " & _
                      "  INNER JOIN tdWarehouses as w on sw.WarehouseID = w.WarehouseID " & _
                            " INNER JOIN tdWarehouses wmp ON w.MainParentID=wmp.WarehouseID "

            If bShowVariants Then
                sTables = sTables & _
                "        LEFT OUTER JOIN tdProductVariants pv ON sw.VariantID = pv.VariantID " & _
                "               AND sm.ProductID=pv.ProductID"
            End If

            sClause = msGetClause(oClientInfo, sParams)

            ' Variants are grouped by VariantID here, while the body groups by VariantDesc.
            sGroupBy = "p.ProductID,w.WarehouseID,sw.WarehouseUnit" & _
                       IIf(bShowVariants, ",PV.VariantID", "")

            ' The grouped rows are counted over a derived table, so the count is the number of
            ' groups, not of raw stock rows.
            lRecordCount = glGetDBCount(oClientInfo, "(SELECT p.ProductID FROM " & sTables & IIf(sClause <> "", " WHERE " & sClause, "") & " GROUP BY " & sGroupBy & ") AS temp")
        End If

        ' With no records the page count stays 0.
        If lRecordCount > 0 Then
            lPageSize = glGetPageSize(oClientInfo)

            ' This is rounding-up division. For example, 45 records with a page size of 20 give 44
            ' \ 20 + 1 = 3 pages, and exactly 40 records give 2.
            lPageCount = (lRecordCount - 1) \ lPageSize + 1

        End If

        IRptInterface_glGetRptPageCount = lPageCount
    End Function

    ''' <summary>
    ''' Builds the WHERE text shared by the body and the page count. Product conditions are added
    ''' only in product mode, because only that mode's queries join the p alias.
    ''' </summary>
    Private Function msGetClause(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String
        Dim sClause As String
        Dim sCondition As String
        Dim sProductGroup As String
        Dim sProductGroupTree As String
        Dim bShowProducts As Boolean


        bShowProducts = gsGetXMLText(sParams, "chkShowProducts") = "-1"

        ' This base condition is always present, so only warehouses with a non-zero, non-null
        ' device type qualify, and the clause is never empty.
        sClause = "w.WarehouseDeviceType<>0 AND w.WarehouseDeviceType IS NOT NULL"

        ' The main-warehouse range filters on the wmp description. Each bound is applied only when
        ' its XML field produces a condition.
        sCondition = "txtWarehouseFromExt:wmp.WarehouseDesc>='$1';txtWarehouseToExt:wmp.WarehouseDesc<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCondition, sParams))


        ' The device range filters on the device's own description, alias w.
        sCondition = "txtWarehouseDeviceFromExt:w.WarehouseDesc>='$1';txtWarehouseDeviceToExt:w.WarehouseDesc<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCondition, sParams))

        If Not bShowProducts Then
            msGetClause = sClause
            Exit Function
        End If

        ' Product number and matchcode ranges work like the warehouse ranges, with each bound
        ' optional.
        sCondition = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';txtMatchcodeFrom:p.Matchcode>='$1';txtMatchcodeTo:p.Matchcode<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCondition, sParams))

        sProductGroup = gsGetXMLText(sParams, "cboProductGroup", "")

        If sProductGroup <> "" Then
            ' With sub-groups unchecked, only the exact product group matches. Single quotes are
            ' doubled before the value is embedded in SQL.
            If gsGetXMLText(sParams, "chkSubProductGroups") <> "-1" Then
                sClause = gsClauseAnd(sClause, "p.ProductGroup='" & Replace(sProductGroup, "'", "''") & "'")
            Else
                ' For sub-groups, the group's tree path is fetched and every group whose path
                ' starts with it is included. The chosen group matches itself, because its path is
                ' its own prefix.
                sProductGroupTree = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & Replace(sProductGroup, "'", "''") & "'")
                ' If the group has no stored tree path, the filter falls back to the exact group
                ' name.
                If sProductGroupTree <> "" Then
                    sClause = gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & Replace(sProductGroupTree, "'", "''") & "%')")
                Else
                    sClause = gsClauseAnd(sClause, "p.ProductGroup='" & Replace(sProductGroup, "'", "''") & "'")
                End If
            End If
        End If
        msGetClause = sClause

    End Function
End Class
