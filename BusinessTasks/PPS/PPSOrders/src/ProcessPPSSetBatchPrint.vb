' Queues batch printing of PPS order papers for a list of orders. For each order, bProcessItem
' works out the quantity to print, creates print entries, and then adds one batch data request of
' type 5 for every report in the print variant. Each report's target batch is its own default
' batch when one is set. Otherwise a batch ID kept in the client value
' ProcessPPSSetBatchPrintBatchID is used, and it is created on first need. That client value is
' shared across all items of one run, and bCloseServerProcess clears it so the next run starts a
' new batch.
Option Explicit On
Option Strict On

Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.PrintServices

Public Class ProcessPPSSetBatchPrint
	Implements IServerProcess

	Public Function bGetItemList(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements IServerProcess.bGetItemList

		Dim oParams As New DynamicObject

		oParams = moGetParams(oClientInfo, sParams)

		sItemList = oParams.get_sProp("PPSOrderIDs", "")

		bGetItemList = True

	End Function

	Public Function bOpenBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bOpenBatch

		oParams = moGetParams(oClientInfo, sParams)

		bOpenBatch = True

	End Function

	Public Function bOpenServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As Boolean Implements IServerProcess.bOpenServerProcess

		bOpenServerProcess = True

	End Function
	Public Function bProcessItem(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject, ByVal sItemID As String) As Boolean Implements IServerProcess.bProcessItem

		Dim lBatchID As Integer
		Dim lFormID As Integer
		Dim decNewStatePrint As Decimal
		Dim lReturnValue As Integer
		Dim lErrorValue As Integer
		Dim oCreateTypeGiven As PPSEnums.wfEnumPPSOrderPrintCreateType
		Dim lReportID As Integer
		Dim lPrintVariantID As Integer
		Dim oPPSOrder As PPSOrder
		Dim sSQL As String
		Dim rsData As Recordset
		Dim sBatchDataDesc As String
		Dim oXML As New XmlDocument

		oPPSOrder = New PPSOrder
		' The order is loaded for its state quantities and for its order number, which is used as
		' the batch entry description.
		oPPSOrder.bLoad(oClientInfo, glCInt(sItemID), True, True)

		'Get the parameters
		oParams = moGetParams(oClientInfo, sParams)
		lBatchID = oParams.get_lProp("BatchID", 0)
		lPrintVariantID = oParams.get_lProp("PrintVariantID", 0)

		'Get the actual print state from the BatchProcess
		decNewStatePrint = CDec(gcGetDBValue(oClientInfo, "OpenStatePrint", "tsTempPPSOrderEdit", "UserInitials=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & CStr(glCInt(sItemID)), CDec(0)))
		If decNewStatePrint = CDec(0) Then
			decNewStatePrint = oPPSOrder.oStates.get_cProp("State3", CDec(0))
		End If

		oCreateTypeGiven = CType(oParams.get_lProp("PrintCreateType", 0), PPSEnums.wfEnumPPSOrderPrintCreateType)

		'Create the print jobs to do
		lErrorValue = PPSOrderPrintFunctions.glCreatePrintEntries(oClientInfo, glCInt(sItemID), 0, decNewStatePrint, 0, 0, True, lPrintVariantID)

		' A result of 0 from glCreatePrintEntries ends the item without setting the return value,
		' so bProcessItem returns False. Otherwise the result is passed on as the PPSPrintJobID.
		If lErrorValue = 0 Then Exit Function

		'Print jobs are created, and they must be printed
		rsData = grsGetDBRecordset(oClientInfo, "CustomReportID,DefaultBatchID", "tdPPSPrintVariantReports", "PrintVariantID=" & CStr(lPrintVariantID), "", "")
		' There is one batch request for each report in the print variant. If the variant has no
		' reports, nothing is queued, yet the item still returns True.
		While Not rsData.EOF
			lFormID = glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & CStr(rsData("CustomReportID").lValue), 0)
			lReportID = rsData("CustomReportID").lValue
			lBatchID = rsData("DefaultBatchID").lValue

			' The batch is resolved in this order: the report's DefaultBatchID, then the batch
			' cached for this run, then a newly created batch that is cached for the following
			' reports and items.
			If lBatchID = 0 Then
				lBatchID = glGetClientValue(oClientInfo, "ProcessPPSSetBatchPrintBatchID", 0)
			End If
			If lBatchID = 0 Then
				' The new batch is described by the translated label followed by the current date
				' and time as text.
				sBatchDataDesc = gsTranslate(oClientInfo, "PPS Papiere") & Date.Now
				lBatchID = ToolFunctions.glGetNewPrintBatchID(oClientInfo, sBatchDataDesc, 5)
				gbSetClientValue(oClientInfo, "ProcessPPSSetBatchPrintBatchID", lBatchID)
			End If

			' The request is assembled as an XML string naming the report, the order, the print
			' job, the target batch and the report's form, and it is then handed to gnAddBatchData
			' as a document.
			sSQL = "<Call><Params>"
			sSQL = sSQL & "<OrderType>Report</OrderType>"
			sSQL = sSQL & "<RecordID>" & CStr(lReportID) & "</RecordID>"
			sSQL = sSQL & "<PPSOrderID>" & sItemID & "</PPSOrderID>"
			sSQL = sSQL & "<PPSPrintJobID>" & CStr(lErrorValue) & "</PPSPrintJobID>"
			sSQL = sSQL & "<BatchID>" & CStr(lBatchID) & "</BatchID>"
			sSQL = sSQL & "<BatchDataDesc>" & oPPSOrder.oMember.get_sProp("PPSOrderNumber", "") & "</BatchDataDesc>"
			sSQL = sSQL & "<FormID>" & CStr(lFormID) & "</FormID>"
			sSQL = sSQL & "</Params></Call>"

			oXML.loadXML(sSQL)
			lReturnValue = ToolFunctions.gnAddBatchData(oClientInfo, 5, oXML)

			rsData.MoveNext()
		End While


		'Printjob is registered, so print is ok
		bProcessItem = True

	End Function
	Public Function bCloseBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bCloseBatch

		bCloseBatch = True

	End Function
	Public Function bCloseServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements IServerProcess.bCloseServerProcess

		' Clearing the cached batch ID here means each run of the process collects its fallback
		' reports into a fresh batch.
		gbClearClientValue(oClientInfo, "ProcessPPSSetBatchPrintBatchID")

		bCloseServerProcess = True

	End Function

	Private Function moGetParams(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As DynamicObject

		Dim oXML As New XmlDocument
		Dim oNode As XmlNode

		'Get the parameters from the ProcessPPSOrder method
		Dim oParams As New DynamicObject

		oXML.loadXML(sParams)

		oNode = oXML.selectSingleNode("//*/PPSOrderIDs")
		If Not oNode Is Nothing Then
			oParams.set_Prop("PPSOrderIDs", oNode.text)
		End If

		oNode = oXML.selectSingleNode("//*/BatchID")
		If Not oNode Is Nothing Then
			oParams.set_Prop("BatchID", oNode.text)
		End If

		oNode = oXML.selectSingleNode("//*/FormTemplateName")
		If Not oNode Is Nothing Then
			oParams.set_Prop("FormTemplateName", oNode.text)
		End If

		' The parameter object is new and no PrintVariantID node is read, so the variant always
		' comes from the PPS property PPSDefaultBatchPrintVariantID.
		If oParams.get_sProp("PrintVariantID", "") = "" Then
			oParams.set_Prop("PrintVariantID", PPSOrderFunctions.glGetPPSProperty(oClientInfo, "PPSDefaultBatchPrintVariantID"))
		End If

		'Get the creation behaviour of the given printvariant
		Dim rsData As Recordset
		' If the variant has no row in tdPPSPrintVariants, PrintCreateType stays unset and reads
		' back as 0.
		rsData = grsGetDBRecordset(oClientInfo, "CreateTypeCheck", "tdPPSPrintVariants", "PrintVariantID=" & CStr(oParams.get_lProp("PrintVariantID", 0)))
		If Not rsData.EOF Then
			oParams.set_Prop("PrintCreateType", rsData.get_Item("CreateTypeCheck").lValue)
		End If

		moGetParams = oParams

	End Function

End Class
