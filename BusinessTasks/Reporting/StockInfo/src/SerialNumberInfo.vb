Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums

Public Class StockSerialNumberIndexAll
	Implements IRptInterface

	''' <summary>
	''' Returns the translated fixed title. sParams does not affect it.
	''' </summary>
	Private Function gsGetRptCaption(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption
		Return gsTranslate(oClientInfo, "Seriennummernverzeichnis")
	End Function

	''' <summary>
	''' Every info-string kind gets Nothing, so this report adds no info line and no empty-report
	''' message.
	''' </summary>
	Private Function gsGetRptInfoString(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
		Return Nothing
	End Function

	''' <summary>
	''' Six columns, each with a width string, a German description key and left alignment; "*"
	''' marks the description column. The keys are translated at the end by gbTranslateDescriptions.
	''' They line up in order with the six fields after EntityProducts in grsGetRptBody.
	''' </summary>
	Private Function goGetRptHeader(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
		Dim oHdr As clsRptHeader
		oHdr = New clsRptHeader
		oHdr.gAddItem("80", "Artikelnr.", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("120", "Seriennummer", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("100", "Status", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("80", "Lager", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("100", "Variante", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gbTranslateDescriptions(oClientInfo, "", "*")
		goGetRptHeader = oHdr
	End Function

	''' <summary>
	''' Returns one page of serial numbers. It uses the same msTables and msGetClause as
	''' glGetRptPageCount, so a page number valid there addresses rows here.
	''' </summary>
	Private Function grsGetRptBody(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As dorrador.Sys.Data.Recordset Implements IRptInterface.grsGetRptBody
		Dim sPageSize As String
		Dim rs As Recordset
		Dim sTables As String
		Dim sFields As String
		Dim sClause As String
		Dim sOrder As String


		' The page size is kept as text here and turned back into a number with CInt when the page
		' is fetched.
		sPageSize = CStr(glGetPageSize(oClientInfo, wfEnumPageSize.wfIsReportPageSize))
		sTables = msTables(oClientInfo, sParams)

		' '&nbsp;' is joined to the serial number inside SQL, so the returned value starts with
		' that HTML entity. The CASE labels are translated first and quoted by gsStr2Sql, so the
		' database returns them as literals. The WHENs are tested in order, and IsUsed = 0 wins
		' over any stock link. For example, IsUsed = 1 with a stock warehouse gives "Auf Lager",
		' and IsUsed = 1 without one gives "Entnommen". Because the last two WHENs cover both NULL
		' and NOT NULL, SerialState is never NULL.
		sFields = "p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, " &
				"'&nbsp;' +  s.SerialNumber as SerialNumber, " & _
					" SerialState = CASE  " & _
					" WHEN (s.IsUsed = 0) " & _
					"      THEN " & DataTools.gsStr2Sql(gsTranslate(oClientInfo, "Unbenutzt")) & " " & _
					"  WHEN (ss.StockWarehouseID Is Not Null) " & _
					"      THEN " & DataTools.gsStr2Sql(gsTranslate(oClientInfo, "Auf Lager")) & " " & _
					"  WHEN (ss.StockWarehouseID Is Null) " & _
					"      THEN " & DataTools.gsStr2Sql(gsTranslate(oClientInfo, "Entnommen")) & " " & _
					"  END," & _
				"w.WarehouseDesc," & _
				"pv.VariantDesc"

		sClause = msGetClause(oClientInfo, sParams)

		sOrder = gsGetXMLText(sParams, "cboOrder", "p.ProductNumber, s.SerialNumber")
		' cboOrder goes into ORDER BY as text, so it is kept only as a list of this query's columns, each
		' with an optional ASC or DESC; any other value falls back to the default order.
		If Not StockChargeTrace.mbIsOrderByList(sOrder, "EntityProducts|ProductNumber|Matchcode|SerialNumber|SerialState|WarehouseDesc|VariantDesc|" &
			"p\.ProductID|p\.ProductNumber|p\.Matchcode|s\.SerialNumber|w\.WarehouseDesc|pv\.VariantDesc") Then sOrder = "p.ProductNumber, s.SerialNumber"

		' The page number is passed on unchanged. The empty argument after sClause is left empty,
		' and entities are resolved by the data layer.
		rs = DataMethods.grsGetDBRecordsetPage(oClientInfo,
						 lPage, CInt(sPageSize), sFields, sTables, sClause, "", sOrder, wfEnumDataSources.wfResolveEntities)
		grsGetRptBody = rs

	End Function

	Private Function goGetRptFooter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter
		Return Nothing
	End Function

	''' <summary>
	''' Counts rows over the same joins and filter as the body and rounds up to whole pages. For
	''' example, 45 rows at page size 20 gives (44 \ 20) + 1 = 3. With 0 rows, lPageCount keeps its
	''' default 0. sInfoText is never set.
	''' </summary>
	Private Function glGetRptPageCount(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount
		Dim lPageCount As Integer
		Dim lPageSize As Integer
		Dim lItems As Integer

		lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfIsReportPageSize)
		lItems = DataMethods.glGetDBCount(oClientInfo,
							  msTables(oClientInfo, sParams),
							  msGetClause(oClientInfo, sParams),
							  "*", wfEnumDataSources.wfResolveEntities)

		If lItems > 0 Then
			lPageCount = ((lItems - 1) \ lPageSize) + 1
		End If

		glGetRptPageCount = lPageCount
	End Function

	''' <summary>
	''' Unlike the other members it is Public, but it returns Nothing as well, so the report has no
	''' group footers.
	''' </summary>
	Public Function goGetRptGroupFooter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter
		Return Nothing
	End Function

	''' <summary>
	''' The ON clauses bind from the inside out. sw is joined to sm and w, that group is joined to
	''' ss by StockwarehouseID, and the whole block is then joined to s. Because sm.ProductID =
	''' p.ProductID sits in the outer ON, a stock row counts only when its stock main belongs to the
	''' serial's product; otherwise every ss/sw/w column is NULL. The inner join drops serials
	''' without a product row. A serial matched by several stock rows appears once per match.
	''' </summary>
	Private Function msTables(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As String
		Dim sReturn As String

		sReturn = "tdSerialNumbers s INNER JOIN " & _
			"tdProducts p ON s.ProductID=p.ProductID " & _
			" LEFT JOIN tdProductVariants pv ON s.VariantID=pv.VariantID " & _
			" LEFT JOIN tdStockSerialNumbers ss " & _
			" LEFT JOIN tdStockWarehouses sw  " & _
			"  LEFT JOIN tdStockMain sm ON sw.StockMainID=sm.StockMainID " & _
			" LEFT JOIN tdWarehouses w ON sw.WarehouseID=w.WarehouseID " & _
			" ON ss.StockwarehouseID=sw.StockwarehouseID " & _
			" ON ss.IdentGroup=s.IdentGroup and sm.ProductID=p.ProductID "

		msTables = sReturn
	End Function

	''' <summary>
	''' Builds the WHERE text shared by body and page count. Each piece is ANDed on with
	''' gsClauseAnd. In the gsBuildClauseFromXML spec, each "param:expression;" entry names a
	''' parameter, and $1 in the expression takes that parameter's value.
	''' </summary>
	Private Function msGetClause(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As String
		Dim sClause As String
		Dim sProductGroup As String
		Dim sTreeFilter As String
		Dim sSerialState As String
		Dim sPermissionClause As String
		sClause = ""

		sClause = gsClauseAnd(sClause, gsBuildClauseFromXML("txtWarehouseFromExt:w.WarehouseDesc>='$1';" &
										"txtWarehouseToExt:w.WarehouseDesc<='$1';" &
										"txtProductFromExt:p.ProductNumber>='$1';" &
										"txtProductToExt:p.ProductNumber<='$1';" &
										"txtSerialNumberFrom:s.SerialNumber>='$1';" &
										"txtSerialNumberTo:s.SerialNumber<='$1';", sParams))

		' Without chkSubGroups, only the exact group matches. With it, the group's
		' ProductGroupTree path is looked up and every group whose path starts with it is
		' included, the group itself among them. If no path is found, the code falls back to the
		' exact match, because LIKE '%' would match every group.
		sProductGroup = gsGetXMLText(sParams, "cboProductGroup", "")
		If sProductGroup <> "" Then
			If gsGetXMLText(sParams, "chkSubGroups", "") = "" Then
				sClause = gsClauseAnd(sClause,
									  "p.ProductGroup=" & DataTools.gsStr2Sql(sProductGroup))
			Else
				sTreeFilter = DataMethods.gsGetDBValue(oClientInfo,
									   "ProductGroupTree",
									   "tdProductGroups",
									   "ProductGroupName=" & DataTools.gsStr2Sql(sProductGroup),
									   "", wfEnumDataSources.wfResolveEntities)

				If sTreeFilter <> "" Then
					sClause = gsClauseAnd(sClause,
										  "p.ProductGroup IN " &
										  "(SELECT ProductGroupName " &
										  "FROM tdProductGroups " &
										  "WHERE ProductGroupTree LIKE " & DataTools.gsStr2Sql(sTreeFilter & "%") & ")")
				Else
					sClause = gsClauseAnd(sClause,
										  "p.ProductGroup=" & DataTools.gsStr2Sql(sProductGroup))
				End If
			End If
		End If


		' "onstock" requires a stock row plus a journal line for the same ident group and product.
		' "taken" requires a journal line but no stock row, and "unused" requires neither. Any
		' other value, including empty, adds no filter. These tests use journal rows, not s.IsUsed
		' as the SerialState column does.
		sSerialState = gsGetXMLText(sParams, "cboSerialState", "")
		If sSerialState = "onstock" Then
			sClause = gsClauseAnd(sClause,
	  "((ss.StockWarehouseID IS NOT NULL) " &
	  "AND EXISTS " &
	  "(SELECT * " &
	  " FROM tdStockJournalSerialNumbers as sjsn " &
	  " inner join tdStockJournalWarehouse on sjsn.JournalWarehouseID = tdStockJournalWarehouse.JournalWarehouseID " &
	  " inner join tdStockJournalMain as sjm on tdStockJournalWarehouse.JournalMainID = sjm.JournalMainID " &
	  " WHERE sjsn.IdentGroup = s.IdentGroup and sjm.ProductID=p.ProductID " &
	  "))")
		ElseIf sSerialState = "taken" Then
			sClause = gsClauseAnd(sClause,
	  "((ss.StockWarehouseID IS NULL) AND " &
	  "EXISTS " &
	  "(SELECT * " &
	  " FROM tdStockJournalSerialNumbers as sjsn " &
	  " inner join tdStockJournalWarehouse on sjsn.JournalWarehouseID = tdStockJournalWarehouse.JournalWarehouseID " &
	  " inner join tdStockJournalMain as sjm on tdStockJournalWarehouse.JournalMainID = sjm.JournalMainID " &
	  " WHERE sjsn.IdentGroup = s.IdentGroup and sjm.ProductID=p.ProductID))")
		ElseIf sSerialState = "unused" Then
			sClause = gsClauseAnd(sClause,
	  "((ss.StockWarehouseID IS NULL) AND " &
	  "NOT EXISTS " &
	  "(SELECT * " &
	  " FROM tdStockJournalSerialNumbers as sjsn " &
	  " inner join tdStockJournalWarehouse on sjsn.JournalWarehouseID = tdStockJournalWarehouse.JournalWarehouseID " &
	  " inner join tdStockJournalMain as sjm on tdStockJournalWarehouse.JournalMainID = sjm.JournalMainID " &
	  " WHERE sjsn.IdentGroup = s.IdentGroup and sjm.ProductID=p.ProductID))")
		End If

		' The permission text is written against tdProducts, but this query names products p, so
		' the prefix is rewritten before ANDing.
		sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(
			oClientInfo,
			"Products",
			"")

		If sPermissionClause <> "" Then
			sPermissionClause =
				Replace(sPermissionClause, "tdProducts.", "p.", False)
			sClause = gsClauseAnd(sClause, sPermissionClause)
		End If


		' Guarantees a non-empty WHERE, so an unfiltered call still yields valid SQL.
		If sClause = "" Then sClause = " 1=1 "

		msGetClause = sClause

	End Function

End Class

''' <summary>
''' Movement history of one product's serial numbers. Each serial's rows share RptGroupValue (its
''' IdentGroup). gsGetRptInfoString reads RptGroupValue and txtProductNumberExt from sParams to
''' build the per-group heading. glGetRptPageCount returns 0 unless the product has serial-number
''' dimensions.
''' </summary>
Public Class StockSerialNumberTrace
	Implements IRptInterface

	''' <summary>
	''' The title is translated, and the translated text is then passed to gsTranslate again.
	''' </summary>
	Private Function gsGetRptCaption(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As String Implements IRptInterface.gsGetRptCaption
		Dim sType As String
		sType = gsTranslate(oClientInfo, "Artikel-Seriennummernverfolgung")

		Return gsTranslate(oClientInfo, sType)
	End Function

	''' <summary>
	''' wfInfoAlways gives a heading for the serial named by RptGroupValue. wfInfoIfEmpty explains
	''' an empty report. Any other kind returns "".
	''' </summary>
	Private Function gsGetRptInfoString(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
		Dim sText As String
		Dim rs As dorrador.Sys.Data.Recordset
		Dim sSQL As String
		Dim sFields As String

		sText = ""

		If nInfoString = wfEnumRptInfoStrings.wfInfoAlways Then
			' "Auf Lager" here needs a stock row and any journal line for the ident group,
			' whatever its product. The other two branches check journal lines of this product
			' only. A serial with a stock row but no journal line matches no WHEN, so SerialState
			' is NULL.
			sFields = "p.ProductNumber," &
						"d.DimensionName," &
						"'&nbsp;' +  sn.SerialNumber as SerialNumber," &
						"SerialState = CASE" &
						"    WHEN (ssn.StockWarehouseID Is Not Null)" &
						"        AND EXISTS (SELECT * FROM tdStockJournalSerialNumbers sjsn" &
						"                WHERE sjsn.IdentGroup = sn.IdentGroup)" &
						"        THEN " & DataTools.gsStr2Sql(gsTranslate(oClientInfo, "Auf Lager")) &
						"    WHEN (ssn.StockWarehouseID Is Null)" &
						"        AND EXISTS (SELECT * FROM tdStockJournalSerialNumbers as sjsn" &
						"                    INNER JOIN tdStockJournalWarehouse as sjw" &
						"                        INNER JOIN tdStockJournalMain as sjm" &
						"                        ON sjm.JournalMainID = sjw.JournalMainID" &
						"                    ON sjw.JournalWarehouseID = sjsn.JournalWarehouseID" &
						"                    where sjsn.IdentGroup = sn.IdentGroup " &
						"and sjm.ProductID=p.ProductID)" &
						"        THEN " & DataTools.gsStr2Sql(gsTranslate(oClientInfo, "Entnommen")) &
						"    WHEN (ssn.StockWarehouseID Is Null)" &
						"        AND NOT EXISTS (SELECT * FROM tdStockJournalSerialNumbers as sjsn" &
						"                    INNER JOIN tdStockJournalWarehouse as sjw" &
						"                        INNER JOIN tdStockJournalMain as sjm" &
						"                        ON sjm.JournalMainID = sjw.JournalMainID" &
						"                    ON sjw.JournalWarehouseID = sjsn.JournalWarehouseID" &
						"                    where sjsn.IdentGroup = sn.IdentGroup" &
						" and sjm.ProductID=p.ProductID)" &
						"        THEN " & DataTools.gsStr2Sql(gsTranslate(oClientInfo, "Unbenutzt")) &
						"    End"

			' The inner join on tdDimensions drops serials without a dimension. ssn, sw and sm are
			' inner-joined together and then left-joined as one block. So a stock row counts only
			' if its warehouse and stock main exist and match the serial's product and variant;
			' otherwise the ssn columns are NULL.
			sSQL = "tdSerialNumbers sn"
			sSQL = sSQL & " INNER JOIN tdProducts p ON sn.ProductID = p.ProductID"
			sSQL = sSQL & " INNER JOIN tdDimensions d ON sn.DimensionID = d.DimensionID"
			sSQL = sSQL & " LEFT OUTER JOIN tdStockSerialNumbers as ssn"
			sSQL = sSQL & "     INNER JOIN tdStockWarehouses as sw"
			sSQL = sSQL & "         INNER JOIN tdStockMain as sm"
			sSQL = sSQL & "         ON sm.StockMainID = sw.StockMainID"
			sSQL = sSQL & "     ON sw.StockWarehouseID = ssn.StockWarehouseID"
			sSQL = sSQL & " ON sn.IdentGroup = ssn.IdentGroup"
			sSQL = sSQL & "     and sm.ProductID=p.ProductID"
			sSQL = sSQL & "     and sw.VariantID=sn.VariantID"


			' Filters by ident group and product number. The fields below are read from the
			' recordset's current row.
			rs = DataMethods.grsGetDBRecordset(oClientInfo,
				sFields, sSQL,
				"(sn.IdentGroup=" & DataTools.gsStr2Sql(gsGetXMLText(sParams, "RptGroupValue", "")) &
												") AND (p.ProductNumber=" & DataTools.gsStr2Sql(gsGetXMLText(sParams, "txtProductNumberExt", "")) & ")",
				"", "", wfEnumDataSources.wfResolveEntities)


			' For example, product 1000, dimension "SN" and serial X7 give "Artikelnummer: 1000;
			' SN: &nbsp;X7; Status: …", with the labels translated. The dimension name serves as
			' the label of the serial.
			sText = gsTranslate(oClientInfo, "Artikelnummer") & ": " & rs.Fields("ProductNumber").sValue & "; " & _
					rs.Fields("DimensionName").sValue & ": " & _
					rs.Fields("SerialNumber").sValue & "; " & _
					gsTranslate(oClientInfo, "Status") & ": " & _
					gsTranslate(oClientInfo,
								rs.Fields("SerialState").sValue)

		ElseIf nInfoString = wfEnumRptInfoStrings.wfInfoIfEmpty Then
			' txtProductNumber (not txtProductNumberExt) is read here and converted with CInt as a
			' product ID for mlGetDimensionCount. No message is produced when the product has at
			' least one serial dimension.
			If gsGetXMLText(sParams, "txtProductNumber", "") = "" Then
				sText = gsTranslate(oClientInfo, "Sie müssen eine gültige Artikelnummer angeben.")
			Else
				If mlGetDimensionCount(oClientInfo, CInt(gsGetXMLText(sParams,
											  "txtProductNumber",
											  "0"))) <= 0 Then

					sText = gsTranslate(oClientInfo,
														"Sie müssen einen Artikel angeben, der Dimensionen vom Typ ""Seriennummer"" besitzt.")
				End If
			End If
		End If

		gsGetRptInfoString = sText
	End Function

	''' <summary>
	''' Five columns, matching MovementName, PosID, MovementDate, WarehouseDesc and ReferenceInfo in
	''' the body. The other body fields carry RptGroup, Entity or Hidden aliases.
	''' </summary>
	Private Function goGetRptHeader(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
		Dim oHdr As clsRptHeader

		oHdr = New clsRptHeader
		oHdr.gAddItem("20", "Bew.Art.", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("20", "Pos.Nr.", wfEnumAligns.wfRptAlignRight, "", 0)
		oHdr.gAddItem("140", "Datum", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("90", "Lager", wfEnumAligns.wfRptAlignLeft, "", 0)
		oHdr.gAddItem("*", "Verweis", wfEnumAligns.wfRptAlignLeft, "", 0)

		oHdr.gbTranslateDescriptions(oClientInfo, "", "*")

		goGetRptHeader = oHdr
	End Function

	Private Function grsGetRptBody(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As dorrador.Sys.Data.Recordset Implements IRptInterface.grsGetRptBody
		Dim lPageSize As Integer
		Dim rs As Recordset
		Dim rsTmp As Recordset
		Dim sTables As String
		Dim sFields As String
		Dim sClause As String
		Dim sOrder As String

		lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfIsReportPageSize)

		' RptGroupValue (the IdentGroup) groups rows per serial. ReferenceInfo is selected twice:
		' once as an entity link keyed by its type, and once for display, where it is later
		' replaced by a description.
		sFields = "sn.IdentGroup AS RptGroupValue," &
					" ssp.PosID AS EntityMovementProof," &
					" smt.MovementName," &
					" ssp.PosID," &
					" sjm.MovementDate," &
					" w.WarehouseID AS EntityWarehouses," &
					" w.WarehouseDesc," &
					" ssp.ReferenceInfo AS Entity_hiddenEntityType," &
					" ssp.ReferenceInfo," &
					" ssp.ReferenceEntity AS HiddenEntityType," &
					" sjsn.JournalWarehouseID AS HiddenJW," &
					" ssn.StockWarehouseID AS HiddenSW"


		' Every journal line of the serial's ident group for the same product becomes one row. A
		' serial without journal lines still yields one row with NULLs. The warehouse comes from
		' the journal warehouse (sjw), not the stock one. The session position and movement type
		' hang off the journal main.
		sTables = "tdSerialNumbers As sn" &
							" inner join tdProducts as p on p.ProductID=sn.ProductID" &
							" LEFT OUTER join tdStockJournalSerialNumbers as sjsn" &
							"     left join tdStockJournalWarehouse as sjw" &
							"         left Join tdStockJournalMain as sjm" &
							"             on sjm.JournalMainID = sjw.JournalMainID" &
							"         on sjsn.JournalWarehouseID = sjw.JournalWarehouseID" &
							" on sn.IdentGroup=sjsn.IdentGroup" &
							"     AND sjm.ProductID=p.ProductID" &
							" LEFT OUTER JOIN tdStockSerialNumbers ssn" &
							"     left join tdStockWarehouses as sw" &
							"         left join tdStockMain as sm on sm.StockMainID = sw.StockMainID" &
							"     on sw.StockWarehouseID = ssn.StockWarehouseID" &
							" ON sn.IdentGroup = ssn.IdentGroup" &
							"     and sm.ProductID=sn.ProductID" &
							"     and sw.VariantID=sn.VariantID" &
							" left join tdWarehouses as w on w.WarehouseID=sjw.WarehouseID" &
							" left join tdStockSessionPos as ssp on ssp.PosID = sjm.PosID" &
							" left JOIN tdStockMovementTypes as smt ON ssp.MovementType = smt.MovementID"


		sClause = msGetClause(oClientInfo, sParams)

		' cboOrder goes into ORDER BY as text: only a list of column names (ASC/DESC) passes.
		sOrder = gsGetXMLText(sParams, "cboOrder", "")
		If Not StockChargeTrace.mbIsOrderByList(sOrder) Then sOrder = ""
		' RptGroupValue always comes first, so each serial's rows stay together across pages; the
		' user order, or EntityMovementProof, sorts within a serial. With an empty cboOrder the
		' result is " RptGroupValue, EntityMovementProof".
		sOrder = " RptGroupValue, " &
				  IIf(sOrder <> "",
					  sOrder,
					  "EntityMovementProof")


		rs = DataMethods.grsGetDBRecordsetPage(oClientInfo,
							  lPage, lPageSize, sFields, sTables, sClause, "",
							 sOrder, wfEnumDataSources.wfResolveEntities)


		' The loop edits rsTmp, which is what is returned. Each non-empty ReferenceInfo is
		' replaced by the description gsGetEntityDesc finds for its entity type and key. Empty
		' ones stay as they are.
		rsTmp = DataTools.grsCopyRecordset(rs)

		With rsTmp
			Do While Not .EOF
				If .Fields("ReferenceInfo").sValue <> "" Then
					.Fields("ReferenceInfo").Value = Entities.gsGetEntityDesc(oClientInfo,
												.Fields("hiddenEntityType").sValue,
												.Fields("ReferenceInfo").sValue, 4)
				End If
				.MoveNext()
			Loop
		End With

		grsGetRptBody = rsTmp
	End Function

	Private Function goGetRptFooter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter
		Return Nothing
	End Function

	Private Function goGetRptGroupFooter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter
		Return Nothing
	End Function


	''' <summary>
	''' Returns the default 0 when the product has no serial-number dimensions, so no body is
	''' requested. txtProductNumber defaults to "0" before CInt.
	''' </summary>
	Private Function glGetRptPageCount(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount
		Dim lReturn As Integer
		Dim sClause As String
		Dim lPageSize As Integer
		Dim lItems As Integer
		Dim sTables As String
		Dim lCount As Integer

		lCount = mlGetDimensionCount(oClientInfo,
									CInt(gsGetXMLText(sParams,
													  "txtProductNumber",
													  "0")))

		If lCount <= 0 Then
			Exit Function
		End If

		' This join must match grsGetRptBody's sTables, or the page count and the paged rows
		' disagree.
		sTables = "tdSerialNumbers As sn" &
							" inner join tdProducts as p on p.ProductID=sn.ProductID" &
							" LEFT OUTER join tdStockJournalSerialNumbers as sjsn" &
							"     left join tdStockJournalWarehouse as sjw" &
							"         left Join tdStockJournalMain as sjm" &
							"             on sjm.JournalMainID = sjw.JournalMainID" &
							"         on sjsn.JournalWarehouseID = sjw.JournalWarehouseID" &
							" on sn.IdentGroup=sjsn.IdentGroup" &
							"     AND sjm.ProductID=p.ProductID" &
							" LEFT OUTER JOIN tdStockSerialNumbers ssn" &
							"     left join tdStockWarehouses as sw" &
							"         left join tdStockMain as sm on sm.StockMainID = sw.StockMainID" &
							"     on sw.StockWarehouseID = ssn.StockWarehouseID" &
							" ON sn.IdentGroup = ssn.IdentGroup" &
							"     and sm.ProductID=sn.ProductID" &
							"     and sw.VariantID=sn.VariantID" &
							" left join tdWarehouses as w on w.WarehouseID=sjw.WarehouseID" &
							" left join tdStockSessionPos as ssp on ssp.PosID = sjm.PosID" &
							" left JOIN tdStockMovementTypes as smt ON ssp.MovementType = smt.MovementID"

		sClause = msGetClause(oClientInfo, sParams)

		lItems = DataMethods.glGetDBCount(oClientInfo,
			sTables, sClause, "*", wfEnumDataSources.wfResolveEntities)

		If lItems <= 0 Then
			glGetRptPageCount = 0
			Exit Function
		End If

		lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfIsReportPageSize)

		' For example, 41 rows at page size 20 gives (40 \ 20) + 1 = 3.
		lReturn = ((lItems - 1) \ lPageSize) + 1

		glGetRptPageCount = lReturn
	End Function

	''' <summary>
	''' Unlike the index report, state is tested on the joined row, not with EXISTS. "onstock" and
	''' "taken" both need a journal line in that row, so serials without journal lines drop out
	''' under either. There is no "unused" branch, and other values add no state filter.
	''' </summary>
	Private Function msGetClause(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sParams As String) As String
		Dim sClause As String
		Dim sSerialState As String
		Dim sXMLClause As String
		Dim sphrases() As String
		Dim sPermissionClause As String

		sClause = ""

		sSerialState = gsGetXMLText(sParams, "cboSerialState", "")

		If sSerialState = "onstock" Then
			sClause = "((ssn.StockWarehouseID IS NOT NULL) AND " &
			"(sjsn.JournalWarehouseID IS NOT NULL))"
		ElseIf sSerialState = "taken" Then
			sClause = "((ssn.StockWarehouseID IS NULL) AND " &
			"(sjsn.JournalWarehouseID IS NOT NULL))"
		End If


		sXMLClause = "txtSerialFrom:sn.SerialNumber>='$1';" &
										"txtSerialTo:sn.SerialNumber<='$1'"

		sClause = DataTools.gsClauseAnd(sClause,
					gsBuildClauseFromXML(sXMLClause, sParams))


		' cboDimension holds segments separated by "$::$". Only the first segment, the dimension
		' ID, is used. For example, "12$::$…" filters on DimensionID 12.
		If gsGetXMLText(sParams, "cboDimension", "") <> "" Then
			sphrases = Split(gsGetXMLText(sParams, "cboDimension", ""), "$::$")

			sXMLClause = "sn.DimensionID = " & DataTools.gsStr2Sql(sphrases(0))

			sClause = gsClauseAnd(sClause, sXMLClause)

		End If

		' The product is matched exactly by number through txtProductNumberExt. txtProductNumber,
		' the ID, is used only by the dimension checks.
		sXMLClause =
			"txtProductNumberExt:" &
			"p.ProductNumber='$1'"

		sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sXMLClause, sParams))

		' The movement-type permission text is rewritten to the smt alias before ANDing. There is
		' no " 1=1 " fallback here, so the result may be empty.
		sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(
			oClientInfo,
			"StockMovementTypes",
			"")

		sPermissionClause =
			Replace(sPermissionClause, "tdStockMovementTypes.", "smt.", True)

		sClause = gsClauseAnd(sClause, sPermissionClause)


		msGetClause = sClause
	End Function

	''' <summary>
	''' Counts the product's dimensions whose type flag IsSerialNumber equals -1. It returns 0 when
	''' none exist, and callers treat 0 or less as "no serial dimensions".
	''' </summary>
	Private Function mlGetDimensionCount(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lProductID As Integer) As Integer
		Dim nValue As Integer
		nValue = DataMethods.glGetDBValue(oClientInfo,
										  "COUNT(pd.ProductID) AS DimCount",
										  "tdProductDimensions pd INNER JOIN " &
											"tdDimensions d ON pd.DimensionID = d.DimensionID INNER JOIN " &
											"tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID",
											"dt.IsSerialNumber = - 1 AND pd.ProductID = " & lProductID,
											  0, wfEnumDataSources.wfResolveEntities)
		mlGetDimensionCount = nValue
	End Function

	''' <summary>
	''' Returns one serial-number dimension ID of the product, or 0 if there is none. Top 1 has no
	''' ORDER BY, so with several such dimensions the database decides which one is returned.
	''' </summary>
	Private Function mlGetFirstSerialDimension(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lProductID As Integer) As Integer
		Dim nValue As Integer
		nValue = DataMethods.glGetDBValue(oClientInfo,
										  "Top 1 pd.DimensionID",
										  "tdProductDimensions pd INNER JOIN " &
											"tdDimensions d ON pd.DimensionID = d.DimensionID INNER JOIN " &
											"tdDimensionTypes dt ON d.DimensionType = dt.DimensionTypeID",
											"dt.IsSerialNumber = - 1 AND pd.ProductID = " & lProductID,
											0, wfEnumDataSources.wfResolveEntities)
		mlGetFirstSerialDimension = nValue
	End Function

End Class
