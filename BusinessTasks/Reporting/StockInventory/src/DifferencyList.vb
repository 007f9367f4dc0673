Option Strict Off
Option Explicit On

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Reporting
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Base

''' <summary>
''' Implements IRptInterface for a stock-count difference report. Every member reads its options
''' from the same sParams XML, and the body and the page count build the variant and serial joins
''' the same way, so the count covers the extra rows those joins add.
''' </summary>
Public Class DifferencyList
	Implements IRptInterface
	
	Private Function IRptInterface_gsGetRptCaption(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption
		
		IRptInterface_gsGetRptCaption = gsTranslate(oClientInfo, "Inventurdifferenzen")
		
	End Function
	
	
	Private Function IRptInterface_gsGetRptInfoString(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal nInfoString As wfIRptInterface.PublicEnums.wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
		
		Dim sWarehouse As String
		
		' Every info string other than the footer comes back empty.
		IRptInterface_gsGetRptInfoString = ""
		
		Select Case nInfoString
			Case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptFooter
				' RptGroupValue holds the current group's warehouse ID, because the body returns
				' tdInventoryPos.WarehouseID under that alias; the footer text names that
				' warehouse.
				sWarehouse = gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" & gsStr2Sql(gsGetXMLText(sParams, "RptGroupValue", "")), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault)
			    ' Checkboxes arrive as "-1" when ticked; only then is the $PageBreak$ marker
			    ' appended after the warehouse label.
			    IRptInterface_gsGetRptInfoString = "$EntityWarehouses$" & gsTranslate(oClientInfo, "Lager") & ": " & sWarehouse & IIf(gsGetXMLText(sParams, "chkNewWarehousePage", "") = "-1", "$PageBreak$", "")
		End Select
		
	End Function
	
	
	Private Function IRptInterface_goGetRptHeader(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
		
		Dim oHeader As New clsRptHeader
		
		' Items appear in the order of the body's visible columns. The optional Buchbestand item
		' uses the same chkShowBalanceSystem test the body uses to add its BalanceSystem column,
		' so header and columns stay in step.
		oHeader.gAddItem("80", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0)
		oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0)
		If gsGetXMLText(sParams, "chkShowBalanceSystem", "") = "-1" Then oHeader.gAddItem("60", "Buchbestand", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0)
		oHeader.gAddItem("60", "Istbestand", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0)
		oHeader.gAddItem("60", "Differenz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0)
		oHeader.gAddItem("50", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0)
		
		Call oHeader.gbTranslateDescriptions(oClientInfo, "", "*")
		
		IRptInterface_goGetRptHeader = oHeader
		
	End Function
	
	''' <summary>
	''' Loads one page of rows, then walks them in sort order. It blanks repeated product data,
	''' applies variant or serial quantities, converts both quantities into the chosen unit and
	''' fills Difference.
	''' </summary>
	Private Function IRptInterface_grsGetRptBody(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Recordset Implements IRptInterface.grsGetRptBody
		
		Dim sFrom As String
		Dim sWhere As String
		Dim sOrder As String
		Dim rs, rsData As Recordset
		Dim lAktProductID As Integer
		Dim lActFixVariantID As Integer
		Dim lRptGroupValue As Integer
		Dim lPageSize As Integer
           Dim sSelect As String
           Dim sLeftOuterJoinSupplier As String = ""
           Dim sLeftOuterJoinVnt As String = ""
           Dim sAddOrder As String = ""
           Dim sJoinSerial As String = ""
		Dim bVnts As Boolean
		Dim bSerials As Boolean
           Dim bBalanceSystem As Boolean
           Dim dNewValue As Decimal
		
		sSelect = ""
           sWhere = ""
           sLeftOuterJoinSupplier = ""
           sLeftOuterJoinVnt = ""
           sFrom = ""
           sAddOrder = ""
           sJoinSerial = ""
		
           If gsGetXMLText(sParams, "chkShowBalanceSystem", "") = "-1" Then
               sSelect = sSelect & " tdInventoryPos.BalanceSystem,"
               bBalanceSystem = True
           End If
		
		' The supplier and address tables are joined only when sorting by supplier matchcode,
		' since no selected column needs them.
		If gsGetXMLText(sParams, "cboOrder", "") = "tdAddresses.Matchcode" Then
               sLeftOuterJoinSupplier = " LEFT OUTER JOIN tdSuppliers ON tdProducts.MainSupplier = tdSuppliers.SupplierID " & " LEFT OUTER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID "
		End If
		
		' Serial numbers hang off variant positions, so ticking chkShowSerials alone also switches
		' on the variant joins.
		If gsGetXMLText(sParams, "chkShowVariants", "") = "-1" Or gsGetXMLText(sParams, "chkShowSerials", "") = "-1" Then
			bVnts = True
               sSelect = sSelect & " tdProductVariants.VariantDesc AS HIDDENVariant, " & " tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceVNT, " & " tdInventoryPosVariant.BalanceCount AS HIDDENBCountVNT, "
               sLeftOuterJoinVnt = sLeftOuterJoinVnt & " left JOIN tdInventoryPosVariant " & " left JOIN tdProductVariants " & " ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID "
			If gsGetXMLText(sParams, "chkShowSerials", "") = "-1" Then
				bSerials = True
                   sSelect = sSelect & " tdSerialNumbers.SerialNumber AS HIDDENSerial, " & " tdInventoryPosSerialNumbers.BalanceSystem AS HIDDENBalanceSerial, " & " tdInventoryPosSerialNumbers.BalanceCount AS HIDDENBCountSerial, "
				' Two ON clauses follow in reverse order. The first binds tdSerialNumbers to
				' tdInventoryPosSerialNumbers by IdentGroup; the second binds the serial positions
				' to the variant position and its variant.
				sLeftOuterJoinVnt = sLeftOuterJoinVnt & " LEFT JOIN tdInventoryPosSerialNumbers " & "LEFT JOIN tdSerialNumbers " & " ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " & " ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID " & " AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID " & " AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID"
                   sAddOrder = ",HIDDENSerial"
			End If
               sLeftOuterJoinVnt = sLeftOuterJoinVnt & " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID "
			' Serial rows must belong to the position's product, or have no serial record at all,
			' so the outer join still keeps positions without serials.
			If bSerials Then sLeftOuterJoinVnt = sLeftOuterJoinVnt & " AND (tdInventoryPos.ProductID = tdSerialNumbers.ProductID or tdSerialNumbers.ProductID is null)"
		End If
		
		Dim bOnlyDifferencies As Boolean
           bOnlyDifferencies = gbCBool(gsGetXMLText(sParams, "chkShowOnlyDifferences", ""))
		
		' PageSize holen
		lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPgPrintreport)
		
           ' Difference and Unit start as typed placeholders that the loop fills. HIDDENDifference
           ' is computed here from unconverted quantities, while the loop recomputes Difference
           ' after unit conversion.
           sSelect = "tdInventoryPos.WarehouseID AS RptGroupValue, " & " tdProducts.ProductID AS EntityProducts, " & " tdProducts.ProductNumber, " & " CAST(tdProducts.Matchcode AS VARCHAR(255)) + CASE FixVariantID when 0 then '' else ' : ' + ISNULL(FixVariants.VariantDesc,'') end  AS Matchcode," & sSelect & " tdInventoryPos.BalanceCount, " & " CAST(0 AS MONEY) AS Difference, " & " CAST('' AS VARCHAR(50)) AS Unit, " & " ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit) AS HIDDENInventoryUnit, " & " tdInventoryPos.Unit AS HIDDENSystemUnit," & " FixVariantID AS HIDDENFixVariantID, " & " tdInventoryPos.BalanceSystem as HIDDENBalanceSystem, " & " tdProductGroups.ProductGroupName as HIDDENProductGroupName," & " WarehouseDesc as HIDDENWarehouseDesc," & " ISNULL(tdInventoryPos.BalanceCount,0) - tdInventoryPos.BalanceSystem as HIDDENDifference, " & " ISNULL(FixVariants.VariantDesc,'') as HIDDENVariantDesc"
		
           ' tdProducts is also a nested join: tdProductGroups, and optionally the supplier joins,
           ' sit inside it before its closing ON on tdInventoryPos.ProductID.
           sFrom = "tdInventoryPos " & sLeftOuterJoinVnt & " INNER JOIN tdWarehouses " & " ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " & " INNER JOIN tdProducts " & " LEFT OUTER JOIN tdProductGroups" & " ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " & sLeftOuterJoinSupplier & " ON tdInventoryPos.ProductID = tdProducts.ProductID " & " LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID"
		
           ' The body and the page count share msGetClause, so both see the same rows.
           sWhere = msGetClause(oClientInfo, sParams)
		
		' Sortierung aufbauen
           ' cboOrder goes into ORDER BY as text: only letters, digits, underscore, dot, comma and space pass.
           sOrder = CountingList.msGetOrderField(sParams)
           ' RptGroupValue always sorts first, which keeps each warehouse's rows adjacent. The
           ' product collapsing below relies on this because it compares each row only with the
           ' previous one.
           sOrder = " RptGroupValue" & IIf(sOrder <> "", ", " & sOrder, "")
           ' With serials shown, rows of one position are further ordered by serial number.
           sOrder = sOrder & sAddOrder
		If Not bVnts Then sOrder = Replace(sOrder, ",tdProductVariants.VariantDesc", "", True)
		
		' Recordset holen
           rsData = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, sFrom, sWhere, "", sOrder, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault)
		
		' Struktur kopieren
		rs = grsCopyRecordset(rsData)
	
		Dim sUnitType As String
		
           ' Three values carry over from the previous row: lAktProductID, lActFixVariantID and
           ' lRptGroupValue. All start at 0, so the first row normally takes the Else branch.
           Do While Not rs.EOF
			' Einheit ermitteln
               sUnitType = IIf(Not IsDBNull(rs.Fields("HIDDEN" & gsGetXMLText(sParams, "cboUnitType", "")).Value), rs.Fields("HIDDEN" & gsGetXMLText(sParams, "cboUnitType", "")).sValue, "")
			
			' Wenn Produkt unverändert, nur einmal anzeigen
               If (rs.Fields("EntityProducts").lValue = lAktProductID And lActFixVariantID = rs.Fields("HIDDENFixVariantID").lValue And lRptGroupValue = rs.Fields("RptGroupValue").lValue) Then
                   rs.Fields("EntityProducts").Value = 0
                   rs.Fields("ProductNumber").Value = ""
				If bVnts Then
					rs.Fields("Matchcode").Value = rs.Fields("HIDDENVariantDesc").sValue
				Else
                       rs.Fields("Matchcode").Value = ""
				End If
               Else
                   If (lRptGroupValue = rs.Fields("RptGroupValue").lValue) Then
                       If (rs.Fields("EntityProducts").lValue = lAktProductID And lActFixVariantID = rs.Fields("HIDDENFixVariantID").lValue) Then
                           rs.Fields("EntityProducts").Value = 0
                           rs.Fields("ProductNumber").Value = ""
                           rs.Fields("Matchcode").Value = rs.Fields("HIDDENVariantDesc").sValue
                       End If
                   End If
                   ' These are updated only when the product changes. In the other branch the row
                   ' already matches them, so lAktProductID always equals the current row's
                   ' product for the conversions below.
                   lAktProductID = rs.Fields("EntityProducts").lValue
                   lActFixVariantID = rs.Fields("HIDDENFixVariantID").lValue
			End If
			' Variant quantities override the position totals for rows that actually joined a
			' variant.
			If bVnts Then
                   If Not IsDBNull(rs.Fields("HIDDENVariant").Value) Then
                       rs.Fields("BalanceCount").Value = rs.Fields("HIDDENBCountVNT").Value
                       rs.Fields("HIDDENBalanceSystem").Value = rs.Fields("HIDDENBalanceVNT").Value
                       If bBalanceSystem Then rs.Fields("BalanceSystem").Value = rs.Fields("HIDDENBalanceVNT").Value
                       ' For example, Matchcode "Blue" with variant "Large" becomes "Blue -
                       ' Variante: Large". An emptied Matchcode gets no " - " separator.
                       rs.Fields("Matchcode").Value = rs.Fields("Matchcode").sValue & IIf(rs.Fields("Matchcode").sValue <> "", " - ", "") & gsTranslate(oClientInfo, "Variante") & ": " & rs.Fields("HIDDENVariant").sValue
                   End If
                   ' Serial values run after the variant values and overwrite them, so a serial
                   ' row shows its own counts. Its label is appended after the variant label.
                   If bSerials Then
                       If Not IsDBNull(rs.Fields("HIDDENSerial").Value) Then
                           rs.Fields("BalanceCount").Value = rs.Fields("HIDDENBCountSerial").Value
                           rs.Fields("HIDDENBalanceSystem").Value = rs.Fields("HIDDENBalanceSerial").Value
                           If bBalanceSystem Then rs.Fields("BalanceSystem").Value = rs.Fields("HIDDENBalanceSerial").Value
                           rs.Fields("Matchcode").Value = rs.Fields("Matchcode").sValue & IIf(rs.Fields("Matchcode").sValue <> "", " - ", "") & gsTranslate(oClientInfo, "Seriennummer") & ": " & rs.Fields("HIDDENSerial").sValue
                       End If
                   End If
			End If
			
			'Einheit umrechnen
			Call ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, IIf(IsDBNull(rs.Fields("BalanceCount").Value), 0D, rs.Fields("BalanceCount").cValue), IIf(Not IsDBNull(rs.Fields("HIDDENInventoryUnit").Value), rs.Fields("HIDDENInventoryUnit").sValue, sUnitType), lAktProductID, dNewValue, "", sUnitType)
			rs.Fields("BalanceCount").Value = dNewValue
			
               ' Converts the system balance from the position's own unit into the same target
               ' unit, so both sides of the difference share one unit.
               Call ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, IIf(IsDBNull(rs.Fields("HIDDENBalanceSystem").Value), 0D, rs.Fields("HIDDENBalanceSystem").cValue), rs.Fields("HIDDENSystemUnit").sValue, lAktProductID, dNewValue, "", sUnitType)
               rs.Fields("HIDDENBalanceSystem").Value = dNewValue
			
               ' For example, a counted 10 against a system 12 gives -2, and a counted 14 gives
               ' +2.
               rs.Fields("Difference").Value = rs.Fields("BalanceCount").cValue - rs.Fields("HIDDENBalanceSystem").cValue
			
			' Overwrites the raw BalanceSystem value set by the query or by the variant and serial
			' code with the converted one.
			If bBalanceSystem Then rs.Fields("BalanceSystem").Value = rs.Fields("HIDDENBalanceSystem").Value
			
			' Gruppierungswert wechselt?
			lRptGroupValue = rs.Fields("RptGroupValue").lValue
			
			rs.Fields("Unit").Value = sUnitType
			
			rs.MoveNext()
		Loop 
		
		IRptInterface_grsGetRptBody = rs
	
	End Function
	
	
	Private Function IRptInterface_goGetRptFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter
		
		IRptInterface_goGetRptFooter = Nothing
		
	End Function
	
	
	Private Function IRptInterface_goGetRptGroupFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter
		
		IRptInterface_goGetRptGroupFooter = Nothing
		
	End Function
	
	
	''' <summary>
	''' Counts the rows the body query would return and turns them into a page count, using the same
	''' page size the body pages with.
	''' </summary>
	Private Function IRptInterface_glGetRptPageCount(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount
		
		Dim lRet As Integer
		Dim lCount, lPageSize As Integer
		Dim sWhere As String
		Dim sSelect As String
		Dim sFrom As String
           Dim sLeftOuterJoinSupplier As String = ""
           Dim sLeftOuterJoinVnt As String
           Dim sJoinSerial As String
           Dim bVnts As Boolean
		Dim bSerials As Boolean
           sLeftOuterJoinVnt = ""
           sSelect = ""
		
		' Where
		sWhere = msGetClause(oClientInfo, sParams)
		
		If gsGetXMLText(sParams, "chkShowSerials", "") = "-1" Then
               sJoinSerial = " LEFT JOIN tdInventoryPosSerialNumbers " & " ON tdInventoryPos.PosID = tdInventoryPosSerialNumbers.PosID " & " AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID "
		End If
		
		' Mirrors the variant and serial joins of the body so that the extra rows they produce are
		' counted too.
		If gsGetXMLText(sParams, "chkShowVariants", "") = "-1" Or gsGetXMLText(sParams, "chkShowSerials", "") = "-1" Then
			bVnts = True
               sSelect = sSelect & " tdProductVariants.VariantDesc AS HIDDENVariant, " & " tdInventoryPosVariant.BalanceSystem AS HIDDENBalanceVNT, " & " tdInventoryPosVariant.BalanceCount AS HIDDENBCountVNT, "
               sLeftOuterJoinVnt = sLeftOuterJoinVnt & " left JOIN tdInventoryPosVariant " & " left JOIN tdProductVariants " & " ON tdProductVariants.VariantID = tdInventoryPosVariant.VariantID "
			If gsGetXMLText(sParams, "chkShowSerials", "") = "-1" Then
				bSerials = True
                   sSelect = sSelect & " tdSerialNumbers.SerialNumber AS HIDDENSerial, " & " tdInventoryPosSerialNumbers.BalanceSystem AS HIDDENBalanceSerial, " & " tdInventoryPosSerialNumbers.BalanceCount AS HIDDENBCountSerial, "
				sLeftOuterJoinVnt = sLeftOuterJoinVnt & " LEFT JOIN tdInventoryPosSerialNumbers " & "LEFT JOIN tdSerialNumbers " & " ON tdInventoryPosSerialNumbers.IdentGroup = tdSerialNumbers.IdentGroup " & " ON tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID " & " AND tdInventoryPosVariant.PosVariantID=tdInventoryPosSerialNumbers.PosVariantID " & " AND tdSerialNumbers.VariantID=tdInventoryPosVariant.VariantID"
			End If
               sLeftOuterJoinVnt = sLeftOuterJoinVnt & " ON tdInventoryPos.PosID = tdInventoryPosVariant.PosID "
			If bSerials Then sLeftOuterJoinVnt = sLeftOuterJoinVnt & " AND (tdInventoryPos.ProductID = tdSerialNumbers.ProductID or tdSerialNumbers.ProductID is null)"
		End If
		
           ' sLeftOuterJoinSupplier stays empty here, because the supplier join only serves
           ' sorting and the count needs no ORDER BY.
           sFrom = "tdInventoryPos " & sLeftOuterJoinVnt & " INNER JOIN tdWarehouses " & " ON tdInventoryPos.WarehouseID = tdWarehouses.WarehouseID " & " INNER JOIN tdProducts " & " LEFT OUTER JOIN tdProductGroups" & " ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName " & sLeftOuterJoinSupplier & " ON tdInventoryPos.ProductID = tdProducts.ProductID " & " LEFT JOIN tdProductVariants as FixVariants ON FixVariants.VariantID = tdInventoryPos.FixVariantID"
		
		' Count feststellen
		lCount = glGetDBCount(oClientInfo, sFrom, sWhere, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault)
		
		If lCount > 0 Then
			' Now count the pages
			lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPgPrintreport)
			' Ceiling division. For example, 45 rows at 20 per page gives 44 \ 20 + 1 = 3 pages,
			' and 40 rows gives 39 \ 20 + 1 = 2. With no rows, lRet keeps its default 0.
			lRet = (lCount - 1) \ lPageSize + 1
		End If
		
		' Return value
		IRptInterface_glGetRptPageCount = lRet
		
	End Function
	
	' -- PRIVATE FUNCTIONS ----------------------------------------------------------------------------
	
	Private Function msGetClause(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String
	
			' Builds the WHERE clause shared by the body and the page count; each filter is ANDed
			' onto the clause built so far.
			Dim sWhere As String
			Dim sData As String
			Dim sValue As String
			Dim sProducts As String
			Dim bOnlyDifferencies As Boolean
' -- FILTERDEFINITION -----------------------------------------------------------------------------
			
			sWhere = ""
           sProducts = ""
           sValue = ""
           sData = ""
			
           bOnlyDifferencies = gbCBool(gsGetXMLText(sParams, "chkShowOnlyDifferences", ""))
			
			' Ranges
			sData = "txtWarehouseFromExt:tdWarehouses.WarehouseDesc>='$1';" & "txtWarehouseToExt:tdWarehouses.WarehouseDesc<='$1'"
			sWhere = gsClauseAnd(sWhere, gsBuildClauseFromXML(sData, sParams))
			
			sData = "txtProductFromExt:tdProducts.ProductNumber>='$1';" & "txtProductToExt:tdProducts.ProductNumber<='$1'"
			sWhere = gsClauseAnd(sWhere, gsBuildClauseFromXML(sData, sParams))
			
			sData = "txtInventory:tdInventoryPos.InventoryID=$1"
			sWhere = gsClauseAnd(sWhere, gsBuildClauseFromXML(sData, sParams))
			
           sValue = gsGetXMLText(sParams, "cboProductGroup", "")
			If sValue <> "" Then
				' An empty chkSubProductGroups restricts the report to exactly the chosen group.
				If gsGetXMLText(sParams, "chkSubProductGroups", "") = "" Then
					sWhere = gsClauseAnd(sWhere, "tdProducts.ProductGroup=" & gsStr2Sql(sValue))
				Else
					' The group's ProductGroupTree value is looked up so that subgroups can be
					' matched by prefix.
					sProducts = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" & gsStr2Sql(sValue), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault)
					
					' An empty tree would produce LIKE '%' and match every group, so the filter
					' falls back to the exact group.
					If sProducts <> "" Then
						' Groups whose tree value starts with the chosen group's tree are
						' included. For example, a tree T matches T itself and every value that
						' begins with T.
						sWhere = gsClauseAnd(sWhere, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " & gsStr2Sql(sProducts & "%") & ")")
					Else
						sWhere = gsClauseAnd(sWhere, "tdProducts.ProductGroup=" & gsStr2Sql(sValue))
					End If
				End If
			End If
			
			' Only Differencies Requested?
			' Both quantities are compared in base units, as the rows convert them.
			If bOnlyDifferencies Then sWhere = gsClauseAnd(sWhere, "tdInventoryPos.BalanceSystem * ISNULL((SELECT UnitConversion FROM tdProductUnits WHERE tdProductUnits.ProductID = tdInventoryPos.ProductID AND tdProductUnits.Unit = tdInventoryPos.Unit), 1)" & _
				" <> tdInventoryPos.BalanceCount * ISNULL((SELECT UnitConversion FROM tdProductUnits WHERE tdProductUnits.ProductID = tdInventoryPos.ProductID AND tdProductUnits.Unit = ISNULL(tdInventoryPos.InventoryUnit, tdInventoryPos.Unit)), 1)")
			
			msGetClause = sWhere
			
		End Function
End Class
