' Saves supplier purchase data for products from XML posted by grid and dialog screens. The data
' goes into tdProductSuppliers, or tdSupplierProjectProducts for supplier projects, plus their
' quantity-price and quantity-discount step tables. The three grid methods walk a fixed set of ten
' rows and compare each row's original and current key to choose delete-and-insert, update or
' nothing. They also read an optional nested DlgParams block for detail columns and up to eight
' price and eight discount steps. The single-record method does the same for one supplier-product
' pair, building its column lists from a table definition file. Each method opens a transaction
' only after its input checks pass, then commits or rolls back itself and logs and rethrows any
' exception.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml

''' <summary>
''' Holds only shared functions and no fields, so calls share no state except the transaction on
''' oClientInfo.oDataConn that each function begins and ends on its own.
''' </summary>
Public Class ProductSuppliersT


	''' <summary>
	''' Saves the supplier grid of one product: each row R0 to R9 names a supplier by
	''' txtSupplierID_Rn and the supplier it held when loaded by txtSupplierIDOrig_Rn. Returns the
	''' commit result, or the default False when the product ID is zero, the XML does not parse, or
	''' the before or after event refuses the change; exceptions are logged, rolled back and
	''' rethrown.
	''' </summary>
	Public Shared Function gbUpdateProductSuppliers(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sXmlValues As String) As Boolean
		'************************************************************************
		'Description:	Updates Product Suppliers
		'				Table:	tdProductSuppliers
		'************************************************************************
		'f?r jede Zeile des Grids eine Zeile in der REL-Tabelle updaten
		Dim oXmlDoc As XmlDocument
		Dim lMaxRowCount As Int32
		Dim lMaxVariatCount As Int32
		Dim lCount As Int32
		Dim lVariantCount As Int32

		Dim lSupplierID As Integer
		Dim lSupplierIDOrig As Integer

		Dim oXmlRoot As XmlNode
		Dim oXmlField As XmlNode
		Dim oXmlValue As XmlNode
		Dim oXmlNodeSupplierValues As XmlNode
		Dim sWhere As String
		Dim sFieldNames As String
		Dim sFieldValues As String
		Dim sInsert As String
		Dim oDynObj As DynamicObject
		Try
			' A zero product ID leaves the function before any parsing or transaction, so the
			' caller gets the default False and nothing is written.
			If lProductID = 0 Then Exit Function
			' Rows are addressed by suffix, so only R0 through R9 are ever looked at; a posting
			' with more rows has the extra ones ignored, and absent rows simply yield no nodes.
			lMaxRowCount = 10
			' Up to eight quantity steps, R0 to R7, are read for prices and, separately, for
			' discounts inside each row's detail block.
			lMaxVariatCount = 8

			oXmlDoc = New XmlDocument

			' Parsing happens before the transaction begins, so a malformed document is only
			' logged and reported as False without touching the database.
			If oXmlDoc.loadXML(sXmlValues) = False Then
				oClientInfo.LogSysEvent("ProductSuppliersT: error parsing Values: " & oXmlDoc.parseError.reason)
				Exit Function
			End If


			' Every delete, insert and update below runs inside this one transaction, so an
			' exception or a vetoing event undoes the whole grid, not just the failing row.
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

			' Listeners registered for ProductSuppliers/Update receive the product ID and the
			' parsed document through this property bag.
			oDynObj = New DynamicObject
			oDynObj.set_Prop("ProductID", lProductID)
			oDynObj.set_Prop("Values", oXmlDoc)
			'BeforeEvent aufrufen
			If SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ProductSuppliers", "Update", "", oDynObj) = False Then
				' A False from the before event aborts the save before any row is read: the
				' transaction opened above is rolled back and False is returned.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
				gbUpdateProductSuppliers = False
				Exit Function
			End If

			' Row fields sit directly under the document element, each name ending in the _Rn
			' suffix of its grid row.
			oXmlRoot = oXmlDoc.documentElement
			'Root untergeordnete Felder (Header) und Werte holen

			For lCount = 0 To lMaxRowCount - 1
				'Felder/Werte f?r jede Zeile holen
				oXmlField = oXmlRoot.selectSingleNode("txtSupplierIDOrig_R" & lCount)
				' A missing node counts as zero, so a row absent from the XML has both IDs zero
				' and is skipped entirely.
				If oXmlField Is Nothing Then
					lSupplierIDOrig = 0
				Else
					' The node text is converted implicitly to Integer; non-numeric text throws,
					' which lands in the Catch and rolls back the whole save.
					lSupplierIDOrig = oXmlField.text
				End If
				oXmlField = oXmlRoot.selectSingleNode("txtSupplierID_R" & lCount)
				If oXmlField Is Nothing Then
					lSupplierID = 0
				Else
					lSupplierID = oXmlField.text
				End If
				' Compares current and loaded supplier to pick the action. Example: Orig 12 and ID
				' 15 deletes supplier 12's discounts, prices and link for this product, then
				' inserts supplier 15; Orig 0 and ID 15 only inserts; Orig 12 and ID 0 only
				' deletes; equal nonzero IDs update in place; both zero does nothing.
				If lSupplierID <> lSupplierIDOrig Then
					If lSupplierIDOrig <> 0 Then
						'Bestehende Variante ersetzen
						DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierDiscounts", "SupplierID=" & lSupplierIDOrig & " AND ProductID=" & lProductID)
						' Price and discount rows for the old supplier go before its
						' tdProductSuppliers row, and with no VariantID filter, so the rows of
						' every variant for that pair are removed.
						DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierPrices", "SupplierID=" & lSupplierIDOrig & " AND ProductID=" & lProductID)
						DataMethods2.glDBDelete(oClientInfo, "tdProductSuppliers", "SupplierID=" & lSupplierIDOrig & " AND ProductID=" & lProductID)
					End If
					' A cleared row, with ID zero, stops after the deletes; only a nonzero new
					' supplier gets an insert.
					If lSupplierID <> 0 Then
						'Insert
						sFieldNames = "SupplierID,ProductID"
						' sFieldNames and sFieldValues grow in step, one column name and one SQL
						' literal per present field, so both must be extended together when a
						' column is added.
						sFieldValues = lSupplierID & "," & lProductID
						oXmlField = oXmlRoot.selectSingleNode("txtProductPurchaseNumber_R" & lCount)
						' Optional text columns are added only when their node exists, so absent
						' ones are left to the table's default; gsStr2Sql turns the text into the
						' SQL literal.
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",ProductPurchaseNumber"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPurchaseUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",PurchaseUnit"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						Else
							' PurchaseUnit is always written: without a grid value it takes the
							' product's BaseUnit read from tdProducts.
							sFieldNames &= ",PurchaseUnit"
							sFieldValues &= "," & DataTools.gsStr2Sql(DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault))
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPriceDate_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",PriceDate"
							' gsDate2Sql turns the grid text into the SQL date literal stored in
							' PriceDate.
							sFieldValues &= "," & DataTools.gsDate2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("cboCurrUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",CurrUnit"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPrice_R" & lCount)
						If Not oXmlField Is Nothing Then
							' Non-numeric price text drops the column instead of failing, so the
							' inserted row keeps the column's default.
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sFieldNames &= ",Price"
								' CDbl parses the text and DataTypeFunctions.Str renders the
								' number for the SQL statement.
								sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtDiscount_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sFieldNames &= ",Discount"
								sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						End If
						'DetailParameter
						oXmlNodeSupplierValues = oXmlRoot.selectSingleNode("txtXmlDetailValues_R" & lCount)
						' Detail fields come from a DlgParams element nested inside
						' txtXmlDetailValues_Rn; if either level is missing,
						' oXmlNodeSupplierValues ends up Nothing and the row takes the plain
						' insert in the Else branch.
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlNodeSupplierValues = oXmlNodeSupplierValues.selectSingleNode("DlgParams")
						End If
						' With a detail block the insert carries the detail columns and is
						' followed by the price and discount steps; without it no step rows are
						' written for this supplier.
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName1")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ProductPurchaseName1"
								sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName2")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ProductPurchaseName2"
								sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceUnit")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",PriceUnit"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProcurementTime")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",ProcurementTime"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtMinQuantity")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",MinQuantity"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("chkExternalProduction")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ExternalProduction"
								' The checkbox text goes through glCInt to become the integer
								' stored in ExternalProduction.
								sFieldValues &= "," & DataTypeFunctions.glCInt(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("cboPriceDecimals")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",PriceDecimals"
								sFieldValues &= "," & DataTypeFunctions.glCInt(oXmlField.text)
							End If

							' The link row is inserted before its steps, so the price and discount
							' rows are written for a pair that already exists in
							' tdProductSuppliers.
							sInsert = "INSERT INTO tdProductSuppliers(" & sFieldNames & ") VALUES (" & sFieldValues & ")"
							DataMethods2.glDBExecute(oClientInfo, sInsert)

							'PriceVariants ins tabPrices updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtPrice_R" & lVariantCount)
								' A step counts only when its quantity node and its value node
								' both exist and both are numeric; for example quantity 100 with
								' price 9.5 at R2 makes one row, while quantity 100 with
								' non-numeric price text makes none.
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										' Each inserted step draws a new PriceID from
										' RecordID.glGetNextRecordID; VariantID is not among the
										' columns this statement sets.
										sInsert = "INSERT INTO tdProductSupplierPrices(PriceID,SupplierID,ProductID,Quantity,Price) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
							'DiscountVariants ins tabDiscounts updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtDiscountQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtDiscount_R" & lVariantCount)
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										' Discount steps mirror the price steps, reading
										' txtDiscountQuantity_Rn and txtDiscount_Rn from the same
										' detail block and drawing their keys for
										' tdProductSupplierDiscounts.
										sInsert = "INSERT INTO tdProductSupplierDiscounts(DiscountID,SupplierID,ProductID,Quantity,Discount) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
						Else
							' Without a detail block only the grid-level columns gathered above
							' are inserted.
							sInsert = "INSERT INTO tdProductSuppliers(" & sFieldNames & ") VALUES (" & sFieldValues & ")"
							DataMethods2.glDBExecute(oClientInfo, sInsert)
						End If
					End If
				Else
					'update
					If lSupplierID <> 0 Then
						' In this path sInsert holds a SET list, not an INSERT statement; it is
						' reset for each row and always starts with ProductPurchaseNumber, so
						' every later piece begins with a comma.
						sInsert = ""
						' The supplier did not change, so the pair's existing row is targeted;
						' nothing here creates the row if it is missing.
						sWhere = "SupplierID=" & lSupplierID & " AND ProductID=" & lProductID
						oXmlField = oXmlRoot.selectSingleNode("txtProductPurchaseNumber_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= "ProductPurchaseNumber=" & DataTools.gsStr2Sql(oXmlField.text)
						Else
							' Unlike the insert path, an absent field is written explicitly: null
							' for texts and dates, 0 for numbers, so a field dropped from the grid
							' clears the stored value.
							sInsert &= "ProductPurchaseNumber=null"
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPriceDate_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= ",PriceDate=" & DataTools.gsDate2Sql(oXmlField.text)
						Else
							sInsert &= ",PriceDate=null"
						End If
						oXmlField = oXmlRoot.selectSingleNode("cboCurrUnit_R" & lCount)
						' CurrUnit has no fallback, so a missing currency node leaves the stored
						' currency unchanged.
						If Not oXmlField Is Nothing Then
							sInsert &= ",CurrUnit=" & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPrice_R" & lCount)
						If Not oXmlField Is Nothing Then
							' A present but non-numeric price adds nothing and keeps the stored
							' price; only a missing node resets it to 0.
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sInsert &= ",Price=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						Else
							sInsert &= ",Price=0"
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtDiscount_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sInsert &= ",Discount=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						Else
							sInsert &= ",Discount=0"
						End If
						'Supplier updaten
						oXmlField = oXmlRoot.selectSingleNode("txtPurchaseUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= ",PurchaseUnit=" & DataTools.gsStr2Sql(oXmlField.text)
						Else
							' As on insert, a missing purchase unit is refilled from the product's
							' BaseUnit on every update instead of keeping the stored one.
							sInsert &= ",PurchaseUnit=" & DataTools.gsStr2Sql(DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault))
						End If
						oXmlNodeSupplierValues = oXmlRoot.selectSingleNode("txtXmlDetailValues_R" & lCount)
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlNodeSupplierValues = oXmlNodeSupplierValues.selectSingleNode("DlgParams")
						End If
						' Detail columns and steps are rewritten only when a detail block was
						' posted; otherwise the Else branch updates just the grid columns and
						' leaves the steps alone.
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName1")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ProductPurchaseName1=" & DataTools.gsStr2Sql(oXmlField.text)
							Else
								sInsert &= ",ProductPurchaseName1=null"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName2")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ProductPurchaseName2=" & DataTools.gsStr2Sql(oXmlField.text)
							Else
								sInsert &= ",ProductPurchaseName2=null"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceUnit")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",PriceUnit=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",PriceUnit=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProcurementTime")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",ProcurementTime=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",ProcurementTime=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtMinQuantity")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",MinQuantity=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",MinQuantity=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("chkExternalProduction")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ExternalProduction=" & DataTypeFunctions.glCInt(oXmlField.text)
							Else
								sInsert &= ",ExternalProduction=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("cboPriceDecimals")
							If Not oXmlField Is Nothing Then
								sInsert &= ",PriceDecimals=" & DataTypeFunctions.glCInt(oXmlField.text)
							Else
								' Missing decimals reset to 2, the only non-zero default in this
								' SET list.
								sInsert &= ",PriceDecimals=2"
							End If

							' Writes the collected SET list to the pair's row before its steps are
							' replaced.
							If sInsert <> "" Then DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", sInsert, sWhere)
							'Alle Preise f?r SupplierID/Product/Variante 0 l?schen
							DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierPrices", sWhere & " AND VariantID=0")

							'PriceVariants ins tabPrices updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceQuantity_R" & lVariantCount)
								' Steps are rebuilt after the delete above, which removed only
								' VariantID 0 rows, so rows with other VariantID values for this
								' pair stay beside the new ones.
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtPrice_R" & lVariantCount)
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdProductSupplierPrices(PriceID,SupplierID,ProductID,Quantity,Price) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount

							'Alle Discounts f?r SupplierID/Product/Variante 0 l?schen
							DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierDiscounts", sWhere & " AND VariantID=0")
							'DiscountVariants ins tabDiscounts updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtDiscountQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtDiscount_R" & lVariantCount)
								' Discounts follow the same pattern as prices: VariantID 0 rows
								' were deleted just above, then each complete numeric step is
								' inserted with a fresh DiscountID.
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdProductSupplierDiscounts(DiscountID,SupplierID,ProductID,Quantity,Discount) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
						Else
							' Without a detail block only the grid columns are updated; existing
							' step rows are neither deleted nor rewritten.
							If sInsert <> "" Then DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", sInsert, sWhere)
						End If
					End If
				End If
			Next lCount

			' A new property bag is built for the after event, carrying the same product ID and
			' document as the before event.
			oDynObj = New DynamicObject
			oDynObj.set_Prop("ProductID", lProductID)
			oDynObj.set_Prop("Values", oXmlDoc)
			'AfterEvent aufrufen
			If SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductSuppliers", "Update", "", oDynObj) = False Then
				' A refusal from the after event still undoes every row written in the loop,
				' because the commit below has not yet run.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
				gbUpdateProductSuppliers = False
				Exit Function
			End If

			' The function returns whatever the commit reports, so a failed commit yields False
			' even without an exception.
			gbUpdateProductSuppliers = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
		Catch ex As Exception
			' Any exception from ID conversion, SQL or events is logged, the transaction is rolled
			' back and the exception goes on to the caller.
			oClientInfo.LogSysEvent("Error in gbUpdateProductSuppliers: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw ex
		End Try

	End Function
	''' <summary>
	''' Supplier-side counterpart of gbUpdateProductSuppliers: the supplier is fixed and each grid
	''' row R0 to R9 names a product by txtProductID_Rn and its loaded value by txtProductIDOrig_Rn.
	''' Events are raised as SupplierProducts with SupplierID in the property bag; return values and
	''' failure handling match the product-side function.
	''' </summary>
	Public Shared Function gbUpdateSupplierProducts(ByVal oClientInfo As ClientInfo, ByVal lSupplierID As Integer, ByVal sXmlValues As String) As Boolean
		'************************************************************************
		'Description:	Updates Product Suppliers
		'				Table:	tdProductSuppliers
		'************************************************************************
		'f?r jede Zeile des Grids eine Zeile in der REL-Tabelle updaten
		Dim oXmlDoc As XmlDocument
		Dim lMaxRowCount As Int32
		Dim lMaxVariatCount As Int32
		Dim lCount As Int32
		Dim lVariantCount As Int32

		Dim lProductID As Integer
		Dim lProductIDOrig As Integer

		Dim oXmlRoot As XmlNode
		Dim oXmlField As XmlNode
		Dim oXmlValue As XmlNode
		Dim oXmlNodeSupplierValues As XmlNode
		Dim sWhere As String
		Dim sFieldNames As String
		Dim sFieldValues As String
		Dim sInsert As String
		Dim oDynObj As DynamicObject
		Try

			' A zero supplier ID returns the default False before parsing or opening a
			' transaction.
			If lSupplierID = 0 Then Exit Function
			lMaxRowCount = 10
			lMaxVariatCount = 8

			oXmlDoc = New XmlDocument

			' A parse failure is logged and returns False; no transaction exists yet, so there is
			' nothing to roll back.
			If oXmlDoc.loadXML(sXmlValues) = False Then
				oClientInfo.LogSysEvent("SupplierProductsT: error parsing Values: " & oXmlDoc.parseError.reason)
				Exit Function
			End If

			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

			oDynObj = New DynamicObject
			oDynObj.set_Prop("SupplierID", lSupplierID)
			oDynObj.set_Prop("Values", oXmlDoc)
			'BeforeEvent aufrufen
			If SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SupplierProducts", "Update", "", oDynObj) = False Then
				' A refusal from the SupplierProducts before event rolls back and returns False
				' before any row is read.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
				gbUpdateSupplierProducts = False
				Exit Function
			End If

			oXmlRoot = oXmlDoc.documentElement
			'Root untergeordnete Felder (Header) und Werte holen

			For lCount = 0 To lMaxRowCount - 1
				'Felder/Werte f?r jede Zeile holen
				oXmlField = oXmlRoot.selectSingleNode("txtProductIDOrig_R" & lCount)
				If oXmlField Is Nothing Then
					lProductIDOrig = 0
				Else
					' Implicit Integer conversion; non-numeric text throws into the Catch, which
					' rolls back everything written so far.
					lProductIDOrig = oXmlField.text
				End If
				oXmlField = oXmlRoot.selectSingleNode("txtProductID_R" & lCount)
				If oXmlField Is Nothing Then
					lProductID = 0
				Else
					lProductID = oXmlField.text
				End If
				' Example: Orig 40 and ID 41 deletes product 40's discounts, prices and link for
				' this supplier and inserts product 41; Orig 0 and ID 41 only inserts; Orig 40 and
				' ID 0 only deletes; an unchanged nonzero product is updated in place.
				If lProductID <> lProductIDOrig Then
					If lProductIDOrig <> 0 Then
						'Bestehende Variante ersetzen
						DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierDiscounts", "SupplierID=" & lSupplierID & " AND ProductID=" & lProductIDOrig)
						' The old pair is keyed by the fixed supplier and the row's original
						' product, the reverse of the product-side function.
						DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierPrices", "SupplierID=" & lSupplierID & " AND ProductID=" & lProductIDOrig)
						DataMethods2.glDBDelete(oClientInfo, "tdProductSuppliers", "SupplierID=" & lSupplierID & " AND ProductID=" & lProductIDOrig)
					End If
					If lProductID <> 0 Then
						'Insert
						sFieldNames = "SupplierID,ProductID"
						' Key columns come first; each optional column appended below adds one
						' name and one value in matching order.
						sFieldValues = lSupplierID & "," & lProductID
						oXmlField = oXmlRoot.selectSingleNode("txtProductPurchaseNumber_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",ProductPurchaseNumber"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPriceDate_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",PriceDate"
							sFieldValues &= "," & DataTools.gsDate2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("cboCurrUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",CurrUnit"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPrice_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sFieldNames &= ",Price"
								sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtDiscount_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sFieldNames &= ",Discount"
								sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						End If
						' Here PurchaseUnit is appended after price and discount; the order of
						' columns in the statement does not matter as long as names and values
						' stay paired.
						oXmlField = oXmlRoot.selectSingleNode("txtPurchaseUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",PurchaseUnit"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						Else
							sFieldNames &= ",PurchaseUnit"
							' The BaseUnit fallback reads tdProducts for the row's new product,
							' not the original one.
							sFieldValues &= "," & DataTools.gsStr2Sql(DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault))
						End If
						'DetailParameter
						oXmlNodeSupplierValues = oXmlRoot.selectSingleNode("txtXmlDetailValues_R" & lCount)
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlNodeSupplierValues = oXmlNodeSupplierValues.selectSingleNode("DlgParams")
						End If
						' The detail block decides whether detail columns and steps are written,
						' just as on the product side.
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName1")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ProductPurchaseName1"
								sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName2")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ProductPurchaseName2"
								sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceUnit")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",PriceUnit"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProcurementTime")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",ProcurementTime"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtMinQuantity")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",MinQuantity"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("chkExternalProduction")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ExternalProduction"
								sFieldValues &= "," & DataTypeFunctions.glCInt(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("cboPriceDecimals")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",PriceDecimals"
								sFieldValues &= "," & DataTypeFunctions.glCInt(oXmlField.text)
							End If

							' The link row is inserted before its steps so they refer to a pair
							' that already exists.
							sInsert = "INSERT INTO tdProductSuppliers(" & sFieldNames & ") VALUES (" & sFieldValues & ")"
							DataMethods2.glDBExecute(oClientInfo, sInsert)

							'PriceVariants ins tabPrices updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtPrice_R" & lVariantCount)
								' Only complete numeric quantity and value pairs become rows; the
								' eight slots need not be filled in order, e.g. R0 and R5 alone
								' give two rows.
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdProductSupplierPrices(PriceID,SupplierID,ProductID,Quantity,Price) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
							'DiscountVariants ins tabDiscounts updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtDiscountQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtDiscount_R" & lVariantCount)
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdProductSupplierDiscounts(DiscountID,SupplierID,ProductID,Quantity,Discount) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
						Else
							' No detail block: the link row is inserted with grid columns only and
							' no steps.
							sInsert = "INSERT INTO tdProductSuppliers(" & sFieldNames & ") VALUES (" & sFieldValues & ")"
							DataMethods2.glDBExecute(oClientInfo, sInsert)
						End If
					End If
				Else
					'update
					If lProductID <> 0 Then
						' sInsert is reused as the SET list for the unchanged product's row and
						' starts fresh on each row.
						sInsert = ""
						sWhere = "SupplierID=" & lSupplierID & " AND ProductID=" & lProductID
						oXmlField = oXmlRoot.selectSingleNode("txtProductPurchaseNumber_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= "ProductPurchaseNumber=" & DataTools.gsStr2Sql(oXmlField.text)
						Else
							' A missing purchase number clears the stored one.
							sInsert &= "ProductPurchaseNumber=null"
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPriceDate_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= ",PriceDate=" & DataTools.gsDate2Sql(oXmlField.text)
						Else
							sInsert &= ",PriceDate=null"
						End If
						oXmlField = oXmlRoot.selectSingleNode("cboCurrUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							' CurrUnit alone has no reset value, so the stored currency survives a
							' missing node.
							sInsert &= ",CurrUnit=" & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPrice_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sInsert &= ",Price=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						Else
							sInsert &= ",Price=0"
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtDiscount_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sInsert &= ",Discount=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						Else
							' A missing discount resets to 0, while non-numeric text keeps the
							' stored discount.
							sInsert &= ",Discount=0"
						End If
						'Supplier updaten
						oXmlField = oXmlRoot.selectSingleNode("txtPurchaseUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= ",PurchaseUnit=" & DataTools.gsStr2Sql(oXmlField.text)
						Else
							sInsert &= ",PurchaseUnit=" & DataTools.gsStr2Sql(DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault))
						End If
						oXmlNodeSupplierValues = oXmlRoot.selectSingleNode("txtXmlDetailValues_R" & lCount)
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlNodeSupplierValues = oXmlNodeSupplierValues.selectSingleNode("DlgParams")
						End If
						' When the detail block is absent the Else branch applies only the grid
						' columns and keeps the stored steps.
						If Not oXmlNodeSupplierValues Is Nothing Then
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName1")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ProductPurchaseName1=" & DataTools.gsStr2Sql(oXmlField.text)
							Else
								sInsert &= ",ProductPurchaseName1=null"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProductPurchaseName2")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ProductPurchaseName2=" & DataTools.gsStr2Sql(oXmlField.text)
							Else
								sInsert &= ",ProductPurchaseName2=null"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceUnit")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",PriceUnit=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",PriceUnit=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtProcurementTime")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",ProcurementTime=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",ProcurementTime=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtMinQuantity")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",MinQuantity=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",MinQuantity=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("chkExternalProduction")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ExternalProduction=" & DataTypeFunctions.glCInt(oXmlField.text)
							Else
								sInsert &= ",ExternalProduction=0"
							End If
							oXmlField = oXmlNodeSupplierValues.selectSingleNode("cboPriceDecimals")
							If Not oXmlField Is Nothing Then
								sInsert &= ",PriceDecimals=" & DataTypeFunctions.glCInt(oXmlField.text)
							Else
								' A missing decimals field resets to 2.
								sInsert &= ",PriceDecimals=2"
							End If

							' The link row is updated first, then its VariantID 0 prices and
							' discounts are replaced from the detail block.
							If sInsert <> "" Then DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", sInsert, sWhere)
							'Alle Preise f?r SupplierID/Product/Variante 0 l?schen
							DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierPrices", sWhere & " AND VariantID=0")
							'PriceVariants ins tabPrices updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtPriceQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtPrice_R" & lVariantCount)
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdProductSupplierPrices(PriceID,SupplierID,ProductID,Quantity,Price) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount

							'Alle Discounts f?r SupplierID/Product/Variante 0 l?schen
							DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierDiscounts", sWhere & " AND VariantID=0")
							'DiscountVariants ins tabDiscounts updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierValues.selectSingleNode("txtDiscountQuantity_R" & lVariantCount)
								' Discount steps are reinserted with new DiscountIDs after the
								' VariantID 0 rows were cleared just above.
								oXmlValue = oXmlNodeSupplierValues.selectSingleNode("txtDiscount_R" & lVariantCount)
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdProductSupplierDiscounts(DiscountID,SupplierID,ProductID,Quantity,Discount) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts") & "," & lSupplierID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
						Else
							' Grid columns only; the step tables are left as stored.
							If sInsert <> "" Then DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", sInsert, sWhere)
						End If
					End If
				End If
			Next lCount

			' The after event gets the supplier ID and the document, matching the before event.
			oDynObj = New DynamicObject
			oDynObj.set_Prop("SupplierID", lSupplierID)
			oDynObj.set_Prop("Values", oXmlDoc)
			'AfterEvent aufrufen
			If SysEvents.gbRaiseAfterEventObject(oClientInfo, "SupplierProducts", "Update", "", oDynObj) = False Then
				' A refusal from the after event rolls back the entire grid save.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
				gbUpdateSupplierProducts = False
				Exit Function
			End If

			' Returns the commit result.
			gbUpdateSupplierProducts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
		Catch ex As Exception
			' Logs the message, rolls back the supplier's grid save and rethrows.
			oClientInfo.LogSysEvent("Error in gbUpdateSupplierProducts: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw ex
		End Try

	End Function
	''' <summary>
	''' Saves a supplier project's product grid into tdSupplierProjectProducts and its price and
	''' discount step tables, using the same ten-row compare of txtProductIDOrig_Rn against
	''' txtProductID_Rn as the supplier-side function. It raises no before or after events and
	''' writes no PriceDate, ProcurementTime or PriceDecimals; otherwise its returns and failure
	''' handling match the other grid functions.
	''' </summary>
	Public Shared Function gbUpdateSupplierProjectProducts(ByVal oClientInfo As ClientInfo, ByVal lSupplierProjectID As Integer, ByVal sXmlValues As String) As Boolean
		'************************************************************************
		'Description:	Updates Product Suppliers
		'				Table:	tdSupplierProjectProducts
		'************************************************************************
		'f?r jede Zeile des Grids eine Zeile in der REL-Tabelle updaten
		Dim oXmlDoc As XmlDocument
		Dim lMaxRowCount As Int32
		Dim lMaxVariatCount As Int32
		Dim lCount As Int32
		Dim lVariantCount As Int32

		Dim lProductID As Integer
		Dim lProductIDOrig As Integer

		Dim oXmlRoot As XmlNode
		Dim oXmlField As XmlNode
		Dim oXmlValue As XmlNode
		Dim oXmlNodeSupplierProjectValues As XmlNode
		Dim sWhere As String
		Dim sFieldNames As String
		Dim sFieldValues As String
		Dim sInsert As String


		Try

			' A zero project ID returns the default False before any parsing.
			If lSupplierProjectID = 0 Then Exit Function
			lMaxRowCount = 10
			lMaxVariatCount = 8

			oXmlDoc = New XmlDocument

			If oXmlDoc.loadXML(sXmlValues) = False Then
				oClientInfo.LogSysEvent("SupplierProductsT: error parsing Values: " & oXmlDoc.parseError.reason)
				Exit Function
			End If

			' No before event follows, so the rows are processed as soon as the transaction opens.
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)



			oXmlRoot = oXmlDoc.documentElement
			'Root untergeordnete Felder (Header) und Werte holen

			For lCount = 0 To lMaxRowCount - 1
				'Felder/Werte f?r jede Zeile holen
				oXmlField = oXmlRoot.selectSingleNode("txtProductIDOrig_R" & lCount)
				If oXmlField Is Nothing Then
					lProductIDOrig = 0
				Else
					' Implicit Integer conversion of the node text; non-numeric text throws into
					' the Catch, which rolls back.
					lProductIDOrig = oXmlField.text
				End If
				oXmlField = oXmlRoot.selectSingleNode("txtProductID_R" & lCount)
				If oXmlField Is Nothing Then
					lProductID = 0
				Else
					lProductID = oXmlField.text
				End If
				' Example: Orig 7 and ID 9 removes product 7's discounts, prices and row for this
				' project and inserts product 9; equal nonzero IDs update in place; both zero skip
				' the row.
				If lProductID <> lProductIDOrig Then
					If lProductIDOrig <> 0 Then
						'Bestehende Variante ersetzen
						DataMethods2.glDBDelete(oClientInfo, "tdSupplierProjectProductDiscounts", "SupplierProjectID=" & lSupplierProjectID & " AND ProductID=" & lProductIDOrig)
						' Old rows are keyed by SupplierProjectID and the row's original product,
						' with no VariantID filter.
						DataMethods2.glDBDelete(oClientInfo, "tdSupplierProjectProductPrices", "SupplierProjectID=" & lSupplierProjectID & " AND ProductID=" & lProductIDOrig)
						DataMethods2.glDBDelete(oClientInfo, "tdSupplierProjectProducts", "SupplierProjectID=" & lSupplierProjectID & " AND ProductID=" & lProductIDOrig)
					End If
					If lProductID <> 0 Then

						sFieldNames = "SupplierProjectID,ProductID"
						' Key columns first; every optional column below appends one name and one
						' value in matching order.
						sFieldValues = lSupplierProjectID & "," & lProductID
						oXmlField = oXmlRoot.selectSingleNode("txtProductPurchaseNumber_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",ProductPurchaseNumber"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("cboCurrUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",CurrUnit"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPrice_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sFieldNames &= ",Price"
								sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtDiscount_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sFieldNames &= ",Discount"
								sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPurchaseUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sFieldNames &= ",PurchaseUnit"
							sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
						Else
							sFieldNames &= ",PurchaseUnit"
							' Without a purchase unit in the grid, the new product's BaseUnit from
							' tdProducts is stored.
							sFieldValues &= "," & DataTools.gsStr2Sql(DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault))
						End If
						'DetailParameter
						oXmlNodeSupplierProjectValues = oXmlRoot.selectSingleNode("txtXmlDetailValues_R" & lCount)
						If Not oXmlNodeSupplierProjectValues Is Nothing Then
							oXmlNodeSupplierProjectValues = oXmlNodeSupplierProjectValues.selectSingleNode("DlgParams")
						End If
						' The detail columns here are limited to the two purchase names, price
						' unit, minimum quantity and external production.
						If Not oXmlNodeSupplierProjectValues Is Nothing Then
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtProductPurchaseName1")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ProductPurchaseName1"
								sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtProductPurchaseName2")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ProductPurchaseName2"
								sFieldValues &= "," & DataTools.gsStr2Sql(oXmlField.text)
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtPriceUnit")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",PriceUnit"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtMinQuantity")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sFieldNames &= ",MinQuantity"
									sFieldValues &= "," & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("chkExternalProduction")
							If Not oXmlField Is Nothing Then
								sFieldNames &= ",ExternalProduction"
								sFieldValues &= "," & DataTypeFunctions.glCInt(oXmlField.text)
							End If


							' The project row is inserted before its steps, so they refer to an
							' existing project-product pair.
							sInsert = "INSERT INTO tdSupplierProjectProducts(" & sFieldNames & ") VALUES (" & sFieldValues & ")"
							DataMethods2.glDBExecute(oClientInfo, sInsert)

							'PriceVariants ins tabPrices updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtPriceQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierProjectValues.selectSingleNode("txtPrice_R" & lVariantCount)
								' A step needs both nodes present and numeric; a lone quantity or
								' a lone price is skipped.
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										' Price step keys are drawn for
										' tdSupplierProjectProductPrices, one call per inserted
										' step.
										sInsert = "INSERT INTO tdSupplierProjectProductPrices(PriceID,SupplierProjectID,ProductID,Quantity,Price) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdSupplierProjectProductPrices") & "," & lSupplierProjectID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
							'DiscountVariants ins tabDiscounts updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtDiscountQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierProjectValues.selectSingleNode("txtDiscount_R" & lVariantCount)
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										' Discount step keys are drawn for
										' tdSupplierProjectProductDiscounts in the same way.
										sInsert = "INSERT INTO tdSupplierProjectProductDiscounts(DiscountID,SupplierProjectID,ProductID,Quantity,Discount) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdSupplierProjectProductDiscounts") & "," & lSupplierProjectID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
						Else
							' No detail block: only grid columns are inserted and no steps are
							' written.
							sInsert = "INSERT INTO tdSupplierProjectProducts(" & sFieldNames & ") VALUES (" & sFieldValues & ")"
							DataMethods2.glDBExecute(oClientInfo, sInsert)
						End If
					End If
				Else
					'update
					If lProductID <> 0 Then
						' SET list for an unchanged product, reset on each row and always starting
						' with ProductPurchaseNumber.
						sInsert = ""
						sWhere = "SupplierProjectID=" & lSupplierProjectID & " AND ProductID=" & lProductID
						oXmlField = oXmlRoot.selectSingleNode("txtProductPurchaseNumber_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= "ProductPurchaseNumber=" & DataTools.gsStr2Sql(oXmlField.text)
						Else
							' A missing purchase number is written as null.
							sInsert &= "ProductPurchaseNumber=null"
						End If

						oXmlField = oXmlRoot.selectSingleNode("cboCurrUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= ",CurrUnit=" & DataTools.gsStr2Sql(oXmlField.text)
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtPrice_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sInsert &= ",Price=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						Else
							' A missing price resets to 0, while non-numeric text leaves the
							' stored price.
							sInsert &= ",Price=0"
						End If
						oXmlField = oXmlRoot.selectSingleNode("txtDiscount_R" & lCount)
						If Not oXmlField Is Nothing Then
							If DataTypeFunctions.IsNumeric(oXmlField.text) Then
								sInsert &= ",Discount=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
							End If
						Else
							sInsert &= ",Discount=0"
						End If
						'Supplier updaten
						oXmlField = oXmlRoot.selectSingleNode("txtPurchaseUnit_R" & lCount)
						If Not oXmlField Is Nothing Then
							sInsert &= ",PurchaseUnit=" & DataTools.gsStr2Sql(oXmlField.text)
						Else
							sInsert &= ",PurchaseUnit=" & DataTools.gsStr2Sql(DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault))
						End If
						oXmlNodeSupplierProjectValues = oXmlRoot.selectSingleNode("txtXmlDetailValues_R" & lCount)
						If Not oXmlNodeSupplierProjectValues Is Nothing Then
							oXmlNodeSupplierProjectValues = oXmlNodeSupplierProjectValues.selectSingleNode("DlgParams")
						End If
						' Detail columns and steps are touched only when a detail block was
						' posted.
						If Not oXmlNodeSupplierProjectValues Is Nothing Then
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtProductPurchaseName1")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ProductPurchaseName1=" & DataTools.gsStr2Sql(oXmlField.text)
							Else
								sInsert &= ",ProductPurchaseName1=null"
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtProductPurchaseName2")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ProductPurchaseName2=" & DataTools.gsStr2Sql(oXmlField.text)
							Else
								sInsert &= ",ProductPurchaseName2=null"
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtPriceUnit")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",PriceUnit=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",PriceUnit=0"
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtMinQuantity")
							If Not oXmlField Is Nothing Then
								If DataTypeFunctions.IsNumeric(oXmlField.text) Then
									sInsert &= ",MinQuantity=" & DataTypeFunctions.Str(CDbl(oXmlField.text))
								End If
							Else
								sInsert &= ",MinQuantity=0"
							End If
							oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("chkExternalProduction")
							If Not oXmlField Is Nothing Then
								sInsert &= ",ExternalProduction=" & DataTypeFunctions.glCInt(oXmlField.text)
							Else
								' A missing external production flag resets to 0; this SET list
								' has no PriceDecimals column.
								sInsert &= ",ExternalProduction=0"
							End If


							' The project row is updated, then its VariantID 0 prices and
							' discounts are replaced.
							If sInsert <> "" Then DataMethods2.glDBUpdate(oClientInfo, "tdSupplierProjectProducts", sInsert, sWhere)
							'Alle Preise f?r SupplierID/Product/Variante 0 l?schen
							DataMethods2.glDBDelete(oClientInfo, "tdSupplierProjectProductPrices", sWhere & " AND VariantID=0")
							'PriceVariants ins tabPrices updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtPriceQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierProjectValues.selectSingleNode("txtPrice_R" & lVariantCount)
								' Only VariantID 0 rows were deleted above, so the new steps sit
								' beside rows of any other variant.
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdSupplierProjectProductPrices(PriceID,SupplierProjectID,ProductID,Quantity,Price) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdSupplierProjectProductPrices") & "," & lSupplierProjectID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount

							'Alle Discounts f?r SupplierID/Product/Variante 0 l?schen
							DataMethods2.glDBDelete(oClientInfo, "tdSupplierProjectProductDiscounts", sWhere & " AND VariantID=0")
							'DiscountVariants ins tabDiscounts updaten
							For lVariantCount = 0 To lMaxVariatCount - 1
								'Felder/Werte f?r jede Zeile holen
								oXmlField = oXmlNodeSupplierProjectValues.selectSingleNode("txtDiscountQuantity_R" & lVariantCount)
								oXmlValue = oXmlNodeSupplierProjectValues.selectSingleNode("txtDiscount_R" & lVariantCount)
								' The discount rebuild follows the same delete-then-insert order
								' as the prices.
								If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
									If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
										sInsert = "INSERT INTO tdSupplierProjectProductDiscounts(DiscountID,SupplierProjectID,ProductID,Quantity,Discount) VALUES( " &
											RecordID.glGetNextRecordID(oClientInfo, "tdSupplierProjectProductDiscounts") & "," & lSupplierProjectID & "," & lProductID &
											"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
										DataMethods2.glDBExecute(oClientInfo, sInsert)
									End If
								End If
							Next lVariantCount
						Else
							' Grid columns only; stored steps are left untouched.
							If sInsert <> "" Then DataMethods2.glDBUpdate(oClientInfo, "tdSupplierProjectProducts", sInsert, sWhere)
						End If
					End If
				End If
			Next lCount


			' Returns the commit result, with no after event before it.
			gbUpdateSupplierProjectProducts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
		Catch ex As Exception
			' Logs the message, rolls back the project save and rethrows.
			oClientInfo.LogSysEvent("Error in gbUpdateSupplierProducts: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw ex
		End Try

	End Function

	''' <summary>
	''' Saves one supplier-product pair from a detail dialog, taking the IDs and all columns from
	''' the first DlgParams element anywhere in the document. It updates the tdProductSuppliers row
	''' if the pair exists and otherwise inserts it, with column lists built by TableDefFunctions
	''' from a table definition file. Then it replaces the VariantID 0 price and discount steps.
	''' Returns the commit result, or False when parsing, ID checks or expression building fail.
	''' </summary>
	Public Shared Function gbUpdateProductSupplier(ByVal oClientInfo As ClientInfo, ByVal sXmlValues As String) As Boolean
		'************************************************************************
		'Description:	Updates Product Suppliers
		'				Table:	tdProductSuppliers
		'************************************************************************
		'f?r jede Zeile des Grids eine Zeile in der REL-Tabelle updaten
		Dim oXmlDoc As XmlDocument
		Dim lMaxVariatCount As Int32
		Dim lIndex As Int32
		Dim lProductID As Integer
		Dim lSupplierID As Integer
		Dim oXmlField As XmlNode
		Dim oXmlValue As XmlNode
		Dim oXmlHeaderValues As XmlNode = Nothing
		Dim sWhere As String
		Dim sFields As String = ""
		Dim sValues As String = ""
		Dim sXmlFile As String
		Dim sXsl As String = ""
		Dim sUpdate As String = ""
		Try
			' The same eight price and eight discount slots as in the grid functions, read
			' directly from the dialog node rather than from a nested row block.
			lMaxVariatCount = 8
			oXmlDoc = New XmlDocument
			' A parse failure is logged and returns False before any transaction exists.
			If oXmlDoc.loadXML(sXmlValues) = False Then
				oClientInfo.LogSysEvent("ProductSuppliersT: error parsing Values: " & oXmlDoc.parseError.reason)
				Exit Function
			End If
			Try
				oXmlHeaderValues = oXmlDoc.documentElement
				' The // path finds DlgParams at any depth; if there is none the node is Nothing
				' and the next line throws, which the inner Catch turns into a False return.
				oXmlHeaderValues = oXmlHeaderValues.selectSingleNode("//DlgParams")
				' CInt throws on non-numeric text, which the inner Catch also turns into a False
				' return before any transaction is opened.
				lSupplierID = CInt(oXmlHeaderValues.selectSingleNode("txtSupplierID").text)
				lProductID = CInt(oXmlHeaderValues.selectSingleNode("txtProductID").text)
				' Both IDs must be nonzero, because the pair forms the key of every statement
				' below.
				If lProductID = 0 Or lSupplierID = 0 Then Exit Function
			Catch
				' So does an ID that is missing or not a number.
				Exit Function
			End Try

			' sWhere keys the existence check, the update and both step deletes.
			sWhere = "SupplierID=" & lSupplierID & " AND ProductID=" & lProductID
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
			' The table definition file is found under the application path and passed to both
			' expression builders together with the dialog XML.
			sXmlFile = oClientInfo.sAppPath & "\ie50\purchase\purchaseorders\productsupplier\tableproductsuppliers.xml"
			' Upsert: an existing pair gets an UPDATE built from the dialog, and a new pair gets
			' an INSERT.
			If DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductSuppliers", sWhere, PublicEnums.wfEnumDataSources.wfDataSourceDefault) Then
				' Both statements after Then belong to the single-line If, so a failing builder
				' rolls back and returns False.
				If Not TableDefFunctions.gbBuildUpdateExpression(oClientInfo, "<a></a>", oXmlHeaderValues.xml, sXmlFile, sUpdate, sXsl, True, -1) Then oClientInfo.oDataConn.gbRollbackTrans(oClientInfo) : Exit Function
				DataMethods2.glDBUpdate(oClientInfo, "tdProductSuppliers", sUpdate, sWhere)
			Else
				' A failing insert builder likewise rolls back and returns False.
				If Not TableDefFunctions.gbBuildInsertExpression(oClientInfo, oXmlHeaderValues.xml, sXmlFile, sFields, sValues, sXsl, True, -1) Then oClientInfo.oDataConn.gbRollbackTrans(oClientInfo) : Exit Function
				' Key columns are prepended to the built lists; for example fields Price,CurrUnit
				' with supplier 15 and product 42 become SupplierID,ProductID,Price,CurrUnit with
				' values starting 15,42.
				sFields = "SupplierID,ProductID," & sFields
				sValues = lSupplierID & "," & lProductID & "," & sValues
				sUpdate = "INSERT INTO tdProductSuppliers(" & sFields & ") VALUES (" & sValues & ")"
				DataMethods2.glDBExecute(oClientInfo, sUpdate)
			End If

			'Alle Preise f?r SupplierID/Product/Variante 0 l?schen
			DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierPrices", sWhere & " AND VariantID=0")
			'PriceVariants ins tabPrices updaten
			For lIndex = 0 To lMaxVariatCount - 1
				'Felder/Werte f?r jede Zeile holen
				oXmlField = oXmlHeaderValues.selectSingleNode("txtPriceQuantity_R" & lIndex)
				oXmlValue = oXmlHeaderValues.selectSingleNode("txtPrice_R" & lIndex)
				' Steps are read from the dialog node itself; for example txtPriceQuantity_R0 50
				' with txtPrice_R0 4.2 gives one price row for this pair, and a slot with either
				' part missing or non-numeric is skipped.
				If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
					If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
						' Each price step draws a new PriceID for tdProductSupplierPrices.
						sUpdate = "INSERT INTO tdProductSupplierPrices(PriceID,SupplierID,ProductID,Quantity,Price) VALUES( " &
							RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierPrices") & "," & lSupplierID & "," & lProductID &
							"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
						DataMethods2.glDBExecute(oClientInfo, sUpdate)
					End If
				End If
			Next lIndex

			'Alle Discounts f?r SupplierID/Product/Variante 0 l?schen
			DataMethods2.glDBDelete(oClientInfo, "tdProductSupplierDiscounts", sWhere & " AND VariantID=0")
			'DiscountVariants ins tabDiscounts updaten
			For lIndex = 0 To lMaxVariatCount - 1
				'Felder/Werte f?r jede Zeile holen
				oXmlField = oXmlHeaderValues.selectSingleNode("txtDiscountQuantity_R" & lIndex)
				oXmlValue = oXmlHeaderValues.selectSingleNode("txtDiscount_R" & lIndex)
				' Discount steps follow the price pattern after their own VariantID 0 delete
				' above.
				If Not oXmlField Is Nothing And Not oXmlValue Is Nothing Then
					If DataTypeFunctions.IsNumeric(oXmlField.text) And DataTypeFunctions.IsNumeric(oXmlValue.text) Then
						sUpdate = "INSERT INTO tdProductSupplierDiscounts(DiscountID,SupplierID,ProductID,Quantity,Discount) VALUES( " &
							RecordID.glGetNextRecordID(oClientInfo, "tdProductSupplierDiscounts") & "," & lSupplierID & "," & lProductID &
							"," & DataTypeFunctions.Str(CDbl(oXmlField.text)) & "," & DataTypeFunctions.Str(CDbl(oXmlValue.text)) & ")"
						DataMethods2.glDBExecute(oClientInfo, sUpdate)
					End If
				End If
			Next lIndex

			' Returns the commit result.
			gbUpdateProductSupplier = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
		Catch ex As Exception
			' Logs the message, rolls back the dialog save and rethrows.
			oClientInfo.LogSysEvent("Error in gbUpdateProductSupplier: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw ex
		End Try

	End Function
End Class
