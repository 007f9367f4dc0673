' Produces a stock-count report on inventory positions by implementing the report interface:
' caption, column header, a per-warehouse group header, a page count and paged body rows.
' grsGetRptBody and glGetRptPageCount build the same FROM clause from the sParams XML flags and
' share msGetClause for the WHERE part. If the two drift apart, the page count no longer matches
' the rows actually paged. Body rows are ordered by warehouse first. Each row is then rewritten to
' blank repeated product data, splice in variant or serial counts, and convert quantities into the
' unit named by cboUnitType.
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Main.Settings
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface

Public Class CountingProtocol
    Implements wfIRptInterface.IRptInterface

    Private Function gsGetRptCaption(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String Implements wfIRptInterface.IRptInterface.gsGetRptCaption
        Return gsTranslate(oClientInfo, "Erfassungsprotokoll")
    End Function

    Private Function gsGetRptInfoString(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As wfIRptInterface.PublicEnums.wfEnumRptInfoStrings) As String Implements wfIRptInterface.IRptInterface.gsGetRptInfoString
        Dim sInfoString As String = ""

        ' Only the group header info string is produced; every other requested kind returns the
        ' empty string.
        If nInfoString = wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.GROUPHEADER Then
            Dim sWarehouseDesc As String = ""
            Dim lWarehouseID As Integer

            ' RptGroupValue holds the warehouse ID selected in grsGetRptBody. If it does not parse
            ' as an integer, no lookup is made and the header shows the label with an empty
            ' warehouse name.
            If Integer.TryParse(gsGetXMLText(sParams, "RptGroupValue"), lWarehouseID) Then
                sWarehouseDesc = gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" & lWarehouseID.ToString())
            End If
            ' The $EntityWarehouses$ and $PageBreak$ tokens are markers embedded in the text. The
            ' page break is appended only when chkNewWarehousePage is "-1", for example giving
            ' "...Lager: Main$PageBreak$".
            sInfoString = "$EntityWarehouses$" & gsTranslate(oClientInfo, "Lager") & ": " & sWarehouseDesc & _
                            IIf(gsGetXMLText(sParams, "chkNewWarehousePage") = "-1", "$PageBreak$", "")

        End If

        Return sInfoString
    End Function

    Private Function goGetRptHeader(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As wfIRptInterface.clsRptHeader Implements wfIRptInterface.IRptInterface.goGetRptHeader
        Dim oRptHeader As New wfIRptInterface.clsRptHeader

        With oRptHeader
            .gAddItem("80", "Artikel")
            .gAddItem("*", "Kurzbezeichnung")
            ' The optional book-stock column is keyed on the same chkShowBalanceSystem flag that
            ' makes grsGetRptBody add tdInventoryPos.BalanceSystem to the select list just before
            ' BalanceCount.
            If gsGetXMLText(sParams, "chkShowBalanceSystem") = "-1" Then .gAddItem("60", "Buchbestand", wfIRptInterface.PublicEnums.wfEnumAligns.WF_ALG_RIGHT)
            .gAddItem("60", "Istbestand", wfIRptInterface.PublicEnums.wfEnumAligns.WF_ALG_RIGHT)
            .gAddItem("30", "ME")

            .gbTranslateDescriptions(oClientInfo, , "*")
        End With

        Return oRptHeader
    End Function

    Private Function grsGetRptBody(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Sys.Data.Recordset Implements wfIRptInterface.IRptInterface.grsGetRptBody
        Dim sCriteriaClause As String = ""
        Dim sJoinClause As String = ""
        Dim sVariantClause As String = ""
        Dim sSelClause As String = ""
        Dim sOrderClause As String = ""
        Dim bShowBalanceSystem As Boolean
        Dim bShowVariants As Boolean
        Dim bShowSerials As Boolean
        Dim nPageSize As Integer
        Dim rsGet As Sys.Data.Recordset
        Dim rsCopy As Sys.Data.Recordset
        Dim lLastProductID As Integer
        Dim lLastFixVariantID As Integer
        Dim lLastRptGroupValue As Integer
        Dim sSystemUnit As String
        Dim sConvertedPrice As Decimal
        Dim bMatch As Boolean

        ' Checkbox parameters count as set only when their XML text is exactly "-1"; any other
        ' value, including empty, leaves the feature off.
        If gsGetXMLText(sParams, "chkShowBalanceSystem") = "-1" Then
            sSelClause = sSelClause & " tdInventoryPos.BalanceSystem,"
            bShowBalanceSystem = True
        End If

        ' The supplier address tables are joined only when sorting by address matchcode, because
        ' that order column would not exist otherwise.
        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sJoinClause = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " & _
                " LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If

        ' Serial numbers hang off variant rows, so asking for serials alone also turns on the
        ' variant joins and bShowVariants.
        If gsGetXMLText(sParams, "chkShowVariants") = "-1" Or gsGetXMLText(sParams, "chkShowSerials") = "-1" Then
            bShowVariants = True

            sSelClause = sSelClause & " tdProductVariants.VariantDesc AS HIDDENVariant,  tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceVNT, " & _
                            " tdInventoryPosVariant.BalanceCount AS HIDDENBCountVNT, "

            ' This uses nested join syntax: the ON for tdInventoryPosVariant is appended only
            ' after the optional serial joins. The pieces must be concatenated in this order for
            ' the FROM clause to parse.
            sVariantClause = sVariantClause & " left JOIN tdInventoryPosVariant " & _
                                " left JOIN tdProductVariants " & _
                                    " ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID "

            If gsGetXMLText(sParams, "chkShowSerials") = "-1" Then
                bShowSerials = True

                sSelClause = sSelClause & " tdSerialNumbers.SerialNumber AS HIDDENSerial,  tdInventoryPosSerialNumbers.BalanceSystem AS HIDDENBalanceSerial, " & _
                                    " tdInventoryPosSerialNumbers.BalanceCount AS HIDDENBCountSerial, "

                ' Serial positions are matched to their variant position by PosID and
                ' PosVariantID, and serial numbers must belong to the same variant.
                sVariantClause = sVariantClause & " LEFT JOIN tdInventoryPosSerialNumbers LEFT JOIN tdSerialNumbers " & _
                     " ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " & _
                    " ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID " & _
                    " AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID " & _
                    " AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID"
            End If
            sVariantClause = sVariantClause & " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID "

            If bShowSerials Then
                ' This keeps serial rows of the position's own product, and also rows with no
                ' serial at all, so variant rows without serials still appear.
                sVariantClause = sVariantClause & " AND (tdInventoryPos.ProductID = tdSerialNumbers.ProductID or tdSerialNumbers.ProductID is null)"
            End If

        End If


        nPageSize = glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.LIST_SIZE)

        ' Column order here sets the visible columns (ProductNumber, Matchcode, optional
        ' BalanceSystem, BalanceCount, Unit). The HIDDEN-prefixed columns carry values the row
        ' loop below needs.
        sSelClause = "tdInventoryPos.WarehouseID AS RptGroupValue, " & _
            " tdProducts.ProductID AS EntityProducts, " & _
            " tdProducts.ProductNumber, " & _
            " CAST(tdProducts.Matchcode AS VARCHAR(255)) + CASE FixVariantID when 0 then '' else ' : ' + ISNULL(FixVariants.VariantDesc,'') end  AS Matchcode," & _
               sSelClause & " tdInventoryPos.BalanceCount, " & _
            " CAST('' AS VARCHAR(50)) AS Unit, " & _
            " ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit) AS HIDDENInventoryUnit, " & _
            " tdInventoryPos.Unit AS HIDDENSystemUnit," & _
            " FixVariantID AS HIDDENFixVariantID, " & _
            " tdInventoryPos.BalanceSystem as HIDDENBalanceSystem, " & _
            " tdProductGroups.ProductGroupName as HIDDENProductGroupName," & _
            " WarehouseDesc as HIDDENWarehouseDesc," & _
            " ISNULL(FixVariants.VariantDesc,'') as HIDDENVariantDesc"

        ' The supplier joins from above are nested inside the tdProducts join, before its ON
        ' clause, because they reference tdProducts.MainSupplier.
        sJoinClause = "tdInventoryPos " & sVariantClause & " INNER JOIN tdWarehouses " & _
            " ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " & _
            " INNER JOIN tdProducts " & _
                " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " & _
                    sJoinClause & _
            " ON tdInventoryPos.ProductID = tdProducts.ProductID " & _
            " LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID"


        '--- Kriterien setzen
        sCriteriaClause = msGetClause(oClientInfo, sParams)

        '--- Sortierung setzen
        Dim sOrderColumns As String = msGetOrderColumns(gsGetXMLText(sParams, "cboOrder"))
        ' Sorting by warehouse first keeps each warehouse's rows consecutive. Both the group
        ' header and the repeat-blanking in the loop below depend on that.
        sOrderClause = " RptGroupValue"
        If sOrderColumns <> "" Then sOrderClause = sOrderClause & ", " & sOrderColumns

        '--- Datensätze lesen
        If Not bShowVariants Then sOrderClause = Replace(sOrderClause, ",tdProductVariants.VariantDesc", "", True)

        rsGet = grsGetDBRecordsetPage(oClientInfo, lPage, nPageSize, _
            sSelClause, sJoinClause, sCriteriaClause, , sOrderClause, wfEnumDataSources.wfDatasource)

        '--- Recordset kopieren
        rsCopy = grsCopyRecordset(rsGet)

        ' lLastProductID, lLastFixVariantID and lLastRptGroupValue start at 0, so the first row is
        ' treated as a new product unless all three of its values are also 0.
        While Not rsCopy.EOF

            ' cboUnitType names the unit column to convert into. For example, "SystemUnit" reads
            ' HIDDENSystemUnit and "InventoryUnit" reads HIDDENInventoryUnit.
            sSystemUnit = IIf(Not IsDBNull(rsCopy.Fields("HIDDEN" & gsGetXMLText(sParams, "cboUnitType")).Value), _
                    rsCopy.Fields("HIDDEN" & gsGetXMLText(sParams, "cboUnitType")).sValue, "")

            ' A row repeating the previous row's product, fixed variant and warehouse comes from
            ' the variant or serial joins. Its product ID and number are cleared so only the first
            ' line of the run shows them. For example, product 12 in warehouse 3 with variants Red
            ' and Blue prints the number once, then a line reading "Variante: Blue".
            If rsCopy.Fields("EntityProducts").lValue = lLastProductID And lLastFixVariantID = rsCopy.Fields("HIDDENFixVariantID").lValue _
                And lLastRptGroupValue = rsCopy.Fields("RptGroupValue").lValue Then
                rsCopy.Fields("EntityProducts").Value = 0
                rsCopy.Fields("ProductNumber").Value = ""
                If bShowVariants Then
                    rsCopy.Fields("Matchcode").Value = rsCopy.Fields("HIDDENVariantDesc").sValue
                Else
                    rsCopy.Fields("Matchcode").Value = ""
                End If
            Else
                If lLastRptGroupValue = rsCopy.Fields("RptGroupValue").lValue Then
                    bMatch = (rsCopy.Fields("EntityProducts").lValue = lLastProductID And lLastFixVariantID = rsCopy.Fields("HIDDENFixVariantID").lValue)
                    If bMatch Then
                        rsCopy.Fields("EntityProducts").Value = 0
                        rsCopy.Fields("ProductNumber").Value = ""
                        rsCopy.Fields("Matchcode").Value = rsCopy.Fields("HIDDENVariantDesc").sValue
                    End If
                End If
                ' The product and fixed variant are remembered only when a new run starts; for
                ' repeats they already hold the same values. These IDs are also what the unit
                ' conversion below uses.
                lLastProductID = rsCopy.Fields("EntityProducts").lValue
                lLastFixVariantID = rsCopy.Fields("HIDDENFixVariantID").lValue
            End If

            If bShowVariants Then

                ' A joined variant row replaces the position-level counted and book quantities
                ' with the variant's own. The variant name is appended to the description.
                If Not IsDBNull(rsCopy.Fields("HIDDENVariant").Value) Then
                    rsCopy.Fields("BalanceCount").Value = rsCopy.Fields("HIDDENBCountVNT").Value
                    rsCopy.Fields("HIDDENBalanceSystem").Value = rsCopy.Fields("HIDDENBalanceVNT").Value
                    If bShowBalanceSystem Then
                        rsCopy.Fields("BalanceSystem").Value = rsCopy.Fields("HIDDENBalanceVNT").Value
                    End If

                    rsCopy.Fields("Matchcode").Value = rsCopy.Fields("Matchcode").sValue & _
                                                            IIf(rsCopy.Fields("Matchcode").sValue <> "", " - ", "") & _
                                                            gsTranslate(oClientInfo, "Variante") & ": " & _
                                                            rsCopy.Fields("HIDDENVariant").sValue
                End If


                ' This runs after the variant step, so a serial row's quantities override the
                ' variant's. The description grows further, for example "Variante: Red -
                ' Seriennummer: 123".
                If bShowSerials Then
                    If Not IsDBNull(rsCopy.Fields("HIDDENSerial").Value) Then
                        rsCopy.Fields("BalanceCount").Value = rsCopy.Fields("HIDDENBCountSerial").Value
                        rsCopy.Fields("HIDDENBalanceSystem").Value = rsCopy.Fields("HIDDENBalanceSerial").Value
                        If bShowBalanceSystem Then
                            rsCopy.Fields("BalanceSystem").Value = rsCopy.Fields("HIDDENBalanceSerial").Value
                        End If

                        rsCopy.Fields("Matchcode").Value = rsCopy.Fields("Matchcode").sValue & _
                                                                IIf(rsCopy.Fields("Matchcode").sValue <> "", " - ", "") & _
                                                                gsTranslate(oClientInfo, "Seriennummer") & ": " & _
                                                                rsCopy.Fields("HIDDENSerial").sValue
                    End If
                End If

            End If

            'Umrechnen auf Systemeinheit
            ProductUnit.gbConvertUnitToUnit(oClientInfo, IIf(IsDBNull(rsCopy.Fields("BalanceCount").Value), 0D, rsCopy.Fields("BalanceCount").cValue), _
                                IIf(Not IsDBNull(rsCopy.Fields("HIDDENInventoryUnit").sValue), rsCopy.Fields("HIDDENInventoryUnit").sValue, sSystemUnit), _
                                lLastProductID, _
                                sConvertedPrice, , _
                                sSystemUnit)
            ' The value left in sConvertedPrice by the call replaces the counted quantity, which
            ' is now expressed in sSystemUnit.
            rsCopy.Fields("BalanceCount").Value = sConvertedPrice

            ' The book quantity is always stored in HIDDENSystemUnit, so it is converted from that
            ' unit rather than from the inventory unit.
            ProductUnit.gbConvertUnitToUnit(oClientInfo, IIf(IsDBNull(rsCopy.Fields("HIDDENBalanceSystem").Value), 0D, rsCopy.Fields("HIDDENBalanceSystem").cValue), _
                                rsCopy.Fields("HIDDENSystemUnit").sValue, _
                                lLastProductID, _
                                sConvertedPrice, , _
                                sSystemUnit)
            rsCopy.Fields("HIDDENBalanceSystem").Value = sConvertedPrice
            If bShowBalanceSystem Then
                rsCopy.Fields("BalanceSystem").Value = rsCopy.Fields("HIDDENBalanceSystem").Value
            End If

            ' The warehouse is tracked on every row, separately from the product IDs, so the same
            ' product appearing in the next warehouse starts a new run.
            lLastRptGroupValue = rsCopy.Fields("RptGroupValue").lValue

            rsCopy.Fields("Unit").Value = sSystemUnit

            rsCopy.MoveNext()
        End While

        Return rsCopy
    End Function

    Private Function goGetRptFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As wfIRptInterface.clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptFooter
        Return Nothing
    End Function

    Private Function goGetRptGroupFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As wfIRptInterface.clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptGroupFooter
        Return Nothing
    End Function

    ''' <summary>
    ''' The FROM clause must mirror grsGetRptBody's joins, because the variant and serial joins
    ''' multiply the row count being paged.
    ''' </summary>
    Private Function glGetRptPageCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements wfIRptInterface.IRptInterface.glGetRptPageCount
        Dim lCount As Integer
        Dim bIsSerial As Boolean
        Dim lPageSize As Integer
        Dim lResult As Integer
        Dim sFromClause As String
        Dim sCriteriaClause As String
        Dim sJoinClause As String = ""
        Dim sVariantClause As String = ""

        sCriteriaClause = msGetClause(oClientInfo, sParams)

        If gsGetXMLText(sParams, "cboOrder") = "tdAddresses.Matchcode" Then
            sJoinClause = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " & _
                " LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
        End If

        If gsGetXMLText(sParams, "chkShowVariants") = "-1" Or gsGetXMLText(sParams, "chkShowSerials") = "-1" Then

            sVariantClause = sVariantClause & " left JOIN tdInventoryPosVariant " & _
                                    " left JOIN tdProductVariants " & _
                                        " ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID "

            If gsGetXMLText(sParams, "chkShowSerials") = "-1" Then
                bIsSerial = True

                sVariantClause = sVariantClause & " LEFT JOIN tdInventoryPosSerialNumbers LEFT JOIN tdSerialNumbers " & _
                         " ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " & _
                        " ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID " & _
                        " AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID " & _
                        " AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID"
            End If
            sVariantClause = sVariantClause & " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID "

            If bIsSerial Then
                sVariantClause = sVariantClause & " AND (tdInventoryPos.ProductID = tdSerialNumbers.ProductID or tdSerialNumbers.ProductID is null)"
            End If

        End If

        '--- FROM Klausel zusammenstellen
        sFromClause = "tdInventoryPos " & sVariantClause & " INNER JOIN tdWarehouses " & _
        " ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " & _
                " INNER JOIN tdProducts " & _
                    " LEFT OUTER JOIN tdProductGroups ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " & sJoinClause & _
                " ON tdInventoryPos.ProductID = tdProducts.ProductID " & _
                " LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID"

        '--- Datensatzanzahl bestimmen
        lCount = glGetDBCount(oClientInfo, sFromClause, sCriteriaClause, , wfEnumDataSources.wfDatasource)

        '--- Anzahl Seiten bestimmen
        If lCount > 0 Then
            lPageSize = glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.LIST_SIZE)
            ' This is ceiling division. For example, 101 rows at page size 50 gives 100 \ 50 + 1 =
            ' 3 pages, and exactly 100 rows gives 2. Zero rows skips the calculation and returns
            ' 0.
            lResult = (lCount - 1) \ lPageSize + 1
        End If

        Return lResult
    End Function

    '--- Sortierspalten prüfen
    Private Function msGetOrderColumns(ByVal sOrder As String) As String
        ' The sort text is spliced into SQL as-is, so any character other than letters, digits,
        ' underscore, period, comma or space rejects it entirely. The report then falls back to
        ' ordering by warehouse only.
        For Each c As Char In sOrder
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c OrElse c = ","c OrElse c = " "c) Then Return ""
        Next
        Return sOrder
    End Function

    '--- Kriterienklausel erstellen
    Private Function msGetClause(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String
        Dim sClause As String = ""

        Dim sProductGroup, sProductGroupTree As String
        sProductGroup = ""
        sProductGroupTree = ""

        '--- Lager
        Dim sMatchClause As String
        ' Each entry pairs an XML parameter name with a condition template whose $1 takes that
        ' parameter's value. Entries are separated by semicolons, giving an inclusive from/to
        ' range on warehouse description.
        sMatchClause = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc>='$1';txtWarehouseToExt:tdWarehouses.WarehouseDesc<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sMatchClause, sParams))

        '--- Matchcodes: Artikel
        sMatchClause = "txtProductFromExt:tdProducts.ProductNumber>='$1';" & _
                       "txtProductToExt:tdProducts.ProductNumber<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sMatchClause, sParams))

        '--- Inventur selektieren
        sMatchClause = "txtInventory:tdInventoryPos.InventoryID=$1"
        ' The inventory ID is inserted without quotes, as a numeric comparison.
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sMatchClause, sParams))

        sProductGroup = gsGetXMLText(sParams, "cboProductGroup")
        If sProductGroup <> "" Then
            ' Any non-empty chkSubProductGroups value switches to subtree matching; only an empty
            ' value gives an exact group match.
            If gsGetXMLText(sParams, "chkSubProductGroups") = "" Then
                sClause = gsClauseAnd(sClause, "tdProducts.ProductGroup='" & Replace(sProductGroup, "'", "''", True) & "'")
            Else
                ' Single quotes are doubled before the group name is embedded in a string literal.
                sProductGroupTree = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & Replace(sProductGroup, "'", "''", True) & "'")
                If sProductGroupTree <> "" Then
                    ' Subgroups are found by prefix: every group whose ProductGroupTree starts
                    ' with the selected group's tree value is included, the selected group itself
                    ' among them.
                    sClause = gsClauseAnd(sClause, "tdProducts.ProductGroup IN " & _
                        "(SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & Replace(sProductGroupTree, "'", "''", True) & _
                        "%')")
                Else
                    ' If the group has no tree value or is not found, the filter falls back to an
                    ' exact group match.
                    sClause = gsClauseAnd(sClause, "tdProducts.ProductGroup='" & Replace(sProductGroup, "'", "''", True) & "'")
                End If
            End If
        End If

        Return sClause
    End Function
End Class
