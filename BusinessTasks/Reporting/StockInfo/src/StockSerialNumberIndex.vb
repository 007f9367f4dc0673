Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums

''' <summary>
''' Implements the report interface for a serial-number list of one product: each row is one
''' serial-number group, with a status, one column per serial-number dimension of the product, and
''' the warehouse and variant where it is stocked. The header, body and page count all depend on the
''' dimension list that glGetRptPageCount builds.
''' </summary>
Public Class StockSerialNumberIndex
    Implements IRptInterface

    ''' <summary>
    ''' The product's serial-number dimensions, in the order the dimension query returns them. It is
    ''' built once per instance by glGetRptPageCount, and the header, body and sort then reuse it,
    ''' so the header columns and the SN&lt;id&gt; body columns come out in the same order.
    ''' </summary>
    Private oDimList As Dimensions

    Private Function gsGetRptCaption(ByVal oClientInfo As ClientInfo,
                                     ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption

        Dim sCaption As String

        ' The caption is a German dictionary key that is translated for the client's language.
        sCaption = Dictionary.gsTranslate(oClientInfo, "Artikel-Seriennummernverzeichnis")

        Return Dictionary.gsTranslate(oClientInfo, sCaption)

    End Function

    Private Function gsGetRptInfoString(
                                       ByVal oClientInfo As ClientInfo,
                                       ByVal sParams As String,
                                       ByVal nInfoString As wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString

        Dim sValue As String = ""

        Dim rsTmp As Recordset

        ' The group caption reads RptGroupValue, which the body query fills with sn.ProductID. It
        ' looks up that product's number and matchcode, giving for example
        ' "$EntityProducts$Artikelnummer: 4711; Matchcode: BOLT" in the client's language.
        If nInfoString = wfEnumRptInfoStrings.wfCaption Then
            rsTmp = DataMethods.grsGetDBRecordset(oClientInfo,
                                      "ProductNumber,Matchcode",
                                      "tdProducts",
                                      "ProductID=" & DataTools.gsStr2Sql(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue")))
            sValue = "$EntityProducts$" &
                     Dictionary.gsTranslate(oClientInfo, "Artikelnummer") & ": " &
                     rsTmp.Fields("ProductNumber").sValue & "; " &
                     Dictionary.gsTranslate(oClientInfo, "Matchcode") & ": " &
                     rsTmp.Fields("Matchcode").sValue

        ElseIf nInfoString = wfEnumRptInfoStrings.wfParams Then

            ' Parameter check: the result stays empty when txtProductNumber is set and names a
            ' product with at least one serial-number dimension; otherwise it is a translated
            ' message. The value is read as an integer product ID, so CInt raises an error for
            ' non-numeric text.
            If XmlFunctions.gsGetXMLText(sParams, "txtProductNumber") = "" Then
                sValue = Dictionary.gsTranslate(oClientInfo,
                                                "Sie müssen eine gültige Artikelnummer angeben.")
            ElseIf mlGetDimensionCount(oClientInfo,
                CInt(XmlFunctions.gsGetXMLText(sParams, "txtProductNumber", "0"))) <= 0 Then
                sValue = Dictionary.gsTranslate(oClientInfo,
                                                "Sie müssen einen Artikel angeben, der Dimensionen vom Typ ""Seriennummer"" besitzt.")
            End If

        End If

        Return sValue

    End Function

    Private Function goGetRptHeader(
                                   ByVal oClientInfo As ClientInfo,
                                   ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader

        Dim oHead As clsRptHeader
        ' The dimension list is built by the page count; fill it when it was not called first
        If oDimList Is Nothing Then glGetRptPageCount(oClientInfo, sParams, "")

        oHead = New clsRptHeader

        ' The column order must match the visible body columns: SerialState, then one SN<DimID>
        ' column per entry of oDimList, then WarehouseDesc and VariantDesc. Fixed columns get
        ' width "100" and dimension columns get "*".
        oHead.gAddItem("100", "Status")

        For Each oDimItem As DimensionItem In oDimList
            oHead.gAddItem("*", oDimItem.sDimName)
        Next

        oHead.gAddItem("100", "Lager")
        oHead.gAddItem("100", "Variante")

        'sys: In addition to RptHeader translate DescriptionGroups as well
        oHead.gbTranslateDescriptions(oClientInfo, , "*")

        Return oHead

    End Function

    Private Function grsGetRptBody(
                                  ByVal oClientInfo As ClientInfo,
                                  ByVal sParams As String,
                                  ByVal lPage As Integer) As Recordset Implements IRptInterface.grsGetRptBody

        ' This uses the same page-size setting as glGetRptPageCount, so page numbers from the
        ' count line up with the pages fetched here.
        Dim lPageSize As Integer = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfRptPage)
        If oDimList Is Nothing Then glGetRptPageCount(oClientInfo, sParams, "")

        Dim rsTmp As Recordset

        Dim sClause As String
        Dim sFrom As String
        Dim sSelect As String
        Dim sSort As String
        Dim sSortColumns As String = ""

        ' HiddenIdentGroup and RptGroupValue are carried along for grouping and the caption
        ' lookup. The CASE uses the first branch that matches: isUsed = 0 gives "Unbenutzt"
        ' whatever the stock state is, a used number with a stock warehouse gives "Auf Lager", and
        ' a used number without one gives "Entnommen".
        sSelect = "sn.IdentGroup AS HiddenIdentGroup,"
        sSelect &= " sn.ProductID AS RptGroupValue,"
        sSelect &= " SerialState = CASE"
        sSelect &= "   WHEN (sn.isUsed = 0)"
        sSelect &= "       THEN " & DataTools.gsStr2Sql(
            Dictionary.gsTranslate(oClientInfo, "Unbenutzt"))
        sSelect &= "   WHEN (ssn.StockWarehouseID Is Not Null)"
        sSelect &= "       THEN " & DataTools.gsStr2Sql(
            Dictionary.gsTranslate(oClientInfo, "Auf Lager"))
        sSelect &= "   WHEN (ssn.StockWarehouseID Is Null)"
        sSelect &= "       THEN " & DataTools.gsStr2Sql(
            Dictionary.gsTranslate(oClientInfo, "Entnommen"))
        sSelect &= "   End,"
        ' There is one column per dimension, named SN plus the dimension ID (SN12 for ID 12), and
        ' each is prefixed with a non-breaking space for HTML output. Each name is also added to
        ' sSortColumns so that cboOrder may sort by it.
        For Each oDimItem As DimensionItem In oDimList
            sSelect &= "'&nbsp;' +  sntbl_" & oDimItem.lDimID &
            ".SerialNumber AS SN" & oDimItem.lDimID & ", "
            sSortColumns &= "|SN" & oDimItem.lDimID
        Next
        sSelect &= " w.warehouseDesc, "
        sSelect &= " pv.VariantDesc"
        ' The stock joins are nested, so the warehouse, variant and stock-main rows attach to a
        ' stock serial number first, and that block is joined to sn only when the IdentGroup
        ' matches and the stock main belongs to the same product. Because the join is left outer,
        ' serial numbers that are not in stock still appear, with NULL warehouse fields.
        sFrom = " tdSerialNumbers As sn"
        sFrom &= "   left outer join tdStockSerialNumbers as ssn"
        sFrom &= "       left outer join tdStockWarehouses as sw"
        sFrom &= "           left outer join tdStockMain as sm"
        sFrom &= "           on sm.StockMainID = sw.StockMainID"
        sFrom &= "       on sw.StockWarehouseID = ssn.StockWarehouseID"
        sFrom &= "       left join tdWarehouses as w"
        sFrom &= "       on w.WarehouseID = sw.WarehouseID"
        sFrom &= "       left join tdProductVariants as pv"
        sFrom &= "       on pv.VariantID = sw.VariantID"
        sFrom &= "   on ssn.IdentGroup = sn.IdentGroup"
        sFrom &= "       and sm.ProductID = sn.ProductID"
        sFrom &= "   Inner join tdProducts as p on p.ProductID = sn.ProductID"
        ' There is one self-join per dimension, on the same IdentGroup and product and restricted
        ' to that dimension, which spreads the group's serial numbers across columns. This FROM
        ' text must stay identical to the one in glGetRptPageCount; otherwise the row count and
        ' the paged rows would disagree.
        For Each oDimItem As DimensionItem In oDimList
            sFrom &= " LEFT OUTER JOIN tdSerialNumbers sntbl_" & oDimItem.lDimID & _
                     " ON sn.IdentGroup = sntbl_" & oDimItem.lDimID & ".IdentGroup " & _
                     " AND sn.ProductID = sntbl_" & oDimItem.lDimID & ".ProductID " & _
                     " AND sntbl_" & oDimItem.lDimID & ".DimensionID = " & oDimItem.lDimID
        Next

        sClause = msGetClause(oClientInfo, sParams)

        sSort = XmlFunctions.gsGetXMLText(sParams, "cboOrder")
        ' cboOrder goes into ORDER BY as text, so it is kept only as a list of this query's columns, each
        ' with an optional ASC or DESC; any other value falls back to the default order.
        If Not StockChargeTrace.mbIsOrderByList(sSort, "HiddenIdentGroup|RptGroupValue|SerialState|(w\.)?WarehouseDesc|(pv\.)?VariantDesc" & sSortColumns) Then sSort = ""
        ' A sort that does not start with SN gets the first dimension column appended as its last
        ' key. For example, with first dimension ID 7, "SerialState DESC" becomes "SerialState
        ' DESC, SN7" and an empty sort becomes "SN7". This indexes oDimList(0), so at least one
        ' dimension must be loaded.
        If StringFunctions.Left(sSort, 2) <> "SN" Then _
            sSort &= If(sSort <> "", ", ", "") & "SN" & oDimList(0).lDimID

        ' Only page lPage of lPageSize rows is fetched. The omitted argument is left at the
        ' library default.
        rsTmp = DataMethods.grsGetDBRecordsetPage(oClientInfo,
                                      lPage, lPageSize,
                                      sSelect,
                                      sFrom,
                                      sClause,
                                      , sSort)

        Return rsTmp

    End Function

    Private Function goGetRptFooter(
                                   ByVal oClientInfo As ClientInfo,
                                   ByVal sParams As String,
                                   ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter

        ' No report footer is produced.
        Return Nothing

    End Function

    Private Function goGetRptGroupFooter(
                                        ByVal oClientInfo As ClientInfo,
                                        ByVal sParams As String,
                                        ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter

        ' No group footer is produced.
        Return Nothing

    End Function

    Private Function glGetRptPageCount(
                                      ByVal oClientInfo As ClientInfo,
                                      ByVal sParams As String,
                                      ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount

        Dim lPageCount As Integer
        ' txtProductNumber is read as the product ID, with "0" when it is absent. No product has
        ' ID 0, so that case yields a count of 0.
        Dim lDimCount As Integer = mlGetDimensionCount(oClientInfo,
            CInt(XmlFunctions.gsGetXMLText(sParams, "txtProductNumber", "0")))

        Dim lDimIndex As Integer

        Dim lPageSize As Integer
        Dim lRowCount As Integer

        Dim rsTmp As Recordset

        Dim sClause As String
        Dim sSelect As String

        ' With no serial-number dimensions, the function returns 0 pages and oDimList stays unset.
        If lDimCount <= 0 Then Exit Function

        ' The list is built only on the first call, so later calls from the header or body reuse
        ' it without querying again.
        If oDimList Is Nothing Then

            oDimList = New Dimensions

            ' This selects the dimensions linked to the product whose dimension type has
            ' IsSerialNumber = -1.
            rsTmp = DataMethods.grsGetDBRecordset(oClientInfo,
                                      "d.DimensionID AS DimID, d.DimensionName AS DName",
                                      "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID = d.DimensionID " &
                                      "INNER JOIN tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID",
                                    "(pd.ProductID = " & DataTools.gsStr2Sql(XmlFunctions.gsGetXMLText(sParams, "txtProductNumber")) &
                                      ") AND (dt.IsSerialNumber = -1)")

            While Not rsTmp.EOF

                ' Each dimension is keyed by its ID as text and given its zero-based position
                ' ("0", "1", ...) as the last argument.
                oDimList.Add(rsTmp.Fields("DimID").sValue,
                    rsTmp.Fields("DimID").lValue,
                    rsTmp.Fields("DName").sValue,
                    True, False, CStr(lDimIndex))

                rsTmp.MoveNext()
                lDimIndex += 1
            End While

        End If

        sSelect = " tdSerialNumbers As sn"
        sSelect &= "   left outer join tdStockSerialNumbers as ssn"
        sSelect &= "       left outer join tdStockWarehouses as sw"
        sSelect &= "           left outer join tdStockMain as sm"
        sSelect &= "           on sm.StockMainID = sw.StockMainID"
        sSelect &= "       on sw.StockWarehouseID = ssn.StockWarehouseID"
        sSelect &= "       left join tdWarehouses as w"
        sSelect &= "       on w.WarehouseID = sw.WarehouseID"
        sSelect &= "       left join tdProductVariants as pv"
        sSelect &= "       on pv.VariantID = sw.VariantID"
        sSelect &= "   on ssn.IdentGroup = sn.IdentGroup"
        sSelect &= "       and sm.ProductID = sn.ProductID"
        sSelect &= "   Inner join tdProducts as p on p.ProductID = sn.ProductID"

        For Each oDimItem As DimensionItem In oDimList
            sSelect &= " LEFT OUTER JOIN tdSerialNumbers sntbl_" & oDimItem.lDimID & _
                     " ON sn.IdentGroup = sntbl_" & oDimItem.lDimID & ".IdentGroup " & _
                     " AND sn.ProductID = sntbl_" & oDimItem.lDimID & ".ProductID " & _
                     " AND sntbl_" & oDimItem.lDimID & ".DimensionID = " & oDimItem.lDimID
        Next

        sClause = msGetClause(oClientInfo, sParams)

        ' The count uses the same FROM and WHERE as grsGetRptBody, so it counts exactly the rows
        ' the body pages through.
        lRowCount = DataMethods.glGetDBCount(oClientInfo, sSelect, sClause)
        If lRowCount > 0 Then

            lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfRptPage)
            ' This is ceiling division. For example, with a page size of 20, 45 rows give (44 \
            ' 20) + 1 = 3 pages and 40 rows give 2. When there are no rows, lPageCount stays 0.
            lPageCount = (lRowCount - 1) \ lPageSize + 1

        End If

        Return lPageCount

    End Function

    ''' <summary>
    ''' Builds the WHERE text shared by the body and the page count. It combines the state filter,
    ''' the warehouse and product ranges, and the dimension restriction with gsClauseAnd.
    ''' </summary>
    Private Function msGetClause(ByVal oClientInfo As ClientInfo,
                                 ByVal sParams As String) As String

        Dim lProductNumber As Integer
        Dim oNode As dorrador.Sys.Xml.XmlNode
        Dim oXmlDoc As dorrador.Sys.Xml.XmlDocument
        Dim sClause As String = ""
        Dim sMap As String
        Dim sSerialState As String

        oXmlDoc = New dorrador.Sys.Xml.XmlDocument
        oXmlDoc.loadXML(sParams)

        oNode = oXmlDoc.selectSingleNode("//*/txtProductNumber")
        ' An empty product number leaves lProductNumber at 0, which skips the dimension
        ' restriction at the end.
        If oNode.text <> "" Then lProductNumber = CInt(oNode.text)

        sSerialState = XmlFunctions.gsGetXMLText(sParams, "cboSerialState", "")
        ' The state filter uses the stock journal. "onstock" means a stock warehouse is set and
        ' the group has journal entries, "taken" means no warehouse but journal entries exist, and
        ' "unused" means neither. Any other value adds no state condition.
        If sSerialState = "onstock" Then
            sClause = "((ssn.StockWarehouseID IS NOT NULL) AND " &
                      "EXISTS (SELECT * FROM tdStockJournalSerialNumbers sjsn " &
                              "WHERE sjsn.IdentGroup = sn.IdentGroup))"
        ElseIf sSerialState = "taken" Then
            sClause = "((ssn.StockWarehouseID IS NULL) AND " &
                      "EXISTS (SELECT * FROM tdStockJournalSerialNumbers sjsn " &
                              "WHERE sjsn.IdentGroup = sn.IdentGroup))"
        ElseIf sSerialState = "unused" Then
            sClause = "((ssn.StockWarehouseID IS NULL) AND " &
                      "NOT EXISTS (SELECT * FROM tdStockJournalSerialNumbers sjsn " &
                                  "WHERE sjsn.IdentGroup = sn.IdentGroup))"
        End If

        ' Each map entry pairs a parameter name with a condition template, and $1 takes that
        ' parameter's value from sParams.
        sMap = "txtWarehouseFromExt:w.WarehouseDesc>='$1';" &
               "txtWarehouseToExt:w.WarehouseDesc<='$1'"
        sClause = DataTools.gsClauseAnd(sClause,
            XmlFunctions.gsBuildClauseFromXML(sMap, sParams))

        sMap = "txtProductNumberExt:p.ProductNumber='$1';" &
               "txtMatchcodeFrom:p.Matchcode>='$1';" &
               "txtMatchcodeTo:p.Matchcode<='$1'"
        sClause = DataTools.gsClauseAnd(sClause,
            XmlFunctions.gsBuildClauseFromXML(sMap, sParams))

        ' The base row sn is limited to one serial-number dimension, so each IdentGroup yields a
        ' single row. The other dimensions' numbers arrive through the sntbl_ joins.
        If Not lProductNumber = 0 Then _
            sClause = DataTools.gsClauseAnd(sClause,
                "sn.DimensionID = " & mlGetFirstSerialDimension(oClientInfo, lProductNumber))

        Return sClause

    End Function

    Private Sub mGetQuerySnippets(ByRef sSnipSelect As String,
                                  ByRef sSnipWhere As String,
                                  ByRef sSnipFrom As String)

        Dim sSelect As String = ""
        Dim sWhere As String = ""
        Dim sFrom As String = ""

        sWhere = "(sn_main.DimensionID = " & oDimList(0).lDimID & ")"

        For Each oDimItem As DimensionItem In oDimList

            If Not oDimItem.sDimName = oDimList(0).sDimName Then

                sSelect &= "'&nbsp;' +  sntbl_" & oDimItem.lDimID & ".SerialNumber AS SN" & oDimItem.lDimID & ", "
                sWhere &= " AND (sntbl_" & oDimItem.lDimID & ".DimensionID = " & oDimItem.lDimID & ")"
                sFrom &= "LEFT OUTER JOIN tdSerialNumbers sntbl_" & oDimItem.lDimID & _
                        " ON sn_main.IdentGroup = sntbl_" & oDimItem.lDimID & ".IdentGroup "

            End If

        Next

        sSnipSelect = sSelect
        sSnipWhere = sWhere
        sSnipFrom = sFrom

    End Sub

    ''' <summary>
    ''' Counts the serial-number dimensions assigned to the product, and returns 0 when it has none.
    ''' </summary>
    Private Function mlGetDimensionCount(ByVal oClientInfo As ClientInfo,
                                         ByVal lProductID As Integer) As Integer

        Return DataMethods.glGetDBValue(oClientInfo,
                                        "COUNT(pd.ProductID) AS DimCount",
                                        "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID = d.DimensionID " &
                                        "INNER JOIN tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID",
                                        "dt.IsSerialNumber = - 1 AND pd.ProductID = " & lProductID)

    End Function

    ''' <summary>
    ''' Returns the DimensionID of one serial-number dimension of the product, the first row that
    ''' the unordered TOP 1 query yields.
    ''' </summary>
    Private Function mlGetFirstSerialDimension(ByVal oClientInfo As ClientInfo,
                                               ByVal lProductID As Integer) As Integer

        Return DataMethods.glGetDBValue(oClientInfo,
                                        "Top 1 pd.DimensionID",
                                        "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID = d.DimensionID " &
                                        "INNER JOIN tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID",
                                        "dt.IsSerialNumber = - 1 AND pd.ProductID = " & lProductID)

    End Function

End Class
