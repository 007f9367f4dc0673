' Loads the data behind a print job and works out page-break heights for print forms. gbInit picks
' a source by type: a sales or purchase order, a reminder with header and body recordsets, or a
' custom report whose body comes from a reporting component, a user data view or a recordset
' passed in. It fills class-level fields such as oDynOrderMember, lOrderPosCount, moHeaderRs,
' moBodyRs, sCurrencySign and glDataSourceMode for the rest of the class. It also sets
' moClientInfo, which the page-break helpers use for their queries and logging, so gbInit has to
' succeed before they run. mbCheckPageBreak compares the current page size with the form height
' minus a footer or rest height. Those heights are summed from member row heights and cached in
' fields until reset to zero.
Option Explicit On
Imports System.Runtime.InteropServices
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.Sys.Constants
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.File
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions



Partial Public Class DataFunctions


#Region "Declarations"


#End Region

	''' <summary>
	''' Returns True once the common setup at the end has run. A body-query failure in SQL mode
	''' returns False. In the report modes, an absent or empty body leaves the Try early, so the
	''' function returns False without running that setup. Any other exception is logged and
	''' rethrown.
	''' </summary>
	Public Function gbInit(ByVal oClientInfo As ClientInfo,
		ByVal sDataSourceType As String,
		ByVal lDataSourceID As Integer,
		ByVal oColParams As Collection,
		ByVal bPreview As Boolean) As Boolean
		Dim oClientValues As New ClientValues
		Dim sReportingPage As String
		Dim sReportParams As String
		Dim bUseWebURLs As Boolean
		Dim lReportID As Integer
		Dim lMemberID As Integer
		Dim lFormID As Integer
		Dim sBusinessComponent As String
		Dim sBusinessTask As String
		Dim sBusinessTaskFullName As String
		Dim oDataParams As DynamicObject

		Dim oEventParams As DynamicObject
		Dim sEventParams As String

		Try
			gsDataSourceType = sDataSourceType  ' save datasource type
			Select Case sDataSourceType
				Case "Sales", "SalesOrders"
					oSalesOrderTools = New BusinessTasks.Sales.Orders.SalesOrderTools
					oSalesOrder = New BusinessTasks.Sales.Orders.SalesOrder
					oSalesInfo = New AspSalesTools.SalesOrderInfo
					If mbDebug Then
						oClientInfo.LogSysEvent("OrderLoad_Start")
					End If
					oSalesOrder.gbLoad(oClientInfo, lDataSourceID, False)
					' An empty SACountry on the loaded order is filled from the general property
					' Country, so later output has a country value whenever that property is set.
					If oSalesOrder.oMember.sProp("SACountry") = "" Then
						oSalesOrder.oMember.Prop("SACountry") = GeneralProperties.gvntGetGeneralProperty(oClientInfo, "Country")
					End If

					' The after-event is raised once the country default is in place, so handlers
					' see the completed order before OrderType, the member and the position count
					' are read from it.
					SysEvents.gbRaiseAfterEventObject(oClientInfo,
		"wfSysPrintVarTools.DataFunctions", "LoadSalesOrder", lDataSourceID, oSalesOrder)

					lOrderType = oSalesOrder.oMember.lProp("OrderType")

					' Both order kinds are exposed through the same member field, so later code
					' can read either without knowing which branch ran; lOrderPosCount holds the
					' order's position count.
					oDynOrderMember = oSalesOrder.oMember
					lOrderPosCount = oSalesOrder.Positions.lCount
					lOrderDataType = wfEnOderDataType.Sales
					' The currency sign is looked up by the order's CurrUnit, escaped by msSqlText
					' so a quote in the value cannot end the SQL literal early.
					sCurrencySign = gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit='" & msSqlText(oDynOrderMember.sProp("CurrUnit")) & "'")
				' Mirrors the sales branch step for step, except that there is no debug logging
				' around the load.
				Case "Purchase", "PurchaseOrders"
					oPurchaseOrderTools = New BusinessTasks.Purchase.Orders.PurchaseOrderTools
					oPurchaseOrder = New BusinessTasks.Purchase.Orders.PurchaseOrder
					oPurchaseInfo = New AspPurchaseTools.PurchaseOrderInfo
					oPurchaseOrder.gbLoad(oClientInfo, lDataSourceID, False)
					If oPurchaseOrder.oMember.sProp("SACountry") = "" Then
						oPurchaseOrder.oMember.Prop("SACountry") = GeneralProperties.gvntGetGeneralProperty(oClientInfo, "Country")
					End If
					SysEvents.gbRaiseAfterEventObject(oClientInfo,
		"wfSysPrintVarTools.DataFunctions", "LoadPurchaseOrder", lDataSourceID, oPurchaseOrder)

					lOrderType = oPurchaseOrder.oMember.lProp("OrderType")

					oDynOrderMember = oPurchaseOrder.oMember
					lOrderPosCount = oPurchaseOrder.Positions.lCount
					lOrderDataType = wfEnOderDataType.Purchase
					sCurrencySign = gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit='" & msSqlText(oPurchaseOrder.oMember.sProp("CurrUnit")) & "'")
				Case "Reminder"
					' Reminders bypass tdCustomReports; the mode is set directly and lDataSourceID
					' is used as the ReminderID. It is an Integer, so it is concatenated without
					' quotes.
					glDataSourceMode = wfDesignModeEnum.Reminder
					Dim lReminderID As Integer
					lReminderID = lDataSourceID
					Dim sHeadSQL As String
					Dim sBodySQL As String
					' One header row per reminder. Remainder is SumInvoiced minus SumPayed, and
					' RemainderComplete adds SumInterest and ReminderFee: invoiced 500, paid 200,
					' interest 5 and fee 10 give 300 and 315. The LEFT JOINs keep the row with
					' nulls when no text exists for the level in the address language, or when the
					' level or condition is missing. ReminderDueDate is ProcessDate plus the
					' level's PaymentPeriod.
					sHeadSQL = "SELECT tdReminderBatches.ProcessDate, tdReminderBatches.UserName, tdCustomers.CustomerNumber," _
					& "tdReminderResults.LevelID, Name1, Name2, Street, Street2, Country, PostalCode, City, tdAddresses.FormOfAddress," _
					& " tdReminderTexts.GeneralFormOfAddress, Title, Prolog, Epilog, tdReminderResults.CurrUnit, " _
					& "tdReminderResults.SumInvoiced-tdReminderResults.SumPayed AS Remainder, tdReminderResults.SumInterest, " _
					& "tdReminderResults.ReminderFee, tdReminderResults.SumInvoiced-tdReminderResults.SumPayed+tdReminderResults.SumInterest+tdReminderResults.ReminderFee AS RemainderComplete, tdAddresses.Language, tdReminderConditions.InterestRate, " _
					& " tdReminderBatches.ProcessDate + tdReminderLevels.PaymentPeriod AS ReminderDueDate, " _
					& " tdReminderBatches.IncomingPaymentsDate, tdReminderResults.ReminderID " _
					& " FROM tdReminderResults INNER JOIN tdReminderBatches ON tdReminderResults.BatchID=tdReminderBatches.BatchID " _
					& " INNER JOIN tdCustomers ON tdCustomers.CustomerID=tdReminderResults.CustomerID " _
					& " INNER JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID " _
					& " LEFT JOIN tdReminderTexts ON (tdReminderTexts.LevelID=tdReminderResults.LevelID AND tdReminderTexts.Language=tdAddresses.Language)" _
					& " LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResults.LevelID " _
					& " LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition " _
					& " WHERE tdReminderResults.ReminderID=" & lReminderID

					moHeaderRs = grsGetDBRecordsetDirect(oClientInfo, sHeadSQL)

					' One body row per open item, with the highest reminder level first, then by
					' due date, item number and document date. Balance is Invoiced minus Payed,
					' and each row's interest rate comes from its own level's condition.
					sBodySQL = "SELECT CONVERT(VARCHAR, tdReminderResultsPos.ReminderLevel) AS ReminderLevel, tdReminderResultsPos.DueDate, tdReminderResultsPos.InterestDays, tdReminderResultsPos.Invoiced, tdReminderResultsPos.Payed, tdReminderResultsPos.OpenItemNr, tdReminderResultsPos.DocumentDate, " _
					& "tdReminderResultsPos.Invoiced-tdReminderResultsPos.Payed AS Balance, tdReminderResultsPos.Interest, tdReminderResultsPos.DocumentNr, tdReminderConditions.InterestRate as InterestRatePos " _
					& " FROM tdReminderResultsPos LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResultsPos.ReminderLevel " _
					& " LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition " _
					& " WHERE ReminderID=" & lReminderID _
					& " ORDER BY tdReminderResultsPos.ReminderLevel DESC, tdReminderResultsPos.DueDate, OpenItemNr, tdReminderResultsPos.DocumentDate"

					moBodyRs = grsGetDBRecordsetDirect(oClientInfo, sBodySQL)

					' The recordsets are passed to a before-event. The properties are not read
					' back, so only changes made to the recordset objects themselves reach
					' moHeaderRs and moBodyRs. This branch then goes straight to the common setup
					' without checking the body.
					oDataParams = New DynamicObject
					oDataParams.Prop("HeaderRS") = moHeaderRs
					oDataParams.Prop("BodyRS") = moBodyRs
					oDataParams.Prop("ReminderID") = lReminderID

					SysEvents.gbRaiseBeforeEventObject(oClientInfo,
						"wfSysPrintVarTools.DataFunctions", "Reminder", gsCStr(lReminderID), oDataParams)


				Case Else   '' Create Report with reporting component
					' Any other type treats lDataSourceID as a ReportID; the report's
					' DataSourceType column selects the mode below and becomes glDataSourceMode.
					glDataSourceMode = glGetDBValue(oClientInfo, "DataSourceType", "tdCustomReports", "ReportID=" & gsCStr(lDataSourceID))
					glReportID = lDataSourceID

					Select Case glDataSourceMode

						Case wfDesignModeEnum.SQL
							' The reporting page name is stored on the report. Its component, task
							' and full task name are read from tsReportingPage in the system data
							' source.
							sReportingPage = gsGetDBValue(oClientInfo, "ReportingPage", "tdCustomReports", "ReportID=" & gsCStr(lDataSourceID))
							sBusinessComponent = gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", "ReportingName='" & msSqlText(sReportingPage) & "'", , wfEnumDataSources.wfSystemDS)
							sBusinessTask = gsGetDBValue(oClientInfo, "BusinessTask", "tsReportingPage", "ReportingName='" & msSqlText(sReportingPage) & "'", , wfEnumDataSources.wfSystemDS)
							sBusinessTaskFullName = gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", "ReportingName='" & msSqlText(sReportingPage) & "'", , wfEnumDataSources.wfSystemDS)

							' No reporting page entry: the standard report is used. A full task
							' name wins over everything else. Otherwise the name is built from the
							' component, e.g. "wfRptSales" with task "X" gives
							' "dorrador.BusinessTasks.Reporting.Sales.X".
							If sBusinessComponent = "" Then
								sBusinessComponent = "wfRptStandard"
								sBusinessTask = "dorrador.BusinessTasks.Reporting.Standard.StdReport"
							ElseIf sBusinessTaskFullName <> "" Then
								sBusinessTask = sBusinessTaskFullName
							Else
								If LCase(Left(sBusinessComponent, 5)) = "wfrpt" Then
									sBusinessTask = "dorrador.BusinessTasks.Reporting." & Mid(sBusinessComponent, 6) & "." & sBusinessTask	' old, don't correct!
								Else
									sBusinessTask = "dorrador.BusinessTasks.Reporting." & sBusinessComponent & "." & sBusinessTask		' the right way
								End If
							End If
							' The created object is later called late-bound through grsGetRptBody,
							' so whatever component and task are resolved here must provide that
							' method.
							moDataComponent = CreateObject(sBusinessComponent, sBusinessTask)

							' A parameter collection means the call came from a dialog. Its Params
							' entry is used, and an empty value is logged and replaced by a fixed
							' ProductsList request.
							If Not oColParams Is Nothing Then ' Dialog arguments
								sReportParams = CStr(oColParams.Item("Params"))
								If sReportParams = "" Then
									oClientInfo.LogSysEvent("wfPrintVarTools.DataFunctions.gbInit: bad report params")
									sReportParams = "<DlgParams><REPORT>ProductsList</REPORT><FilterClause></FilterClause><cboOrder>ProductNumber</cboOrder></DlgParams>"
								End If
							Else    ' arguments from eventform
								' Without a collection, the ReportParams client value is used
								' first. If it is empty, a ReportClause before-event gets a
								' minimal DlgParams naming the reporting page and may fill
								' ReportParams. The event's result, even an empty one, is stored
								' back as the client value before the default below is applied.
								oEventParams = New DynamicObject
								sReportParams = gsCStr(ClientValues.gvntGetClientValue(oClientInfo, "ReportParams", ""))
								If sReportParams = "" Then

									sEventParams = "<DlgParams><REPORT>" & sReportingPage & "</REPORT></DlgParams>"
									oEventParams.Prop("ReportParams") = ""
									SysEvents.gbRaiseBeforeEventObject(oClientInfo,
						"wfSysPrintVarTools.DataFunctions", "ReportClause", sEventParams, oEventParams)
									sReportParams = oEventParams.sProp("ReportParams")
									oEventParams = Nothing
									ClientValues.gbSetClientValue(oClientInfo, "ReportParams", sReportParams)

								Else
									' just use the event form params 
								End If
								If sReportParams = "" Then
									' This default carries no cboOrder element, unlike the dialog
									' default above.
									sReportParams = "<DlgParams><REPORT>ProductsList</REPORT><FilterClause></FilterClause></DlgParams>"
								End If


							End If

							' A failing body query is logged and returns False without rethrowing,
							' unlike errors in the rest of gbInit.
							Try
								moBodyRs = moDataComponent.grsGetRptBody(oClientInfo, sReportParams, -1)
							Catch ex As Exception
								oClientInfo.LogSysEvent("Error in Sys.Print.gbInit (report body):" & StringFunctions.vbCrLf & ex.Message)
								Return False
							End Try

							' The body is rewound only when it has rows, so later reads start at
							' the first record.
							If Not moBodyRs Is Nothing Then
								If moBodyRs.RecordCount > 0 Then
									moBodyRs.MoveFirst()
								End If
							End If

							' Keeps the final parameter string, after any default was substituted,
							' for use outside this method.
							msReportParams = sReportParams

						Case wfDesignModeEnum.UserDataView
							' lFormID receives the UserDataViewID and lReportID the report's
							' FormID. lMemberID is that print form's positions member
							' (MemberTypeID 99), whose settings the data view query receives.
							lFormID = CInt(gsGetDBValue(oClientInfo, "UserDataViewID", "tdCustomReports", "ReportID=" & gsCStr(lDataSourceID)))
							lReportID = glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & gsCStr(lDataSourceID))
							lMemberID = glGetDBValue(oClientInfo, "tdPrintFormMembers.MemberID", "tdPrintFormMembers,tdPrintFormsSettings", " tdPrintFormMembers.MemberID=tdPrintFormsSettings.MemberID " & " And FormID=" & gsCStr(lReportID) & " And MemberTypeID=99 ")

							If Not bPreview Then
								' Preview fetches at most mlMaxRsPreviewRows rows; a real print
								' fetches all rows.
								moBodyRs = ToolFunctions.grsGetDataViewData(oClientInfo, lFormID, lMemberID)
							Else
								moBodyRs = ToolFunctions.grsGetDataViewData(oClientInfo, lFormID, lMemberID, mlMaxRsPreviewRows)
							End If


						Case Else   '' Create records by script
							' Script mode takes the recordset from the collection under the key as
							' spelled, so oColParams must be supplied in this mode.
							moBodyRs = oColParams.Item("Recorset")
					End Select
					' For every report mode, the body's RecordCount becomes the position count. A
					' missing or empty body exits here and skips the setup below.
					If moBodyRs Is Nothing Then Exit Try
					If Not moBodyRs.EOF Then
						lOrderPosCount = moBodyRs.RecordCount
					Else
						Exit Try
					End If

			End Select
			' Reached by the order and reminder branches and by report modes with a non-empty
			' body. mbCheckPageBreak and the height helpers rely on moClientInfo for their queries
			' and logging.
			moClientInfo = oClientInfo
			msCurrentDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False)
			' Only ForceDocumentsSSL equal to "true", in any letter case, switches the web root to
			' web URLs; an empty or other value does not.
			bUseWebURLs = (LCase(SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName)) = "true")
			msWebPageRoot = SysOptions.sWebRootName(bUseWebURLs, oClientInfo.sAppName)
			' Page counting restarts at 1 for each initialised job, and SQL output is allowed only
			' with the SQL-Druckausgabe task permission.
			mnPageCounter = 1
			mbDecodeSQL = gbCheckTaskPermission(oClientInfo, "SQL-Druckausgabe")
			Return True
		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in Sys.Print.gbInit:" & StringFunctions.vbCrLf & ex.Message)
			Throw ex
		End Try
	End Function

	''' <summary>
	''' Returns False when automatic page breaks are off. For the positions member (type 99), the
	''' available height is the form height minus the footer height, or minus the rest height for
	''' the last position. Other members always use the rest height. Example: height 297, footer 20
	''' and current size 270 give 270 &lt; 277, so no break; a size of 277 or more breaks. Each
	''' break clears mnCurrPageRestHeight so it is recomputed. Only the non-positions branch also
	''' resets mnCurrPageSize.
	''' </summary>
	Private Function mbCheckPageBreak(ByRef sFormID As String, ByRef nMemberTypeID As Integer) As Boolean
		' Break decision in automatic mode

		Dim lMemberTypeID As Integer

		Try
			If Not mbUseAutoPB Then Exit Try

			lMemberTypeID = nMemberTypeID
			Select Case lMemberTypeID
				Case 99 'Tagged by the Positions member
					Sys.Tools.Debug.Print("------------------->" & CStr(mnCurrPageSize) & "," & CStr(myVal(msFormHeight) - mnGetCurrFooterHeight(sFormID)))

					If Not mbLastPosition Then
						If mnCurrPageSize + 0 < myVal(msFormHeight) - mnGetCurrFooterHeight(sFormID) Then
							mbCheckPageBreak = False
						Else
							mbCheckPageBreak = True
							mnCurrPageRestHeight = 0
						End If
					Else ' Check with rest height
						If mbLastPosition = True Then
							If mnCurrPageSize + 0 < myVal(msFormHeight) - mnGetCurrPageRestHeight(sFormID) Then
								mbCheckPageBreak = False
							Else
								mbCheckPageBreak = True
								mnCurrPageRestHeight = 0
							End If
						End If
					End If

				Case Else ' All other members

					If mnCurrPageSize + 0 < myVal(msFormHeight) - mnGetCurrPageRestHeight(sFormID) Then
						mbCheckPageBreak = False
					Else
						mbCheckPageBreak = True
						mnCurrPageSize = 0
						mnCurrPageRestHeight = 0
					End If

			End Select

		Catch ex As Exception
			moClientInfo.LogSysEvent("Error in mbCheckPageBreak:" & StringFunctions.vbCrLf _
				& ex.Message)
			Throw ex
		End Try

	End Function

	''' <summary>
	''' The footer height is cached in mnCurrFooterHeight, and zero counts as not computed, so a
	''' footer that totals 0 is requeried on every call. Only the first footer member (type 5) by
	''' Sequence is measured. CLng on sFormID throws for non-numeric input, keeping the value
	''' numeric inside the SQL.
	''' </summary>
	Private Function mnGetCurrFooterHeight(ByRef sFormID As String) As Double

		Dim lMemberID As Integer
		Dim oRecFooter As Recordset
		Dim oRecRows As Recordset
		Dim sSQL As String
		Dim sRowHeight As String
		Dim nPos As Integer
		Dim nTagValue As Double
		Dim vMultiRowSplit() As String
		Dim nCount As Integer

		If mnCurrFooterHeight <> 0 Then Return mnCurrFooterHeight

		sSQL = "SELECT TOP 1 tdPrintFormMembers.MemberID" _
		  & " FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
		  & " WHERE FormID=" & CStr(CLng(sFormID)) _
		  & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
		  & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
		  & " AND tdPrintFormsMemberTypes.MemberTypeID=5" _
		  & " ORDER by Sequence"

		oRecFooter = grsGetDBRecordsetDirect(moClientInfo, sSQL)

		Do Until oRecFooter.EOF

			lMemberID = oRecFooter.Fields("MemberID").lValue

			' For each row, only the content cell in the lowest column is taken, so every row's
			' height is counted once.
			sSQL = " SELECT * FROM tdPrintFormsMemberContent as t1 " _
			 & " WHERE MemberID=" & lMemberID _
			 & " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE MemberID=" & gsCStr(lMemberID) & " AND ROW=t1.row ) "


			oRecRows = grsGetDBRecordsetDirect(moClientInfo, sSQL)

			Do Until oRecRows.EOF
				sRowHeight = gsGetTagValue(oRecRows.Fields("Params").sValue, "RowHeight")
				' MAX counts as 0 and decimal commas become dots. A sum such as "10,5+4" becomes
				' "10.5+4", and its parts are added to 14.5. If splitting fails, the whole string
				' is read as one value.
				sRowHeight = Replace(IIf(UCase(sRowHeight) = "MAX", "0", sRowHeight), ",", ".")

				nPos = InStr(1, sRowHeight, "+")
				If nPos > 0 Then
					Try
						vMultiRowSplit = Split(sRowHeight, "+")
						nTagValue = 0
						For nCount = 0 To UBound(vMultiRowSplit)
							nTagValue = nTagValue + myVal(Replace(vMultiRowSplit(nCount), ",", "."))
						Next nCount
						mnCurrFooterHeight = mnCurrFooterHeight + nTagValue
					Catch
						mnCurrFooterHeight = mnCurrFooterHeight + myVal(Replace(IIf(sRowHeight = "*", "0", sRowHeight), ",", "."))
					End Try
				Else
					mnCurrFooterHeight = mnCurrFooterHeight + myVal(Replace(IIf(sRowHeight = "*", "0", sRowHeight), ",", "."))
				End If

				oRecRows.MoveNext()
			Loop ' Footerrows

			oRecRows.Close()

			oRecFooter.MoveNext()
		Loop ' Footermember for this page

		oRecFooter.Close()

		Return mnCurrFooterHeight

	End Function

	''' <summary>
	''' Cached in mnCurrPageRestHeight while nonzero; mbCheckPageBreak clears it after each break.
	''' The members measured depend on the number of positions members. With exactly one, every
	''' member after its Sequence counts. With more than one, only members of types 5 and 6 after
	''' the first (lowest) one count. With none, all type 5 and 6 members count.
	''' </summary>
	Private Function mnGetCurrPageRestHeight(ByRef sFormID As String) As Double

		' Used for determining the rest height of the actual page
		' There is no need for checking whether pagebreak is defined
		'   All rest members have to be added to the rest height because all
		'   are below the Positions member. Cause of this no pos member is 
		'   relevant...

		Dim oRecBodyMember As Recordset
		Dim oRecBodyRows As Recordset
		Dim oRecLastMember As Recordset
		Dim sSQL As String
		Dim sLastBodyPosSequence As String
		Dim sMemberID As String
		Dim sRowHeight As String
		Dim nPos As Integer
		Dim nTagValue As Double
		Dim vMultiRowSplit() As String
		Dim nCount As Integer

        Try
            If Not mnCurrPageRestHeight = 0 Then Return mnCurrPageRestHeight

            'Check if there is a rest height to calculate
            sSQL = "SELECT Sequence FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
              & " WHERE FormID=" & CStr(CLng(sFormID)) _
              & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
              & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
              & " AND tdPrintFormsMemberTypes.MemberTypeID =99" _
              & " ORDER by Sequence"

            oRecLastMember = grsGetDBRecordsetDirect(moClientInfo, sSQL)

            ' Example: a single positions member at Sequence 3, followed by members at 4 and 5
            ' whose first-column rows are 12 and 8 high, gives a rest height of 20.
            If Not oRecLastMember.EOF Then
                If oRecLastMember.RecordCount = 1 Then
                    sLastBodyPosSequence = oRecLastMember.Fields("Sequence").sValue

                    sSQL = "SELECT tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
                     & " WHERE FormID=" & CStr(CLng(sFormID)) _
                     & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
                     & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
                     & " AND tdPrintFormsSettings.Sequence > " & sLastBodyPosSequence _
                     & " ORDER by Sequence"

                ElseIf oRecLastMember.RecordCount > 1 Then
                    sLastBodyPosSequence = oRecLastMember.Fields("Sequence").sValue

                    sSQL = "SELECT tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
                     & " WHERE FormID=" & CStr(CLng(sFormID)) _
                     & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
                     & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
                     & " AND tdPrintFormsMemberTypes.MemberTypeID IN (5,6) " _
                     & " AND tdPrintFormsSettings.Sequence > " & sLastBodyPosSequence _
                     & " ORDER by Sequence"
                End If

            Else
                sSQL = "SELECT tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
                 & " WHERE FormID=" & CStr(CLng(sFormID)) _
                 & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
                 & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
                 & " AND tdPrintFormsMemberTypes.MemberTypeID IN (5,6)" _
                 & " ORDER by Sequence"

            End If

            oRecLastMember.Close()
            oRecBodyMember = grsGetDBRecordsetDirect(moClientInfo, sSQL)

            Do Until oRecBodyMember.EOF
                sMemberID = oRecBodyMember.Fields("MemberID").sValue

                ' As in the footer calculation, only the lowest-column cell of each row is read,
                ' so each row adds its height once.
                sSQL = " SELECT * FROM tdPrintFormsMemberContent as t1 " _
                & " WHERE MemberID=" & sMemberID _
                & " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE MemberID=" & gsCStr(sMemberID) & " AND ROW=t1.row ) "

                oRecBodyRows = grsGetDBRecordsetDirect(moClientInfo, sSQL)

                Do Until oRecBodyRows.EOF
                    sRowHeight = gsGetTagValue(oRecBodyRows.Fields("Params").sValue, "RowHeight")
                    ' MAX and a lone "*" count as 0 before the comma-to-dot step. Sums separated
                    ' by "+" are then added part by part, as in the footer height.
                    If UCase(sRowHeight) = "MAX" Then sRowHeight = "0"
                    If sRowHeight = "*" Then sRowHeight = "0"

                    sRowHeight = Replace(sRowHeight, ",", ".")

                    nPos = InStr(1, sRowHeight, "+")
                    If nPos > 0 Then
                        Try
                            vMultiRowSplit = Split(sRowHeight, "+")
                            nTagValue = 0
                            For nCount = 0 To UBound(vMultiRowSplit)
                                nTagValue = nTagValue + myVal(Replace(vMultiRowSplit(nCount), ",", "."))
                            Next nCount
                            mnCurrPageRestHeight = mnCurrPageRestHeight + nTagValue
                        Catch
                            mnCurrPageRestHeight = mnCurrPageRestHeight + myVal(sRowHeight)
                        End Try
                    Else
                        mnCurrPageRestHeight = mnCurrPageRestHeight + myVal(sRowHeight)
                    End If

                    oRecBodyRows.MoveNext()
                Loop ' Bodyrows

                oRecBodyRows.Close()

                oRecBodyMember.MoveNext()
            Loop ' Bodymember

            oRecBodyMember.Close()

            Return mnCurrPageRestHeight
        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mnGetCurrPageRestHeight:" & StringFunctions.vbCrLf _
            & ex.Message)
            Throw ex

        End Try

    End Function

	''' <summary>
	''' Doubles single quotes so a value can sit inside a SQL string literal, turning O'Neil into
	''' O''Neil; Nothing gives an empty string.
	''' </summary>
	Private Function msSqlText(ByVal sValue As String) As String
		If sValue Is Nothing Then Return ""
		Return Replace(sValue, "'", "''")
	End Function


End Class
