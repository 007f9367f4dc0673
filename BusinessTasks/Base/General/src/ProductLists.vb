' Holds one product list in oMember, with each position stored as a nested DynamicObject under the
' key "Position_<ProductID>_<VariantID>". gbLoad reads the list from tdProductLists and
' tdProductListPosistions when it can resolve a list ID, and otherwise from the "ProductList"
' client value XML. gbAddProduct, gbDeleteProduct and gbDeletePosition change only the in-memory
' positions. gbSave then writes everything back to the database when EntityRecordID is nonzero, or
' otherwise serialises it as XML into the client value.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums

Public Class ProductLists
    'public
	Public oMember As New DynamicObject

	''' <summary>
	''' Passes 0 for the position ID, so the lookup relies on the list ID alone and then on the zero
	''' entity pair.
	''' </summary>
	Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductListID As Integer) As Boolean
		Return gbLoad(oClientInfo, lProductListID, 0)
	End Function

	Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductListID As Integer, ByVal lProductListPosID As Integer) As Boolean
		Return gbLoad(oClientInfo, lProductListID, lProductListPosID, 0, 0)
	End Function

	''' <summary>
	''' Resolves the list ID in a fixed order: an existing list ID, then the position's parent list,
	''' then the entity pair.
	''' </summary>
	Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductListID As Integer, ByVal lProductListPosID As Integer, ByVal lEntityRecordID As Integer, ByVal lEntityID As Integer) As Boolean
		'laden der Bestellinfo aus Datenbank oder ClientValue
		Dim oXmlDoc As New XmlDocument
		Dim sClientValueXml As String
		Dim rsData As Recordset
		Dim node As XmlNode
		Dim oMember2 As DynamicObject
		Dim Member As DynamicObjectProperty

		' Looks the given ID up again in tdProductLists, so an ID that matches no row can yield
		' the 0 fallback and fall through to the later lookups.
		If lProductListID <> 0 Then
			lProductListID = DataMethods.glGetDBValue(oClientInfo, "ProductListID", "tdProductLists", "ProductListID=" & lProductListID, 0, wfEnumDataSources.wfTbDaOnly)
		End If
		' A position ID is used only while no list has been resolved.
		If lProductListPosID <> 0 And lProductListID = 0 Then
			lProductListID = DataMethods.glGetDBValue(oClientInfo, "ProductListID", "tdProductListPosistions", "ProductListPosID=" & lProductListPosID, 0, wfEnumDataSources.wfTbDaOnly)
		End If
		If lProductListID = 0 Then
			' This is the last resort; with the shorter overloads it searches for EntityID=0 AND
			' EntityRecordID=0.
			lProductListID = DataMethods.glGetDBValue(oClientInfo, "ProductListID", "tdProductLists", "EntityID=" & lEntityID & " AND EntityRecordID=" & lEntityRecordID, 0, wfEnumDataSources.wfTbDaOnly)
		End If
		' Replacing oMember discards any positions and values from an earlier load.
		oMember = New DynamicObject
		If lProductListID <> 0 Then
			rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductLists", "ProductListID=" & lProductListID, , , wfEnumDataSources.wfTbDaOnly)
			DynamicObjectTools.gbInit(oMember, rsData)
			rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductListPosistions", "ProductListID=" & oMember.lProp("ProductListID"), , , wfEnumDataSources.wfTbDaOnly)
			Do Until rsData.EOF
				oMember2 = New DynamicObject
				DynamicObjectTools.gbInit(oMember2, rsData)
				' Keys each position by product and variant, e.g. ProductID 12 with VariantID 3
				' becomes "Position_12_3"; a second row with the same pair overwrites the first.
				oMember.Prop("Position_" & oMember2.sProp("ProductID") & "_" & oMember2.sProp("VariantID")) = oMember2
				rsData.MoveNext()
			Loop
		Else
			' No database list was found, so the list is rebuilt from the XML that gbSave stores
			' in the client value.
			sClientValueXml = ClientValues.gsGetClientValue(oClientInfo, "ProductList")
			oXmlDoc.loadXML(sClientValueXml)
			DynamicObjectTools.gbInit(oMember, sClientValueXml)
			' entfernen vorhandene Positionen
			For Each Member In oMember
				If Member.sName = "Position" Then
					oMember.gbRemoveProperty("Position")
				End If
			Next
			' laden der Einzelpositionen aus dem Xml mit dynamischen Einzel-Variablen
			For Each node In oXmlDoc.selectNodes("//*/Position/Values")
				oMember2 = New DynamicObject
				DynamicObjectTools.gbInit(oMember2, node.xml)
				oMember.Prop("Position_" & oMember2.sProp("ProductID") & "_" & oMember2.sProp("VariantID")) = oMember2
			Next
		End If
		Return True
	End Function

	Public Function gbSave(ByVal oClientInfo As ClientInfo) As Boolean
		'speichern der ProductListinfo in der Datenbank oder ClientValue
		Dim sValues As FastString
		Dim sPosition As String
		Dim sSQLFields As String
		Dim sSQLValues As String
		Dim sCommand As String
		Dim rsData As Recordset
		Dim rsPositionData As Recordset
		Dim oProductListPos As DynamicObject
		Dim Member As DynamicObjectProperty
		Dim bInsertNew As Boolean

		' A nonzero EntityRecordID selects database storage; otherwise the list lives only in the
		' client value.
		If oMember.lProp("EntityRecordID") <> 0 Then
			If oMember.lProp("ProductListID") = 0 Then
				' A list without an ID gets a freshly allocated one and is inserted rather than
				' updated.
				oMember.Prop("ProductListID") = RecordID.glGetNextRecordID(oClientInfo, "tdProductLists")
				bInsertNew = True
			Else
				bInsertNew = False
			End If
			' The list row's recordset is handed to the expression builders; for a newly allocated
			' ID it is read before that row exists.
			rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductLists", "ProductListID=" & oMember.lProp("ProductListID"), , , wfEnumDataSources.wfTbDaOnly)
			If bInsertNew Then
				sSQLFields = ""
				sSQLValues = ""
				DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oMember, rsData, "", sSQLFields, sSQLValues)
				If Not sSQLFields = "" Then
					sCommand = "INSERT INTO tdProductLists(" & sSQLFields & ") VALUES (" & sSQLValues & ")"
					DataMethods2.glDBExecute(oClientInfo, sCommand)
				End If
			Else
				sSQLValues = ""
				DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oMember, rsData, "", sSQLValues)
				If Not sSQLValues = "" Then
					DataMethods2.glDBUpdate(oClientInfo, "tdProductLists", sSQLValues, "ProductListID=" & oMember.lProp("ProductListID"))
				End If
			End If

			' All stored positions are deleted and then re-inserted from oMember, so positions
			' removed in memory disappear from the table.
			DataMethods2.glDBDelete(oClientInfo, "tdProductListPosistions", "ProductListID=" & oMember.lProp("ProductListID"))
			rsPositionData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductListPosistions", "ProductListID=" & oMember.lProp("ProductListID"), , , wfEnumDataSources.wfTbDaOnly)

			For Each Member In oMember
				If StringFunctions.Left(Member.sName, 9) = "Position_" Then
					oProductListPos = CType(Member.vntValue, DynamicObject)
					' Stamps the list ID on each position, which covers positions added before the
					' list had an ID.
					oProductListPos.Prop("ProductListID") = oMember.lProp("ProductListID")
					sSQLFields = ""
					sSQLValues = ""
					' Existing positions keep their ProductListPosID; new ones get the next free
					' ID.
					If oProductListPos.lProp("ProductListPosID") = 0 Then
						oProductListPos.Prop("ProductListPosID") = RecordID.glGetNextRecordID(oClientInfo, "tdProductListPosistions")
					End If
					DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oProductListPos, rsPositionData, "", sSQLFields, sSQLValues)
					If Not sSQLFields = "" Then
						sCommand = "INSERT INTO tdProductListPosistions (" & sSQLFields & ") VALUES (" & sSQLValues & ")"
						DataMethods2.glDBExecute(oClientInfo, sCommand)
					End If
				End If
			Next

		Else
			'XML-Daten Produkte
			sValues = New FastString
			' The layout is a Values root holding one element per scalar property plus one
			' Position element per position, which gbLoad reads back.
			sValues.bAppend("<Values>" & StringFunctions.vbCrLf)
			For Each Member In oMember
				If StringFunctions.Left(Member.sName, 9) = "Position_" Then
					sPosition = "<Position>" & DynamicObjectTools.gsXml(CType(Member.vntValue, DynamicObject)) & "</Position>"
					sValues.bAppend(sPosition & StringFunctions.vbCrLf)
				Else
					' The property name becomes the element name, and the value is formatted by
					' msFormatVariantValue.
					sValues.bAppend("<" & Member.sName & ">" & msFormatVariantValue(Member.vntValue) & "</" & Member.sName & ">" & StringFunctions.vbCrLf)
				End If
			Next
			sValues.bAppend("</Values>" & StringFunctions.vbCrLf)
			ClientValues.gbSetClientValue(oClientInfo, "ProductList", sValues.sString)
		End If

		Return True
	End Function

	Public Function gbAddProduct(ByVal oClientInfo As ClientInfo, lProductID As Integer, lVariantID As Integer) As Boolean
		Dim oProductList As New DynamicObject

		' Adding an existing product/variant pair changes nothing.
		If Not oMember.bPropExists("Position_" & lProductID & "_" & lVariantID) Then
			oProductList.Prop("ProductID") = lProductID
			oProductList.Prop("VariantID") = lVariantID
			' Copies the current list ID, which is 0 until the list is saved.
			oProductList.Prop("ProductListID") = oMember.lProp("ProductListID")
			oMember.Prop("Position_" & oProductList.sProp("ProductID") & "_" & oProductList.sProp("VariantID")) = oProductList
		End If
		Return True
	End Function

	Public Function gbDeleteProduct(ByVal oClientInfo As ClientInfo, lProductID As Integer, lVariantID As Integer) As Boolean

		' Removes the position by its key.
		oMember.gbRemoveProperty("Position_" & lProductID & "_" & lVariantID)

		Return True
	End Function

	''' <summary>
	''' Scans every position for a matching ProductListPosID and removes it by its product/variant
	''' key.
	''' </summary>
	Public Function gbDeletePosition(ByVal oClientInfo As ClientInfo, lProductListPosID As Integer) As Boolean
		Dim Member As DynamicObjectProperty
		Dim oProductList As DynamicObject

		For Each Member In oMember
			If StringFunctions.Left(Member.sName, 9) = "Position_" Then
				oProductList = CType(Member.vntValue, DynamicObject)
				If oProductList.lProp("ProductListPosID") = lProductListPosID Then
					gbDeleteProduct(oClientInfo, oProductList.lProp("ProductID"), oProductList.lProp("VariantID"))
				End If
			End If
		Next
		Return True
	End Function

	''' <summary>
	''' Turns a scalar into element text: a DB null becomes an empty string, dates go through
	''' gdtCDate, and strings and other types are XML-encoded.
	''' </summary>
	Private Shared Function msFormatVariantValue(vntValue As Object) As String
		Dim iVart As DataTypeFunctions.wfEnumDataTypes
		Dim sVal As String

		sVal = ""
		If DataTypeFunctions.IsDBNull(vntValue) Then
			sVal = ""
		Else
			iVart = DataTypeFunctions.glGetDataType(vntValue)
			If iVart = DataTypeFunctions.wfEnumDataTypes.wfDate Then
				If DataTypeFunctions.gbDate(vntValue) Then
					sVal = CStr(DataTypeFunctions.gdtCDate(CStr(vntValue)))
				End If
			ElseIf iVart = DataTypeFunctions.wfEnumDataTypes.wfString Then
				sVal = XmlFunctions.gsXMLEncode(CStr(vntValue))
			ElseIf iVart = DataTypeFunctions.wfEnumDataTypes.wfDecimal Then
				' A decimal with at most two places gets a grouped two-decimal format, e.g. 1234.5
				' becomes "1,234.50"; 1234.567 is not equal to its rounded value and goes through
				' CStr instead.
				If DataTypeFunctions.gcRound(CDec(vntValue), 2) = CDec(vntValue) Then
					sVal = StringFunctions.Format(CDec(vntValue), "#,##0.00")
				Else
					sVal = CStr(CDec(vntValue))
				End If
			Else
				sVal = XmlFunctions.gsXMLEncode(CStr(vntValue))
			End If
		End If
		Return sVal
	End Function
End Class
