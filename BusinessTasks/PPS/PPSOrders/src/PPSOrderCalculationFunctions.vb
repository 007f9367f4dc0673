' Builds the calculation rows in tdPPSOrderCalculation for one production order, keeping planned
' values (PPSJournalID 0) apart from booked journal values (PPSJournalID above 0). Each public
' entry point loads or receives the order and deletes that order's existing rows of its kind. It
' then walks the position tree depth-first and chooses by position type: components and products
' get material rows, and operations get cost and time rows. Every row goes through
' mbInsertCostInformation, and the Boolean results pass upward, so the first failure stops the
' walk with False. Material prices come from mcGetDefaultProductValue, which can fall through to a
' supplier price lookup in mcGetSupplierPrice.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Public Class PPSOrderCalculationFunctions

#Region "Journal"
 ''' <summary>
 ''' Loads the order with its positions and uses the order's State5 state as the quantity before
 ''' delegating to the overload below. A failed load returns False and writes nothing.
 ''' </summary>
 Public Shared Function gbSetJournalCostInfo(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
   Dim cQuantity As Decimal
   Dim oPPSOrder As New PPSOrder
   If oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True, True) = False Then Return False

   cQuantity = oPPSOrder.oStates.cProp("State5")
   Return gbSetJournalCostInfo(oclientinfo, oPPSOrder, cQuantity)
 End Function

 ''' <summary>
 ''' Deletes only this order's rows with PPSJournalID above 0, so plan rows stay untouched, and then
 ''' rebuilds from the top-level positions. Child positions are reached through the recursion in
 ''' mbSetJournalPosCostInfo. Rows inserted before a failing position stay in the table, because
 ''' nothing here removes them.
 ''' </summary>
 Public Shared Function gbSetJournalCostInfo(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal cQuantity As Decimal) As Boolean
   glDBDelete(oclientinfo, "tdPPSOrderCalculation", "PPSOrderID=" & oPPSOrder.oMember.lProp("PPSOrderID") & " and PPSJournalID>0")
   For Each oPPSOrderPos As PPSOrderPos In oPPSOrder.oPositions
     If mbSetJournalPosCostInfo(oclientinfo, oPPSOrderPos, cQuantity) = False Then Return False
   Next
   Return True
 End Function

 ''' <summary>
 ''' Writes the rows for one position by its type and then recurses into its children, so the tree
 ''' is handled parent first, depth-first. A position of any other type writes nothing itself, but
 ''' its children are still visited.
 ''' </summary>
 Private Shared Function mbSetJournalPosCostInfo(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal cQuantity As Decimal) As Boolean

   Select Case oPPSOrderPos.lComponentPosTypeID
     Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent
       If mbSetCalculationMaterialJournal(oclientinfo, oPPSOrderPos, cQuantity) = False Then Return False
     Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeOperation
       If mbSetCalculationCostJournal(oclientinfo, oPPSOrderPos, cQuantity) = False Then Return False
       If mbSetCalculationTimeJournal(oclientinfo, oPPSOrderPos, cQuantity) = False Then Return False
     Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
       If mbSetCalculationMaterialJournal(oclientinfo, oPPSOrderPos, cQuantity) = False Then Return False
   End Select


   For Each oPPSOrderChildPos As PPSOrderPos In oPPSOrderPos.oPositions
     If mbSetJournalPosCostInfo(oclientinfo, oPPSOrderChildPos, cQuantity) = False Then Return False
   Next
   Return True
 End Function

#End Region

#Region "Plan"
 ''' <summary>
 ''' Plan counterpart of the journal loader: loads the order the same way, but needs no quantity,
 ''' because plan quantities come from each position's own fields.
 ''' </summary>
 Public Shared Function gbSetPlanCostInfo(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
   Dim oPPSOrder As New PPSOrder
   If oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True, True) = False Then Return False

   Return gbSetPlanCostInfo(oclientinfo, oPPSOrder)
 End Function

 ''' <summary>
 ''' Deletes only this order's rows with PPSJournalID=0 and rebuilds them, which leaves journal rows
 ''' alone, so plan and journal can be recalculated independently.
 ''' </summary>
 Public Shared Function gbSetPlanCostInfo(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder) As Boolean
   glDBDelete(oclientinfo, "tdPPSOrderCalculation", "PPSOrderID=" & oPPSOrder.oMember.lProp("PPSOrderID") & " and PPSJournalID=0")
   For Each oPPSOrderPos As PPSOrderPos In oPPSOrder.oPositions
     If mbSetPlanPosCostInfo(oclientinfo, oPPSOrderPos) = False Then Return False
   Next
   Return True
 End Function

 ''' <summary>
 ''' An operation gets one plan row for each cost entry and one for each time entry. Components and
 ''' products get their material rows, and then the children are visited in the same way.
 ''' </summary>
 Private Shared Function mbSetPlanPosCostInfo(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos) As Boolean

   Select Case oPPSOrderPos.lComponentPosTypeID
     Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent
       If mbSetCalculationMaterialPlan(oclientinfo, oPPSOrderPos) = False Then Return False
     Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeOperation
       For Each oPPSOrderPosCost As PPSOrderPosCost In oPPSOrderPos.oCosts
         If mbSetCalculationCostPlan(oclientinfo, oPPSOrderPos, oPPSOrderPosCost) = False Then Return False
       Next

       For Each oPPSOrderPosTime As PPSOrderPosTime In oPPSOrderPos.oTimes
         If mbSetCalculationTimePlan(oclientinfo, oPPSOrderPos, oPPSOrderPosTime) = False Then Return False
       Next
     Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
       If mbSetCalculationMaterialPlan(oclientinfo, oPPSOrderPos) = False Then Return False
   End Select


   For Each oPPSOrderChildPos As PPSOrderPos In oPPSOrderPos.oPositions
     If mbSetPlanPosCostInfo(oclientinfo, oPPSOrderChildPos) = False Then Return False
   Next
   Return True
 End Function

 ''' <summary>
 ''' Calculationseinträge für Kostenpositionen
 ''' </summary>
 ''' <param name="oclientinfo"></param>
 ''' <param name="oPPSOrderPos"></param>
 ''' <param name="oPPSOrderPosCost"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Private Shared Function mbSetCalculationCostPlan(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal oPPSOrderPosCost As PPSOrderPosCost) As Boolean

   Try
     Dim cQuantity As Decimal
     Dim lRecordTypeID As Integer
     ' The cost type row supplies the three flags that decide the quantity below. It is read with
     ' the cache data source.
     Dim rs As Recordset = grsGetDBRecordsetCache(oclientinfo, "*", "tdCostTypes", "tdCostTypes.CostTypeID=" & oPPSOrderPosCost.oMember.lProp("CostTypeID"), "", "", wfEnumDataSources.wfCache)

     ' A position cost tied to a work process resource is stored under the TPPlan record type, and
     ' any other under Pplan. The journal side uses the same rule.
     If Not oPPSOrderPosCost.oMember.lProp("WorkProcessResourceCostID") = 0 Then
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeTPPlan
     Else
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypePplan
     End If

     ' The flags are checked in order, and a later match overwrites an earlier one, so
     ' IsCostPerUnit wins over IsFixedPerProcess, which wins over IsFixedAll. Example: with
     ' BaseQuantity 100 and ComponentQuantity 4, IsFixedPerProcess alone gives 100 / 4 = 25, and
     ' IsCostPerUnit gives 100. With no flag set the quantity stays 0.
     If rs("IsFixedAll").bValue = True Then
       cQuantity = 1
     End If
     If rs("IsFixedPerProcess").bValue = True Then
       If Not oPPSOrderPos.oMember.cProp("ComponentQuantity") = 0 Then
         cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity") / oPPSOrderPos.oMember.cProp("ComponentQuantity")
       Else
         ' A zero ComponentQuantity would divide by zero, so the quantity falls back to 0 instead.
         cQuantity = Nothing
       End If
     End If
     If rs("IsCostPerUnit").bValue = True Then
       cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity")
     End If

     ' The position cost ID goes into RecordTypeSubID, which ties the row back to its source cost
     ' entry. The journal ID is 0, which marks this row as a plan row.
     If mbInsertCostInformation(oclientinfo, lRecordTypeID, oPPSOrderPos.oMember.lProp("PPSOrderID"), oPPSOrderPosCost.oMember.lProp("PPSOrderPosID"), 0, oPPSOrderPosCost.oMember.lProp("CostTypeID"), oPPSOrderPosCost.oMember.cProp("CostValue"), cQuantity, oPPSOrderPosCost.oMember.lProp("ResourceID"), oPPSOrderPosCost.oMember.lProp("PPSOrderPosCostID")) = False Then Return False

     Return True
   Catch ex As Exception
     ' Any exception becomes a translated error on the client info and a False result, which ends
     ' the whole tree walk.
     oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Setzen der Kalkulationseinträge - Plankosten:") & ex.Message)
     Return False
   End Try

 End Function

 ''' <summary>
 ''' Calculationseinträge für Zeitpositionen
 ''' </summary>
 ''' <param name="oclientinfo"></param>
 ''' <param name="oPPSOrderPos"></param>
 ''' <param name="oPPSOrderPosTime"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Private Shared Function mbSetCalculationTimePlan(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal oPPSOrderPosTime As PPSOrderPosTime) As Boolean
   Try
     Dim cQuantity As Decimal
     Dim cBaseTimeValueTransformed As Decimal
     Dim lRecordTypeID As Integer
     ' The component time type row supplies the flags for the quantity, in the same way as the
     ' cost type does for cost positions.
     Dim rs As Recordset = grsGetDBRecordset(oclientinfo, "*", "tdComponentTimeTypes", "ComponentTimeTypeID=" & oPPSOrderPosTime.oMember.lProp("TimeTypeID"), "", "", wfEnumDataSources.wfCache)
     If Not oPPSOrderPosTime.oMember.lProp("WorkProcessResourceTimeID") = 0 Then
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeTTPlan
     Else
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeTPlan
     End If

     ' Removes earlier plan rows for this one time entry, matched by record type, order, position
     ' and time entry. When called through gbSetPlanCostInfo, these rows are already gone after
     ' the order-wide delete.
     Dim sCriteria As String = "RecordTypeID=" & lRecordTypeID & " and PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " and PPSOrderPosID=" & oPPSOrderPosTime.oMember.lProp("PPSOrderPosID") & " AND RecordTypeSubID=" & oPPSOrderPosTime.oMember.lProp("PPSOrderPosTimeID") & " and PPSJournalID=0"
     'Alte Detaileinträge löschen
     glDBDelete(oclientinfo, "tdPPSOrderCalculation", sCriteria)

     If rs("IsFixedAll").bValue = True Then
       cQuantity = 1
     End If
     ' Same precedence as for cost positions, with IsTimePerUnit in the last and winning place. A
     ' zero ComponentQuantity again gives quantity 0.
     If rs("IsFixedPerProcess").bValue = True Then
       If Not oPPSOrderPos.oMember.cProp("ComponentQuantity") = 0 Then
         cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity") / oPPSOrderPos.oMember.cProp("ComponentQuantity")
       Else
         cQuantity = Nothing
       End If
     End If
     If rs("IsTimePerUnit").bValue = True Then
       cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity")
     End If
     'Zeitwerte in Zielzeit umrechnen z.B. 1 Stunde => 60 Minuten. WageTime=Minutes
     cBaseTimeValueTransformed = PPSOrderScheduleFunctions.gcConvert2TargetTimeValue(oclientinfo, oPPSOrderPosTime.oMember.cProp("BaseTimeValue"), oPPSOrderPosTime.oMember.sProp("WageTimeUnit"))
     'Lohn/Zeiteinheit ist auf wageunit bezogen WageTimeUnit=Hours
     cBaseTimeValueTransformed = cBaseTimeValueTransformed * oPPSOrderPosTime.oMember.cProp("WagePerTime")

     If mbInsertCostInformation(oclientinfo, lRecordTypeID, oPPSOrderPos.oMember.lProp("PPSOrderID"), oPPSOrderPosTime.oMember.lProp("PPSOrderPosID"), 0, oPPSOrderPosTime.oMember.lProp("CostTypeID"), cBaseTimeValueTransformed, cQuantity, oPPSOrderPosTime.oMember.lProp("ResourceID"), oPPSOrderPosTime.oMember.lProp("PPSOrderPosTimeID")) = False Then Return False

     Return True
   Catch ex As Exception
     oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Setzen der Kalkulationseinträge - Plankosten:") & ex.Message)
     Return False
   End Try

 End Function

 ''' <summary>
 ''' Calculationseinträge für Materialpositionen
 ''' </summary>
 ''' <param name="oclientinfo"></param>
 ''' <param name="oPPSOrderPos"></param>
 ''' <returns></returns>
 ''' <remarks></remarks>
 Private Shared Function mbSetCalculationMaterialPlan(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos) As Boolean
   Try
     Dim cCostValue As Decimal
     Dim cQuantity As Decimal
     Dim lRecordTypeID As Integer

     ' The record type follows the position type. Any other type leaves it 0, and the method
     ' returns True without writing anything.
     If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeProductPlan
     If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Then lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeComponentPlan
     If lRecordTypeID = Nothing Then Return True
     ' For material positions, ReferenceKeyID is used as the product ID for all price lookups
     ' below.
     Dim lProductID As Integer = oPPSOrderPos.oMember.lProp("ReferenceKeyID")
     Dim rs As Recordset

     ' First pass: every cost type configured for this product, each written with its own stored
     ' CostValue.
     rs = grsGetDBRecordset(oclientinfo, "*", "tdProductCostTypes inner join tdCostTypes on tdProductCostTypes.CostTypeID = tdCostTypes.CostTypeID", "ProductID=" & lProductID, "", "", wfEnumDataSources.wfCache)
     While rs.EOF = False
       If rs("IsFixedAll").bValue = True Then
         cQuantity = 1
       End If
       If rs("isFixedperprocess").bValue = True Then
         If Not oPPSOrderPos.oMember.cProp("ComponentQuantity") = 0 Then
           cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity") / oPPSOrderPos.oMember.cProp("ComponentQuantity")
         Else
           cQuantity = Nothing
         End If
       End If
       If rs("isCostperUnit").bValue = True Then
         cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity")
       End If

       ' Material plan rows have no resource and no source sub-entry, so both are written as 0.
       If mbInsertCostInformation(oclientinfo, lRecordTypeID, oPPSOrderPos.oMember.lProp("PPSOrderID"), oPPSOrderPos.oMember.lProp("PPSOrderPosID"), 0, rs("CostTypeID").lValue, rs("CostValue").cValue, cQuantity, 0, 0) = False Then Return False
       rs.MoveNext()
     End While


     ' Second pass: default cost types that have no product-specific entry for this product.
     ' Because the ProductID condition sits inside the left join, ProductID is null exactly for
     ' those defaults. So a configured cost type uses its own value, and an unconfigured default
     ' falls back to a valuation price.
     rs = grsgetDBRecordset(oclientinfo, "ValuationID,tdCostTypes.*,UseProductionPos", "tdCalculationCostTypeDefaults " & _
            " LEFT JOIN tdProductCostTypes " & _
            " ON tdProductCostTypes.CostTypeID = tdCalculationCostTypeDefaults.CostTypeID " & _
            " and ProductID=" & lProductID & _
            " INNER JOIN tdCostTypes ON tdCostTypes.CostTypeID = tdCalculationCostTypeDefaults.CostTypeID ", "ProductID is null", "", "", wfEnumDataSources.wfCache)

     While rs.EOF = False

       'Defaultpreis ermitteln
       cCostValue = mcGetDefaultProductValue(oclientinfo, rs, lProductID, oPPSOrderPos.oMember.cProp("BaseComponentQuantity"))
       ' Reset so that a row with no flag set gets quantity 0, not the quantity of the previous
       ' row.
       cQuantity = 0

       If rs("IsFixedAll").bValue = True Then
         cQuantity = 1
       End If
       If rs("isFixedperprocess").bValue = True Then
         If Not oPPSOrderPos.oMember.cProp("ComponentQuantity") = 0 Then
           cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity") / oPPSOrderPos.oMember.cProp("ComponentQuantity")
         Else
           cQuantity = Nothing
         End If
       End If
       If rs("isCostperUnit").bValue = True Then
         cQuantity = oPPSOrderPos.oMember.cProp("BaseQuantity")
       End If

       If mbInsertCostInformation(oclientinfo, lRecordTypeID, oPPSOrderPos.oMember.lProp("PPSOrderID"), oPPSOrderPos.oMember.lProp("PPSOrderPosID"), 0, rs("CostTypeID").lValue, cCostValue, cQuantity, 0, 0) = False Then Return False
       rs.MoveNext()
     End While

     Return True
   Catch ex As Exception
     oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Setzen der Kalkulationseinträge - Plankosten:") & ex.Message)
     Return False
   End Try
 End Function
