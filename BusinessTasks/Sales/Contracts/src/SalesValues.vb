' Computes, for the year held in the client value SalesContractValuesCalcYear, how much revenue
' each active sales contract brings in per month, and stores one row per period and contract in
' tsTempSalesContractValues. The class keeps no fields; its methods share state only through that
' client value, a global system lock and the table. bOpenServerProcess takes the lock and deletes
' the year's rows, bGetItemList supplies the contract IDs, bProcessItem turns one ID into monthly
' amounts and inserts them, and bCloseServerProcess records the run date and releases the lock.
' Open must run before any item, or new rows would be added beside the old ones.
Option Strict Off
Option Explicit On

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Sales

Public Class SalesValues
	Implements Main.IServerProcess

	''' <summary>
	''' Period numbers for the year's first and last day bound the delete; if the client value is
	''' unset, the year is 0. When another run holds the global lock, the lock error goes into
	''' oClientInfo.oErrors, the method returns False and nothing is deleted.
	''' </summary>
	Function bOpenServerProcess(ByVal oClientInfo As Data.ClientInfo, ByVal sParams As String) As Boolean Implements Main.IServerProcess.bOpenServerProcess
		Dim sSERR As String = ""
		Dim lSalesYear As Integer
		Dim lStartPeriod As Integer
		Dim lEndPeriod As Integer
		
		lSalesYear = Data.ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear", 0)
		lStartPeriod = Main.Period.glDate2Period(oClientInfo, DateSerial(lSalesYear, 1, 1))
		lEndPeriod = Main.Period.glDate2Period(oClientInfo, DateSerial(lSalesYear, 12, 31))
		
		If Not Main.SysLocks.gbSetSysLock(oClientInfo, wfEnumSysLockTypes.wfSysLockGlobal, "SalesContractValues", "Calc", sSERR) Then
			oClientInfo.oErrors.bAdd(sSERR)
			bOpenServerProcess = False
			Exit Function
		End If
		
		' Clearing the whole year range, both bounds inclusive, is what lets bProcessItem insert
		' without checking for existing rows.
		Data.DataMethods2.glDBDelete(oClientInfo, "tsTempSalesContractValues", "SalesPeriod>=" & lStartPeriod & " AND SalesPeriod<=" & lEndPeriod)
		
		bOpenServerProcess = True
	End Function
	
	
	''' <summary>
	''' Lists only active contracts (Active=-1) that have no end date or end after 1 January of the
	''' calc year, in ContractID order and joined by semicolons. For example, IDs 5, 9 and 12 give
	''' "5;9;12", and no match gives an empty string.
	''' </summary>
	Function bGetItemList(ByVal oClientInfo As Data.ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements Main.IServerProcess.bGetItemList
		Dim fsItemList As New Tools.FastString
		Dim bFirst As Boolean
		Dim lCalcYear As Integer
		Dim sFilter As String
		Dim rs As Data.Recordset
		
		bFirst = False
		
		lCalcYear = Data.ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear", 0)
		
		sFilter = "Active=-1 AND (EndDate IS NULL OR EndDate>" & Data.DataTools.gsDate2Sql(DateSerial(lCalcYear, 1, 1)) & ")"
		
		rs = Data.DataMethods.grsGetDBRecordset(oClientInfo, "ContractID", "tdSalesOrderContracts", sFilter, "", "ContractID")
		
		While Not rs.EOF
			' bFirst starts False, so the separator is skipped only before the first ID.
			If bFirst Then fsItemList.bAppend(";") Else bFirst = True
			fsItemList.bAppend(rs.Item(0).lValue)
			rs.MoveNext()
		End While
		
		sItemList = fsItemList.sString
		bGetItemList = True
	End Function
	
	
	''' <summary>
	''' Builds one monthly value for the contract and spreads it over months 1 to 12 according to
	''' each contract order's interval type, due-date side and split flag, then inserts each
	''' non-zero month. It returns True even when the contract row is missing or its position type
	''' is unhandled; in those cases nothing is written.
	''' </summary>
	Function bProcessItem(ByVal oClientInfo As Data.ClientInfo, ByVal sParams As String, ByVal oParams As Tools.DynamicObject, ByVal sItemID As String) As Boolean Implements Main.IServerProcess.bProcessItem
		Dim mclCalcMonatsUmsatz() As Decimal
		Dim cSalesValue As Decimal
		Dim lContractID As Integer
		Dim lCalcYear As Integer
		Dim lMonthStart As Integer
		Dim lMonthEnd As Integer
		Dim lMonthCnt As Integer
		Dim lMonthIdx As Integer
		Dim sSQL As String
		Dim sFrom As String
		Dim sFilter As String
		Dim rsContracts As Data.Recordset
		Dim rsContractOrders As Data.Recordset
		Dim dtStart As Date
		Dim dtEnd As Date
		Dim cContractValue As Decimal
		Dim lPosIdx As Integer
		Dim lPosCnt As Integer
		Dim lMonthPos As Integer
		Dim lMonthPosCnt As Integer
		Dim bCalc As Boolean
		
		lContractID = Tools.DataTypeFunctions.glCInt(sItemID)
		lCalcYear = Data.ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear", 0)
		
		sSQL = "StartDate, PositionType, OrderID, EndDate"
		sFilter = "ContractID=" & lContractID
		
		rsContracts = Data.DataMethods.grsGetDBRecordset(oClientInfo, sSQL, "tdSalesOrderContracts", sFilter)
		
		If rsContracts.EOF Then
			bProcessItem = True
			Exit Function
		End If
		
		dtStart = rsContracts.Fields("StartDate").dtValue
		dtEnd = rsContracts.Fields("EndDate").dtValue
		' An open end date becomes 31 December of the following year, so every comparison below
		' treats the contract as running past the calc year.
		If Not Tools.DataTypeFunctions.gbDate(dtEnd) Then dtEnd = DateSerial(lCalcYear + 1, 12, 31)
		
		sFilter = "OrderID=" & rsContracts.Item("OrderID").lValue & " AND PosType IN (1,2)"
		' The sum of InternalTurnover over the order's positions of type 1 or 2 is the price per
		' position-type unit, which the Select below turns into a monthly value.
		cSalesValue = Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(InternalTurnover)", "tdSalesOrderPos", sFilter)
		
		' Normalises the sum to one month: daily ×30, weekly ×4.333… (52/12), quarterly /3,
		' half-yearly /6 and annually /12. For example, a quarterly sum of 900 gives 300 per
		' month. Any other type ends the item with True and writes no rows.
		Select Case rsContracts.Item("PositionType").lValue
			Case tdSalesOrderContracts.ePositionTypes.eptDaily
				cSalesValue = cSalesValue * 30
			Case tdSalesOrderContracts.ePositionTypes.eptWeekly
				cSalesValue = cSalesValue * Tools.DataTypeFunctions.gcCCur(4.333333333333333)
			Case tdSalesOrderContracts.ePositionTypes.eptPerMonth
				cSalesValue = cSalesValue
			Case tdSalesOrderContracts.ePositionTypes.eptQuarterly
				cSalesValue = cSalesValue / 3
			Case tdSalesOrderContracts.ePositionTypes.eptHalfYearly
				cSalesValue = cSalesValue / 6
			Case tdSalesOrderContracts.ePositionTypes.eptAnnually
				cSalesValue = cSalesValue / 12
			Case Else
				Return True
		End Select
		
		lMonthStart = Main.Period.glDate2Period(oClientInfo, DateSerial(lCalcYear, 1, 1))
		
		lMonthCnt = 12
		
		' Indexes run from 0 to 13, and slot n is month n. Only slots 1 to 12 are written out, so
		' an amount the quarterly due-last branch places in slot 13 is not stored.
		ReDim mclCalcMonatsUmsatz(13)
		
		'Query
		sSQL = "soco.DueDateFirst, soct.IntervallValue, soct.IntervallType, soct.StandardIntervall, soct.SplitOrders, sot.StateOutput "
		
		'From
		sFrom = "tdSalesOrderContractOrders soco " & " INNER JOIN tdSalesOrderContractTerms soct " & " ON soco.ContractTermID = soct.TermID " & " INNER JOIN tdSalesOrderTypes sot " & " ON soco.OrderType = sot.OrderType"
		
		'Where
		sFilter = "soco.ContractID = " & lContractID
		
		' Returns one row per order generated from the contract, with its term's interval settings
		' and the order type's StateOutput.
		rsContractOrders = Data.DataMethods.grsGetDBRecordset(oClientInfo, sSQL, sFrom, sFilter, "", "")
		
		While Not rsContractOrders.EOF
			
			' An order counts only when bit 4 is set in the absolute value of its StateOutput. A
			' negative StateOutput such as -4 passes this test and books the value negated.
			If Tools.DataTypeFunctions.glCInt(Tools.DataTypeFunctions.Abs(rsContractOrders.Item("StateOutput").lValue)) And 4 Then
				
				If rsContractOrders.Item("StateOutput").lValue < 0 Then
					cContractValue = -cSalesValue
				Else
					cContractValue = cSalesValue
				End If
				
				' IntervallType picks the cycle: 0 to 2 book month by month, 5 books 12 months at
				' once, 4 books 6 months and 3 books 3 months. Any other value books nothing for
				' this order.
				Select Case rsContractOrders.Item("IntervallType").lValue
					
					Case 0, 1, 2
						For lMonthIdx = 1 To lMonthCnt
							lMonthPos = Main.Period.glDate2Period(oClientInfo, DateSerial(lCalcYear, lMonthIdx, 1))
							'Datum im Monat oder Monat angebrochen ?
							If Not (dtStart > Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, True)) And Not (dtEnd < Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, False)) Then
								mclCalcMonatsUmsatz(lMonthIdx) = cContractValue
								bCalc = False
							Else
								bCalc = True
							End If
							
							If bCalc Then
								bCalc = rsContractOrders.Item("SplitOrders").bValue
							End If
							
							' Partial months are prorated only when SplitOrders is set and
							' IntervallType is 2; otherwise they keep whatever the slot already
							' held.
							If bCalc Then
								bCalc = rsContractOrders.Item("IntervallType").lValue = 2
							End If
							
							If bCalc Then
								
								If (dtStart > Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, True)) And (dtStart <= Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, False)) Then
									
									' A start on the 15th counts as half a month. Any other start
									' gets the days to month end over 30; for example, a start on
									' the 21st of a month ending on the 30th gives 10/30 of the
									' value.
									If Tools.DataTypeFunctions.Day(dtStart) = 15 Then
										mclCalcMonatsUmsatz(lMonthIdx) = cContractValue / 2
									Else
										'Von diesem Datum bis zum Monatsende
										lPosCnt = Tools.DataTypeFunctions.DateDiff("d", dtStart, Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, False)) + 1
										mclCalcMonatsUmsatz(lMonthIdx) = cContractValue * lPosCnt / 30
									End If
								End If
								
								' This check runs after the start case, so a contract that starts
								' and ends in the same month keeps only the end-based share. An
								' end on the month's first day is not prorated, because the test
								' is strict.
								If (dtEnd > Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, True)) And (dtEnd <= Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, False)) Then
									
									If Tools.DataTypeFunctions.Day(dtEnd) = 15 Then
										mclCalcMonatsUmsatz(lMonthIdx) = cContractValue / 2
										
										'vom Monatsanfang bis EndDate
									Else
										lPosCnt = Tools.DataTypeFunctions.DateDiff("d", Main.Period.gdtPeriod2Date(oClientInfo, lMonthPos, True), dtEnd) + 1
										mclCalcMonatsUmsatz(lMonthIdx) = cContractValue * lPosCnt / 30
									End If
								End If
							End If
						Next 
						
					Case 5
						If rsContractOrders.Item("StandardIntervall").bValue Then
							' A contract covering the whole calc year books twelve months' value,
							' in January when due first and otherwise in December.
							If (dtStart <= DateSerial(lCalcYear, 1, 1)) And (dtEnd >= DateSerial(lCalcYear, 12, 31)) Then
								
								'Fixe Laufzeit und dtStart <= Jahresanfang  und  dtEnd >= Jahresende
								If rsContractOrders.Item("DueDateFirst").bValue Then
									mclCalcMonatsUmsatz(1) = mclCalcMonatsUmsatz(1) + 12 * cContractValue
								Else
									mclCalcMonatsUmsatz(12) = mclCalcMonatsUmsatz(12) + 12 * cContractValue
								End If
								
							Else
								
								' Otherwise start and end are clamped to months of the calc year
								' and the covered months are counted. For example, a start on 10
								' April with an open end covers months 4 to 12, so 9 × the value
								' lands in April or December. Without SplitOrders, a full 12 is
								' charged.
								If dtStart > DateSerial(lCalcYear, 1, 1) Then
									lMonthStart = Tools.DataTypeFunctions.Month(dtStart)
								Else
									lMonthStart = 1
								End If
								
								If dtEnd < DateSerial(lCalcYear, 12, 31) Then
									lMonthEnd = Tools.DataTypeFunctions.Month(dtEnd)
								Else
									lMonthEnd = 12
								End If
								
								lPosCnt = lMonthEnd - lMonthStart + 1
								
								If Not rsContractOrders.Item("SplitOrders").bValue Then
									lPosCnt = 12
								End If
								
								If rsContractOrders.Item("DueDateFirst").bValue Then
									mclCalcMonatsUmsatz(lMonthStart) = mclCalcMonatsUmsatz(lMonthStart) + lPosCnt * cContractValue
								Else
									mclCalcMonatsUmsatz(lMonthEnd) = mclCalcMonatsUmsatz(lMonthEnd) + lPosCnt * cContractValue
								End If
							End If
							
						Else
							
							' With a non-standard interval, the yearly cycle follows the
							' contract's own start month instead of January.
							lMonthStart = Month(dtStart)
							
							If rsContractOrders.Item("DueDateFirst").bValue Then
								
								' Example: a start on 10 September two years before the calc year
								' with an open end gives lMonthEnd = 12 + 12 = 24. The count of 16
								' is capped at 12, so 12 × the value is booked in September.
								If Tools.DataTypeFunctions.Year(dtStart) = lCalcYear Or dtEnd > DateSerial(lCalcYear, lMonthStart, 1) Then
									lMonthEnd = Tools.DataTypeFunctions.Month(dtEnd)
									
									If Tools.DataTypeFunctions.Year(dtEnd) > lCalcYear Then
										lMonthEnd = lMonthEnd + 12
									End If
									
									lPosCnt = lMonthEnd - lMonthStart + 1
									If lPosCnt > 12 Then lPosCnt = 12
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 12
									End If
									
									mclCalcMonatsUmsatz(lMonthStart) = mclCalcMonatsUmsatz(lMonthStart) + lPosCnt * cContractValue
								End If
								
							Else
								
								If Tools.DataTypeFunctions.Year(dtEnd) >= lCalcYear Then
									' When due last, the cycle closes in the month before the
									' start month, and January wraps to December. If the contract
									' ends before that month, the end month is used instead, with
									' the covered months as the count.
									lMonthEnd = lMonthStart - 1
									If lMonthEnd = 0 Then lMonthEnd = 12
									
									If DateSerial(lCalcYear, lMonthEnd, 1) > dtEnd Then
										lMonthEnd = Tools.DataTypeFunctions.Month(dtEnd)
										lPosCnt = lMonthEnd - lMonthStart + 1
									Else
										lPosCnt = 12
									End If
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 12
									End If
									
									mclCalcMonatsUmsatz(lMonthEnd) = mclCalcMonatsUmsatz(lMonthEnd) + lPosCnt * cContractValue
								End If
							End If
						End If
					Case 4
						
						If rsContractOrders.Item("StandardIntervall").bValue Then
							
							' A whole-year contract gets two six-month bookings: January and July
							' when due first, otherwise June and December.
							If (dtStart <= DateSerial(lCalcYear, 1, 1)) And (dtEnd >= DateSerial(lCalcYear, 12, 31)) Then
								
								'Fixe Laufzeit und dtStart <= Jahresanfang  und  dtEnd >= Jahresende
								If rsContractOrders.Item("DueDateFirst").bValue Then
									mclCalcMonatsUmsatz(1) = mclCalcMonatsUmsatz(1) + 6 * cContractValue
									mclCalcMonatsUmsatz(7) = mclCalcMonatsUmsatz(7) + 6 * cContractValue
								Else
									mclCalcMonatsUmsatz(6) = mclCalcMonatsUmsatz(6) + 6 * cContractValue
									mclCalcMonatsUmsatz(12) = mclCalcMonatsUmsatz(12) + 6 * cContractValue
								End If
								
							Else
								
								
								If dtStart > DateSerial(lCalcYear, 1, 1) Then
									lMonthStart = Tools.DataTypeFunctions.Month(dtStart)
								Else
									lMonthStart = 1
								End If
								
								If dtEnd < DateSerial(lCalcYear, 12, 31) Then
									lMonthEnd = Tools.DataTypeFunctions.Month(dtEnd)
								Else
									lMonthEnd = 12
								End If
								
								' Each half of the year is clamped on its own. For example, a
								' start on 10 March with an open end books 4 months (3 to 6) in
								' March or June, and 6 months (7 to 12) in July or December.
								If lMonthStart < 7 Then
									lMonthPosCnt = lMonthStart
									lMonthPos = lMonthEnd
									If lMonthPos > 6 Then lMonthPos = 6
									
									lPosCnt = lMonthPos - lMonthPosCnt + 1
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 6
									End If
									
									If rsContractOrders.Item("DueDateFirst").bValue Then
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									Else
										mclCalcMonatsUmsatz(lMonthPos) = mclCalcMonatsUmsatz(lMonthPos) + lPosCnt * cContractValue
									End If
								End If
								
								If lMonthEnd > 6 Then
									lMonthPos = lMonthEnd
									lMonthPosCnt = lMonthStart
									If lMonthPosCnt < 7 Then lMonthPosCnt = 7
									lPosCnt = lMonthPos - lMonthPosCnt + 1
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 6
									End If
									
									If rsContractOrders.Item("DueDateFirst").bValue Then
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									Else
										mclCalcMonatsUmsatz(lMonthPos) = mclCalcMonatsUmsatz(lMonthPos) + lPosCnt * cContractValue
									End If
								End If
							End If
							
						Else
							
							lMonthStart = Month(dtStart)
							lMonthEnd = Month(dtEnd)
							If Tools.DataTypeFunctions.Year(dtEnd) > lCalcYear Then lMonthEnd = lMonthEnd + 12
							' For a contract started in an earlier year, a start month after June
							' moves back six months, so the first half-year cycle inside the calc
							' year is found.
							If lCalcYear > Tools.DataTypeFunctions.Year(dtStart) And lMonthStart > 6 Then lMonthStart = lMonthStart - 6
							
							If rsContractOrders.Item("DueDateFirst").bValue Then
								
								lMonthPosCnt = lMonthStart
								
								' When due first, there are up to two bookings at the cycle
								' starts, each for the months left until lMonthEnd, capped at 6.
								' For example, a start on 1 August of the previous year books in
								' February and August.
								For lPosIdx = 1 To 2
									If lMonthPosCnt < 13 And lMonthPosCnt <= lMonthEnd Then
										lPosCnt = lMonthEnd - lMonthPosCnt + 1
										If lPosCnt > 6 Then lPosCnt = 6
										
										If Not rsContractOrders.Item("SplitOrders").bValue Then
											lPosCnt = 6
										End If
										
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									End If
									lMonthPosCnt = lMonthPosCnt + 6
								Next 
							Else
								
								' When due last, stepping back six more months catches the cycle
								' that began last year and closes in this one. Example: a start on
								' 1 August of the previous year with an open end goes 8 → 2 → -4,
								' so cycles -4 and 2 book in January and July, and cycle 8 books
								' nothing because of the lMonthPosCnt < 8 test.
								If Tools.DataTypeFunctions.Year(dtStart) < lCalcYear And lMonthStart > 1 Then lMonthStart = lMonthStart - 6
								lMonthPosCnt = lMonthStart
								
								For lPosIdx = 1 To 3
									If lMonthPosCnt < 13 And lMonthPosCnt <= lMonthEnd Then
										lPosCnt = lMonthEnd - lMonthPosCnt + 1
										If lPosCnt > 6 Then lPosCnt = 6
										
										If Not rsContractOrders.Item("SplitOrders").bValue Then
											lPosCnt = 6
										End If
										
										' The booking goes to the cycle's sixth month, or to
										' lMonthEnd when the contract ends before that month.
										If lMonthPosCnt + 5 <= lMonthEnd Then
											If lMonthPosCnt < 8 Then
												mclCalcMonatsUmsatz(lMonthPosCnt + 5) = mclCalcMonatsUmsatz(lMonthPosCnt + 5) + lPosCnt * cContractValue
											End If
										ElseIf lMonthEnd < 13 Then
											mclCalcMonatsUmsatz(lMonthEnd) = mclCalcMonatsUmsatz(lMonthEnd) + lPosCnt * cContractValue
										End If
									End If
									lMonthPosCnt = lMonthPosCnt + 6
								Next 
							End If
						End If
						
					Case 3
						If rsContractOrders.Item("StandardIntervall").bValue Then
							
							' A whole-year contract gets four three-month bookings, at the quarter
							' starts when due first and otherwise at the quarter ends.
							If (dtStart <= DateSerial(lCalcYear, 1, 1)) And (dtEnd >= DateSerial(lCalcYear, 12, 31)) Then
								'Wenn die Laufzeit fix ist
								If rsContractOrders.Item("DueDateFirst").bValue Then
									mclCalcMonatsUmsatz(1) = mclCalcMonatsUmsatz(1) + 3 * cContractValue
									mclCalcMonatsUmsatz(4) = mclCalcMonatsUmsatz(4) + 3 * cContractValue
									mclCalcMonatsUmsatz(7) = mclCalcMonatsUmsatz(7) + 3 * cContractValue
									mclCalcMonatsUmsatz(10) = mclCalcMonatsUmsatz(10) + 3 * cContractValue
								Else
									mclCalcMonatsUmsatz(3) = mclCalcMonatsUmsatz(3) + 3 * cContractValue
									mclCalcMonatsUmsatz(6) = mclCalcMonatsUmsatz(6) + 3 * cContractValue
									mclCalcMonatsUmsatz(9) = mclCalcMonatsUmsatz(9) + 3 * cContractValue
									mclCalcMonatsUmsatz(12) = mclCalcMonatsUmsatz(12) + 3 * cContractValue
								End If
							Else
								
								If dtStart > DateSerial(lCalcYear, 1, 1) Then
									lMonthStart = Tools.DataTypeFunctions.Month(dtStart)
								Else
									lMonthStart = 1
								End If
								
								If dtEnd < DateSerial(lCalcYear, 12, 31) Then
									lMonthEnd = Tools.DataTypeFunctions.Month(dtEnd)
								Else
									lMonthEnd = 12
								End If
								
								' Each calendar quarter is clamped to the contract's months. For
								' example, a start on 20 May with an open end skips the first
								' quarter and books 2, 3 and 3 months for the other three.
								If lMonthStart < 4 Then
									lMonthPosCnt = lMonthStart
									lMonthPos = lMonthEnd
									If lMonthPos > 3 Then lMonthPos = 3
									
									lPosCnt = lMonthPos - lMonthPosCnt + 1
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 3
									End If
									
									If rsContractOrders.Item("DueDateFirst").bValue Then
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									Else
										mclCalcMonatsUmsatz(lMonthPos) = mclCalcMonatsUmsatz(lMonthPos) + lPosCnt * cContractValue
									End If
								End If
								If lMonthStart < 7 And lMonthEnd > 3 Then
									lMonthPosCnt = lMonthStart
									lMonthPos = lMonthEnd
									If lMonthPosCnt < 4 Then lMonthPosCnt = 4
									If lMonthPos > 6 Then lMonthPos = 6
									
									lPosCnt = lMonthPos - lMonthPosCnt + 1
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 3
									End If
									
									If rsContractOrders.Item("DueDateFirst").bValue Then
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									Else
										mclCalcMonatsUmsatz(lMonthPos) = mclCalcMonatsUmsatz(lMonthPos) + lPosCnt * cContractValue
									End If
								End If
								If lMonthStart < 10 And lMonthEnd > 6 Then
									lMonthPosCnt = lMonthStart
									lMonthPos = lMonthEnd
									If lMonthPosCnt < 7 Then lMonthPosCnt = 7
									If lMonthPos > 9 Then lMonthPos = 9
									
									lPosCnt = lMonthPos - lMonthPosCnt + 1
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 3
									End If
									
									If rsContractOrders.Item("DueDateFirst").bValue Then
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									Else
										mclCalcMonatsUmsatz(lMonthPos) = mclCalcMonatsUmsatz(lMonthPos) + lPosCnt * cContractValue
									End If
								End If
								If lMonthEnd > 9 Then
									lMonthPosCnt = lMonthStart
									lMonthPos = lMonthEnd
									If lMonthPosCnt < 10 Then lMonthPosCnt = 10
									If lMonthPos > 12 Then lMonthPos = 12
									
									lPosCnt = lMonthPos - lMonthPosCnt + 1
									
									If Not rsContractOrders.Item("SplitOrders").bValue Then
										lPosCnt = 3
									End If
									
									If rsContractOrders.Item("DueDateFirst").bValue Then
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									Else
										mclCalcMonatsUmsatz(lMonthPos) = mclCalcMonatsUmsatz(lMonthPos) + lPosCnt * cContractValue
									End If
								End If
							End If
							
						Else
							
							lMonthStart = Month(dtStart)
							lMonthEnd = Month(dtEnd)
							If Tools.DataTypeFunctions.Year(dtEnd) > lCalcYear Then lMonthEnd = lMonthEnd + 12
							' For a start in an earlier year, the three subtractions bring the
							' start month into 1 to 3; for example, November becomes 2 and August
							' becomes 2.
							If lCalcYear > Tools.DataTypeFunctions.Year(dtStart) And lMonthStart > 9 Then lMonthStart = lMonthStart - 9
							If lCalcYear > Tools.DataTypeFunctions.Year(dtStart) And lMonthStart > 6 Then lMonthStart = lMonthStart - 6
							If lCalcYear > Tools.DataTypeFunctions.Year(dtStart) And lMonthStart > 3 Then lMonthStart = lMonthStart - 3
							
							If rsContractOrders.Item("DueDateFirst").bValue Then
								
								lMonthPosCnt = lMonthStart
								
								' When due first, there are up to four bookings at the cycle
								' starts, each for the remaining months capped at 3.
								For lPosIdx = 1 To 4
									If lMonthPosCnt < 13 And lMonthPosCnt <= lMonthEnd Then
										lPosCnt = lMonthEnd - lMonthPosCnt + 1
										If lPosCnt > 3 Then lPosCnt = 3
										
										If Not rsContractOrders.Item("SplitOrders").bValue Then
											lPosCnt = 3
										End If
										
										mclCalcMonatsUmsatz(lMonthPosCnt) = mclCalcMonatsUmsatz(lMonthPosCnt) + lPosCnt * cContractValue
									End If
									lMonthPosCnt = lMonthPosCnt + 3
								Next 
							Else
								' When due last, stepping back one more quarter catches the
								' quarter begun last year. Example: a start on 1 November of the
								' previous year goes 11 → 2 → -1, giving bookings in January,
								' April, July and October. The fifth cycle, starting in month 11,
								' books nothing because of the lMonthPosCnt < 11 test.
								If Tools.DataTypeFunctions.Year(dtStart) < lCalcYear And lMonthStart > 1 Then lMonthStart = lMonthStart - 3
								lMonthPosCnt = lMonthStart
								
								For lPosIdx = 1 To 5
									If lMonthPosCnt < 13 And lMonthPosCnt <= lMonthEnd Then
										lPosCnt = lMonthEnd - lMonthPosCnt + 1
										If lPosCnt > 3 Then lPosCnt = 3
										
										If Not rsContractOrders.Item("SplitOrders").bValue Then
											lPosCnt = 3
										End If
										
										If lMonthPosCnt + 2 <= lMonthEnd Then
											If lMonthPosCnt < 11 Then
												mclCalcMonatsUmsatz(lMonthPosCnt + 2) = mclCalcMonatsUmsatz(lMonthPosCnt + 2) + lPosCnt * cContractValue
											End If
										Else
											mclCalcMonatsUmsatz(lMonthEnd) = mclCalcMonatsUmsatz(lMonthEnd) + lPosCnt * cContractValue
										End If
									End If
									lMonthPosCnt = lMonthPosCnt + 3
								Next 
							End If
						End If
				End Select
			End If
			
			rsContractOrders.MoveNext()
			
		End While
		
		' Only non-zero months produce rows, each keyed by the period of that month's first day.
		' The amount is formatted with Tools.DataTypeFunctions.Str before it is concatenated into
		' the INSERT.
		For lMonthIdx = 1 To lMonthCnt
			If mclCalcMonatsUmsatz(lMonthIdx) <> 0 Then
				lMonthPos = Main.Period.glDate2Period(oClientInfo, DateSerial(lCalcYear, lMonthIdx, 1))
				Data.DataMethods2.glDBExecute(oClientInfo, " INSERT INTO tsTempSalesContractValues(SalesPeriod,ContractID,SalesValue)  VALUES ( " & lMonthPos & ", " & lContractID & ", " & Tools.DataTypeFunctions.Str(mclCalcMonatsUmsatz(lMonthIdx)) & ")")
				
			End If
		Next 
		
		Return True
		
	End Function
	
	
	''' <summary>
	''' Stores today's short date string under the key SalesContractValuesCalcDate followed by the
	''' calc year's digits, then releases the lock taken in bOpenServerProcess. Both steps run
	''' whether or not bCancel is set.
	''' </summary>
	Function bCloseServerProcess(ByVal oClientInfo As Data.ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements Main.IServerProcess.bCloseServerProcess
		Dim lSalesYear As Integer
		
		lSalesYear = Data.ClientValues.glGetClientValue(oClientInfo, "SalesContractValuesCalcYear", 0)
		
		Call Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesContractValuesCalcDate" & lSalesYear, Date.Today.ToShortDateString)
		
		Call Main.SysLocks.gReleaseSysLock(oClientInfo, "SalesContractValues", "Calc")
		
		bCloseServerProcess = True
	End Function
	
	''' <summary>
	''' No per-batch setup is needed; returning True lets the run continue.
	''' </summary>
	Function bOpenBatch(ByVal oClientInfo As Data.ClientInfo, ByVal sParams As String, ByVal oParams As Tools.DynamicObject) As Boolean Implements Main.IServerProcess.bOpenBatch
		Return True
	End Function
	
	''' <summary>
	''' No per-batch cleanup is needed; the lock is released in bCloseServerProcess instead.
	''' </summary>
	Function bCloseBatch(ByVal oClientInfo As Data.ClientInfo, ByVal sParams As String, ByVal oParams As Tools.DynamicObject) As Boolean Implements Main.IServerProcess.bCloseBatch
		Return True
	End Function
End Class
