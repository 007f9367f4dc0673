' Generates sales orders from active sales contracts for a run date given in an XML parameter
' string. glCreateContracts selects contracts by the XML filters and a semicolon-separated list of
' contract types. For each contract it works out where the last run stopped and hands over to
' mlCreateOrders. mlCreateOrders splits each contract order line into intervals using the date
' helpers, and for every interval that is due it calls mlCreateOneOrder, which scales quantities
' by mdGetFactor, saves the order and logs a result row. One batch record, created lazily by
' mlBatchIDNew, is shared by all orders of a run, and event hooks can override dates, counts,
' factors and order acceptance. glCheckContractOrdersBatchPrint reuses the same filter only to
' report whether any matching order lines are flagged for batch printing.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Main.User
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Sales.Orders.SalesOrderMethods
Imports dorrador.BusinessTasks.Sales.Orders.SalesOrderMethods2
Imports dorrador.BusinessTasks.Sales.Orders.SalesOrderMethodsT
Imports dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods
Imports dorrador.BusinessTasks.PrintServices.ToolFunctions

''' <summary>
''' Option Strict Off lets Integer flags such as SplitOrders or DueDateFirst be compared with True,
''' which converts to -1, so a flag counts as set only when it holds -1.
''' </summary>
Public Class Contracts
	
	''' <summary>
	''' Returns the batch ID that holds the orders created in this run, or 0 when the XML cannot be
	''' parsed or no interval was due. The same batch ID is threaded through every contract so that
	''' all orders of one run land in a single batch.
	''' </summary>
	Public Shared Function glCreateContracts(ByVal oClientInfo As ClientInfo, ByVal sXmlOrder As String, ByVal sTypesValues As String) As Integer
		Dim sTypes() As String
		Dim dtStartContract, dtEndContract As Date
		Dim dtStartDate, dtEndDate As Date
		Dim lBatchIDNew As Integer
		Dim lCount, lCounting As Integer
		Dim xmlNodeCol As XmlNode
		Dim oXmlDoc As New XmlDocument
		Dim oRecContract, oRs As Recordset
		Dim sSql, sSqlWhere, sTermID, sSql2, sValue, sType As String
		Dim sDate, sContractType, sValues As String
		Dim lCountValue, lPos As Integer
		
		' Only the parse result is checked; the filter values are later read both from the parsed
		' nodes and again from the raw string through gsGetXMLText.
		If oXmlDoc.loadXML(sXmlOrder) = False Then
			Call oClientInfo.LogSysEvent(vbCrLf & "Contracts::glCreateContracts " & oXmlDoc.parseError.reason & vbCrLf)
			Exit Function
		End If
		' The joins to customers, customer groups and sales orders are there so the customer
		' number, customer group and order number filters below can be applied.
		sSql = "SELECT tdSalesOrderContracts.ContractID, tdSalesOrderContracts.CustomerID, tdSalesOrderContracts.StartDate, " & _
		"tdSalesOrderContracts.EndDate, tdSalesOrderContracts.PositionType, tdSalesOrderContracts.OrderID, " & _
		"tdCustomers.CustomerGroup FROM ((tdSalesOrderContracts INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID" & _
		" = tdCustomers.CustomerID) INNER JOIN tdCustomerGroups ON tdCustomers.CustomerGroup = tdCustomerGroups.CustomerGroupName)" & _
		" INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID  WHERE "
		
		' Only active contracts (Active = -1) are considered; every later filter is appended with
		' a leading AND.
		sSqlWhere = " tdSalesOrderContracts.Active=-1 "
		
		' Contracts that start after the run date are skipped; with no valid run date this filter
		' is left out.
		sDate = gsGetXMLText(sXmlOrder, "txtToDate")
		If IsDate(sDate) Then
			sSqlWhere = sSqlWhere & "AND tdSalesOrderContracts.StartDate <=" & gsDate2Sql(sDate) & " "
		End If
		
		' Each child element of the root is a possible filter, and elements whose stripped names
		' do not match a case are ignored.
		For Each xmlNodeCol In oXmlDoc.documentElement.childNodes
			' Drops the first three characters of the element name, so an element named
			' txtCustomerFromExt is matched as CustomerFromExt.
			sSql2 = Mid(xmlNodeCol.nodeName, 4)
			sValue = xmlNodeCol.text
			
			' Empty values add no condition, so a missing lower or upper bound leaves that side of
			' the range open.
			Select Case sSql2
				Case "CustomerFromExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerNumber>= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "CustomerToExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerNumber<= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "OrderFromExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdSalesOrders.OrderNumber>= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "OrderToExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdSalesOrders.OrderNumber<= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "CustomerGroup"
					If sValue <> "" Then
						sType = sValue
						If sType <> "" Then
							' Without the subgroup checkbox only the exact group matches; with it,
							' every group whose tree path begins with this group's path is
							' included, and a group without a tree path falls back to the exact
							' match.
							If gsGetXMLText(sXmlOrder, "chkSubGroups") = "" Then
								sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerGroup='" & Replace(sType, "'", "''") & "') "
							Else
								sTermID = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName='" & Replace(sType, "'", "''") & "'")
								If sTermID <> "" Then
									sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE '" & sTermID & "%')) "
								Else
									sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerGroup='" & Replace(sType, "'", "''") & "') "
								End If
							End If
						End If
					End If
			End Select
		Next 
		
		
		' The common filter is kept in sSql2 and repeated once per contract type, with the copies
		' joined by OR, so each type gets the full set of conditions.
		sSql2 = sSqlWhere
		sSqlWhere = ""
		sTypes = Split(sTypesValues, ";")
		For lCountValue = 0 To UBound(sTypes)
			If sSqlWhere <> "" Then
				sSqlWhere = sSqlWhere & " OR (" & sSql2 & "AND (tdSalesOrderContracts.ContractTypeName= '" & Replace(sTypes(lCountValue), "'", "''") & "')) "
			Else
				sSqlWhere = sSql2 & "AND (tdSalesOrderContracts.ContractTypeName= '" & Replace(sTypes(lCountValue), "'", "''") & "') "
			End If
		Next 
		
		' Ordering by contract, customer and source order keeps the processing order stable from
		' one run to the next.
		sSql = sSql & sSqlWhere & " ORDER BY tdSalesOrderContracts.ContractID, tdSalesOrderContracts.CustomerID, tdSalesOrderContracts.OrderID "
		
		oRecContract = grsGetDBRecordsetDirect(oClientInfo, sSql)
		lBatchIDNew = 0
		Do While Not oRecContract.EOF
			' dtStartContract and dtEndContract keep the contract's own bounds, and mdGetFactor
			' later compares them with each interval; a contract without an end date is treated as
			' open-ended up to the fixed far-future date.
			dtStartContract = oRecContract.Fields("StartDate").dtValue
			If IsDBNull(oRecContract.Fields("EndDate").Value) Then
				dtEndContract = DateSerial(2036, 12, 31)
			Else
				dtEndContract = oRecContract.Fields("EndDate").dtValue
			End If
			
			' Only result rows that produced an order (OrderID<>0) count as work already done for
			' this contract.
			sSql = "ContractID = " & oRecContract.Fields("ContractID").lValue & " AND OrderID<>0 "
			
			oRs = grsGetDBRecordset(oClientInfo, "EndDate", "tdSalesOrderContractResults", sSql, "", "EndDate DESC")
			' Resumes on the day after the latest recorded interval end, so intervals already
			' ordered are not created again; a contract with no results starts on its own start
			' date.
			If Not oRs.EOF Then
				dtStartDate = DateAdd("d", 1, oRs.Fields("EndDate").dtValue)
			Else
				dtStartDate = oRecContract.Fields("StartDate").dtValue
			End If
			oRs.Close()
			oRs = Nothing
			
			' The end date passed on for clipping intervals uses the same far-future fallback
			' whenever gbDate does not accept the stored end date.
			If gbDate(oRecContract.Fields("EndDate").dtValue) Then
				dtEndDate = oRecContract.Fields("EndDate").dtValue
			Else
				dtEndDate = DateSerial(2036, 12, 31)
			End If
			
			' The returned value replaces lBatchIDNew, so once a batch has been created the
			' following contracts add their orders to it.
			lBatchIDNew = mlCreateOrders(oClientInfo, oRecContract.Fields("ContractID").lValue, oRecContract.Fields("CustomerID").lValue, oRecContract.Fields("OrderID").lValue, oRecContract.Fields("PositionType").lValue, dtStartDate, dtEndDate, lBatchIDNew, sXmlOrder, dtStartContract, dtEndContract)
			
			oRecContract.MoveNext()
		Loop 
		oRecContract.Close()
		oRecContract = Nothing
		glCreateContracts = lBatchIDNew
	End Function
	
	''' <summary>
	''' Returns -1 when at least one active contract that matches the same filters and types has an
	''' order line with BatchPrint set to -1, otherwise 0; the function creates nothing.
	''' </summary>
	Public Shared Function glCheckContractOrdersBatchPrint(ByVal oClientInfo As ClientInfo, ByVal sXmlOrder As String, ByVal sTypesValues As String) As Integer
		Dim sTypes() As String
		Dim dtStartContract, dtEndContract As Date
		Dim dtStartDate, dtEndDate As Date
		Dim lBatchIDNew As Integer
		Dim lBatchDetailCount, lCount, lCounting As Integer
		Dim xmlNodeCol As XmlNode
		Dim oXmlDoc As New XmlDocument
		Dim oRecContractOrders As Recordset
		Dim sSql, sSqlBuf, sSqlWhere, sTermID, sSql2, sValue, sType As String
		Dim sDate, sContractType, sValues As String
		Dim lCountValue, lPos As Integer
		
		' On a parse error the function returns its default value 0, the same answer as "nothing
		' to print".
		If oXmlDoc.loadXML(sXmlOrder) = False Then
			Call oClientInfo.LogSysEvent(vbCrLf & "Contracts::glCheckContractOrdersBatchPrint " & oXmlDoc.parseError.reason & vbCrLf)
			Exit Function
		End If
		' Joining tdSalesOrderContractOrders means one row per contract order line, which is
		' enough because only the presence of a row is checked.
		sSql = "SELECT tdSalesOrderContracts.ContractID FROM (((tdSalesOrderContracts INNER JOIN tdSalesOrderContractOrders ON tdSalesOrderContracts.ContractID" & _
		" = tdSalesOrderContractOrders.ContractID) INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID) INNER JOIN tdCustomerGroups ON" & _
		" tdCustomers.CustomerGroup = tdCustomerGroups.CustomerGroupName) INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID WHERE "
		
		' Apart from the BatchPrint condition and the join to the order lines, the filter is built
		' in the same way as in glCreateContracts.
		sSqlWhere = " tdSalesOrderContracts.Active=-1 AND " & _
		" tdSalesOrderContractOrders.BatchPrint =-1 "
		
		sDate = gsGetXMLText(sXmlOrder, "txtToDate")
		If IsDate(sDate) Then
			sSqlWhere = sSqlWhere & "AND tdSalesOrderContracts.StartDate <=" & gsDate2Sql(sDate) & " "
		End If
		
		For Each xmlNodeCol In oXmlDoc.documentElement.childNodes
			sSql2 = Mid(xmlNodeCol.nodeName, 4)
			sValue = xmlNodeCol.text
			
			Select Case sSql2
				Case "CustomerFromExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerNumber>= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "CustomerToExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerNumber<= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "OrderFromExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdSalesOrders.OrderNumber>= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "OrderToExt"
					If sValue <> "" Then
						sSqlWhere = sSqlWhere & "AND (tdSalesOrders.OrderNumber<= '" & Replace(sValue, "'", "''") & "') "
					End If
				Case "CustomerGroup"
					If sValue <> "" Then
						sType = sValue
						If sType <> "" Then
							If gsGetXMLText(sXmlOrder, "chkSubGroups") = "" Then
								sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerGroup='" & Replace(sType, "'", "''") & "') "
							Else
								sTermID = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName='" & Replace(sType, "'", "''") & "'")
								If sTermID <> "" Then
									sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE '" & sTermID & "%')) "
								Else
									sSqlWhere = sSqlWhere & "AND (tdCustomers.CustomerGroup='" & Replace(sType, "'", "''") & "') "
								End If
							End If
						End If
					End If
			End Select
		Next 
		
		
		' Each contract type repeats the complete filter, and the repeats are joined by OR.
		sSqlBuf = sSqlWhere
		sSqlWhere = ""
		sTypes = Split(sTypesValues, ";")
		For lCountValue = 0 To UBound(sTypes)
			If sSqlWhere <> "" Then
				sSqlWhere = sSqlWhere & " OR " & sSqlBuf & "AND (tdSalesOrderContracts.ContractTypeName= '" & Replace(sTypes(lCountValue), "'", "''") & "') "
			Else
				sSqlWhere = sSqlBuf & "AND (tdSalesOrderContracts.ContractTypeName= '" & Replace(sTypes(lCountValue), "'", "''") & "') "
			End If
		Next 
		
		sSql = sSql & sSqlWhere
		
		oRecContractOrders = grsGetDBRecordsetDirect(oClientInfo, sSql)
		' EOF right after opening means no contract order line matched.
		If oRecContractOrders.EOF = True Then
			glCheckContractOrdersBatchPrint = 0
		Else
			glCheckContractOrdersBatchPrint = -1
		End If
		oRecContractOrders.Close()
		oRecContractOrders = Nothing
	End Function
	
	''' <summary>
	''' Creates the due orders for every order line of one contract and returns the batch ID, which
	''' may be newly created here. When a before event refuses, it records an application error and
	''' leaves with the default return value 0.
	''' </summary>
	Private Shared Function mlCreateOrders(ByVal oClientInfo As ClientInfo, ByVal lContractID As Integer, ByVal lCustomerID As Integer, ByVal lOrderID As Integer, ByVal lPosType As Integer, ByVal dtStartDate As Date, ByVal dtEndDate As Date, ByVal lBatchIDNew As Integer, ByVal sXmlOrder As String, ByVal dtStartContract As Date, ByVal dtEndContract As Date) As Integer
		Dim dtStartIntervall, dtEndIntervall, dtNewStartDate As Date
		Dim lBatchDetailCount, lValue, lCount, lReturnCode As Integer
		Dim oDynObj As DynamicObject
		Dim sMessage, sSql, sDueDate As String
		Dim oRs As Recordset
		Dim bBuf As Boolean
		Dim bIsDueDate As Boolean
		Dim dtDueStartDate As Date
		
		sMessage = ""
		
		' The run date doubles as the due date; if it is not a valid date nothing is created and
		' the incoming batch ID is returned unchanged.
		sDueDate = gsGetXMLText(sXmlOrder, "txtToDate")
		If IsDate(sDueDate) = False Then
			mlCreateOrders = lBatchIDNew
		Else
			dtDueStartDate = CDate(sDueDate)
			
			' Each contract order line brings its own interval settings from its term: interval
			' length and type, whether intervals follow standard calendar periods, and whether
			' they are split at the contract end.
			sSql = "SELECT tdSalesOrderContractOrders.ContractOrderID, tdSalesOrderContractOrders.OrderType, tdSalesOrderContractOrders.DueDateFirst," & _
			" tdSalesOrderContractOrders.BatchPrint," & _
			" tdSalesOrderContractOrders.PrintQuantity," & _
			" tdSalesOrderContractTerms.IntervallValue," & _
			" tdSalesOrderContractTerms.IntervallType," & _
			" tdSalesOrderContractTerms.StandardIntervall," & _
			" tdSalesOrderContractTerms.SplitOrders" & _
			" FROM tdSalesOrderContractOrders INNER JOIN tdSalesOrderContractTerms ON tdSalesOrderContractOrders.ContractTermID = tdSalesOrderContractTerms.TermID WHERE tdSalesOrderContractOrders.ContractID = " & lContractID
			
			oRs = grsGetDBRecordsetDirect(oClientInfo, sSql)
			
			Do While Not oRs.EOF
				oDynObj = New DynamicObject
				oDynObj.Prop("StartDate") = dtStartDate
				oDynObj.Prop("IntervallType") = oRs.Fields("IntervallType").lValue
				oDynObj.Prop("StandardIntervall") = oRs.Fields("StandardIntervall").lValue
				oDynObj.Prop("SplitOrders") = oRs.Fields("SplitOrders").lValue
				oDynObj.Prop("DueDate") = sDueDate
				oDynObj.Prop("IntervallValue") = oRs.Fields("IntervallValue").lValue
				oDynObj.Prop("ContractID") = lContractID
				oDynObj.Prop("OrderType") = oRs.Item("OrderType").lValue
				
				' The GetNewStartDate event can supply TempStartDate and ValueOrders; any value it
				' leaves unset is computed by mdtGetNewStartDate and mlCheckTimeRange.
				If gbRaiseBeforeEventObject(oClientInfo, "Contracts", "GetNewStartDate", "", oDynObj, sMessage) = False Then
					oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfAppError)
					Exit Function
				End If
				If oDynObj.bPropExists("TempStartDate") Then
					dtNewStartDate = oDynObj.dtProp("TempStartDate")
				Else
					dtNewStartDate = mdtGetNewStartDate(dtStartDate, oRs.Fields("IntervallType").lValue, oRs.Fields("StandardIntervall").lValue, oRs.Fields("SplitOrders").lValue)
				End If
				
				If oDynObj.bPropExists("ValueOrders") Then
					lValue = oDynObj.lProp("ValueOrders")
				Else
					lValue = mlCheckTimeRange(dtNewStartDate, sDueDate, oRs.Fields("IntervallValue").lValue, oRs.Fields("IntervallType").lValue)
				End If
				
				' lValue is the upper bound on the number of intervals; the exit checks at the end
				' of the loop usually stop earlier.
				For lCount = 1 To lValue
					' The first interval begins at the aligned start date, and each later one
					' begins on the day after the previous interval ended.
					If lCount = 1 Then
						dtStartIntervall = dtNewStartDate
					Else
						dtStartIntervall = DateAdd("d", 1, dtEndIntervall)
					End If
					
					' A fresh object is used for the GetEndDate event, so values set during
					' GetNewStartDate are not seen here.
					oDynObj = New DynamicObject
					oDynObj.Prop("IntervallStartDate") = dtStartIntervall
					oDynObj.Prop("IntervallValue") = oRs.Fields("IntervallValue").lValue
					oDynObj.Prop("IntervallType") = oRs.Fields("IntervallType").lValue
					oDynObj.Prop("StandardIntervall") = oRs.Fields("StandardIntervall").lValue
					oDynObj.Prop("SplitOrders") = oRs.Fields("SplitOrders").lValue
					oDynObj.Prop("EndDate") = dtEndDate
					oDynObj.Prop("ContractID") = lContractID
					oDynObj.Prop("DueDate") = sDueDate
					oDynObj.Prop("OrderType") = oRs.Item("OrderType").lValue
					'now get the end date
					If gbRaiseBeforeEventObject(oClientInfo, "Contracts", "GetEndDate", "", oDynObj, sMessage) = False Then
						oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfAppError)
						Exit Function
					End If
					
					' A handler that sets IntervallEndDate must also leave a valid
					' IntervallStartDate, because both are read back together.
					If oDynObj.bPropExists("IntervallEndDate") Then
						dtEndIntervall = oDynObj.dtProp("IntervallEndDate")
						dtStartIntervall = oDynObj.dtProp("IntervallStartDate")
					Else
						dtEndIntervall = mdtGetEndDate(dtStartIntervall, oRs.Fields("IntervallValue").lValue, oRs.Fields("IntervallType").lValue, oRs.Fields("StandardIntervall").lValue, oRs.Fields("SplitOrders").lValue, dtEndDate)
					End If
					' With DueDateFirst set (-1), an interval is due once the run date reaches its
					' start, so it is billed in advance; otherwise the run date must reach the
					' interval's end.
					If oRs.Fields("DueDateFirst").lValue = True Then
						If dtDueStartDate >= dtStartIntervall Then
							bIsDueDate = True
						Else
							bIsDueDate = False
						End If
					Else
						If dtDueStartDate >= dtEndIntervall Then
							bIsDueDate = True
						Else
							bIsDueDate = False
						End If
					End If
					
					' Empty intervals and intervals that begin after the contract end are never
					' ordered, whatever the due test said.
					If dtStartIntervall > dtEndIntervall Then
						bIsDueDate = False
					End If
					If dtStartIntervall > dtEndDate Then bIsDueDate = False
					If bIsDueDate = True Then
						' The batch row is created only when the first due interval of the whole
						' run is found, so a run that creates no orders leaves no empty batch.
						If lBatchIDNew = 0 Then lBatchIDNew = mlBatchIDNew(oClientInfo, sDueDate)
						lReturnCode = mlCreateOneOrder(oClientInfo, oRs.Fields("OrderType").lValue, lContractID, lCustomerID, lOrderID, dtStartIntervall, dtEndIntervall, lBatchIDNew, lPosType, oRs.Fields("IntervallType").lValue, oRs.Fields("StandardIntervall").lValue, oRs.Fields("SplitOrders").lValue, sXmlOrder, dtStartContract, dtEndContract)
						' mlCreateOneOrder returns 0 when it failed, -1 when the CreateOrder event
						' rejected the order, and otherwise the saved order's ID; a failure stops
						' this order line, a rejection does not.
						If lReturnCode = 0 Then Exit For
						' Only orders that were really saved and belong to a line with BatchPrint
						' set to -1 are queued for printing.
						If lReturnCode <> -1 And oRs.Fields("BatchPrint").lValue = True Then
							Call mbCreatBatchPrint(oClientInfo, lReturnCode, sXmlOrder, oRs.Item("PrintQuantity").lValue)
						End If
					End If
					' Stops at the first interval that ends after the run date, because later
					' intervals cannot be due yet; the remaining checks stop at the contract end.
					If dtEndIntervall > dtDueStartDate Then
						Exit For
					End If
					If dtStartIntervall > dtEndIntervall Then
						Exit For
					End If
					If dtStartIntervall > dtEndDate Then
						Exit For
					End If
					If dtEndDate < dtEndIntervall Then
						Exit For
					End If
				Next 
				oRs.MoveNext()
			Loop 
			oRs.Close()
			oRs = Nothing
			mlCreateOrders = lBatchIDNew
		End If
	End Function
	
	''' <summary>
	''' Queues the forms of one saved sales order for batch printing, each form PrintQuantity times,
	''' under the batch print ID taken from the XML.
	''' </summary>
	Private Shared Function mbCreatBatchPrint(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal sXmlOrder As String, ByVal lPrintQuantity As Integer) As Boolean
		Dim oXmlDoc As New XmlDocument
		Dim sXml, sBatdataID, sBatData, sValue, sForms() As String
		Dim lCount, lPos, lReturnCode As Integer
		Dim sOrderID, sFormIDs As String
		Dim oParams As DynamicObject
		
		oParams = New DynamicObject
		' A print quantity of zero or below still prints one copy.
		If lPrintQuantity < 1 Then
			lPrintQuantity = 1
		End If
		
		sOrderID = CStr(lOrderID)
		
		sBatdataID = gsGetXMLText(sXmlOrder, "BatchprintID")
		sBatData = gsGetXMLText(sXmlOrder, "txtBatchDataDesc")
		
		sFormIDs = gsGetFormsToPrint(oClientInfo, sOrderID, "Sales")
		
		oParams.Prop("OrderID") = lOrderID
		oParams.Prop("FormIDs") = sFormIDs
		' The BatchPrint event can replace the semicolon-separated FormIDs list before it is
		' split; its return value is not checked.
		Call gbRaiseBeforeEventObject(oClientInfo, "SalesContracts", "BatchPrint",, oParams)
		sFormIDs = oParams.sProp("FormIDs")
		
		' A separate call XML is built for each form ID, and only the batch description is
		' XML-encoded.
		sForms = Split(sFormIDs, ";")
		For lCount = 0 To UBound(sForms)
			sXml = "<Call><Params>"
			sXml = sXml & "<OrderType>" & "Sales" & "</OrderType>"
			sXml = sXml & "<RecordID>" & sOrderID & "</RecordID>"
			sXml = sXml & "<BatchID>" & sBatdataID & "</BatchID>"
			sXml = sXml & "<BatchDataDesc>" & gsXMLEncode(sBatData) & "</BatchDataDesc>"
			sXml = sXml & "<FormID>" & sForms(lCount) & "</FormID>"
			sXml = sXml & "</Params></Call>"
			Call oXmlDoc.loadXML(sXml)
			' The same loaded document is sent once per copy, so the print quantity multiplies the
			' queued entries for every form.
			For lPos = 1 To lPrintQuantity
				lReturnCode = gnAddBatchData(oClientInfo, 2, oXmlDoc)
			Next 
		Next 
		' Returns True once every form has been queued; the return codes of gnAddBatchData are not
		' checked.
		mbCreatBatchPrint = True
	End Function
	
	''' <summary>
	''' Aligns an interval start date to the beginning of its calendar period, but only for standard
	''' intervals that are not split; otherwise the date is returned unchanged.
	''' </summary>
	Private Shared Function mdtGetNewStartDate(ByVal dtStartDate As Date, ByVal lType As Integer, ByVal lStandard As Integer, ByVal lSpilt As Integer) As Date
		Dim dtStartDateBuf, dtEndDateBuf As Date
		
		If lStandard = 0 Then
			mdtGetNewStartDate = dtStartDate
		Else
			' lSpilt = True holds only when the flag is -1.
			If lSpilt = True Then
				mdtGetNewStartDate = dtStartDate
			Else
				Select Case lType
					Case 0 'Day
						mdtGetNewStartDate = dtStartDate
					Case 1 'Week
						' Weekday counts Sunday as day 1 by default, so subtracting Weekday - 1
						' days moves the date back to the Sunday of its week.
						mdtGetNewStartDate = DateAdd("d", -WeekDay(dtStartDate) + 1, dtStartDate)
					Case 2 'Month
						mdtGetNewStartDate = DateSerial(Year(dtStartDate), Month(dtStartDate), 1)
					Case 3 'Quarter
						mdtGetNewStartDate = mdtQuarterFirstDay(dtStartDate)
					Case 4 'Half Yearly
						' Dates before the first of July belong to the first half year and start
						' on the first of January; later dates start on the first of July.
						If dtStartDate < DateSerial(Year(dtStartDate), 7, 1) Then
							mdtGetNewStartDate = DateSerial(Year(dtStartDate), 1, 1)
						Else
							mdtGetNewStartDate = DateSerial(Year(dtStartDate), 7, 1)
						End If
					Case 5 'Yearly
						mdtGetNewStartDate = DateSerial(Year(dtStartDate), 1, 1)
				End Select
			End If
		End If
	End Function
	
	''' <summary>
	''' Inserts a new contract batch row for the current user, booking date and division, and
	''' returns its record ID.
	''' </summary>
	Private Shared Function mlBatchIDNew(ByVal oClientInfo As ClientInfo, ByVal sDueDate As String) As Integer
		Dim sSql, sBatchDesc, sUserString, sDate As String
		Dim lCount, lCounter, lDiff, lNextID, lDivision As Integer
		
		sUserString = oClientInfo.oClientProperties.sCurrentUser
		sDate = oClientInfo.oClientProperties.dtBookingDate
		lDivision = oClientInfo.oClientProperties.lDivisionNr
		
		sBatchDesc = gsGetUserDesc(oClientInfo)
		
		
		' The sequence number is one more than the number of batches this user has already created
		' on this booking date.
		lCounter = glGetDBCount(oClientInfo, "tdSalesOrderContractBatches", "UserName = '" & Replace(sUserString, "'", "''") & "' AND CreationDate = " & gsDate2Sql(sDate))
		lCounter = lCounter + 1
		sSql = gsFormatNumber(lCounter)
		lDiff = Len(sSql)
		' Left-pads the number to three characters: a counter formatted as "7" gets two zeros and
		' becomes "007", "12" becomes "012", and a three-digit number is left as it is because the
		' loop does not run.
		For lCount = lDiff To 2
			sSql = "0" & sSql
		Next lCount
		
		' The description reads user description, booking date and sequence number, separated by "
		' - ".
		sBatchDesc = sBatchDesc & " - " & sDate & " - " & sSql
		
		lNextID = glGetNextRecordID(oClientInfo, "tdSalesOrderContractBatches")
		sSql = "INSERT INTO tdSalesOrderContractBatches (ContractBatchID,UserName,CreationDate,DueDate,DivisionNr,BatchDesc) VALUES (" & lNextID & ", '" & Replace(sUserString, "'", "''") & "', " & gsDate2Sql(sDate) & ", " & gsDate2Sql(sDueDate) & ", " & lDivision & ", '" & Replace(sBatchDesc, "'", "''") & "')"
		Call glDBExecute(oClientInfo, sSql)
		mlBatchIDNew = lNextID
	End Function
	
	''' <summary>
	''' Estimates how many intervals fit between the aligned start date and the due date: the number
	''' of period boundaries crossed plus one. Starting on the first of a month with a due date
	''' three months later gives 3 + 1 = 4 monthly intervals.
	''' </summary>
	Private Shared Function mlCheckTimeRange(ByVal dtStartDate As Date, ByVal sDueDate As String, ByVal lValue As Integer, ByVal lType As Integer) As Integer
		Dim lCount, lCounter, lDiff As Integer
		Dim dtEndDate As Date
		
		' lValue is ignored here, so the estimate counts single periods even when an interval
		' spans several.
		dtEndDate = CDate(sDueDate)
		Select Case lType
			Case 0 'Day
				lCount = DateDiff("d", dtStartDate, dtEndDate)
			Case 1 'Week
				lCount = DateDiff("ww", dtStartDate, dtEndDate)
			Case 2 'Month
				lCount = DateDiff("m", dtStartDate, dtEndDate)
			Case 3 'Quarter
				lCount = DateDiff("q", dtStartDate, dtEndDate)
			Case 4 'Half Yearly
				' Half years are counted as quarters and then halved through glCInt when the count
				' is positive.
				lCount = DateDiff("q", dtStartDate, dtEndDate)
				If lCount > 0 Then lCount = glCInt(lCount / 2)
			Case 5 'Yearly
				lCount = DateDiff("yyyy", dtStartDate, dtEndDate)
		End Select
		' The + 1 counts the interval that contains the start date, so a due date in the same
		' period still gives one interval.
		mlCheckTimeRange = lCount + 1
	End Function
	
	''' <summary>
	''' Computes the last day of an interval. Non-standard intervals end the day before start plus
	''' lValue periods; standard intervals end on the last day of the calendar period that holds the
	''' start.
	''' </summary>
	Private Shared Function mdtGetEndDate(ByVal dtStartDate As Date, ByVal lValue As Integer, ByVal lType As Integer, ByVal lStandard As Integer, ByVal lSplit As Integer, ByVal dtEndDateContract As Date) As Date
		Dim dtEndDateBuf As Date
		
		' dtEndDateBuf is used only by the non-standard branch further down.
		Select Case lType
			Case 0 'Day
				dtEndDateBuf = DateAdd("d", lValue, dtStartDate)
			Case 1 'Week
				dtEndDateBuf = DateAdd("ww", lValue, dtStartDate)
			Case 2 'Month
				dtEndDateBuf = DateAdd("m", lValue, dtStartDate)
			Case 3 'Quarter
				dtEndDateBuf = DateAdd("q", lValue, dtStartDate)
			Case 4 'Half Yearly
				dtEndDateBuf = DateAdd("q", lValue * 2, dtStartDate)
			Case 5 'Yearly
				dtEndDateBuf = DateAdd("yyyy", lValue, dtStartDate)
		End Select
		
		If lStandard = 0 Then
			If lSplit = 0 Then
				' Example: a monthly interval with lValue 1 that starts on the 10th ends on the
				' 9th of the next month.
				mdtGetEndDate = DateAdd("d", -1, dtEndDateBuf)
			Else
				' When splitting is on and the contract ends inside the interval, the interval is
				' cut at the contract end instead.
				If dtEndDateContract < dtEndDateBuf Then
					mdtGetEndDate = dtEndDateContract
				Else
					mdtGetEndDate = DateAdd("d", -1, dtEndDateBuf)
				End If
			End If
		Else
			Select Case lType
				Case 0
					mdtGetEndDate = dtStartDate
				Case 1
					' Weekday is 7 for Saturday, so adding 7 - Weekday days lands on the Saturday
					' that closes the Sunday-based week.
					mdtGetEndDate = DateAdd("d", 7 - WeekDay(dtStartDate), dtStartDate)
				Case 2
					' Day 0 of the following month is the last day of the start date's month.
					mdtGetEndDate = DateSerial(Year(dtStartDate), Month(dtStartDate) + 1, 0)
				Case 3
					mdtGetEndDate = mdtQuarterLastDay(dtStartDate)
				Case 4
					If dtStartDate <= DateSerial(Year(dtStartDate), 6, 30) Then
						mdtGetEndDate = DateSerial(Year(dtStartDate), 6, 30)
					Else
						mdtGetEndDate = DateSerial(Year(dtStartDate), 12, 31)
					End If
				Case 5
					mdtGetEndDate = DateSerial(Year(dtStartDate), 12, 31)
			End Select
			' Standard intervals are cut at the contract end only when splitting is set to -1.
			If lSplit = True Then
				If dtEndDateContract < mdtGetEndDate Then
					mdtGetEndDate = dtEndDateContract
				End If
			End If
		End If
	End Function
	
	''' <summary>
	''' Builds one sales order from the contract's source order for a single interval, scales its
	''' quantities, saves it and logs a result row. It returns the saved order's ID, -1 if the
	''' CreateOrder event rejects the order, or 0 on any other early exit.
	''' </summary>
	Private Shared Function mlCreateOneOrder(ByVal oClientInfo As ClientInfo, ByVal lOrderType As Integer, ByVal lContractID As Integer, ByVal lCustomerID As Integer, ByVal lOrderID As Integer, ByVal dtStartDate As Date, ByVal dtEndDate As Date, ByVal lBatchIDNew As Integer, ByVal lPosType As Integer, ByVal lType As Integer, ByVal lStandard As Integer, ByVal lSplit As Integer, ByVal sXmlOrder As String, ByVal dtStartContract As Date, ByVal dtEndContract As Date) As Integer
		Dim bPreserveCustomer As Boolean
		Dim dFactor As Double
		Dim lBuf, lPositionNumber, lOrginalDeliveryDS, lOrginalDeliveryCondition, lOrginalPriceType, lRepresentativeID, lOrginalPayment As Integer
		Dim lContracterOrderID As Integer
		Dim oOrder As SalesOrder
		Dim oPos As SalesOrderPos
		Dim oVar As SalesOrderPosVar
		Dim oDynObj As DynamicObject
		Dim sMessage, sStartOrder, sNewOrder, sNewPriceType, sSql, sExceptionText, sGroup As String
		Dim sShipments, sPricetyp, sCurrency, sPayment, sRepresentative, sCurrUnit As String
		
		sMessage = ""
		' With PreserveCustomer set, the customer of the source order is kept and gbSetCustomer is
		' not called.
		bPreserveCustomer = gbGetDBValue(oClientInfo, "PreserveCustomer", "tdSalesOrderContracts", "ContractID=" & lContractID)
		
		mlCreateOneOrder = 0
		
		sStartOrder = gsGetXMLText(sXmlOrder, "txtToDate")
		If IsDate(sStartOrder) = False Then
			
			Exit Function
		End If
		
		' The contract's additional header text may contain $1 for the run date, $2 for the
		' interval start and $3 for the interval end; they are replaced in that order.
		sExceptionText = gsGetDBValue(oClientInfo, "AddHeadText", "tdSalesOrderContracts", "ContractID=" & lContractID)
		
		sExceptionText = Replace(sExceptionText, "$1", sStartOrder)
		sExceptionText = Replace(sExceptionText, "$2", dtStartDate.ToShortDateString)
		sExceptionText = Replace(sExceptionText, "$3", dtEndDate.ToShortDateString)
		
		
		oOrder = goCreateSalesOrder2(oClientInfo, lOrderType, CStr(lOrderID), 0, True, , bPreserveCustomer)
		
		' The original header values are captured before the customer is set, so each one can be
		' restored afterwards depending on its checkbox.
		lOrginalDeliveryDS = oOrder.oMember.lProp("ShipmentCondition")
		lOrginalDeliveryCondition = oOrder.oMember.lProp("DeliveryCondition")
		
		lOrginalPriceType = oOrder.oMember.lProp("PriceType")
		sCurrUnit = oOrder.oMember.sProp("CurrUnit")
		
		lRepresentativeID = oOrder.oMember.lProp("RepresentativeID")
		sGroup = oOrder.oMember.sProp("RepresentativeGroup")
		If oOrder.Payments.lCount > 0 Then
			lOrginalPayment = oOrder.Payments.oItem(0).oMember.lProp("PaymentCondition")
		End If
		
		If bPreserveCustomer = False Then
			Call gbSetCustomer(oClientInfo, oOrder, lCustomerID)
		End If
		
		' lBuf keeps the price type in effect after the customer step before the original is put
		' back; it is applied again only when chkPriceType is "-1".
		lBuf = oOrder.oMember.lProp("PriceType")
		oOrder.oMember.Prop("PriceType") = lOrginalPriceType
		
		' The currency present after the customer step is remembered, the original is restored,
		' and gbChangeCurrency then converts to the remembered currency.
		sNewPriceType = oOrder.oMember.sProp("CurrUnit")
		oOrder.oMember.Prop("CurrUnit") = sCurrUnit
		
		Call gbChangeCurrency(oClientInfo, oOrder, sNewPriceType)
		
		' For these checkboxes "-1" means the value from the customer step is kept; any other
		' value restores what the source order had.
		sShipments = gsGetXMLText(sXmlOrder, "chkShipmentCondition")
		If sShipments <> "-1" Then
			oOrder.oMember.Prop("ShipmentCondition") = lOrginalDeliveryDS
			oOrder.oMember.Prop("DeliveryCondition") = lOrginalDeliveryCondition
		End If
		
		sPricetyp = gsGetXMLText(sXmlOrder, "chkPriceType")
		If sPricetyp = "-1" Then
			Call gbChangePriceType(oClientInfo, oOrder, lBuf)
		End If
		
		' Unless chkCurrency is "-1", the order is converted back to the source order's currency,
		' which undoes the conversion done just above.
		sCurrency = gsGetXMLText(sXmlOrder, "chkCurrency")
		If sCurrency <> "-1" Then
			Call gbChangeCurrency(oClientInfo, oOrder, sCurrUnit)
		End If
		
		' The payment condition restored here is the one from the source order's first payment, or
		' 0 when it had no payments.
		sPayment = gsGetXMLText(sXmlOrder, "chkPaymentCondition")
		If sPayment <> "-1" Then
			Call gbSetPayment(oClientInfo, oOrder, lOrginalPayment)
		End If
		
		sRepresentative = gsGetXMLText(sXmlOrder, "chkRepresentative")
		If sRepresentative <> "-1" Then
			oOrder.oMember.Prop("RepresentativeID") = lRepresentativeID
			oOrder.oMember.Prop("RepresentativeGroup") = sGroup
		End If
		
		' The filled-in contract text is added to the existing header text on a new line.
		If sExceptionText <> "" Then
			oOrder.oMember.Prop("HeaderText") = oOrder.oMember.sProp("HeaderText") & vbCrLf & sExceptionText
		End If
		
		' The new order is delivered on its booking date, and the valuta date is cleared.
		oOrder.oMember.Prop("DeliveryDate") = oOrder.oMember.dtProp("BookingDate")
		oOrder.oMember.Prop("ValutaDate") = ""
		
		oOrder.Positions.bRemove(0)
		
		oDynObj = New DynamicObject
		oDynObj.Prop("StartDate") = dtStartDate
		oDynObj.Prop("EndDate") = dtEndDate
		oDynObj.Prop("PosType") = lPosType
		oDynObj.Prop("Standard") = lStandard
		oDynObj.Prop("Split") = lSplit
		oDynObj.Prop("Type") = lType
		oDynObj.Prop("StartContract") = dtStartContract
		oDynObj.Prop("EndContract") = dtEndContract
		oDynObj.Prop("ContractID") = lContractID
		
		' The GetFactor event can supply the quantity factor; if it does not, mdGetFactor derives
		' it from the interval, the position type and the contract bounds.
		If gbRaiseBeforeEventObject(oClientInfo, "Contracts", "GetFactor",, oDynObj, sMessage) = False Then
			oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfAppError)
			Exit Function
		End If
		If oDynObj.bPropExists("Factor") Then
			dFactor = oDynObj.dProp("Factor")
		Else
			dFactor = mdGetFactor(oClientInfo, dtStartDate, dtEndDate, lPosType, lStandard, lSplit, lType, dtStartContract, dtEndContract)
		End If
		
		' lPosType is reused from here on for each position's own type; the contract's position
		' type has already been passed to mdGetFactor.
		For Each oPos In oOrder.Positions
			lPosType = oPos.oMember.lProp("PosType")
			If oPos.oMember.lProp("PosDeleted") = 0 Then
				' Only position types 1, 2 and 3 have their quantity scaled, while the variants of
				' every non-deleted position are scaled regardless of type.
				If lPosType = 1 Or lPosType = 2 Or lPosType = 3 Then
					' Rounding is always upward to the position's quantity decimals, so a factor
					' of 0.5 on a quantity of 3 with no decimals gives 2; the base quantity is
					' then recalculated with the unit conversion.
					oPos.oMember.Prop("Quantity") = gcRound(CDbl(oPos.oMember.cProp("Quantity")) * dFactor, oPos.oMember.lProp("QuantityDecimals"), wfEnumRoundMode.wfRndUp)
					oPos.oMember.Prop("BaseQuantity") = oPos.oMember.cProp("Quantity") * oPos.oMember.cProp("UnitConversion")
				End If
				
				For Each oVar In oPos.Variants
					oVar.oMember.Prop("Quantity") = gcRound(CDbl(oVar.oMember.cProp("Quantity")) * dFactor, oPos.oMember.lProp("QuantityDecimals"), wfEnumRoundMode.wfRndUp)
					oVar.oMember.Prop("BaseQuantity") = oVar.oMember.cProp("Quantity") * oPos.oMember.cProp("UnitConversion")
				Next 
				' The position's delivery date is kept in Original_DeliveryDate before it is moved
				' to the order's booking date.
				oPos.oMember.Prop("Original_DeliveryDate") = oPos.oMember.dtProp("DeliveryDate")
				Call gbSetDeliveryDate(oClientInfo, oOrder, oPos, oOrder.oMember.dtProp("BookingDate"))
			End If
		Next 
		oDynObj.Prop("Order") = oOrder
		oDynObj.Prop("ContractID") = lContractID
		oDynObj.Prop("BatchIDNew") = lBatchIDNew
		' The CreateOrder before event receives the complete order and can veto it by setting
		' RejectOrder.
		If gbRaiseBeforeEventObject(oClientInfo, "Contracts", "CreateOrder",, oDynObj, sMessage) = False Then
			oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfAppError)
			Exit Function
		End If
		If oDynObj.bProp("RejectOrder") = True Then
			mlCreateOneOrder = -1
			Exit Function
		End If
		
		'Order create
		lContracterOrderID = glGetNextRecordID(oClientInfo, "tdSalesOrderContractResults")
		' The value returned by glSaveSalesOrder is stored as the OrderID of the result row and
		' returned to the caller.
		lPositionNumber = glSaveSalesOrder(oClientInfo, oOrder, True)
		
		' Whatever message is on the order after saving is stored as the result row's error text.
		sExceptionText = oOrder.oMember.sProp("Message")
		'Save Results
		sSql = "INSERT INTO tdSalesOrderContractResults" & _
		" (ContractBatchID, ContractID, OrderID, StartDate, EndDate, ContractResultsID, ErrorText)" & _
		" VALUES (" & lBatchIDNew & ", " & lContractID & ", " & lPositionNumber & ", " & gsDateTime2Sql(dtStartDate) & ", " & gsDateTime2Sql(dtEndDate) & ", " & lContracterOrderID & ", " & gsStr2Sql(sExceptionText) & ")"
		' This result row is what glCreateContracts reads on the next run to find where to resume.
		Call glDBExecute(oClientInfo, sSql)
		
		' The after event runs once the order and its result row exist; if it fails, the function
		' returns 0 even though the order has already been saved.
		If gbRaiseAfterEventObject(oClientInfo, "Contracts", "CreateOrder",, oDynObj, sMessage) = False Then
			oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfAppError)
			Exit Function
		End If
		
		mlCreateOneOrder = lPositionNumber
	End Function
	
	''' <summary>
	''' Returns the factor that converts one interval into multiples of the contract's position
	''' unit. The first branch measures in days, for split intervals that touch the contract start
	''' or end; the second counts whole periods.
	''' </summary>
	Private Shared Function mdGetFactor(ByVal oClientInfo As ClientInfo, ByVal dtStartDate As Date, ByVal dtEndDate As Date, ByVal lPosType As Integer, ByVal lStandard As Integer, ByVal lSplit As Integer, ByVal lIntervallType As Integer, ByVal dtStartContract As Date, ByVal dtEndContract As Date) As Double
		Dim lCount As Integer
		Dim bDayInMonth, bStartBuf, bEndBuf, bIntervall As Boolean
		
		' The interval is partial when it starts exactly on the contract start or ends exactly on
		' the contract end.
		If dtStartDate = dtStartContract Then bStartBuf = True
		If dtEndDate = dtEndContract Then bEndBuf = True
		
		' And binds tighter than Or, so the condition reads: split is -1 and either (standard is
		' -1 and the interval starts at the contract start) or the interval ends at the contract
		' end.
		If lSplit = True And (lStandard = True And bStartBuf = True Or bEndBuf = True) Then
			bIntervall = True
		End If
		
		If bIntervall = True Then
			Select Case lIntervallType
				Case 0 'Day
					' Inclusive day count divided by 7, 30, 91, 182 or 365 for position types 1 to
					' 5; a 14-day interval with position type 1 gives 14 / 7 = 2.
					lCount = DateDiff("d", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = lCount
						Case 1
							mdGetFactor = lCount / 7
						Case 2
							mdGetFactor = lCount / 30
						Case 3
							mdGetFactor = lCount / 91
						Case 4
							mdGetFactor = lCount / 182
						Case 5
							mdGetFactor = lCount / 365
					End Select
				Case 1 'Week
					lCount = DateDiff("d", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = lCount
						Case 1
							mdGetFactor = lCount / 7
						Case 2
							mdGetFactor = lCount / 30
						Case 3
							mdGetFactor = lCount / 91
						Case 4
							mdGetFactor = lCount / 182
						Case 5
							mdGetFactor = lCount / 365
					End Select
				Case 2 'Month
					lCount = DateDiff("d", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = lCount
							If DateDiff("mm", dtStartDate, dtEndDate) = 0 And mdGetFactor = 31 Then
								mdGetFactor = 30
							End If
						Case 1
							mdGetFactor = lCount / 7
						Case 2
							mdGetFactor = lCount / 30
							' A span from the 1st of a month to the day before the same day of the
							' next month counts as exactly one month, so a 31-day month gives 1
							' instead of 31 / 30.
							If dtStartDate.Day = 1 Then
								If dtEndDate = DateAdd("d", -1, DateAdd("m", 1, dtStartDate)) Then
									mdGetFactor = 1
								End If
							End If
						Case 3
							mdGetFactor = lCount / 91
						Case 4
							mdGetFactor = lCount / 182
						Case 5
							mdGetFactor = lCount / 365
					End Select
				Case 3 'Quarterly
					lCount = DateDiff("mm", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = 30 * lCount
						Case 1
							mdGetFactor = 4 * lCount
						Case 2
							mdGetFactor = lCount
						Case 3
							mdGetFactor = lCount / 3
						Case 4
							mdGetFactor = lCount / 6
						Case 5
							mdGetFactor = lCount / 12
					End Select
				Case 4 'Half Yearly
					lCount = DateDiff("mm", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = 30 * lCount
						Case 1
							mdGetFactor = 4 * lCount
						Case 2
							mdGetFactor = lCount
						Case 3
							mdGetFactor = lCount / 3
						Case 4
							mdGetFactor = lCount / 6
						Case 5
							mdGetFactor = lCount / 12
					End Select
				Case 5 'Yearly
					lCount = DateDiff("mm", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = 30 * lCount
						Case 1
							mdGetFactor = 4 * lCount
						Case 2
							mdGetFactor = lCount
						Case 3
							mdGetFactor = lCount / 3
						Case 4
							mdGetFactor = lCount / 6
						Case 5
							mdGetFactor = lCount / 12
					End Select
			End Select
			' When the general property SalesContracts_DayInMonth is set, position type 0 always
			' uses the exact inclusive day count.
			bDayInMonth = gbGetGeneralProperty(oClientInfo, "SalesContracts_DayInMonth")
			If lPosType = 0 And bDayInMonth = True Then
				mdGetFactor = DateDiff("d", dtStartDate, dtEndDate) + 1
			End If
		Else
			' Whole-period branch: the interval is counted in its own periods, and each period is
			' worth a fixed number of units of the position type.
			Select Case lIntervallType
				Case 0 'Day
					lCount = DateDiff("d", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = lCount
						Case 1
							mdGetFactor = lCount / 7
						Case 2
							mdGetFactor = lCount / 30
						Case 3
							mdGetFactor = lCount / 91
						Case 4
							mdGetFactor = lCount / 182
						Case 5
							mdGetFactor = lCount / 365
					End Select
				Case 1 'Week
					' One week counts as 7 days, 1 week, 1/4 month, 1/13 quarter, 1/26 half year
					' or 1/52 year.
					lCount = DateDiff("w", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = 7 * lCount
						Case 1
							mdGetFactor = lCount
						Case 2
							mdGetFactor = lCount / 4
						Case 3
							mdGetFactor = lCount / 13
						Case 4
							mdGetFactor = lCount / 26
						Case 5
							mdGetFactor = lCount / 52
					End Select
				Case 2 'Month
					lCount = DateDiff("mm", dtStartDate, dtEndDate) + 1
					Select Case lPosType
						Case 0
							mdGetFactor = 30 * lCount
						Case 1
							mdGetFactor = 4 * lCount
						Case 2
							mdGetFactor = lCount
						Case 3
							mdGetFactor = lCount / 3
						Case 4
							mdGetFactor = lCount / 6
						Case 5
							mdGetFactor = lCount / 12
					End Select
				Case 3 'Quarterly
					lCount = DateDiff("mm", dtStartDate, dtEndDate) + 1
					' The count is turned into whole quarters through glCInt, and each quarter is
					' worth 91 days, 13 weeks, 3 months, 1 quarter, 1/2 half year or 1/4 year.
					lCount = glCInt(lCount / 3)
					Select Case lPosType
						Case 0
							mdGetFactor = 91 * lCount
						Case 1
							mdGetFactor = 13 * lCount
						Case 2
							mdGetFactor = 3 * lCount
						Case 3
							mdGetFactor = lCount
						Case 4
							mdGetFactor = lCount / 2
						Case 5
							mdGetFactor = lCount / 4
					End Select
				Case 4 'Half Yearly
					lCount = DateDiff("mm", dtStartDate, dtEndDate) + 1
					lCount = glCInt(lCount / 6)
					Select Case lPosType
						Case 0
							mdGetFactor = 182 * lCount
						Case 1
							mdGetFactor = 26 * lCount
						Case 2
							mdGetFactor = 6 * lCount
						Case 3
							mdGetFactor = 2 * lCount
						Case 4
							mdGetFactor = lCount
						Case 5
							mdGetFactor = lCount / 2
					End Select
				Case 5 'Yearly
					lCount = DateDiff("mm", dtStartDate, dtEndDate) + 1
					lCount = glCInt(lCount / 12)
					Select Case lPosType
						Case 0
							mdGetFactor = 365 * lCount
						Case 1
							mdGetFactor = 52 * lCount
						Case 2
							mdGetFactor = 12 * lCount
						Case 3
							mdGetFactor = 4 * lCount
						Case 4
							mdGetFactor = 2 * lCount
						Case 5
							mdGetFactor = lCount
					End Select
			End Select
			' The same day-count override as in the other branch applies to position type 0.
			bDayInMonth = gbGetGeneralProperty(oClientInfo, "SalesContracts_DayInMonth")
			If lPosType = 0 And bDayInMonth = True Then
				mdGetFactor = DateDiff("d", dtStartDate, dtEndDate) + 1
			End If
		End If
	End Function
	
	''' <summary>
	''' Returns the first day of the quarter that contains the date, using the zero-based quarter
	''' offset converted through glCInt.
	''' </summary>
	Private Shared Function mdtQuarterFirstDay(ByVal datDateIn As Date) As Date
		Dim intInt, lOffset As Double
		
		lOffset = (Month(datDateIn) - 1) / 3
		mdtQuarterFirstDay = DateSerial(Year(datDateIn), (glCInt(lOffset) * 3) + 1, 1)
	End Function
	
	''' <summary>
	''' Adding 4 to the quarter's first month and taking day 0 yields the last day of the quarter's
	''' third month, so month overflow into the next year is left to DateSerial.
	''' </summary>
	Private Shared Function mdtQuarterLastDay(ByVal datDateIn As Date) As Date
		Dim lOffset As Double
		
		lOffset = (Month(datDateIn) - 1) / 3
		mdtQuarterLastDay = DateSerial(Year(datDateIn), (glCInt(lOffset) * 3) + 4, 0)
	End Function
End Class