#End Region

#Region "Core"

 ''' <summary>
 ''' Reads the booked cost journal entries of this position, joined to the position cost for the
 ''' resource link and to the cost type. An exception raised by the query is not caught in this
 ''' method and goes to the caller.
 ''' </summary>
 Private Shared Function mbSetCalculationCostJournal(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal cQuantity As Decimal) As Boolean

   Dim cCostFactor As Decimal
   Dim cCostValue As Decimal
   Dim lRecordTypeID As Integer
   Dim rs As Recordset
   rs = grsGetDBRecordset(oclientinfo, "tdPPSOrderPosCosts.WorkProcessResourceCostID, " & _
          "tdPPSJournalCosts.PPSOrderID,tdPPSJournalCosts.PPSOrderPosID," & _
          "tdPPSJournalCosts.CostTypeID,tdPPSJournalCosts.CostValue," & _
          "tdPPSJournalCosts.CostFactor,tdPPSJournalCosts.ResourceID," & _
          "tdPPSJournalCosts.PPSOrderPosCostID,tdPPSJournalCosts.PPSJournalID," & _
          "IsFixedAll,IsFixedPerProcess,IsCostPerUnit", _
          "tdPPSJournalCosts inner join tdPPSOrderPosCosts on tdPPSJournalCosts.PPSOrderPosCostID = tdPPSOrderPosCosts.PPSOrderPosCostID inner join tdCostTypes on tdCostTypes.CostTypeID = tdPPSJournalCosts.CostTypeID" _
          , "tdPPSOrderPosCosts.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "", "", wfEnumDataSources.wfCache)

   If rs.EOF = True Then Return True
   While rs.EOF = False
     If Not rs("WorkProcessResourceCostID").lValue = 0 Then
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeTPPlan
     Else
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypePplan
     End If

     'Preis bei Einheit 1
     If Not rs("CostFactor").cValue = 0 Then
       cCostValue = rs("CostValue").cValue / rs("CostFactor").cValue
     Else
       cCostValue = Nothing
     End If
     cCostFactor = rs("CostFactor").cValue
     'unabhängig von Bezugsart
     If mbInsertCostInformation(oclientinfo, lRecordTypeID, rs("PPSOrderID").lValue, rs("PPSOrderPosID").lValue, rs("PPSJournalID").lValue, rs("CostTypeID").lValue, cCostValue, cCostFactor, rs("ResourceID").lValue, rs("PPSOrderPosCostID").lValue) = False Then Return False
     rs.MoveNext()
   End While

   Return True
 End Function

 Private Shared Function mbSetCalculationTimeJournal(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal cQuantity As Decimal) As Boolean

   Dim cCostValue As Decimal
   Dim cTimeFactor As Decimal
   Dim cBaseTimeValueTransformed As Decimal
   Dim lRecordTypeID As Integer
   Dim rs As Recordset
   ' Reads the booked time journal entries of this position, joined to the position time and the
   ' time type. Only entries with a cost type above 0 are taken.
   rs = grsGetDBRecordset(oclientinfo, "tdPPSOrderPosTimes.WorkProcessResourceTimeID, " &
           "tdPPSJournalTimes.PPSOrderID,tdPPSJournalTimes.PPSOrderPosID," &
           "tdPPSJournalTimes.CostTypeID,tdPPSJournalTimes.BaseTimeValue," &
           "tdPPSJournalTimes.WageTimeUnit,tdPPSJournalTimes.ResourceID," &
           "tdPPSJournalTimes.TimeFactor, tdPPSJournalTimes.PPSOrderPosTimeID, " &
           "tdPPSJournalTimes.WagePerTime,tdPPSJournalTimes.PPSJournalID," &
           "IsFixedAll,IsFixedPerProcess,IsTimePerUnit",
           "tdPPSJournalTimes inner join tdPPSOrderPosTimes on tdPPSJournalTimes.PPSOrderPosTimeID = tdPPSOrderPosTimes.PPSOrderPosTimeID inner join tdComponentTimeTypes on tdComponentTimeTypes.ComponentTimeTypeID = tdPPSJournalTimes.TimeTypeID",
           "tdPPSJournalTimes.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & " and tdPPSJournalTimes.CostTypeID > 0", "", "", wfEnumDataSources.wfCache)
   If rs.EOF = True Then Return True

   While rs.EOF = False
     If Not rs("WorkProcessResourceTimeID").lValue = 0 Then
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeTTPlan
     Else
       lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeTPlan
     End If

     'Zeitwerte in Zielzeit umrechnen z.B. 1 Stunde => 60 Minuten. WageTime=Minutes
     cBaseTimeValueTransformed = PPSOrderScheduleFunctions.gcConvert2TargetTimeValue(oclientinfo, rs("BaseTimeValue").cValue, rs("WageTimeUnit").sValue)

     'Lohn/Zeiteinheit ist auf wageunit bezogen WageTimeUnit=Hours
     cBaseTimeValueTransformed = cBaseTimeValueTransformed * rs("WagePerTime").cValue

     cTimeFactor = rs("TimeFactor").cValue

     'unabhängig von Bezugsart
     If Not cTimeFactor = 0 Then
       If Not cTimeFactor = 0 Then
         cCostValue = cBaseTimeValueTransformed / cTimeFactor
       Else
         cCostValue = Nothing
       End If
     Else
       cCostValue = Nothing
     End If

     'Basistyp ermitteln (Bezugsart Menge, Zeit, Prozess), Benutzung BaseTimeValue
     If mbInsertCostInformation(oclientinfo, lRecordTypeID, rs("PPSOrderID").lValue, rs("PPSOrderPosID").lValue, rs("PPSJournalID").lValue, rs("CostTypeID").lValue, cCostValue, cTimeFactor, rs("ResourceID").lValue, rs("PPSOrderPosTimeID").lValue) = False Then Return False
     rs.MoveNext()
   End While

   Return True
 End Function

 Private Shared Function mbSetCalculationMaterialJournal(ByVal oClientInfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal cQuantity As Decimal) As Boolean

   Dim lRecordTypeID As Integer
   If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeProductPlan
   If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Then lRecordTypeID = PPSEnums.wfEnumRecordTypes.wfRecordTypeComponentPlan
   Dim cCostValue As Decimal
   Dim cQuantityFromStocks As Decimal
   Dim rsCostTypesDefaults, rsStocksNoProd, rsProductCostTypes As Recordset
   Dim lProductID As Integer

   'Kalkulaturisch
   '----------------------------
   rsCostTypesDefaults = grsGetDBRecordset(oClientInfo, "*", "tdCalculationCostTypeDefaults", "UseProductionPos=-1", "", "", wfEnumDataSources.wfCache)
   ' Each stock journal entry of this position produces its own group of rows.
   rsStocksNoProd = grsGetDBRecordset(oClientInfo, "*", "tdPPSJournalStocks", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "", "", wfEnumDataSources.wfCache)
   While rsStocksNoProd.EOF = False

     rsCostTypesDefaults.MoveFirst()
     While rsCostTypesDefaults.EOF = False
       cQuantityFromStocks = rsStocksNoProd("Quantity").cValue
       ' These rows take price and quantity straight from the stock entry, one row per default
       ' cost type read above.
       If mbInsertCostInformation(oClientInfo, lRecordTypeID, rsStocksNoProd("PPSOrderID").lValue, rsStocksNoProd("PPSOrderPosID").lValue, rsStocksNoProd("PPSJournalID").lValue, rsCostTypesDefaults("CostTypeID").lValue, rsStocksNoProd("Price").cValue, cQuantityFromStocks, 0, 0) = False Then Return False
       rsCostTypesDefaults.MoveNext()
     End While

     'Produktspezifische Preise
     '------------------------

     lProductID = rsStocksNoProd("ProductID").lValue
     ' The stock entry's own ProductID is used to find default cost types with no product-specific
     ' entry and with UseProductionPos 0 or null. These are priced by valuation, using the stock
     ' quantity.
     rsProductCostTypes = grsGetDBRecordset(oClientInfo, "ValuationID,tdCostTypes.*,UseProductionPos", "tdCalculationCostTypeDefaults " &
             " LEFT JOIN tdProductCostTypes " &
             " ON tdProductCostTypes.CostTypeID = tdCalculationCostTypeDefaults.CostTypeID " &
             " and ProductID=" & lProductID &
             " INNER JOIN tdCostTypes ON tdCostTypes.CostTypeID = tdCalculationCostTypeDefaults.CostTypeID ", "ProductID is null and (UseProductionPos=0 or UseProductionPos is null)", "", "", wfEnumDataSources.wfCache)
     While rsProductCostTypes.EOF = False
       'Defaultpreis ermitteln
       cCostValue = mcGetDefaultProductValue(oClientInfo, rsProductCostTypes, lProductID, rsStocksNoProd("Quantity").cValue)
       cQuantityFromStocks = rsStocksNoProd("Quantity").cValue

       If Not mbInsertCostInformation(oClientInfo, lRecordTypeID, rsStocksNoProd("PPSOrderID").lValue, rsStocksNoProd("PPSOrderPosID").lValue, rsStocksNoProd("PPSJournalID").lValue, rsProductCostTypes("CostTypeID").lValue, cCostValue, cQuantityFromStocks, 0, 0) Then Return False
       rsProductCostTypes.MoveNext()
     End While

     rsStocksNoProd.MoveNext()
   End While


   Return True
 End Function


 ''' <summary>
 ''' Gets the next ID from glGetNextRecordID, fills the numbered placeholders and runs the insert.
 ''' Str formats the decimals with a period, whatever the culture. Replacing "$1$" cannot touch
 ''' "$10$", because the character after the 1 there is 0, not $. Failures are logged and return
 ''' False.
 ''' </summary>
 Private Shared Function mbInsertCostInformation(ByVal oClientInfo As ClientInfo, ByVal lRecordTypeID As Integer, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lPPSJournalID As Integer, ByVal lCostTypeID As Integer, ByVal cCostValue As Decimal, ByVal cQuantity As Decimal, ByVal lResourceID As Integer, ByVal lRecordTypeSubID As Integer) As Boolean
   Try
     Dim lPPSOrderCalculationID As Integer = glGetNextRecordID(oClientInfo, "tdPPSOrderCalculation")

     Dim sSql As String = "INSERT tdPPSOrderCalculation (PPSOrderCalculationID,RecordTypeID,PPSOrderID,PPSOrderPosID,PPSJournalID,CostTypeID,CostValue,Quantity,ResourceID,RecordTypeSubID) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$)"
     sSql = Replace(sSql, "$1$", lPPSOrderCalculationID, True)
     sSql = Replace(sSql, "$2$", lRecordTypeID, True)
     sSql = Replace(sSql, "$3$", lPPSOrderID, True)
     sSql = Replace(sSql, "$4$", lPPSOrderPosID, True)
     sSql = Replace(sSql, "$5$", lPPSJournalID, True)
     sSql = Replace(sSql, "$6$", lCostTypeID, True)
     sSql = Replace(sSql, "$7$", Str(cCostValue), True)
     sSql = Replace(sSql, "$8$", Str(cQuantity), True)
     sSql = Replace(sSql, "$9$", lResourceID, True)
     sSql = Replace(sSql, "$10$", lRecordTypeSubID, True)
     glDBExecute(oClientInfo, sSql)
     Return True

   Catch ex As Exception
     oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "unbekannter Fehler bei dem Setzen der Kalkulationseinträge:") & ex.Message)
     Return False
   End Try
 End Function


 ''' <summary>
 ''' Maps ValuationID to a price column of tdProductStockInfo, and 1000 to the supplier price. Any
 ''' other ID selects no column and returns 0.
 ''' </summary>
 Private Shared Function mcGetDefaultProductValue(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset, ByVal lProductID As Integer, ByVal cQuantity As Decimal) As Decimal
   Dim b1000, bDivision As Boolean
   Dim cPreis As Decimal
   Dim sFieldname As String = ""
   Select Case rs("ValuationID").lValue
     Case -1
       sFieldname = "ValuationPrice"
     Case 2
       sFieldname = "AverageStockPrice"
     Case 3
       sFieldname = "LastPurchasePrice"
     Case 4
       sFieldname = "AveragePurchasePrice"
     Case 1
       sFieldname = "MeanPurchasePrice"
     Case 5
       sFieldname = "CalcPurchasePrice"
     Case 6
       sFieldname = "AverageManufacturingPrice"
     Case 7
       sFieldname = "LastManufacturingPrice"
     Case 8
       sFieldname = "CalcPurchasePrice2"
     Case 1000 'letzter Lieferantenpreis
       b1000 = True
     Case Else
       sFieldname = ""
   End Select
   If Not sFieldname = "" Then
     ' DivisionDependency decides whether the lookup uses the client's division number or division
     ' 0. The variant is always 0.
     bDivision = gbGetDBValue(oclientinfo, "DivisionDependency", "tdProducts", "ProductID=" & lProductID, False, wfEnumDataSources.wfCache)
     cPreis = gcGetDBValue(oclientinfo, sFieldname, "tdProductStockInfo", "ProductID=" & lProductID & " AND VariantID=0" & " AND DivisionNr=" & IIf(bDivision = True, oclientinfo.oClientProperties.lDivisionNr, 0), 0, wfEnumDataSources.wfCache)
   End If

   If b1000 = True Then cPreis = mcGetSupplierPrice(oclientinfo, lProductID, cQuantity)


   Return cPreis


 End Function
 ''' <summary>
 ''' Uses the product's main supplier. With no supplier, Exit Function returns the Decimal default
 ''' 0.
 ''' </summary>
 Private Shared Function mcGetSupplierPrice(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal cQuantity As Decimal) As Decimal
   Dim lSupplierID As Integer
   Dim cReducation As Decimal
   Dim rs As Recordset
   Dim lTaxation, lTaxMethodID, lTaxKey As Integer
   Dim sCurrUnit, sTaxEu As String
   Dim cSupplierPrice As Decimal
   sTaxEu = ""

   rs = grsGetDBRecordset(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" & lProductID, "", "", wfEnumDataSources.wfCache)
   If Not rs.EOF = True Then lSupplierID = rs("MainSupplier").lValue

   If lSupplierID = Nothing Then Exit Function

   rs = Nothing

   rs = grsGetDBRecordset(oClientInfo, "taxation,taxeucountry", "tdSuppliers", "SupplierID=" & lSupplierID, "", "", wfEnumDataSources.wfCache)
   If rs.EOF = False Then
     lTaxation = rs("taxation").lValue
     sTaxEu = rs("taxeucountry").sValue
   End If

   rs = Nothing


   ' The internal currency, the tax group and the tax key for the booking date all feed the
   ' supplier price lookup.
   sCurrUnit = gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod)

   lTaxMethodID = Tax.glGetTaxGroup(oClientInfo, False, lProductID, lTaxation, sTaxEu, -1)

   lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxMethodID, sTaxEu, oClientInfo.oClientProperties.dtBookingDate)

   cSupplierPrice = BusinessTasks.Purchase.Prices.PurchasePrices.gcGetProductPrice(oClientInfo, lSupplierID, lProductID, cQuantity, sCurrUnit, False, oClientInfo.oClientProperties.dtBookingDate, lTaxKey, 4, 0, "", -1)

   cReducation = BusinessTasks.Purchase.Prices.PurchasePrices.gcGetProductDiscount(oClientInfo, lSupplierID, lProductID, cQuantity, oClientInfo.oClientProperties.dtBookingDate, True, "", -1)

   ' The discount is treated as a percentage: a price of 20 with a discount of 10 gives 20 × 90 /
   ' 100 = 18.
   Return cSupplierPrice * (100 - cReducation) / 100

 End Function
#End Region


End Class
