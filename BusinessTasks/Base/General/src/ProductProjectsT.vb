' Saves the product lines of one project from a form's XML payload into three tables: a header row
' per product, quantity-priced rows and quantity-discount rows. The shared function reads up to
' ten row slots from the document root. For each slot it compares the submitted product id with
' the original one, then deletes the old product's rows, inserts a new product, or updates the
' existing one in place. All writes for every row run inside one transaction on the client's data
' connection, which is committed at the end and rolled back on any exception.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

''' <summary>
''' Holds only a shared function, so it is called without creating an instance.
''' </summary>
Public Class ProductProjectsT
	''' <summary>
	''' Returns the commit result, or False without writing anything when the project id is 0 or the
	''' XML does not parse. Errors after the transaction starts are logged, rolled back and rethrown
	''' to the caller.
	''' </summary>
	Public Shared Function gbUpdateProjectProducts(ByVal oClientInfo As ClientInfo, ByVal lProjectID As Integer, ByVal sXmlValues As String) As Boolean
		Try
			If lProjectID <> 0 Then
				' Fixed slot counts: rows use the suffixes _R0 to _R9 in the root, and
				' price/discount tiers use _R0 to _R7 inside each row's detail block. Elements
				' with higher suffixes are ignored.
				Dim lRowCount As Integer = 10, lSectionCount As Integer = 8
				Dim sFilterCondition, sFields, sAllValues As String, sSql As String
				Dim lRow, lSection, lProductID, lOriginalProductID As Integer
				Dim oXmlNode, oXmlNodeParent, oXmlNodePrice, oXmlNodeDiscount As XmlNode, oXmlDocument As XmlDocument
				'-- read all the values from the xml string and add to the table
				oXmlDocument = New XmlDocument
				' Parsing happens before the transaction begins, so a malformed payload leaves
				' nothing to roll back.
				If oXmlDocument.loadXML(sXmlValues) = False Then
					oClientInfo.LogSysEvent("ProjectProductsT: error parsing Values: " & oXmlDocument.parseError.reason)
					Exit Function
				End If
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

				'-- loop thru all the rows in the values sent from the form
				oXmlNodeParent = oXmlDocument.documentElement
				' Each slot is read on its own. A slot with neither product element yields ids 0
				' and 0, so nothing is written for it.
				For lRow = 0 To lRowCount - 1
					'-- do we have an update or an insert for the header lines?
					oXmlNode = oXmlNodeParent.selectSingleNode("txtProductIDOrig_R" & lRow)
					If oXmlNode Is Nothing Then
						lOriginalProductID = 0
					Else
						' CInt throws on empty or non-numeric id text. That lands in the Catch,
						' which also rolls back what earlier slots already wrote.
						lOriginalProductID = CInt(oXmlNode.text)
					End If
					oXmlNode = oXmlNodeParent.selectSingleNode("txtProductID_R" & lRow)
					If oXmlNode Is Nothing Then
						lProductID = 0
					Else
						lProductID = CInt(oXmlNode.text)
					End If
					' Examples: original 5 and new 7 removes the rows for 5 and inserts 7.
					' Original 0 and new 7 is a pure insert. Original 5 and new 0 only removes.
					' Equal ids take the update branch below, which does nothing when both are 0.
					If lProductID <> lOriginalProductID Then
						' Child price and discount rows are removed before the old product's
						' header row.
						If lOriginalProductID <> 0 Then
							'-- delete original product data 
							glDBDelete(oClientInfo, "tdProductProjectDiscounts", "ProjectID=" & lProjectID & " AND ProductID=" & lOriginalProductID)
							glDBDelete(oClientInfo, "tdProductProjectPrices", "ProjectID=" & lProjectID & " AND ProductID=" & lOriginalProductID)
							glDBDelete(oClientInfo, "tdProductProjects", "ProjectID=" & lProjectID & " AND ProductID=" & lOriginalProductID)
						End If
						If lProductID <> 0 Then
							'-- insert new product data for the header line
							sFields = "ProjectID,ProductID"
							sAllValues = lProjectID & "," & lProductID
							' The quantity-0 price and discount rows are built before
							' ReferenceNumber and the other columns are appended. So these inserts
							' carry only ProjectID and ProductID from sFields/sAllValues.
							oXmlNode = oXmlNodeParent.selectSingleNode("txtPrice_R" & lRow)
							If (Not oXmlNode Is Nothing) Then
								If IsNumeric(oXmlNode.text) = True Then
									' Str renders the number with a period as the decimal
									' separator whatever the locale (with a leading space for
									' positive values), so the SQL literal does not depend on
									' regional settings.
									sSql = "INSERT INTO tdProductProjectPrices(PriceID," & sFields & ",Quantity,Price) VALUES (" & glGetNextRecordID(oClientInfo, "tdProductProjectPrices") & "," & sAllValues & ",0," & Str(oXmlNode.text) & ")"
									glDBExecute(oClientInfo, sSql)
								End If
							End If
							oXmlNode = oXmlNodeParent.selectSingleNode("txtDiscount_R" & lRow)
							If (Not oXmlNode Is Nothing) Then
								If IsNumeric(oXmlNode.text) = True Then
									sSql = "INSERT INTO tdProductProjectDiscounts(DiscountID," & sFields & ",Quantity,Discount) VALUES (" & glGetNextRecordID(oClientInfo, "tdProductProjectDiscounts") & "," & sAllValues & ",0," & Str(oXmlNode.text) & ")"
									glDBExecute(oClientInfo, sSql)
								End If
							End If
							oXmlNode = oXmlNodeParent.selectSingleNode("txtReferenceNumber_R" & lRow)
							If (Not oXmlNode Is Nothing) Then
								sFields = sFields & ",ReferenceNumber"
								sAllValues = sAllValues & "," & gsStr2Sql(oXmlNode.text)
							End If
							oXmlNode = oXmlNodeParent.selectSingleNode("cboCurrUnit_R" & lRow)
							If (Not oXmlNode Is Nothing) Then
								sFields = sFields & ",CurrUnit"
								sAllValues = sAllValues & "," & gsStr2Sql(oXmlNode.text)
							End If
							'-- add price/discount data to the table
							oXmlNodePrice = oXmlNodeParent.selectSingleNode("txtXmlDetailValues_R" & lRow)
							' The detail block is a DlgParams element nested in the row's
							' txtXmlDetailValues element. Without it, the header is inserted with
							' only the id, reference and currency columns.
							If (Not oXmlNodePrice Is Nothing) Then oXmlNodePrice = oXmlNodePrice.selectSingleNode("DlgParams")
							If (Not oXmlNodePrice Is Nothing) Then
								oXmlNode = oXmlNodePrice.selectSingleNode("txtName1")
								If (Not oXmlNode Is Nothing) Then
									sFields = sFields & ",Name1"
									sAllValues = sAllValues & "," & gsStr2Sql(oXmlNode.text)
								End If
								oXmlNode = oXmlNodePrice.selectSingleNode("txtName2")
								If (Not oXmlNode Is Nothing) Then
									sFields = sFields & ",Name2"
									sAllValues = sAllValues & "," & gsStr2Sql(oXmlNode.text)
								End If
								oXmlNode = oXmlNodePrice.selectSingleNode("cboPriceDecimals")
								If (Not oXmlNode Is Nothing) Then
									sFields = sFields & ",PriceDecimals"
									' Val reads the leading numeric part and gives 0 when there is
									' none. For example, "3x" stores 3 and "abc" stores 0 instead
									' of raising an error.
									sAllValues = sAllValues & "," & CInt(Val(oXmlNode.text))
								End If
								sSql = "INSERT INTO tdProductProjects(" & sFields & ") VALUES (" & sAllValues & ")"
								glDBExecute(oClientInfo, sSql)

								'-- update the prices table
								For lSection = 0 To lSectionCount - 1
									oXmlNode = oXmlNodePrice.selectSingleNode("txtPriceQuantity_R" & lSection)
									oXmlNodeDiscount = oXmlNodePrice.selectSingleNode("txtPrice_R" & lSection)
									If (Not oXmlNode Is Nothing) And (Not oXmlNodeDiscount Is Nothing) Then
										' A tier needs both elements present and numeric. AndAlso
										' makes CDbl run only after both IsNumeric checks pass.
										' Tiers with quantity 0 or less are skipped, because
										' quantity 0 holds the row-level base price.
										If (IsNumeric(oXmlNode.text) = True) And (IsNumeric(oXmlNodeDiscount.text) = True) AndAlso (CDbl(oXmlNode.text) > 0) Then
											sSql = "INSERT INTO tdProductProjectPrices(PriceID,ProjectID,ProductID,Quantity,Price) VALUES( " _
												& glGetNextRecordID(oClientInfo, "tdProductProjectPrices") & "," _
												& lProjectID & "," _
												& lProductID & "," _
												& Str(oXmlNode.text) & "," _
												& Str(oXmlNodeDiscount.text) & ")"
											glDBExecute(oClientInfo, sSql)
										End If
									End If
								Next
								'-- update the discounts table
								For lSection = 0 To lSectionCount - 1
									oXmlNode = oXmlNodePrice.selectSingleNode("txtDiscountQuantity_R" & lSection)
									oXmlNodeDiscount = oXmlNodePrice.selectSingleNode("txtDiscount_R" & lSection)
									If (Not oXmlNode Is Nothing) And (Not oXmlNodeDiscount Is Nothing) Then
										' Discount tiers on this insert path accept any numeric
										' quantity, including 0 or negative values.
										If (IsNumeric(oXmlNode.text) = True) And (IsNumeric(oXmlNodeDiscount.text) = True) Then
											sSql = "INSERT INTO tdProductProjectDiscounts(DiscountID,ProjectID,ProductID,Quantity,Discount) VALUES( " _
												& glGetNextRecordID(oClientInfo, "tdProductProjectDiscounts") & "," _
												& lProjectID & "," _
												& lProductID & "," _
												& Str(oXmlNode.text) & "," _
												& Str(oXmlNodeDiscount.text) & ")"
											glDBExecute(oClientInfo, sSql)
										End If
									End If
								Next
							Else
								sSql = "INSERT INTO tdProductProjects(" & sFields & ") VALUES (" & sAllValues & ")"
								glDBExecute(oClientInfo, sSql)
							End If
						End If
					Else
						'-- update product data - only if a productid is set
						If lProductID <> 0 Then
							' The SET list always begins with ReferenceNumber (its value or null),
							' so every later column is appended with a leading comma.
							sSql = ""

							sFilterCondition = "ProjectID=" & lProjectID & " AND ProductID=" & lProductID

							oXmlNode = oXmlNodeParent.selectSingleNode("txtReferenceNumber_R" & lRow)
							If (Not oXmlNode Is Nothing) Then
								sSql = sSql & "ReferenceNumber=" & gsStr2Sql(oXmlNode.text)
							Else
								sSql = sSql & "ReferenceNumber=null"
							End If
							oXmlNode = oXmlNodeParent.selectSingleNode("cboCurrUnit_R" & lRow)
							' CurrUnit is set only when sent, so a missing element leaves the
							' stored value as it is. By contrast, missing names become null and
							' missing decimals become 2.
							If (Not oXmlNode Is Nothing) Then sSql = sSql & ",CurrUnit=" & gsStr2Sql(oXmlNode.text)
							'-- update values saved in the detail information (prices/discounts, etc.)
							oXmlNodePrice = oXmlNodeParent.selectSingleNode("txtXmlDetailValues_R" & lRow)
							If (Not oXmlNodePrice Is Nothing) Then oXmlNodePrice = oXmlNodePrice.selectSingleNode("DlgParams")

							If (Not oXmlNodePrice Is Nothing) Then
								oXmlNode = oXmlNodePrice.selectSingleNode("txtName1")
								If (Not oXmlNode Is Nothing) Then
									sSql = sSql & ",Name1=" & gsStr2Sql(oXmlNode.text)
								Else
									sSql = sSql & ",Name1=null"
								End If
								oXmlNode = oXmlNodePrice.selectSingleNode("txtName2")
								If (Not oXmlNode Is Nothing) Then
									sSql = sSql & ",Name2=" & gsStr2Sql(oXmlNode.text)
								Else
									sSql = sSql & ",Name2=null"
								End If
								oXmlNode = oXmlNodePrice.selectSingleNode("cboPriceDecimals")
								If (Not oXmlNode Is Nothing) Then
									sSql = sSql & ",PriceDecimals=" & CInt(Val(oXmlNode.text))
								Else
									sSql = sSql & ",PriceDecimals=2"
								End If
								' sSql is reused afterwards for INSERT statements, so the header
								' update must run before the tier loops overwrite it.
								If sSql <> "" Then glDBUpdate(oClientInfo, "tdProductProjects", sSql, sFilterCondition)

								' Only tiers with Quantity>0 and VariantID=0 are cleared and
								' rebuilt. Quantity-0 base rows and rows for other variants are
								' kept; the base rows are handled by the row-level price and
								' discount further down.
								glDBDelete(oClientInfo, "tdProductProjectPrices", sFilterCondition & " AND Quantity>0 AND VariantID=0")
								'-- update the prices table
								For lSection = 0 To lSectionCount - 1
									oXmlNode = oXmlNodePrice.selectSingleNode("txtPriceQuantity_R" & lSection)
									oXmlNodeDiscount = oXmlNodePrice.selectSingleNode("txtPrice_R" & lSection)
									If (Not oXmlNode Is Nothing) And (Not oXmlNodeDiscount Is Nothing) Then
										If (IsNumeric(oXmlNode.text) = True) And (IsNumeric(oXmlNodeDiscount.text) = True) AndAlso (CDbl(oXmlNode.text) > 0) Then
											sSql = "INSERT INTO tdProductProjectPrices(PriceID,ProjectID,ProductID,Quantity,Price) VALUES( " _
												& glGetNextRecordID(oClientInfo, "tdProductProjectPrices") & "," _
												& lProjectID & "," _
												& lProductID & "," _
												& Str(oXmlNode.text) & "," _
												& Str(oXmlNodeDiscount.text) & ")"
											glDBExecute(oClientInfo, sSql)
										End If
									End If
								Next
								'-- update the discounts table
								glDBDelete(oClientInfo, "tdProductProjectDiscounts", sFilterCondition & " AND Quantity>0 AND VariantID=0")
								For lSection = 0 To lSectionCount - 1
									oXmlNode = oXmlNodePrice.selectSingleNode("txtDiscountQuantity_R" & lSection)
									oXmlNodeDiscount = oXmlNodePrice.selectSingleNode("txtDiscount_R" & lSection)
									If (Not oXmlNode Is Nothing) And (Not oXmlNodeDiscount Is Nothing) Then
										' Unlike the insert path, discount tiers here also need a
										' quantity above 0, matching the delete filter just before
										' the loop.
										If (IsNumeric(oXmlNode.text) = True) And (IsNumeric(oXmlNodeDiscount.text) = True) AndAlso (CDbl(oXmlNode.text) > 0) Then
											sSql = "INSERT INTO tdProductProjectDiscounts(DiscountID,ProjectID,ProductID,Quantity,Discount) VALUES( " _
												& glGetNextRecordID(oClientInfo, "tdProductProjectDiscounts") & "," _
												& lProjectID & "," _
												& lProductID & "," _
												& Str(oXmlNode.text) & "," _
												& Str(oXmlNodeDiscount.text) & ")"
											glDBExecute(oClientInfo, sSql)
										End If
									End If
								Next
							Else
								' Without a detail block, only ReferenceNumber and CurrUnit are
								' updated; names, decimals and tiers stay as stored.
								If sSql <> "" Then glDBUpdate(oClientInfo, "tdProductProjects", sSql, sFilterCondition)

							End If
							'-- do we have a valid first quantity? and what if we do not have all values filled ?
							oXmlNode = oXmlNodeParent.selectSingleNode("txtPrice_R" & lRow)
							If (Not oXmlNode Is Nothing) Then
								If IsNumeric(oXmlNode.text) = True Then
									If gbDBExists(oClientInfo, "Price", "tdProductProjectPrices", sFilterCondition & " AND Quantity=0  AND VariantID=0") = False Then
										sSql = "INSERT INTO tdProductProjectPrices(PriceID,ProjectID,ProductID,Quantity,Price) VALUES( " _
											& glGetNextRecordID(oClientInfo, "tdProductProjectPrices") & "," _
											& lProjectID & "," _
											& lProductID & "," _
											& "0," _
											& Str(oXmlNode.text) & ")"
										glDBExecute(oClientInfo, sSql)
									Else
										glDBUpdate(oClientInfo, "tdProductProjectPrices", "Price=" & Str(oXmlNode.text), sFilterCondition & " AND Quantity=0  AND VariantID=0")
									End If
								End If
							Else
								glDBDelete(oClientInfo, "tdProductProjectPrices", sFilterCondition & " AND Quantity=0  AND VariantID=0")
							End If
							' The base discount row follows the same insert-or-update-or-delete
							' rule as the base price.
							oXmlNode = oXmlNodeParent.selectSingleNode("txtDiscount_R" & lRow)
							If (Not oXmlNode Is Nothing) Then
								If IsNumeric(oXmlNode.text) = True Then
									If gbDBExists(oClientInfo, "Discount", "tdProductProjectDiscounts", sFilterCondition & " AND Quantity=0  AND VariantID=0") = False Then
										sSql = "INSERT INTO tdProductProjectDiscounts(DiscountID,ProjectID,ProductID,Quantity,Discount) VALUES( " _
											& glGetNextRecordID(oClientInfo, "tdProductProjectDiscounts") & "," _
											& lProjectID & "," _
											& lProductID & "," _
											& "0," _
											& Str(oXmlNode.text) & ")"
										glDBExecute(oClientInfo, sSql)
									Else
										glDBUpdate(oClientInfo, "tdProductProjectDiscounts", "Discount=" & Str(oXmlNode.text), sFilterCondition & " AND Quantity=0  AND VariantID=0")
									End If
								End If
							Else
								glDBDelete(oClientInfo, "tdProductProjectDiscounts", sFilterCondition & " AND Quantity=0  AND VariantID=0")
							End If
						End If
					End If
				Next
				' Reached only after all ten slots are processed; the function returns what the
				' commit call reports.
				gbUpdateProjectProducts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
			End If
		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in gbUpdateProjectProducts: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			' Because the exception is rethrown after rollback, callers see failures inside the
			' transaction as exceptions rather than a False result.
			Throw ex
		End Try

	End Function

End Class
