' Rewrites the product-to-product relation rows in tdProductProducts for one main product from a
' flat XML form with ten numbered row slots. Inside one transaction, it first deletes the rows
' named by the original-value fields, then re-creates a row for each current entry. It returns
' False without touching the database when the product ID is 0 or the XML fails to parse. Any
' exception is logged, the transaction is rolled back, and the exception is rethrown.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml


Public Class ProductProductsT
	Public Shared Function gbUpdateProductProducts(ByVal oClientInfo As ClientInfo, lProductID As Integer, sXmlValues As String) As Boolean
		Try
			If lProductID = 0 Then
				Exit Function
			End If

			Dim lLoop As Integer
			Dim lEntries As Integer
			Dim oNode As XmlNode

			Dim oValues As XmlDocument
			Dim lProductIDOrig As Integer
			Dim lProductID_R As Integer
			Dim lRelationTypeOrig As Integer
			Dim lRelationType_R As Integer

			' The slots are numbered 0 to 9, e.g. txtProductID_R0 through txtProductID_R9.
			lEntries = 10

			oValues = New XmlDocument
			If Not oValues.loadXML(sXmlValues) Then
				oClientInfo.LogSysEvent("ProductProductsT: error parsing Values: " & oValues.parseError.reason)
				Exit Function
			End If

			Dim sSQLFields As String
			Dim sSQLValues As String
			Dim sCommand As String

			' The transaction starts only after validation, so the early exits never leave one
			' open.
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
			'XML-Daten Attribute
			oNode = oValues.documentElement

			For lLoop = 0 To lEntries - 1
				lProductIDOrig = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode, "txtProductIDOrig_R" & lLoop))
				lRelationTypeOrig = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode, "txtRelationTypeOrig_R" & lLoop))

				If Not lProductIDOrig = 0 Then
					' Deletes the row as it was loaded, e.g. a main product of 5 with Orig fields
					' 7 and 2 deletes MainProductID=5 AND SubProductID=7 AND RelationType=2.
					DataMethods2.glDBDelete(oClientInfo, "tdProductProducts", "MainProductID=" & lProductID & " AND SubProductID=" & lProductIDOrig & " AND RelationType=" & lRelationTypeOrig)
				End If
			Next

			For lLoop = 0 To lEntries - 1
				lProductID_R = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode, "txtProductID_R" & lLoop))
				lRelationType_R = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oNode, "cboRelationType_R" & lLoop))

				If Not lProductID_R = 0 Then
					' Deleting the current row before inserting it means that saving an unchanged
					' entry leaves exactly one row.
					DataMethods2.glDBDelete(oClientInfo, "tdProductProducts", "MainProductID=" & lProductID & " AND SubProductID=" & lProductID_R & " AND RelationType=" & lRelationType_R)
					' A product related to itself is deleted but never re-inserted.
					If Not lProductID = lProductID_R Then
						sSQLFields = "MainProductID,SubProductID"
						sSQLValues = lProductID & "," & lProductID_R
						sSQLFields = sSQLFields & ",RelationType"
						sSQLValues = sSQLValues & "," & lRelationType_R

						sCommand = "INSERT INTO tdProductProducts(" & sSQLFields & ") VALUES (" & sSQLValues & ")"
						DataMethods2.glDBExecute(oClientInfo, sCommand)
					End If

				End If
			Next

			' The function's result is the commit's result.
			Return oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

		Catch exc As Exception
			oClientInfo.LogSysEvent("Error in gbUpdateProductProducts: " & exc.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw exc
		End Try

	End Function

End Class
