Imports dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums.wfEnumDataSources
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataTools


''' <summary>
''' Builds an inventory counting list through IRptInterface: one row per inventory position of the
''' inventory chosen in txtInventory, grouped by warehouse, with an empty count column to fill in by
''' hand. Header, body, blank form and footer each produce five cells, or six when
''' chkShowBalanceSystem is "-1", so all four must change together. glGetRptPageCount rebuilds the
''' same FROM and WHERE as grsGetRptBody, and msGetClause supplies the WHERE for both.
''' </summary>
Public Class CountingList
    Implements IRptInterface

    ''' <summary>
    ''' The caption joins the translated title, a bordered 200px blank box labelled with the
    ''' translated counting-date text for writing in the date, and the inventory description. The
    ''' &amp;nbsp; runs are HTML spaces, so the caption is rendered as HTML.
    ''' </summary>
    Private Function gsGetRptCaption(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption
        Dim lInventoryID As Integer
        Dim sInventoryDesc As String
        Dim sCaption As String

        'In Parameter steht nur die ID drin, also brauchen wir den Text aus den Master-Daten
        lInventoryID = glCInt(gsGetXMLText(sParams, "txtInventory"))
        ' glCInt turns the ID into a number before it is put into the WHERE text, so no quoting is
        ' needed.
        sInventoryDesc = gsGetDBValue(oClientInfo, "InventoryDesc", "tdInventory", "InventoryID=" & lInventoryID, , wfSourceCustomDB)

        'Standard-Report-Caption
        sCaption = gsTranslate(oClientInfo, "Zählliste") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<SPAN STYLE=""width:200px;border:1px solid silver;padding:2px;vertical-align:middle;"">" & gsTranslate(oClientInfo, "Zähldatum") & ":</SPAN>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & gsTranslate(oClientInfo, "Inventur") & ":" & sInventoryDesc

        gsGetRptCaption = sCaption
    End Function

    ''' <summary>
    ''' Answers only the group-name request, and every other info string gives an empty string. The
    ''' group value is the warehouse ID that the body selects as RptGroupValue.
    ''' </summary>
    Private Function gsGetRptInfoString(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
        Dim sResult As String = ""
        Dim sWarehouseDesc As String

        Select Case nInfoString
            Case wfEnumRptInfoStrings.wfRptInfoGroupName
                sWarehouseDesc = gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" & glCInt(gsGetXMLText(sParams, "RptGroupValue")), , wfSourceCustomDB)
                ' The text starts with the $EntityWarehouses$ marker and, when chkNewWarehousePage
                ' is "-1", ends with $PageBreak$. For example, warehouse "North" with the checkbox
                ' set gives "$EntityWarehouses$", then the translated "Lager", then ":
                ' North$PageBreak$".
                sResult = "$EntityWarehouses$" & gsTranslate(oClientInfo, "Lager") & ": " & sWarehouseDesc & IIf(gsGetXMLText(sParams, "chkNewWarehousePage") = "-1", "$PageBreak$", "")
        End Select
        gsGetRptInfoString = sResult
    End Function

    ''' <summary>
    ''' Columns are added with German labels and translated together at the end. The body's SELECT
    ''' lists InventoryPosID, ProductNumber, Matchcode, the optional BalanceSystem, StockQuantity
    ''' and Unit in this same order, besides its group, entity and HIDDEN fields.
    ''' </summary>
    Private Function goGetRptHeader(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
        Dim oHeader As New clsRptHeader
        Dim bEmpty As Boolean


        bEmpty = gbCBool(gsGetXMLText(sParams, "chkAsEmptyList"))

        oHeader.gAddItem("30", "Pos.", wfAlignLeft)
        oHeader.gAddItem("80", "Artikel", wfAlignLeft)
        oHeader.gAddItem("*", "Kurzbezeichnung", wfAlignLeft)
        ' Buchbestand appears only when chkShowBalanceSystem is exactly "-1". The body, the blank
        ' form and the footer test the same value to add their sixth cell.
        If gsGetXMLText(sParams, "chkShowBalanceSystem") = "-1" Then
            oHeader.gAddItem("60", "Buchbestand", wfAlignRight)
        End If
        oHeader.gAddItem("60", "Istbestand", wfAlignRight)
        oHeader.gAddItem("30", "ME", wfAlignLeft)

        oHeader.gbTranslateDescriptions(oClientInfo, "", "*")
        goGetRptHeader = oHeader
    End Function

    ''' <summary>
    ''' Returns one page of inventory positions of the chosen inventory, or a blank form when
    ''' chkAsEmptyList is set. Query parts are assembled from the checkboxes. The page is then
    ''' fetched, sorted by warehouse description and the cboOrder field, and copied. Each row then
    ''' gets its unit, repeat blanking, variant and serial text and an optional unit conversion.
    ''' </summary>
    Private Function grsGetRptBody(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Recordset Implements IRptInterface.grsGetRptBody
        Dim sOrderBy As String = ""
        Dim sEmptyField As String = ""
        Dim sSerials As String = ""
        Dim sSerialGroupBy As String = ""
        Dim bShowInLME As Boolean
        Dim bEmpty As Boolean
        Dim bShowAllVariants As Boolean
        Dim lPageSize As Integer
        Dim sGroupingFields As String
        Dim sSelect As String
        Dim sFrom As String
        Dim sWhere As String
        Dim sWhereIfd As String
        Dim sGroupBy As String
        Dim sVariant As String
        Dim rsTemp As Recordset
        Dim rsData As Recordset
        Dim nConverted As Decimal
        Dim lCurrentProduct As Integer
        Dim lCurrentGroup As Integer
        Dim sOrderFields As String
        Dim bShowName As Boolean
        Dim sMatchcodeSelect As String
        Dim sGroupSelect As String
        Dim sBalanceSelect As String


        bEmpty = gbCBool(gsGetXMLText(sParams, "chkAsEmptyList"))
        ' The blank form ignores lPage and the filters. It always takes page 1 with 25 rows from
        ' tsEntities in the internal database, only to get up to 25 rows of placeholder cells. The
        ' third cell is a 30px-high empty table that gives each row writing space.
        If bEmpty Then
            If gsGetXMLText(sParams, "chkShowBalanceSystem") = "-1" Then sEmptyField = ",'&nbsp;'"
            grsGetRptBody = grsGetDBRecordsetPage(oClientInfo, 1, 25, "'&nbsp;','&nbsp;','<TABLE border=0 height=30px width=100%><TR><TD class=head ></TD></TR></TABLE>','&nbsp;','&nbsp;'" & sEmptyField, "tsEntities", , , , wfSourceInternalDB)
            Exit Function
        End If

        ' From here sEmptyField holds the BalanceSystem select and group fragment. The loop below
        ' also treats a non-empty value as the flag that the balance column is shown.
        If gsGetXMLText(sParams, "chkShowBalanceSystem") = "-1" Then
            sEmptyField = ", tdInventoryPos.BalanceSystem"
        Else
            sEmptyField = ""
        End If

        ' The supplier and address joins are needed only when the list is ordered by the main
        ' supplier's matchcode, since that order field names tdAddresses. LEFT joins keep products
        ' that have no main supplier.
        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sOrderBy = "LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " & _
                         "LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If


        ' With serials, the LEFT joins give one row per serial number of a position, and a
        ' position without serials keeps a single row with a NULL serial. The ProductID condition
        ' only accepts serial numbers of the position's own product.
        If gsGetXMLText(sParams, "chkShowSerials") = "-1" Then
            sSerials = ", tdSerialNumbers.SerialNumber AS HIDDENSerial, tdInventoryPosSerialNumbers.BalanceSystem AS HIDDENBalanceSerial"
            sSerialGroupBy = "LEFT OUTER JOIN tdInventoryPosSerialNumbers " & _
                       " ON " & _
                       " tdInventoryPos.PosID = tdInventoryPosSerialNumbers.PosID " & _
                       " LEFT OUTER JOIN tdSerialNumbers" & _
                       " ON " & _
                       " tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " & _
                       " AND tdSerialNumbers.ProductID = tdInventoryPos.ProductID"
        End If


        lPageSize = glGetPageSize(oClientInfo)
        bShowInLME = (gsGetXMLText(sParams, "chkShowInLME") = "-1")
        bShowName = (gsGetXMLText(sParams, "chkShowName") = "-1")
        bShowAllVariants = (gsGetXMLText(sParams, "chkShowAllVariants") = "-1")

        'Work-around für falsches Matchcode Sortieren bei Artikel-Namen
        If bShowName Then
            sMatchcodeSelect = ",CAST(tdProducts.Name1 + ' ' + tdProducts.Name2 AS VARCHAR(255)) AS Matchcode"
            sGroupSelect = ",tdProducts.Name1,tdProducts.Name2"
        Else
            'Standard-Matchcode-Behandlung
            sMatchcodeSelect = ",CAST(tdProducts.Matchcode AS VARCHAR(255)) AS Matchcode"
            sGroupSelect = ",tdProducts.Matchcode"
        End If

        'chkShowAllVariants = true: zeige auch Artikel, wenn dieser Varianten hat, von denen aber keine einen Bestand aufweist. (tdProductVariants.VariantID = tdInventoryPos.FixVariantID)
        'chkShowAllVariants = false: zeige auch Artikel, wenn dieser fixe Varianten hat, obwohl diese Variante keinen Bestand aufweist. (dann tdInventorPosVariant.VariantID = NULL -> Ausschluss)
        If bShowAllVariants Then
            ' Every variant of the product is joined first, so a position gives one row per
            ' variant. The inventory variant row only attaches to its own variant, and
            ' HIDDENBalanceVNT is 0 for variants without one. sWhereIfd keeps only variants whose
            ' combination count equals the product's count of non-serial dimensions, or products
            ' without any variants. For example, a product with two non-serial dimensions keeps a
            ' variant with two combinations and drops one with only one.
            sVariant = " left JOIN tdProductVariants ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " & _
                       "  left JOIN tdInventoryPosVariant ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID and " & _
                       "tdProductVariants.VariantID = tdInventoryPosVariant.VariantID "
            sWhereIfd = "( (select count(tdProductDimensions.DimensionID) " & _
                     " from tdProductDimensions" & _
                     " inner join tdDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID" & _
                     " inner join tdDimensionTypes on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType" & _
                     " where IsSerialNumber=0 " & _
                     " and  ProductID=tdInventoryPos.ProductID) = (select count(DimensionID)" & _
                     " from tdDimensionCombinations" & _
                     " where VariantID=tdProductVariants.Variantid) or " & _
                     " (select count(tdProductVariants.VariantID)" & _
                     " from tdProductVariants where tdInventoryPos.Productid = tdProductVariants.Productid)=0)"
            sBalanceSelect = "HIDDENBalanceVNT = case tdInventoryPosVariant.variantid " & _
                             "when tdProductVariants.variantid then tdInventoryPosVariant.BalanceSystem " & _
                             "else 0 end "
        Else

            ' The recorded inventory variants are joined first, and a product variant is attached
            ' only when it is the recorded variant or the position's fixed variant.
            ' HIDDENBalanceVNT is then the recorded variant's balance, and NULL when the position
            ' has none.
            sVariant = " left JOIN tdInventoryPosVariant ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID " & _
                        " left JOIN tdProductVariants ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " & _
                        " and " & _
                           " (tdProductVariants.VariantID = tdInventoryPosVariant.VariantID or tdInventoryPos.FixVariantID = tdProductVariants.VariantID)  "
            sWhereIfd = ""
            sBalanceSelect = "tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceVNT"
        End If


        ' StockQuantity stays an empty 50-character text in every row, as the column for the
        ' counted quantity, and Unit is filled in the loop. The HIDDEN fields carry the units,
        ' variant, serial and balances that the loop needs.
        sSelect = "tdInventoryPos.InventoryPosID, tdInventoryPos.WarehouseID AS RptGroupValue, tdProducts.ProductID AS EntityProducts, tdProducts.ProductNumber " & _
                  sMatchcodeSelect & _
                  sEmptyField & _
                  ", CAST('' AS VARCHAR(50)) AS StockQuantity, CAST('' AS VARCHAR(50)) AS Unit, tdProducts.BaseUnit AS HIDDENBaseUnit, tdProducts.StockUnit AS HIDDENStockUnit" & _
                  sSerials & _
                  ", tdProductVariants.VariantDesc AS HIDDENVariant, " & _
                  sBalanceSelect

        ' The variant joins come straight after tdInventoryPos because they only reference it. The
        ' supplier joins must follow tdProducts, whose MainSupplier they use. tdProductGroups and
        ' tdWarehouses are joined for the filters in msGetClause and for the sort fields.
        ' glGetRptPageCount builds the same text and must be changed with it.
        sFrom = "tdInventoryPos" & sVariant & _
                " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " & _
                sOrderBy & _
                " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " & _
                "INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " & _
                sSerialGroupBy

        sWhere = msGetClause(oClientInfo, sParams)
        ' The variant dimension condition is added to the WHERE only in all-variants mode, where
        ' sWhereIfd is set.
        If sWhereIfd <> "" Then sWhere = gsClauseAnd(sWhere, sWhereIfd)
        sGroupBy = " tdInventoryPos.WarehouseID,tdWarehouses.WarehouseDesc, tdProducts.ProductNumber, tdProducts.ProductID" & _
                    sGroupSelect & _
                    sEmptyField & _
                    ", tdProducts.BaseUnit, tdProducts.StockUnit,tdInventoryPos.BalanceSystem " & _
                    IIf(sSerials <> "", ", tdSerialNumbers.SerialNumber, tdInventoryPosSerialNumbers.BalanceSystem", "") & _
                    ", tdProductVariants.VariantDesc, tdInventoryPosVariant.BalanceSystem, tdInventoryPos.InventoryPosID,tdInventoryPosVariant.variantid,tdProductVariants.variantid"
        sGroupBy = ""
        sOrderFields = ""
        If "tdWarehouses.WarehouseDesc" = gsGetXMLText(sParams, "cboOrder") Or "tdProductGroups.ProductGroupName" = gsGetXMLText(sParams, "cboOrder") Then
            sOrderFields &= "," & gsGetXMLText(sParams, "cboOrder")
        End If
        ' Used as the sort order. The warehouse description comes first and keeps a warehouse's
        ' rows together for the loop, followed by the checked cboOrder field if there is one. For
        ' example, cboOrder "tdProducts.ProductNumber" gives " tdWarehouses.WarehouseDesc,
        ' tdProducts.ProductNumber".
        sGroupingFields = " tdWarehouses.WarehouseDesc" & IIf(msGetOrderField(sParams) <> "", ", " & msGetOrderField(sParams), "")

        'Recordset holen
        rsTemp = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, sFrom, sWhere, sGroupBy, sGroupingFields, wfSourceCustomDB)

        'Das Kopieren des Recordsets ist wichtig, damit die rsTemp IDs da immer passen.
        'Passiert es nach dem Verändern, entsteht ein update conflict
        rsData = grsCopyRecordset(rsTemp)

        ' lCurrentProduct and lCurrentGroup start at 0 on every call, so the first row of each
        ' page always shows its product data.
        While Not rsData.EOF

            'Entity Unit setzen
            rsData.Fields("Unit").Value = IIf(bShowInLME, rsData.Fields("HIDDENStockUnit").sValue, rsData.Fields("HIDDENBaseUnit").sValue)
            If bShowInLME And rsData.Fields("Unit").sValue = "" Then
                'Falls LME ungleich Basis-ME ist, muss ein Datensatz dafür vorhanden sein, darum hier Fall nicht vorhanden einfach Base-ME anzeigen
                rsData.Fields("Unit").Value = rsData.Fields("HIDDENBaseUnit").Value
            End If

            ' A row with the same product and warehouse as the row before it gets its product ID,
            ' number and matchcode blanked. lCurrentProduct keeps the real ID, so the unit
            ' conversion below still receives it. For example, with rows (W1,P5), (W1,P5),
            ' (W2,P5), only the second row is blanked.
            If rsData.Fields("EntityProducts").lValue = lCurrentProduct And lCurrentGroup = rsData.Fields("RptGroupValue").lValue Then
                'Stammdaten für Artikel nur einmal anzeigen
                lCurrentProduct = rsData.Fields("EntityProducts").lValue
                rsData.Fields("EntityProducts").Value = 0
                rsData.Fields("ProductNumber").Value = ""
                rsData.Fields("Matchcode").Value = ""
            Else
                'neue Laufnummer und neuen Product-Kopf anzeigen
                lCurrentProduct = rsData.Fields("EntityProducts").lValue
            End If

            'Since 13.03.04
            If Not IsDBNull(rsData.Fields("HIDDENVariant").Value) Then
                ' Only when the balance column is shown: a variant row shows the variant's balance
                ' instead of the position's.
                If sEmptyField <> "" Then 'Hier: wenn System Bestand checked:
                    rsData.Fields("BalanceSystem").Value = rsData.Fields("HIDDENBalanceVNT").Value
                End If
                ' On a blanked row the matchcode is empty, so no separator is added. For example,
                ' "Widget" with variant "Red" gives "Widget - Variante: Red", and the repeated row
                ' gives "Variante: Red", with the label translated.
                rsData.Fields("Matchcode").Value = rsData.Fields("Matchcode").sValue & _
                                                    IIf(rsData.Fields("Matchcode").sValue <> "", " - ", "") & _
                                                    gsTranslate(oClientInfo, "Variante") & ": " & _
                                                    rsData.Fields("HIDDENVariant").sValue
            End If

            'Since 09.07.06
            If sSerials <> "" Then
                ' Runs after the variant step. When a row has both, the serial balance wins and
                ' the serial text is appended after the variant text.
                If Not IsDBNull(rsData.Fields("HIDDENSerial").Value) Then
                    If sEmptyField <> "" Then 'Hier: wenn System Bestand checked:
                        rsData.Fields("BalanceSystem").Value = rsData.Fields("HIDDENBalanceSerial").Value
                    End If
                    rsData.Fields("Matchcode").Value = rsData.Fields("Matchcode").sValue &
                                                        IIf(rsData.Fields("Matchcode").sValue <> "", " - ", "") &
                                                        gsTranslate(oClientInfo, "Seriennummer") & ": " &
                                                        rsData.Fields("HIDDENSerial").sValue
                End If
            End If


            'Since 18.02.04
            If bShowInLME And sEmptyField <> "" Then
                'Umrechnen der Bestände in die geforderte Einheit
                'Die folgende Funktion konvertiert die eingegebene Menge in die gewünschte ME (LME)
                'falls keine LME gefunden wird, konvertiert Sie auf die BaseUnit und returned diese Menge
                ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, rsData.Fields("BalanceSystem").cValue, rsData.Fields("Unit").sValue, lCurrentProduct, nConverted)

                ' nConverted comes from the conversion just before, which receives lCurrentProduct
                ' because EntityProducts may already be 0 on a blanked row.
                rsData.Fields("BalanceSystem").Value = nConverted
            End If

            ' Set after the row is handled, so the repeat check on the next row compares against
            ' this row's warehouse.
            lCurrentGroup = rsData.Fields("RptGroupValue").lValue

            rsData.MoveNext()
        End While

        grsGetRptBody = rsData
    End Function

    ''' <summary>
    ''' The footer row has one item per header column, five or six. The second holds the translated
    ''' signature label and the third an 80px-high empty table as space for the signature.
    ''' </summary>
    Private Function goGetRptFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter
        Dim oFooter As New clsRptFooter

        oFooter.gAddItem("", wfAlignRight)
        oFooter.gAddItem(gsTranslate(oClientInfo, "Unterschrift"), wfAlignRight)
        oFooter.gAddItem("<TABLE border=0 height=80px width=100%><TR><TD class=head ></TD></TR></TABLE>", wfAlignRight)
        If gsGetXMLText(sParams, "chkShowBalanceSystem") = "-1" Then
            oFooter.gAddItem("", wfAlignRight)
        End If
        oFooter.gAddItem("", wfAlignRight)
        oFooter.gAddItem("", wfAlignRight)
        goGetRptFooter = oFooter
    End Function

    ''' <summary>
    ''' No group footer is produced for the warehouse groups.
    ''' </summary>
    Private Function goGetRptGroupFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter
        goGetRptGroupFooter = Nothing
    End Function

    ''' <summary>
    ''' Counts all rows of the same FROM and WHERE that the body queries. The body passes no GROUP
    ''' BY, so this count equals its total rows.
    ''' </summary>
    Private Function glGetRptPageCount(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount
        Dim lPageCount As Integer
        Dim lRecCount As Integer
        Dim lPageSize As Integer
        Dim sWhere As String
        Dim sVariant As String
        Dim sFrom As String
        Dim sOrderBy As String = ""
        Dim sSerials As String = ""
        Dim sSerialGroupBy As String = ""
        Dim sWhereIfd As String
        Dim bShowAllVariants As Boolean
        Dim sBalanceSelect As String

        'bShowAllVariants = true: zeige auch Artikel, wenn dieser Varianten hat, von denen aber keine einen Bestand aufweist. (tdProductVariants.VariantID = tdInventoryPos.FixVariantID)
        'bShowAllVariants = false: zeige auch Artikel, wenn dieser fixe Varianten hat, obwohl diese Variante keinen Bestand aufweist. (dann tdInventorPosVariant.VariantID = NULL -> Ausschluss)
        bShowAllVariants = (gsGetXMLText(sParams, "chkShowAllVariants") = "-1")

        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sOrderBy = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " & _
                         "LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If

        If gsGetXMLText(sParams, "chkShowSerials") = "-1" Then
            sSerials = ", tdSerialNumbers.SerialNumber,tdInventoryPosSerialNumbers.BalanceSystem"
            sSerialGroupBy = " LEFT OUTER JOIN tdInventoryPosSerialNumbers  " & _
                             " ON " & _
                             " tdInventoryPos.PosID = tdInventoryPosSerialNumbers.PosID " & _
                             " LEFT OUTER JOIN tdSerialNumbers " & _
                             " ON " & _
                             " tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " & _
                             " AND tdSerialNumbers.ProductID = tdInventoryPos.ProductID"
        End If


        ' The join texts and sWhereIfd must stay identical to grsGetRptBody, or the page numbers
        ' drift from the rows the body returns.
        If bShowAllVariants Then
            sVariant = " left JOIN tdProductVariants ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " & _
                        "  left JOIN tdInventoryPosVariant ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID and " & _
                        "tdProductVariants.VariantID = tdInventoryPosVariant.VariantID "
            sWhereIfd = "( (select count(tdProductDimensions.DimensionID) " & _
                     " from tdProductDimensions" & _
                     " inner join tdDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID" & _
                     " inner join tdDimensionTypes on tdDimensionTypes.DimensionTypeID = tdDimensions.DimensionType" & _
                     " where IsSerialNumber=0 " & _
                     " and  ProductID=tdInventoryPos.ProductID) = (select count(DimensionID)" & _
                     " from tdDimensionCombinations" & _
                     " where VariantID=tdProductVariants.Variantid) or " & _
                     " (select count(tdProductVariants.VariantID)" & _
                     " from tdProductVariants where tdInventoryPos.Productid = tdProductVariants.Productid)=0)"
            sBalanceSelect = "HIDDENBalanceVNT = case tdInventoryPosVariant.variantid " & _
                             "when tdProductVariants.variantid then tdInventoryPosVariant.BalanceSystem " & _
                             "else 0 end "
        Else
            sVariant = " left JOIN tdInventoryPosVariant ON tdInventoryPosVariant.PosID = tdInventoryPos.PosID " & _
                       " left JOIN tdProductVariants ON tdProductVariants.ProductID  = tdInventoryPos.ProductID " & _
                       " and (tdProductVariants.VariantID = tdInventoryPosVariant.VariantID or tdInventoryPos.FixVariantID = tdProductVariants.VariantID) "
            sWhereIfd = ""
            sBalanceSelect = "tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceVNT"
        End If


        sFrom = "tdInventoryPos" & sVariant & _
                " INNER JOIN tdProducts ON tdInventoryPos.ProductID = tdProducts.ProductID " & _
                sOrderBy & _
                " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " & _
                "INNER JOIN tdWarehouses ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " & _
                sSerialGroupBy

        sWhere = msGetClause(oClientInfo, sParams)
        If sWhereIfd <> "" Then sWhere = gsClauseAnd(sWhere, sWhereIfd)
        lRecCount = glGetDBCount(oClientInfo, sFrom, sWhere, "*", wfSourceCustomDB)

        If lRecCount > 0 Then
            ' Ceiling division: 51 rows at a page size of 25 give (50 \ 25) + 1 = 3 pages. With no
            ' rows the count stays 0.
            lPageSize = glGetPageSize(oClientInfo)
            'Seitenanzahl errechnen
            lPageCount = (lRecCount - 1) \ lPageSize + 1
        End If

        glGetRptPageCount = lPageCount
    End Function

    ''' <summary>
    ''' Shared WHERE for the body and the page count. Each gsBuildClauseFromXML entry pairs a
    ''' parameter name with an expression in which $1 stands for that parameter's value. The
    ''' warehouse and product ranges are inclusive, the product group must match exactly, and
    ''' Locked=0 always applies.
    ''' </summary>
    Private Function msGetClause(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String
        Dim sClause As String
        Dim sItems As String
        Dim sInventory As String

        sClause = "Locked=0"

        sItems = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc>='$1';" & _
                 "txtWarehouseToExt:tdWarehouses.WarehouseDesc<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sItems, sParams))

        sItems = "txtProductFromExt:tdProducts.ProductNumber>='$1';" & _
                 "txtProductToExt:tdProducts.ProductNumber<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sItems, sParams))

        sItems = "cboProductGroup:tdProductGroups.ProductGroupName='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sItems, sParams))

        sInventory = gsGetXMLText(sParams, "txtInventory")
        ' glCInt makes the inventory value numeric before it enters the SQL text.
        If sInventory <> "" Then
            sClause = gsClauseAnd(sClause, "tdInventoryPos.InventoryID=" & glCInt(sInventory))
        End If

        'Ausschliessen, dass kein Clause mitgegeben wird (Versehen -> katastrophales Resultat)
        If InStr(1, sClause, "tdInventoryPos.InventoryID", True) < 1 Then
            ' Whatever the parameters, the clause always ends up restricted to one inventory ID,
            ' so a missing txtInventory cannot widen the query to the positions of all
            ' inventories.
            sClause = gsClauseAnd(sClause, "tdInventoryPos.InventoryID=0")
        End If

        msGetClause = sClause
    End Function

    ''' <summary>
    ''' Returns cboOrder only if every character is a letter, digit, underscore, dot, comma or
    ''' space, and otherwise an empty string, because the value is placed unquoted into the sort
    ''' text. For example, "tdProducts.ProductNumber" passes, while a value containing a quote or a
    ''' semicolon gives "".
    ''' </summary>
    Friend Shared Function msGetOrderField(ByVal sParams As String) As String
        Dim sOrder As String

        sOrder = gsGetXMLText(sParams, "cboOrder")
        If sOrder Like "*[!A-Za-z0-9_., ]*" Then sOrder = ""

        msGetOrderField = sOrder
    End Function
End Class
