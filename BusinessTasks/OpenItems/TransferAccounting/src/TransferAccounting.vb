' Runs the transfer of open accounting items as a batch server process and reports the items that
' have not been booked yet. BatchTransferProcess is driven through IServerProcess.
' bOpenServerProcess creates a batch row and stores its ID and a "first" flag as client values.
' bGetItemList supplies the TransferIDs. bOpenBatch opens an interface transfer and keeps it in
' oParams for bProcessItem and bCloseBatch. bCloseServerProcess closes the interface transfer with
' a "final" client flag set. OpenReport pages over a derived-table query whose WHERE and ORDER BY
' refer to the aliases built in msGetFields.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.PublicClasses
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Settings
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Data.ClientValues


Public Class BatchTransferProcess
	Implements Sys.Main.IServerProcess
	
	''' <summary>
	''' Ends the interface transfer that bOpenBatch stored in oParams. With no oParams it returns
	''' the default False. With no stored transfer it skips the close and still returns True.
	''' </summary>
	Public Function bCloseBatch(oClientInfo As ClientInfo, sParams As String, oParams As DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bCloseBatch
		Dim oInterface As AccInterface
		Dim vntTransfer As Object
		
		' Get relevant params
		If oParams Is Nothing Then
			Exit Function
		End If
		oInterface = oParams.vntProp("Interface", Nothing)
		vntTransfer = oParams.vntProp("Transfer", Nothing)
		
		If Not IsNothing(vntTransfer) Then
			oInterface.gCloseTransfer(oClientInfo, vntTransfer)
		End If
		
		bCloseBatch = True
	End Function
	
	
	Public Function bCloseServerProcess(oClientInfo As ClientInfo, sParams As String, bCancel As Boolean) As Boolean Implements Sys.Main.IServerProcess.bCloseServerProcess
		Dim oInterface As AccInterface
		Dim vntTransfer As Object
		Dim lDivisionNr As Integer
		
		' Get Interface
		' (done for validation only, error message is written in this function)
		lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
		' The interface is fetched here only so the process fails when none is configured. The
		' third argument is 0 here, unlike the lTargetApp variable passed in bOpenBatch.
		oInterface = BatchTransfer.moGetInterface(oClientInfo, lDivisionNr, 0)
		If oInterface Is Nothing Then
			Exit Function
		End If
		
		' Set final flag
		gbSetClientValue(oClientInfo, "CurrentTransferAccountingFinal", -1)
		
		' End transfer
		oInterface.gCloseTransfer(oClientInfo, vntTransfer)
		
		' Remove final flag
		gbClearClientValue(oClientInfo, "CurrentTransferAccountingFinal")
		
		bCloseServerProcess = True
	End Function
	
	
	''' <summary>
	''' Returns the IDs to process as one semicolon-separated string, e.g. TransferIDs 5, 7 and 9
	''' give "5;7;9" and no rows give "". The filter must stay identical to the one in
	''' bOpenServerProcess, or its existence check would not match this list.
	''' </summary>
	Public Function bGetItemList(oClientInfo As ClientInfo, sParams As String, ByRef sItemList As String) As Boolean Implements Sys.Main.IServerProcess.bGetItemList
		Dim oFS As FastString
		Dim oRs As Recordset
		Dim lDivisionNr As Integer
		Dim sWhere As String
		Dim lItemType As Integer
		Dim dtDateFrom As Date
		Dim dtDateTo As Date
		Dim lFirst As Boolean
		
		oFS = New FastString
		
		lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
		lItemType = glCInt(gsGetXMLText(sParams, "cboItemType", ""))
		dtDateFrom = gdtCDate(gsGetXMLText(sParams, "txtDateFrom", ""))
		dtDateTo = gdtCDate(gsGetXMLText(sParams, "txtDateTo", ""))
		' Only rows whose TransferStatus is not 1 are listed. Each further condition is passed to
		' gsClauseAnd with a flag that is false for item type 0 and for dates that gbDate rejects.
		sWhere = "TransferStatus<>1"
		sWhere = gsClauseAnd(sWhere, "ItemType=" & lItemType, lItemType <> 0)
		sWhere = gsClauseAnd(sWhere, "DivisionNr=" & lDivisionNr)
		sWhere = gsClauseAnd(sWhere, "LogDate>=" & gsDate2Sql(dtDateFrom), gbDate(dtDateFrom))
		sWhere = gsClauseAnd(sWhere, "LogDate<=" & gsDate2Sql(dtDateTo), gbDate(dtDateTo))
		' Results are sorted by TransferID, so items are processed in ID order.
		oRs = grsGetDBRecordset(oClientInfo, "TransferID", "tdTransferAccounting", sWhere, "", "TransferID", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault)
		Do Until oRs.EOF
			' Separator
			If lFirst Then
				oFS.bAppend(";")
			Else
				lFirst = True
			End If
			
			' Add value
			oFS.bAppend(oRs(0).sValue)
			' Next
			oRs.MoveNext()
		Loop 
		oRs.Close()
		sItemList = oFS.sString
		
		bGetItemList = True
	End Function
	
	
	''' <summary>
	''' Prepares one batch run and returns False at each failure point. The interface, the open
	''' transfer, the target application and the batch ID are saved in oParams, which bProcessItem
	''' and bCloseBatch read back.
	''' </summary>
	Public Function bOpenBatch(oClientInfo As ClientInfo, sParams As String, oParams As DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bOpenBatch
		Dim lDivisionNr As Integer
		Dim oInterface As AccInterface
		Dim lTargetApp As Integer
		Dim oTransferParams As DynamicObject
		Dim vntTransfer As Object
		Dim bFirst As Boolean
		
		' Has to be "transfer by date"
		lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
		oInterface = BatchTransfer.moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
		If oInterface Is Nothing Then
			Exit Function
		End If
		
		' Open transfer
		vntTransfer = oInterface.goInitTransfer(oClientInfo, lDivisionNr)
		' Without a transfer object nothing is stored in oParams, so bCloseBatch later finds no
		' transfer to close.
		If IsNothing(vntTransfer) Then
			Exit Function
		End If
		
		' Save Params in oParams
		oParams.Prop("Interface") = oInterface
		oParams.Prop("Transfer") = vntTransfer
		oParams.Prop("TargetApp") = lTargetApp
		oParams.Prop("TransferBatch") = glGetClientValue(oClientInfo, "CurrentTransferAccountingBatch", 0)
		
		' Set filter params
		oTransferParams = New DynamicObject
		oTransferParams.Prop("TransferType") = 1
		oTransferParams.Prop("DateFrom") = gdtCDate(gsGetXMLText(sParams, "txtDateFrom", ""))
		oTransferParams.Prop("DateTo") = gdtCDate(gsGetXMLText(sParams, "txtDateTo", ""))
		' The batch ID comes from the client value written by bOpenServerProcess, via oParams.
		oTransferParams.Prop("BatchID") = oParams.lProp("TransferBatch", 0)
		
		' Start transfer
		bFirst = (glGetClientValue(oClientInfo, "CurrentTransferAccountingBatchFirst", 0) = -1)
		Call gbSetClientValue(oClientInfo, "CurrentTransferAccountingBatchFirst", 0)
		If Not oInterface.gbStartTransfer(oClientInfo, vntTransfer, oTransferParams, bFirst) Then
			' A generic message is added only when the interface left no error of its own, so its
			' more specific errors are not duplicated.
			If oClientInfo.oErrors.lCount = 0 Then
				Call oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Interner Fehler bei Fibu-Übergabe: Datenheader konnte nicht geschrieben werden"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorInternal, 0)
			End If
			Exit Function
		End If
		
		' Clear "first" flag
		Call gbSetClientValue(oClientInfo, "CurrentTransferAccountingBatchFirst", 0)
		
		bOpenBatch = True
	End Function
	
	
	''' <summary>
	''' Validates that open items exist and then creates the batch header. No batch row is written
	''' when nothing matches the filter. In that case an info message is added and False is
	''' returned.
	''' </summary>
	Public Function bOpenServerProcess(oClientInfo As ClientInfo, sParams As String) As Boolean Implements Sys.Main.IServerProcess.bOpenServerProcess
		Dim sItemID As String
		Dim sTransferBatchDesc As String
		Dim lTransferBatchID As Integer
		Dim lDivisionNr As Integer
		Dim sSQL As String
		Dim sWhere As String
		Dim lItemType As Integer
		Dim dtDateFrom As Date
		Dim dtDateTo As Date
		
		lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
		lItemType = glCInt(gsGetXMLText(sParams, "cboItemType", ""))
		dtDateFrom = gdtCDate(gsGetXMLText(sParams, "txtDateFrom", ""))
		dtDateTo = gdtCDate(gsGetXMLText(sParams, "txtDateTo", ""))
		sTransferBatchDesc = gsGetXMLText(sParams, "txtBatchDesc", "")
		
		' Get keys of items to transfer
		sWhere = "TransferStatus<>1"
		sWhere = gsClauseAnd(sWhere, "ItemType=" & lItemType, lItemType <> 0)
		sWhere = gsClauseAnd(sWhere, "DivisionNr=" & lDivisionNr)
		sWhere = gsClauseAnd(sWhere, "LogDate>=" & gsDate2Sql(dtDateFrom), gbDate(dtDateFrom))
		sWhere = gsClauseAnd(sWhere, "LogDate<=" & gsDate2Sql(dtDateTo), gbDate(dtDateTo))
		If Not gbDBExists(oClientInfo, "TransferID", "tdTransferAccounting", sWhere, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault) Then
			Call oClientInfo.oErrors.bAdd(0, gsTranslate(oClientInfo, "Keine offenen Übergabesätze vorhanden!"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorInfo, 0)
			Exit Function
		End If
		
		' Create new transfer batch
		lTransferBatchID = glGetNextRecordID(oClientInfo, "tdTransferAccountingBatches")
		sSQL = "INSERT INTO tdTransferAccountingBatches(" & _
			"BatchID," & _
			"UserID," & _
			"BatchDesc," & _
			"BatchDate," & _
			"DivisionNr)  VALUES (" & _
			lTransferBatchID & "," & _
			gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & _
			gsStr2Sql(sTransferBatchDesc) & "," & _
			gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & "," & _
			lDivisionNr & ")"
		glDBExecute(oClientInfo, sSQL)
		
		' These client values connect this call to bOpenBatch: the batch ID is copied into oParams
		' there, and -1 marks that the next batch is the first of the process.
		Call gbSetClientValue(oClientInfo, "CurrentTransferAccountingBatch", lTransferBatchID)
		Call gbSetClientValue(oClientInfo, "CurrentTransferAccountingBatchFirst", -1)
		
		bOpenServerProcess = True
	End Function
	
	
	''' <summary>
	''' Transfers one item with the objects stored by bOpenBatch. sItemID is a TransferID from
	''' bGetItemList, and CInt fails on a non-numeric value. The result of gbTransferItem is not
	''' used; this method returns True once the call completes.
	''' </summary>
	Public Function bProcessItem(oClientInfo As ClientInfo, sParams As String, oParams As DynamicObject, sItemID As String) As Boolean Implements Sys.Main.IServerProcess.bProcessItem
		' Transfer item
		BatchTransfer.gbTransferItem( _
		oClientInfo, CInt(sItemID), _
		oParams.lProp("TransferBatch", 0), _
		oParams.vntProp("Interface", Nothing), _
		oParams.vntProp("Transfer", Nothing), _
		oParams.lProp("TargetApp", 0))
		
		bProcessItem = True
	End Function
	
End Class



Public Class OpenReport
	Implements Reporting.wfIRptInterface.IRptInterface
	
	Private Function wfIRptInterface_gsGetRptCaption(oClientInfo As ClientInfo, sParams As String) As String Implements Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption
		wfIRptInterface_gsGetRptCaption = gsTranslate(oClientInfo, "Nicht verbuchte Belege")
	End Function
	
	Private Function wfIRptInterface_gsGetRptInfoString(oClientInfo As ClientInfo, sParams As String, nInfoString As Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings) As String Implements Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString
		wfIRptInterface_gsGetRptInfoString = ""
	End Function
	
	''' <summary>
	''' Defines the four visible report columns, then translates their descriptions.
	''' </summary>
	Private Function wfIRptInterface_goGetRptHeader(oClientInfo As ClientInfo, sParams As String) As Reporting.wfIRptInterface.clsRptHeader Implements Reporting.wfIRptInterface.IRptInterface.goGetRptHeader
		Dim oHdr As New Reporting.wfIRptInterface.clsRptHeader
		
		' Fields
		oHdr.gAddItem("120", "Typ", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0)
		oHdr.gAddItem("120", "Belegnummer", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0)
		oHdr.gAddItem("120", "Datum", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0)
		oHdr.gAddItem("*", "Betriebsstätte", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0)
		
		' Translate
		Call oHdr.gbTranslateDescriptions(oClientInfo, "", "*")
		
		' Return
		wfIRptInterface_goGetRptHeader = oHdr
	End Function
	
	''' <summary>
	''' Returns one page of rows for lPage. The inner SELECT is wrapped as derived table t1 so that
	''' WHERE and ORDER BY can use its column aliases (OPDate, hiddenTransferStatus and so on),
	''' which SQL does not allow in the same SELECT's WHERE clause.
	''' </summary>
	Private Function wfIRptInterface_grsGetRptBody(oClientInfo As ClientInfo, sParams As String, lPage As Integer) As Recordset Implements Reporting.wfIRptInterface.IRptInterface.grsGetRptBody
		Dim lPageSize As Integer
		Dim sFields As String
		Dim sTables As String
		Dim sOrderField As String
		Dim sSQL As String
		Dim oRs As Recordset
		
		' Calculate pagesize
		lPageSize = glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeDetails)
		
		' Get fields
		sFields = msGetFields(oClientInfo)
		
		' Get tables
		sTables = msGetTables(oClientInfo)
		
		' Get order field
		sOrderField = gsGetXMLText(sParams, "cboOrder", "")
		
		' Get recordset
		sSQL = "SELECT * FROM (SELECT " & sFields & _
			" FROM " & sTables & _
			") as t1 WHERE " & msGetClause(oClientInfo, sParams) & _
			" ORDER BY " & msGetOrderBy(sOrderField)
		oRs = grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL)
		
		' Return
		wfIRptInterface_grsGetRptBody = oRs
	End Function
	
	Private Function wfIRptInterface_goGetRptFooter(oClientInfo As ClientInfo, sParams As String, ByRef sRepeatParam As String) As Reporting.wfIRptInterface.clsRptFooter Implements Reporting.wfIRptInterface.IRptInterface.goGetRptFooter
		
		' No footer
		wfIRptInterface_goGetRptFooter = Nothing
		
	End Function
	
	''' <summary>
	''' Builds the same query as the body and uses the same page size, so the count matches the
	''' pages the body returns. The query and page size must stay in step with grsGetRptBody.
	''' Example: 101 rows with page size 50 gives (100 \ 50) + 1 = 3 pages, and 0 rows gives 0
	''' pages.
	''' </summary>
	Private Function wfIRptInterface_glGetRptPageCount(oClientInfo As ClientInfo, sParams As String, ByRef sInfoText As String) As Integer Implements Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount
		Dim lPageCount As Integer
		Dim sFields As String
		Dim sTables As String
		Dim sOrderField As String
		Dim sSQL As String
		Dim oRs As Recordset
		Dim lPageSize As Integer
		Dim lRecordCount As Integer
		
		' Get fields
		sFields = msGetFields(oClientInfo)
		
		' Get tables
		sTables = msGetTables(oClientInfo)
		
		' Get order field
		sOrderField = gsGetXMLText(sParams, "cboOrder", "")
		
		' Get recordset
		sSQL = "SELECT * FROM (SELECT " & sFields & _
			" FROM " & sTables & _
			") as t1 WHERE " & msGetClause(oClientInfo, sParams) & _
			" ORDER BY " & msGetOrderBy(sOrderField)
		oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
		
		' Calculate record count
		lPageSize = glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeDetails)
		lRecordCount = oRs.RecordCount
		oRs.Close()
		If lRecordCount > 0 Then
			lPageCount = (lRecordCount - 1) \ lPageSize + 1
		End If
		
		' Return
		wfIRptInterface_glGetRptPageCount = lPageCount
	End Function
	
	Public Function goGetRptGroupFooter(oClientInfo As ClientInfo, sParams As String, vntGroupValue As Object) As Reporting.wfIRptInterface.clsRptFooter Implements Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter
		
		goGetRptGroupFooter = Nothing
		
	End Function
	
	''' <summary>
	''' Accepts the requested order only if every comma-separated part is a known column, optionally
	''' in brackets, followed by at most ASC or DESC, ignoring case. Any other input, including an
	''' empty string, falls back to "hiddenTransferID".
	''' </summary>
	Private Function msGetOrderBy(sOrderField As String) As String
		Dim asColumns() As String = {"TypeDesc", "Entity_hiddenEntity", "OrderNumber", "OPDate", "DivisionDesc", "hiddenItemType", "hiddenDivisionNr", "hiddenTransferStatus", "hiddenTransferID", "hiddenEntity"}
		Dim sPart As String
		Dim asTokens() As String
		Dim sColumn As String
		Dim bKnown As Boolean
		
		For Each sPart In sOrderField.Split(","c)
			asTokens = sPart.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
			If asTokens.Length < 1 OrElse asTokens.Length > 2 Then
				' Empty parts and parts with more than two words end here, e.g. "OPDate DESC
				' NULLS" has three tokens.
				Return "hiddenTransferID"
			End If
			sColumn = asTokens(0).TrimStart("["c).TrimEnd("]"c)
			bKnown = False
			For Each sName As String In asColumns
				If String.Equals(sName, sColumn, StringComparison.OrdinalIgnoreCase) Then
					bKnown = True
					Exit For
				End If
			Next
			If Not bKnown Then
				Return "hiddenTransferID"
			End If
			If asTokens.Length = 2 AndAlso Not (String.Equals(asTokens(1), "ASC", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(asTokens(1), "DESC", StringComparison.OrdinalIgnoreCase)) Then
				Return "hiddenTransferID"
			End If
		Next
		
		' The accepted text is returned unchanged, with brackets kept, plus hiddenTransferID as a
		' tie-breaker. Example: "OPDate DESC, TypeDesc" becomes "OPDate DESC,
		' TypeDesc,hiddenTransferID".
		Return sOrderField & ",hiddenTransferID"
	End Function
	
	Private Function msGetTables(oClientInfo As ClientInfo) As String
		Dim sTables As String
		
		' Both joins are inner joins, so transfer rows with no matching type or division row do
		' not appear in the report.
		sTables = "tdTransferAccounting a INNER JOIN tdTransferAccountingTypes t ON a.ItemType=t.TypeID " & _
			"INNER JOIN tdDivisions ON DivisionNr=DivisionID "
		
		' Return
		msGetTables = sTables
		
	End Function
	
	Private Function msGetFields(oClientInfo As ClientInfo) As String
		Dim sFields As String
		
		' OrderNumber and OPDate are looked up in the source table chosen by ItemType: sales
		' orders for 1, purchase orders for 2, and the debtor or creditor open item main row,
		' reached through its sub row, for 8 and 9. Any other type gets NULL from the CASE, and
		' hiddenEntity gets ''.
		sFields = " t.TypeDesc, " & _
			" a.ItemID AS Entity_hiddenEntity, " & _
			" CASE a.ItemType " & _
			" WHEN 1 THEN (SELECT so.OrderNumber FROM tdSalesOrders so WHERE a.ItemID=so.OrderID) " & _
			" WHEN 2 THEN (SELECT po.OrderNumber FROM tdPurchaseOrders po WHERE a.ItemID=po.OrderID) " & _
			" WHEN 8 THEN (SELECT m.OpenItemNr FROM tdOpenItemsDebtMain m INNER JOIN tdOpenItemsDebtSub s " & _
			" ON m.OpenItemID=s.OpenItemID WHERE a.ItemID=s.OpenItemSubID) " & _
			" WHEN 9 THEN (SELECT m.OpenItemNr FROM tdOpenItemsCredMain m INNER JOIN tdOpenItemsCredSub s " & _
			" ON m.OpenItemID=s.OpenItemID WHERE a.ItemID=s.OpenItemSubID) " & _
			" END AS OrderNumber, " & _
			" CASE a.ItemType " & _
			" WHEN 1 THEN (SELECT so.BookingDate FROM tdSalesOrders so WHERE a.ItemID=so.OrderID) " & _
			" WHEN 2 THEN (SELECT po.BookingDate FROM tdPurchaseOrders po WHERE a.ItemID=po.OrderID) " & _
			" WHEN 8 THEN (SELECT m.InitialDate FROM tdOpenItemsDebtMain m INNER JOIN tdOpenItemsDebtSub s " & _
			" ON m.OpenItemID=s.OpenItemID WHERE a.ItemID=s.OpenItemSubID) " & _
			" WHEN 9 THEN (SELECT m.InitialDate FROM tdOpenItemsCredMain m INNER JOIN tdOpenItemsCredSub s " & _
			" ON m.OpenItemID=s.OpenItemID WHERE a.ItemID=s.OpenItemSubID) " & _
			" END AS OPDate, " & _
			" DivisionDesc," & _
			"a.ItemType as hiddenItemType," & _
			"DivisionNr as hiddenDivisionNr," & _
			"TransferStatus as hiddenTransferStatus, " & _
			"TransferID as hiddenTransferID, " & _
			" CASE a.ItemType" & _
			" WHEN 1 THEN 'SalesOrders'" & _
			"                 WHEN 2 THEN 'PurchaseOrders'" & _
			"                 WHEN 8 THEN 'OpenItemsDebtSub'" & _
			"                 WHEN 9 THEN 'OpenItemsCredSub'" & _
			"                 ELSE '' END AS hiddenEntity "
		
		' Return
		msGetFields = sFields
		
	End Function
	
	Private Function msGetClause(oClientInfo As ClientInfo, sParams As String) As String
		Dim sClause As String
		Dim sDateFrom As String
		Dim sDateTo As String
		Dim sDivisionNr As String
		Dim sItemType As String
		
		' Only transfer statuses 0 and 2 are reported.
		sClause = "(hiddenTransferStatus=0 OR hiddenTransferStatus=2)"
		
		' From/to
		sDateFrom = gsGetXMLText(sParams, "txtDateFrom", "")
		sDateTo = gsGetXMLText(sParams, "txtDateTo", "")
		' Dates filter on the derived OPDate, not on LogDate as in BatchTransferProcess. Rows with
		' a NULL OPDate fail these comparisons whenever a date is given.
		If gbDate(sDateFrom) Then
			sClause = gsClauseAnd(sClause, "OPDate>=" & gsDate2Sql(sDateFrom))
		End If
		If gbDate(sDateTo) Then
			sClause = gsClauseAnd(sClause, "OPDate<=" & gsDate2Sql(sDateTo))
		End If
		
		' ItemType
		sItemType = gsGetXMLText(sParams, "cboItemType", "")
		' Only item types 1 and 2 pass a true flag for a type condition. Other values of
		' cboItemType pass false for both.
		sClause = gsClauseAnd(sClause, "hiddenItemType=1", glCInt(sItemType) = 1)
		sClause = gsClauseAnd(sClause, "hiddenItemType=2", glCInt(sItemType) = 2)
		
		' DivisionNr
		sDivisionNr = gsGetXMLText(sParams, "cboDivisionID", "")
		' An empty division selection adds no condition, so every division is listed.
		If sDivisionNr <> "" Then
			sClause = gsClauseAnd(sClause, "hiddenDivisionNr=" & glCInt(sDivisionNr))
		End If
		
		' Return
		msGetClause = sClause
	End Function
	
End Class
