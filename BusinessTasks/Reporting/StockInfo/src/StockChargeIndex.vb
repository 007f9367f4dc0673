Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.Settings
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.Sys.Data.DataTools

''' <summary>
''' Implements IRptInterface for a list of the charges of one product. glGetRptPageCount counts the
''' grouped rows and grsGetRptBody fetches one page of them, then fills the derived columns.
''' goGetRptHeader describes the visible columns, and gsGetRptInfoString supplies the group label
''' and a validation message. The FROM text and the GROUP BY column list appear in both
''' grsGetRptBody and glGetRptPageCount, so a change to one has to be repeated in the other or the
''' page count will no longer agree with the rows that are paged.
''' </summary>
Public Class StockChargeIndex
    Implements IRptInterface

    '#################################################################################################################################
    'Description: Returns the report-caption
    'Parameters: 
    'Returns: the caption
    Private Function gsGetRptCaption(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                      ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption

        gsGetRptCaption = gsTranslate(oClientInfo, "Artikel-Chargenverzeichnis")
        Return gsTranslate(oClientInfo, gsGetRptCaption)

    End Function

    '#################################################################################################################################
    'Description: Info strings for various entries in the report (e.g. group header)
    'Parameters: 
    '           [in]    oClientInfo     ClientInfo-Object, needed for DB-Connection
    '           [in]    sParams         XML-Parameterstring
    'Returns: The infostring for the desired place.
    Private Function gsGetRptInfoString(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                         ByVal sParams As String, ByVal nInfoString As PublicEnums.wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
        Dim rsTemp As Sys.Data.Recordset
        Dim sInfo As String = ""

        ' RptGroupValue carries p.ProductID from the body query, so the group label looks the
        ' product up by its ID. Val turns empty or non-numeric text into 0; for example, Val("")
        ' gives the condition ProductID=0, and Val("12x") gives ProductID=12.
        If nInfoString = PublicEnums.wfEnumRptInfoStrings.wfRptGroupLabel Then
            rsTemp = grsGetDBRecordset(oClientInfo, "ProductNumber,Matchcode", "tdProducts", "ProductID=" & CInt(Val(gsGetXMLText(sParams, "RptGroupValue"))))

            ' The label starts with the $EntityProducts$ marker, followed by the translated
            ' captions and their values. For example, number 4711 and matchcode SCREW give
            ' "Artikelnummer: 4711; Matchcode: SCREW" (before translation) after the marker.
            sInfo = "$EntityProducts$" & gsTranslate(oClientInfo, "Artikelnummer") & ": " & rsTemp.Fields("ProductNumber").sValue _
                  & "; " & gsTranslate(oClientInfo, "Matchcode") & ": " & rsTemp.Fields("Matchcode").sValue
        ElseIf nInfoString = PublicEnums.wfEnumRptInfoStrings.wfRptInfoMessage Then

            ' The info message explains an empty report. Either no product is given, or the
            ' product has no dimension whose type has IsCharge = -1. The second case is the same
            ' test that makes glGetRptPageCount return 0 pages.
            If gsGetXMLText(sParams, "txtProductNumber") = "" Then
                sInfo = gsTranslate(oClientInfo, "Sie müssen eine gültige Artikelnummer angeben.")
            ElseIf mlGetDimensionCount(oClientInfo, CInt(gsGetXMLText(sParams, "txtProductNumber", "0"))) <= 0 Then
                sInfo = gsTranslate(oClientInfo, "Sie müssen einen Artikel angeben, der Dimensionen vom Typ ""Charge"" besitzt.")
            End If
        End If

        ' Any other info-string kind, and a selection that passes both checks, yield an empty
        ' string.
        Return sInfo
    End Function

    '#################################################################################################################################
    'Description: Creates the header-object
    'Parameters: oClientInfo: the ClientInfo-object
    'Returns: a object of type clsRptHeader
    Private Function goGetRptHeader(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                    ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
        ' create report-header (clsRptHeader-object)
        Dim goHeader As New clsRptHeader


        ' Adds five columns, in the same order as SerialState, VariantDesc, WarehouseDesc,
        ' WarehouseQuantity and WarehouseUnit appear in the body select. Widths are passed as
        ' text, with "*" for the charge column. Only the quantity is right-aligned, and the German
        ' captions are translated afterwards.
        goHeader.gAddItem("100", "Status", PublicEnums.wfEnumAligns.wfAlignLeft)
        goHeader.gAddItem("*", "Charge", PublicEnums.wfEnumAligns.wfAlignLeft)
        goHeader.gAddItem("130", "Lager", PublicEnums.wfEnumAligns.wfAlignLeft)
        goHeader.gAddItem("100", "Menge", PublicEnums.wfEnumAligns.wfAlignRight)
        goHeader.gAddItem("80", "Mengeneinheit", PublicEnums.wfEnumAligns.wfAlignLeft)


        ' some fields have to be translated
        goHeader.gbTranslateDescriptions(oClientInfo)

        Return goHeader
    End Function

    '#################################################################################################################################
    'Description: Creates the body
    'Parameters: 
    '           [in]    oClientInfo     ClientInfo-Object, needed for DB-Connection
    '           [in]    sParams         XML-Parameterstring
    '           [in]    lPage:          The number of the page to be retrieved.
    'Returns:   A recordset with the body of the report
    Private Function grsGetRptBody(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                   ByVal sParams As String, _
                                   ByVal lPage As Integer) As Sys.Data.Recordset Implements IRptInterface.grsGetRptBody

        Dim lLoop As Integer

        Dim rsTemp As Sys.Data.Recordset
        Dim rsBody As Sys.Data.Recordset
        Dim rsCharge As Sys.Data.Recordset
        Dim lTargetQ As Decimal = 0
        ' The page size comes from the report page-size setting. glGetRptPageCount reads the same
        ' setting, so both agree on how many rows make up a page.
        Dim lPageSize As Integer = glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfReportPageSize)

        Dim sFields As String
        Dim sClause As String
        Dim sTables As String
        Dim sGroups As String
        Dim sOrder As String
        Dim laHeader() As String
        Dim laTranslate() As String

        Dim sLabel As String

        ' RptGroupValue is the product ID, used for the group label and the unit conversion.
        ' SerialState starts as an empty VARCHAR(255) placeholder that the loop fills per row.
        ' VariantDesc is cast to VARCHAR(255) because detail lines get appended to it.
        ' HIDDENChargeID is the key for the per-row detail lookup.
        sFields = "p.ProductID AS RptGroupValue,"
        sFields = sFields & "CAST('' AS VARCHAR(255)) AS SerialState ,"
        sFields = sFields & "CAST(pv.VariantDesc AS VARCHAR(255)) AS VariantDesc,"
        sFields = sFields & "w.WarehouseID AS EntityWarehouses,"
        sFields = sFields & "w.WarehouseDesc,"
        sFields = sFields & "sum(sw.WarehouseQuantity) as WarehouseQuantity,"
        sFields = sFields & "sw.WarehouseUnit,"
        sFields = sFields & "c.ChargeID AS HIDDENChargeID"
        ' A charge is linked to dimension combinations through DimensionValueID = ChargeID,
        ' limited to dimensions whose type has IsCharge = -1. Stock, warehouses and variants are
        ' left-joined per product and variant. As a result, a charge without any stock row still
        ' appears, with empty warehouse columns.
        sTables = " tdCharges As c"
        sTables = sTables & " inner join tdProducts as p on c.ProductID = p.ProductID"
        sTables = sTables & " inner join tdProductDimensions as pd on pd.ProductID = p.ProductID"
        sTables = sTables & " inner JOIN tdDimensionCombinations as dc"
        sTables = sTables & "     INNER JOIN tdDimensions d"
        sTables = sTables & "         INNER JOIN tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID  AND (dt.IsCharge = -1)"
        sTables = sTables & "     ON dc.DimensionID = d.DimensionID"
        sTables = sTables & " ON DimensionValueID=c.ChargeID and dc.DimensionID = pd.DimensionID"
        sTables = sTables & " left join tdStockMain as sm"
        sTables = sTables & "     left join tdStockWarehouses as sw on sw.StockMainID = sm.StockMainID"
        sTables = sTables & "     left join tdWarehouses as w on sw.WarehouseID = w.WarehouseID"
        sTables = sTables & " on sm.ProductID=p.ProductID and dc.VariantID = sw.VariantID"
        sTables = sTables & " left JOIN tdProductVariants as pv ON pd.ProductID = pv.ProductID  and pv.VariantID = dc.Variantid"
        ' Every select column that is not aggregated is grouped, so WarehouseQuantity is a sum per
        ' product, variant, warehouse, unit and charge. glGetRptPageCount groups by the same list.
        sGroups = "p.ProductID,"
        sGroups = sGroups & "pv.VariantDesc,"
        sGroups = sGroups & "w.WarehouseID ,"
        sGroups = sGroups & "w.WarehouseDesc,"
        sGroups = sGroups & "sw.WarehouseUnit,"
        sGroups = sGroups & "c.ChargeID"
        ' The page count uses the same clause, which keeps its row total in step with the pages
        ' fetched here.
        sClause = msGetClause(oClientInfo, sParams)
        sOrder = gsGetXMLText(sParams, "cboOrder")
        ' cboOrder goes into ORDER BY as text, so it is kept only as a list of this query's columns, each
        ' with an optional ASC or DESC; any other value falls back to the default order.
        If Not StockChargeTrace.mbIsOrderByList(sOrder, "RptGroupValue|SerialState|VariantDesc|EntityWarehouses|WarehouseDesc|WarehouseQuantity|WarehouseUnit|HIDDENChargeID|" & _
            "p\.ProductID|pv\.VariantDesc|w\.WarehouseID|w\.WarehouseDesc|sw\.WarehouseUnit|c\.ChargeID") Then sOrder = ""

        ' Fetches only page lPage, with lPageSize rows. Every later edit is made on rsBody, the
        ' recordset returned by grsCopyRecordset, and rsBody is what the method returns.
        rsTemp = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, sGroups, sOrder)
        rsBody = grsCopyRecordset(rsTemp)


        'Translate the fields
        laTranslate = New String(5) {"ChargeName", _
                                        "ChargeDescription", _
                                        "ChargeMemo", _
                                        "CreationDate", _
                                        "ProductionDate", _
                                        "ExpirationDate"}
        ' laTranslate and laHeader are parallel arrays. Index i pairs a tdCharges column with its
        ' German label, so both arrays need the same length and the same order.
        laHeader = New String(5) {"Name", _
                                        "Beschreibung", _
                                        "Memo", _
                                        "Erzeugungsdatum", _
                                        "Produktionsdatum", _
                                        "Verfallsdatum"}

        ' Only the labels are translated; the column names in laTranslate are used as they stand.
        gbTranslateArray(oClientInfo, laHeader)

        While Not rsBody.EOF

            ' Details are added only when chkShowDetails is exactly "-1". In that case each row
            ' costs one extra query, which reads its full charge record by HIDDENChargeID.
            If gsGetXMLText(sParams, "chkShowDetails") = "-1" Then
                rsCharge = grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdCharges WHERE ChargeID = " & rsBody.Fields("HIDDENChargeID").lValue)

                For lLoop = 0 To UBound(laTranslate)

                    ' A detail is shown only when its value is non-empty and not DBNull. Because
                    ' And is used rather than AndAlso, both sides are always evaluated.
                    If rsCharge.Fields(laTranslate(lLoop)).sValue <> "" And Not IsDBNull(rsCharge.Fields(laTranslate(lLoop)).Value) Then

                        ' Each detail becomes an HTML line break plus CRLF, followed by "Label:
                        ' value", appended to VariantDesc. For example, a ChargeName of L-12 adds
                        ' "<BR>" & vbCrLf & "Name: L-12" to the charge text.
                        sLabel = "<BR>" & vbCrLf & laHeader(lLoop) & ": " & _
                            rsCharge.Fields(laTranslate(lLoop)).sValue

                        rsBody.Fields("VariantDesc").Value = rsBody.Fields("VariantDesc").sValue & sLabel

                    End If

                Next
            End If

            ' A summed quantity of 0 is labelled as taken, and any other value as on stock. This
            ' test runs before the unit conversion, so it sees the quantity in its stored unit.
            If rsBody.Fields("WarehouseQuantity").cValue = 0 Then
                rsBody.Fields("SerialState").Value = gsTranslate(oClientInfo, "Entnommen")
            Else
                rsBody.Fields("SerialState").Value = gsTranslate(oClientInfo, "Auf Lager")
            End If


            ' Converts the summed quantity from its stored WarehouseUnit, using the product ID
            ' from RptGroupValue. The converted value is read back from lTargetQ after the call
            ' and written into WarehouseQuantity.
            gbConvertToTargetUnit(oClientInfo, rsBody.Item("WarehouseQuantity").cValue, rsBody.Item("WarehouseUnit").sValue, rsBody.Item("RptGroupValue").lValue, lTargetQ)
            rsBody.Item("WarehouseQuantity").Value = lTargetQ

            rsBody.MoveNext()
        End While

        Return rsBody
    End Function

    '#################################################################################################################################
    'Description: Creates the footer-object. For this report, there is no footer, so the return-value is
    '             Nothing
    'Parameters: oClientInfo: the ClientInfo-object
    '           [in]    sParams         XML-Parameterstring
    '           [in]    sRepeatParam    If a footer is to be repeated after a page-break, this string will
    '                                   contain the value of the XML-Tag of sParams
    '                                   (i.e. the name of the corresponding form-element)
    'Returns: clsRptFooter-object that will then be used to print the footer.
    Private Function goGetRptFooter(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                     ByVal sParams As String, _
                                     ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter

        ' create report-foooter 
        Return Nothing

    End Function

    ''' <summary>
    ''' No group footer is produced; Nothing is returned for every group value.
    ''' </summary>
    Private Function goGetRptGroupFooter(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                     ByVal sParams As String, _
                                     ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter

        ' create report-foooter 
        Return Nothing

    End Function

    '#################################################################################################################################
    'Description: Retrieves the number of pages
    'Parameters: oClientInfo: the ClientInfo-object
    '           [in]    sParams         XML-Parameterstring
    'Returns: The number of pages
    Private Function glGetRptPageCount(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                       ByVal sParams As String, _
                                       ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount

        Dim sTables As String
        Dim sClause As String
        Dim lRecordCount As Integer
        Dim lPageSize As Integer
        Dim lPageCount As Integer


        ' get the number of matches
        If mlGetDimensionCount(oClientInfo, CInt(gsGetXMLText(sParams, "txtProductNumber", "0"))) <= 0 Then
            'no pages
        Else
            ' Rows are counted only for a product with at least one charge-type dimension.
            ' Otherwise lPageCount keeps its default of 0 and the report has no pages. The FROM
            ' text below must stay identical to the one in grsGetRptBody.
            sTables = " tdCharges As c"
            sTables = sTables & " inner join tdProducts as p on c.ProductID = p.ProductID"
            sTables = sTables & " inner join tdProductDimensions as pd on pd.ProductID = p.ProductID"
            sTables = sTables & " inner JOIN tdDimensionCombinations as dc"
            sTables = sTables & "     INNER JOIN tdDimensions d"
            sTables = sTables & "         INNER JOIN tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID  AND (dt.IsCharge = -1)"
            sTables = sTables & "     ON dc.DimensionID = d.DimensionID"
            sTables = sTables & " ON DimensionValueID=c.ChargeID and dc.DimensionID = pd.DimensionID"
            sTables = sTables & " left join tdStockMain as sm"
            sTables = sTables & "     left join tdStockWarehouses as sw on sw.StockMainID = sm.StockMainID"
            sTables = sTables & "     left join tdWarehouses as w on sw.WarehouseID = w.WarehouseID"
            sTables = sTables & " on sm.ProductID=p.ProductID and dc.VariantID = sw.VariantID"
            sTables = sTables & " left JOIN tdProductVariants as pv ON pd.ProductID = pv.ProductID  and pv.VariantID = dc.Variantid"

            sClause = msGetClause(oClientInfo, sParams)
            ' The grouped select is wrapped as the derived table temp, so the count is of groups
            ' rather than of joined rows. The WHERE keyword is added only when msGetClause returns
            ' a non-empty clause.
            lRecordCount = glGetDBCount(oClientInfo, "(SELECT c.ChargeID FROM " & sTables & IIf(sClause <> "", " WHERE " & sClause, "") & _
                                        " GROUP BY p.ProductID, pv.VariantDesc, w.WarehouseID, w.WarehouseDesc, sw.WarehouseUnit, c.ChargeID) AS temp")

            If lRecordCount > 0 Then
                lPageSize = glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfReportPageSize)
                ' This is ceiling division. For example, 45 rows with a page size of 20 give (44 \
                ' 20) + 1 = 3 pages, and exactly 40 rows give (39 \ 20) + 1 = 2 pages.
                lPageCount = ((lRecordCount - 1) \ lPageSize) + 1
            Else
                'no pages
            End If

        End If

        Return lPageCount

    End Function

    '#################################################################################################################################
    'Description: Builds the Main-Clause
    'Parameters: 
    '       [in]    oClientInfo     the current user
    '       [in]    sParams         XML-Parameterstring
    'Returns: The usable clause
    Private Function msGetClause(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                 ByVal sParams As String) As String
        Dim sClause As String = ""
        Dim sFilter As String
        Dim sSerialState As String


        ' With cboSerialState set to "onstock", only rows with a stock-warehouse record are kept;
        ' with "taken", only rows without one. Any other value, including empty, adds no
        ' stock-state condition.
        sSerialState = gsGetXMLText(sParams, "cboSerialState")
        If sSerialState = "onstock" Then
            sClause = "(sw.StockWarehouseID IS NOT NULL)"
        ElseIf sSerialState = "taken" Then
            sClause = "((sw.StockWarehouseID IS NULL))"
        End If

        ' Each semicolon-separated entry pairs an XML tag of sParams with a condition template, in
        ' which $1 stands for that tag's value. Here the entries form a range on the warehouse
        ' description.
        sFilter = "txtWarehouseFromExt:w.WarehouseDesc>='$1';txtWarehouseToExt:w.WarehouseDesc<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sFilter, sParams))

        ' Adds an exact product number and a matchcode range. All parts are combined through
        ' gsClauseAnd, and the returned clause can be empty when no filter is set.
        sFilter = "txtProductNumberExt:p.ProductNumber='$1';txtMatchcodeFrom:p.Matchcode>='$1';txtMatchcodeTo:p.Matchcode<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sFilter, sParams))


        Return sClause

    End Function

    '#################################################################################################################################
    'Description: Counts the number of dimensions of a given product
    'Parameters: oClientInfo: the ClientInfo object
    '            lProductID: the Product to be checked.
    'Returns: The number of dimensions of the given type
    Private Function mlGetDimensionCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer) As Integer
        Dim lCount As Integer

        ' Counts the product's dimensions whose type has IsCharge = -1, with the Integer ID
        ' concatenated into the SQL. Both callers pass txtProductNumber converted by CInt, which
        ' raises an exception for non-numeric text.
        lCount = glGetDBValue(oClientInfo, "COUNT(pd.ProductID) AS DimCount", _
                              "tdProductDimensions pd " & _
                              "INNER JOIN tdDimensions d ON pd.DimensionID = d.DimensionID " & _
                              "INNER JOIN tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID", _
                              "(dt.IsCharge = - 1) AND (pd.ProductID = " & lProductID & ")")

        Return lCount

    End Function

End Class
