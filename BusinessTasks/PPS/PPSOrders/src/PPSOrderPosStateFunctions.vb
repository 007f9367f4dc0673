' Raises and lowers the five quantity states (State1 to State5) and the print state of production
' order positions, saves each change and starts the follow-up work tied to it. The public entry
' points load an order or a single position and read a state type from tdPPSStateTypes, whose
' SetState1 to SetState5 columns say which fields it touches. They then walk the position tree
' recursively, handling children before the parent's own fields. Each state-field write goes
' through mbSetStateQuantity, which upserts tdPPSOrderPosStates and, except for StatePrint,
' records the delta in a journal row whose journal ID lives in the session cache. Each changed
' field then runs its action row from tdPPSStateActions for planning, reservations, stock
' confirmation or external orders. After a position is written, the chain State5 ≤ State4 ≤ State3
' ≤ State2 ≤ State1 must hold, or the transaction is rolled back.
Imports System.Math
Imports wfSalesOrders.CalcFunctions.PreCalc
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports wfSalesOrders
Imports dorrador.BusinessTasks.ASP
Imports wfSalesOrders.SalesOrderEnums
Imports wfSalesOrders.CalcFunctions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DialogMethods
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DateTimeFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.Files
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.DataValueHandler
Imports dorrador.BusinessTasks
Imports dorrador.Sys.Data.FileConnectionsODBC
Imports dorrador.Sys.Data.FileConnectionsLocal
Imports dorrador.Products
Imports dorrador.Products.ProductFunctions
Imports dorrador.Sys.Data.LOBClassValues
Imports dorrador.Sys.Main.Versioning
Imports dorrador.Sys.Win32
Imports dorrador.Sys.Win32.API
Imports dorrador.BusinessTasks.Calculation
Imports dorrador.Sys.Data.VariantComparisonFunctions
Imports dorrador.Sys.Data.ExtendProperties
Imports dorrador.Sys.Data.StandardProperties
Imports dorrador.BusinessTasks.SOP
Imports dorrador.BusinessTasks.SOP.SOPEnums
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderStateFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderWorkPlanFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderProcessFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderPosReservationFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderProductPlannungFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderStockFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderExternalProductionFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderLinkPurchaseFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderScheduleFunctions
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderTools
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderFunctions
Imports dorrador.BusinessTasks.BaseData.PricePurchasingWarenKorb
Imports dorrador.BusinessTasks.Purchase.PurchaseOrders.PurchaseOrderFunctions
Imports dorrador.BusinessTasks.Purchase.PurchaseOrders.PurchaseOrderPosFunctions
Imports dorrador.BusinessTasks.Purchase.PurchasePrices.PurchasePriceTools
Imports dorrador.Components
Imports dorrador.Resources
Imports dorrador.Calculation


''' <summary>
''' Has only Shared members and no fields. Callers use it as a function module and pass in a
''' ClientInfo, which carries the data connection, the error list and the session cache used by
''' every method.
''' </summary>
Public Class PPSOrderPosStateFunctions

       ''' <summary>
       ''' Entry point for a set of positions the caller has already prepared. It forwards every
       ''' argument to mbSetOrderPosStateDirect with the product-only filter off, so any position in
       ''' the tree may have its fields written.
       ''' </summary>
       Public Shared Function gbSetOrderPosStateDirect(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bUntilMailPosState As Boolean, ByVal lPPSOrderID As Integer) As Boolean
           Return mbSetOrderPosStateDirect(oclientinfo, oPPSOrderPositions, lStateTypeID, cStateQuantityChange, bIsQuantitySum, bUntilMailPosState, lPPSOrderID, False)
       End Function

       ''' <summary>
       ''' Sets state type 4 for one position or for a whole order. The lStateTypeID argument is not
       ''' used; the literal 4 is passed on instead. cQuantity comes in as a quantity of the
       ''' position itself and is turned into a per-unit figure, because gbSetOrderPosState later
       ''' multiplies it by each position's BaseComponentQuantity.
       ''' </summary>
       Public Shared Function gbSetOrderPosStateDirect(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderPosID As Integer, ByVal lStateTypeID As Integer, ByVal cQuantity As Decimal, ByVal lPPSOrderID As Integer) As Boolean
           Try
               Dim oPPSOrderPositions As New PPSOrderPositions
               ' With no position ID, the top-level positions of the loaded order are used and
               ' cQuantity is not divided. Each of those positions therefore receives cQuantity
               ' times its own BaseComponentQuantity.
               If lPPSOrderPosID = 0 Then
                   Dim oPPSOrder As New PPSOrder
                   oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True)
                   oPPSOrderPositions = oPPSOrder.oPositions
               Else
                   Dim oPPSOrderPos As New PPSOrderPos
                   ' A failed load adds a message and stops. No transaction is open yet at this
                   ' point, so nothing has to be rolled back.
                   If oPPSOrderPos.bLoad(oclientinfo, lPPSOrderPosID, True) = False Then
                       oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Laden des Auftragsposition (Positionsstatus (Direkt) setzen)"))
                       Return False
                   End If
                   ' The order ID stored on the position replaces the one the caller passed. The
                   ' state change and the order-level follow-up below therefore target the order
                   ' that owns this position.
                   lPPSOrderID = oPPSOrderPos.oMember.lProp("PPSOrderID")
                   oPPSOrderPositions.bAdd(oPPSOrderPos)
                   ' A zero BaseComponentQuantity is rejected here, before the division below,
                   ' which would throw on a zero divisor.
                   If oPPSOrderPos.oMember.cProp("BaseComponentQuantity") = 0 Then
                       oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehlerhafte Auftragsposition (Positionsstatus (Direkt) setzen)"))
                       Return False
                   End If
                   ' Worked example: cQuantity 10 with BaseComponentQuantity 2 gives 5, and
                   ' gbSetOrderPosState multiplies that back to 10 for this position. If State3 is
                   ' only 6, the cap that follows lowers the figure to 3, which scales back to 6.
                   cQuantity = cQuantity / oPPSOrderPos.oMember.cProp("BaseComponentQuantity")
                   If lPPSOrderID = 0 Then
                       lPPSOrderID = oPPSOrderPos.oMember.lProp("PPSOrderID")
                   End If
                   ' The divided quantity is capped so that, once scaled, it does not exceed the
                   ' position's current State3.
                   If cQuantity * oPPSOrderPos.oMember.cProp("BaseComponentQuantity") > oPPSOrderPos.oStates.cProp("State3") Then cQuantity = oPPSOrderPos.oStates.cProp("State3") / oPPSOrderPos.oMember.cProp("BaseComponentQuantity")
               End If
               ' Runs in sum mode (bIsQuantitySum True), so the figure is the wanted total for the
               ' flagged fields, not an increment. bUntilMailPosState is False, so State4 and
               ' State5 may also be written.
               If mbSetOrderPosStateDirect(oclientinfo, oPPSOrderPositions, 4, cQuantity, True, False, lPPSOrderID, False) = False Then
                   oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Setzen des Angearbeitet Status(Positionsstatus (Direkt) setzen)"))
                   Return False
               End If
               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei Setzen des Positionsstatus (Direkt):") & ex.Message)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Same as the first overload, but with the product-only filter on. The whole tree is still
       ''' walked and checked, but only positions of the product type get their fields written and
       ''' their actions run.
       ''' </summary>
       Public Shared Function gbSetOrderPosProductStateDirect(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bUntilMailPosState As Boolean, ByVal lPPSOrderID As Integer) As Boolean
           Return mbSetOrderPosStateDirect(oclientinfo, oPPSOrderPositions, lStateTypeID, cStateQuantityChange, bIsQuantitySum, bUntilMailPosState, lPPSOrderID, True)
       End Function
       ''' <summary>
       ''' Pulls planned and released quantities back down to what State4 already reports, for one
       ''' position with its children or for all top-level positions of an order. Everything runs in
       ''' one transaction that this method opens and closes. lReduceState 3 trims State3 only, 2 or
       ''' lower trims State3 and State2, and higher values change no state.
       ''' </summary>
       Public Shared Function gbReducePosState(ByVal oclientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lReduceState As Integer) As Boolean
           Try
               ' Each early return after this line rolls the transaction back before returning
               ' False, so a half-finished reduction is never committed.
               oclientInfo.oDataConn.gbBeginTrans(oclientInfo)
               Dim oPPSOrderPositions As New PPSOrderPositions
               Dim oPPSOrder As PPSOrder
               ' Without a position ID, all top-level positions of the order are reduced; the
               ' recursion in mbReducePosState reaches their children.
               If lPPSOrderPosID = 0 Then
                   oPPSOrder = New PPSOrder
                   oPPSOrder.bLoad(oclientInfo, lPPSOrderID, False, True)
                   oPPSOrderPositions = oPPSOrder.oPositions
               Else
                   Dim oPPSOrderPos As New PPSOrderPos
                   If oPPSOrderPos.bLoad(oclientInfo, lPPSOrderPosID, True) = False Then
                       oclientInfo.oErrors.bAdd(Dictionary.gsTranslate(oclientInfo, "Fehler beim Laden des Auftragsposition (Positionsstatus reduzieren)"))
                       oclientInfo.oDataConn.gbRollbackTrans(oclientInfo)
                       Return False
                   End If
                   lPPSOrderID = oPPSOrderPos.oMember.lProp("PPSOrderID")
                   oPPSOrderPositions.bAdd(oPPSOrderPos)
                   ' The same zero-quantity guard as in the direct setter is applied here, even
                   ' though the reduction itself does not divide by this value.
                   If oPPSOrderPos.oMember.cProp("BaseComponentQuantity") = 0 Then
                       oclientInfo.oErrors.bAdd(Dictionary.gsTranslate(oclientInfo, "Fehlerhafte Auftragsposition (Positionsstatus reduzieren)"))
                       oclientInfo.oDataConn.gbRollbackTrans(oclientInfo)
                       Return False
                   End If
                   If lPPSOrderID = 0 Then
                       lPPSOrderID = oPPSOrderPos.oMember.lProp("PPSOrderID")
                   End If
                   ' The owning order is loaded here as well, because the reduction actions need
                   ' it and its lock flag is saved before any position changes.
                   oPPSOrder = New PPSOrder
                   If oPPSOrder.bLoad(oclientInfo, lPPSOrderID, False, True) = False Then
                       oclientInfo.oDataConn.gbRollbackTrans(oclientInfo)
                       Return False
                   End If
               End If
               ' The order is saved with LockMode 1 inside the same transaction before any
               ' position is touched, so a failed reduction also rolls back this flag.
               oPPSOrder.oMember.Prop("LockMode") = 1
               If oPPSOrder.bSave(oclientInfo) = False Then
                   oclientInfo.oDataConn.gbRollbackTrans(oclientInfo)
                   Return False
               End If
               If mbReducePosState(oclientInfo, oPPSOrderPositions, oPPSOrder, lReduceState) = False Then
                   oclientInfo.oErrors.bAdd(gsTranslate(oclientInfo, "Fehler beim reduzieren der Statusmenge(Positionsstatus reduzieren)"))
                   oclientInfo.oDataConn.gbRollbackTrans(oclientInfo)
                   Return False
               End If
               ' The commit happens only after the whole tree has been reduced without error.
               oclientInfo.oDataConn.gbCommitTrans(oclientInfo)
               Return True
           Catch ex As Exception
               oclientInfo.oErrors.bAdd(gsTranslate(oclientInfo, "unbekannter Fehler bei reduzieren des Positionsstatus:") & ex.Message)
               oclientInfo.oDataConn.gbRollbackTrans(oclientInfo)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Shared worker for both Direct entry points. It loads the order and applies the state
       ''' change through gbSetOrderPosState, which opens its own transaction. It then recalculates
       ''' the order-level state with gbSetOrderState4 and clears the order's confirmation entries.
       ''' The three steps run in this order, and a failure in any of them skips the rest.
       ''' </summary>
       Private Shared Function mbSetOrderPosStateDirect(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bUntilMailPosState As Boolean, ByVal lPPSOrderID As Integer, ByVal bOnlyProducts As Boolean) As Boolean
           Try
               ' 0 means no filter: gbSetOrderPosState treats 0 as every position type and
               ' otherwise compares each position's lComponentPosTypeID with this value.
               Dim lOnlyComponentPosType As PPSEnums.wfEnumPPSOrderPosTypes
               If bOnlyProducts = True Then
                   lOnlyComponentPosType = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
               Else
                   lOnlyComponentPosType = 0
               End If
               Dim oPPSOrder As New PPSOrder
               ' The order is loaded because gbSetOrderPosState passes it on to the state actions,
               ' which use it for reservations and external orders.
               If oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True, True) = False Then
                   oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Laden des Auftrags (Positionsstatus (Direkt) setzen)"))
                   Return False
               End If
               ' A False result already carries its message from gbSetOrderPosState, so none is
               ' added here.
               If gbSetOrderPosState(oclientinfo, oPPSOrder, oPPSOrderPositions, lStateTypeID, cStateQuantityChange, bIsQuantitySum, bUntilMailPosState, lOnlyComponentPosType) = False Then
                   Return False
               End If
               ' Runs after the position states are written, so the order-level calculation reads
               ' the new position values.
               If PPSOrderStateFunctions.gbSetOrderState4(oclientinfo, lPPSOrderID) = False Then
                   oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler beim Setzen des Angearbeitet Status(Positionsstatus (Direkt) setzen)"))
                   Return False
               End If
               ' The order's confirmation entries are cleared only after the position states and
               ' the order state have been set successfully.
               If PPSOrderConfirmFunctions.gbClearPPSOrderConfirmEntries(oclientinfo, lPPSOrderID, True) = False Then
                   Return False
               End If
               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei Setzen des Positionsstatus (Direkt):") & ex.Message)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Recursive worker for gbReducePosState. Children are reduced before their parent; then
       ''' State3 and State2 are each pulled down to State4, and the reduction actions run with the
       ''' old and new values. Worked example for lReduceState 2 with State2 50, State3 30 and
       ''' State4 12: State3 goes from 30 to 12 (journal delta -18), then State2 goes from 50 to 12
       ''' (journal delta -38).
       ''' </summary>
       Private Shared Function mbReducePosState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal oPPSOrder As PPSOrder, ByVal lReduceState As Integer) As Boolean
           Try
               For Each oPPSOrderPos As PPSOrderPos In oPPSOrderPositions
                   If mbReducePosState(oclientinfo, oPPSOrderPos.oPositions, oPPSOrder, lReduceState) = False Then
                       Return False
                   End If
                   ' State3 is lowered before State2, and both end at State4, so the chain State4
                   ' ≤ State3 ≤ State2 still holds afterwards.
                   If lReduceState <= 3 Then
                       If oPPSOrderPos.oStates.cProp("State3") > oPPSOrderPos.oStates.cProp("State4") Then
                           Dim cReduceQuantity As Decimal = oPPSOrderPos.oStates.cProp("State3") - oPPSOrderPos.oStates.cProp("State4")
                           Dim cNewStateQuantity As Decimal = oPPSOrderPos.oStates.cProp("State4")
                           Dim cCurrentQuantity As Decimal = oPPSOrderPos.oStates.cProp("State3")
                           If cReduceQuantity > 0 Then
                               ' Passing True skips the negative-value guard in
                               ' mbSetStateQuantity. The value written is State4, and the journal
                               ' receives new minus current, which is a negative delta.
                               If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State3", cNewStateQuantity, cCurrentQuantity, True) = False Then
                                   Return False
                               End If
                               ' The in-memory state is updated so that later readers of this
                               ' position object see the reduced figure.
                               oPPSOrderPos.oStates.Prop("State3") = cNewStateQuantity
                               ' mbReduceStateAction receives the new and the current value and
                               ' works out the reduced amount itself as current minus new.
                               If mbReduceStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 3, cNewStateQuantity, cCurrentQuantity) = False Then
                                   Return False
                               End If

                           End If
                       End If
                   End If
                   ' Reached only for lReduceState 2 or lower; with 3, the planned quantity in
                   ' State2 keeps its value.
                   If lReduceState <= 2 Then
                       If oPPSOrderPos.oStates.cProp("State2") > oPPSOrderPos.oStates.cProp("State4") Then
                           Dim cReduceQuantity As Decimal = oPPSOrderPos.oStates.cProp("State2") - oPPSOrderPos.oStates.cProp("State4")
                           Dim cNewStateQuantity As Decimal = oPPSOrderPos.oStates.cProp("State4")
                           Dim cCurrentQuantity As Decimal = oPPSOrderPos.oStates.cProp("State2")
                           If cReduceQuantity > 0 Then
                               If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State2", cNewStateQuantity, cCurrentQuantity, True) = False Then
                                   Return False
                               End If
                               oPPSOrderPos.oStates.Prop("State2") = cNewStateQuantity
                               If mbReduceStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 2, cNewStateQuantity, cCurrentQuantity) = False Then
                                   Return False
                               End If

                           End If
                       End If
                   End If

               Next
               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei reduzieren des Positionsstatus:") & ex.Message)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Default overload: no position-type filter.
       ''' </summary>
       Public Shared Function gbSetOrderPosState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bUntilMailPosState As Boolean) As Boolean
           Return gbSetOrderPosState(oclientinfo, oPPSOrder, oPPSOrderPositions, lStateTypeID, cStateQuantityChange, bIsQuantitySum, bUntilMailPosState, 0)
       End Function
       ''' <summary>
       ''' Adds bReduceQuantity False, so flagged fields can only grow: a target below a field's
       ''' current value is ignored.
       ''' </summary>
       Public Shared Function gbSetOrderPosState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bUntilMailPosState As Boolean, ByVal lOnlyComponentPosType As PPSEnums.wfEnumPPSOrderPosTypes) As Boolean
           Return gbSetOrderPosState(oclientinfo, oPPSOrder, oPPSOrderPositions, lStateTypeID, cStateQuantityChange, bIsQuantitySum, bUntilMailPosState, lOnlyComponentPosType, False)
       End Function
       ''' <summary>
       ''' Applies one state type to a set of positions and, recursively, to their children inside
       ''' its own transaction. For each position it reads the current states, works out a target
       ''' quantity, writes each field the state type flags and runs that field's action. It then
       ''' checks the ordering chain of the five states. cStateQuantityChange is a per-unit figure
       ''' that is multiplied by each position's BaseComponentQuantity.
       ''' </summary>
       Public Shared Function gbSetOrderPosState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bUntilMailPosState As Boolean, ByVal lOnlyComponentPosType As PPSEnums.wfEnumPPSOrderPosTypes, ByVal bReduceQuantity As Boolean) As Boolean
           Try
               ' A zero change returns True before any transaction or lookup, so nothing is
               ' written, recursed into or checked.
               If cStateQuantityChange = 0 Then Return True
               ' This transaction wraps the whole set. Recursive calls for child positions open
               ' their own, and each failure path below rolls back before returning False.
               oclientinfo.oDataConn.gbBeginTrans(oclientinfo)
               Dim cCurrentQuantity, cStateQty, cSetQuantity As Decimal
               ' The unscaled per-unit value is kept in cStateQty because cStateQuantityChange is
               ' overwritten with each position's scaled figure, and children must receive the
               ' unscaled one.
               cStateQty = cStateQuantityChange
               ' The state type row decides which fields are affected. Its SetState1 to SetState5
               ' columns are read as flags, where non-zero means the field is set.
               Dim orsStateType As Recordset = grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateTypes", "PPSStateTypeID=" & CStr(lStateTypeID), , , wfEnumDataSources.wfSourceServer)
               If orsStateType.EOF = True Then
                   oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "StatusTyp existiert nicht:") & CStr(lStateTypeID))
                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                   Return False
               End If
               For Each oPPSOrderPos As PPSOrderPos In oPPSOrderPositions
                   ' States are reloaded from the database for each position before use, so values
                   ' changed by earlier calls are seen.
                   If oPPSOrderPos.bLoadStates(oclientinfo) = False Then
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   ' Example: cStateQty 5 and BaseComponentQuantity 3 give a target of 15 for this
                   ' position.
                   cStateQuantityChange = cStateQty * oPPSOrderPos.oMember.cProp("BaseComponentQuantity")
                   ' The base value is the current quantity of the highest flagged field, because
                   ' later assignments overwrite earlier ones. For a type flagging State2 and
                   ' State3, that is State3. With bUntilMailPosState set, State4 and State5 are
                   ' not considered.
                   If orsStateType.Item("SetState1").lValue <> 0 Then cSetQuantity = oPPSOrderPos.oStates.cProp("State1")
                   If orsStateType.Item("SetState2").lValue <> 0 Then cSetQuantity = oPPSOrderPos.oStates.cProp("State2")
                   If orsStateType.Item("SetState3").lValue <> 0 Then cSetQuantity = oPPSOrderPos.oStates.cProp("State3")
                   If Not bUntilMailPosState Then
                       If orsStateType.Item("SetState4").lValue <> 0 Then cSetQuantity = oPPSOrderPos.oStates.cProp("State4")
                       If orsStateType.Item("SetState5").lValue <> 0 Then cSetQuantity = oPPSOrderPos.oStates.cProp("State5")
                   End If

                   ' In sum mode the scaled figure is the wanted total. Example with a current
                   ' value of 12: a target of 15 gives cSetQuantity 15; a target of 10 keeps 12,
                   ' unless bReduceQuantity is set, which takes 10.
                   If bIsQuantitySum Then
                       If cStateQuantityChange - cSetQuantity <= 0 Then
                           If bReduceQuantity Then
                               cSetQuantity = cStateQuantityChange
                           End If
                       Else
                           cSetQuantity = cStateQuantityChange
                       End If

                   Else
                       ' In increment mode the scaled figure is added: a current 12 plus 15 gives
                       ' 27. A negative figure lowers the result, but without bReduceQuantity the
                       ' write blocks below act only when the result is above a field's current
                       ' value.
                       cSetQuantity = cSetQuantity + cStateQuantityChange
                   End If

                   ' Children are processed before this position's own fields. They receive
                   ' cStateQty, not the scaled value, so each child multiplies by its own
                   ' BaseComponentQuantity.
                   If oPPSOrderPos.oPositions.lCount > 0 Then
                       If gbSetOrderPosState(oclientinfo, oPPSOrder, oPPSOrderPos.oPositions, lStateTypeID, cStateQty, bIsQuantitySum, bUntilMailPosState, lOnlyComponentPosType, bReduceQuantity) = False Then
                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                           Return False
                       End If
                   End If

                   ' The type filter limits only the writes and actions. The recursion above and
                   ' the chain check below run for every position.
                   If lOnlyComponentPosType = 0 Or oPPSOrderPos.lComponentPosTypeID = lOnlyComponentPosType Then

                       ' Each flagged field compares cSetQuantity with its own current value. The
                       ' same cSetQuantity is used for every flagged field of this position, so a
                       ' type flagging State1 and State2 moves both to the same total.
                       If orsStateType.Item("SetState1").lValue <> 0 Then
                           cCurrentQuantity = oPPSOrderPos.oStates.cProp("State1")

                           If cSetQuantity > cCurrentQuantity Then
                               ' KeepTogether -1 with a linked sub order pushes the same state to
                               ' that sub order, scaled by its scrap factor. Example: cSetQuantity
                               ' 20 with a scrap factor of 1.05 sets the sub order's state 1 to
                               ' 21.
                               If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                   Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                   If lPPSSubOrderID <> 0 Then
                                       Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                       If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 1, cScrapFactor * cSetQuantity, True) = False Then
                                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                           Return False
                                       End If
                                   End If
                               End If

                               ' The order of steps matters: the database row is written first,
                               ' then the in-memory copy, then the action. The action receives
                               ' both the new and the previous value and works on their
                               ' difference.
                               If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State1", cSetQuantity, cCurrentQuantity) = False Then
                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                   Return False
                               End If
                               ' Keeping oStates in step is needed because the chain check at the
                               ' end of this loop reads the in-memory values, not the database.
                               oPPSOrderPos.oStates.Prop("State1") = cSetQuantity
                               If mbSetStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 1, lStateTypeID, cSetQuantity, cCurrentQuantity) = False Then
                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                   Return False
                               End If
                           Else
                               'Statussubstraktion
                               If bReduceQuantity = True And cSetQuantity < cCurrentQuantity Then
                                   ' Reduction path, taken only when bReduceQuantity is set and
                                   ' the target is below the current value. It mirrors the raise
                                   ' path, including the sub-order update.
                                   If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                       Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                       If lPPSSubOrderID <> 0 Then
                                           Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                           If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 1, cScrapFactor * cSetQuantity, True) = False Then
                                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                               Return False
                                           End If
                                       End If
                                   End If

                                   If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State1", cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                                   oPPSOrderPos.oStates.Prop("State1") = cSetQuantity
                                   If mbSetStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 1, lStateTypeID, cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                               End If
                           End If

                       End If

                       ' State2 follows the same pattern as State1 and pushes state 2 to a
                       ' kept-together sub order.
                       If orsStateType.Item("SetState2").lValue <> 0 Then
                           cCurrentQuantity = oPPSOrderPos.oStates.cProp("State2")
                           If cSetQuantity > cCurrentQuantity Then
                               If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                   Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                   If lPPSSubOrderID <> 0 Then
                                       Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                       If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 2, cScrapFactor * cSetQuantity, True) = False Then
                                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                           Return False
                                       End If
                                   End If
                               End If

                               If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State2", cSetQuantity, cCurrentQuantity) = False Then
                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                   Return False
                               End If
                               oPPSOrderPos.oStates.Prop("State2") = cSetQuantity
                               If mbSetStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 2, lStateTypeID, cSetQuantity, cCurrentQuantity) = False Then
                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                   Return False
                               End If
                           Else
                               'Statussubstraktion
                               If bReduceQuantity = True And cSetQuantity < cCurrentQuantity Then
                                   If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                       Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                       If lPPSSubOrderID <> 0 Then
                                           Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                           If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 2, cScrapFactor * cSetQuantity, True) = False Then
                                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                               Return False
                                           End If
                                       End If
                                   End If

                                   If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State2", cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                                   oPPSOrderPos.oStates.Prop("State2") = cSetQuantity
                                   If mbSetStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 2, lStateTypeID, cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                               End If

                           End If
                       End If
                       ' State3 follows the same pattern. On its reduction path it writes the
                       ' field but runs no action.
                       If orsStateType.Item("SetState3").lValue <> 0 Then
                           cCurrentQuantity = oPPSOrderPos.oStates.cProp("State3")

                           If cSetQuantity > cCurrentQuantity Then
                               If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                   Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                   If lPPSSubOrderID <> 0 Then
                                       Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                       If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 3, cScrapFactor * cSetQuantity, True) = False Then
                                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                           Return False
                                       End If
                                   End If
                               End If

                               If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State3", cSetQuantity, cCurrentQuantity) = False Then
                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                   Return False
                               End If
                               oPPSOrderPos.oStates.Prop("State3") = cSetQuantity
                               If mbSetStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 3, lStateTypeID, cSetQuantity, cCurrentQuantity) = False Then
                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                   Return False
                               End If
                           Else
                               'Statussubstraktion
                               If bReduceQuantity = True And cSetQuantity < cCurrentQuantity Then
                                   If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                       Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                       If lPPSSubOrderID <> 0 Then
                                           Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                           If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 3, cScrapFactor * cSetQuantity, True) = False Then
                                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                               Return False
                                           End If
                                       End If
                                   End If

                                   If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State3", cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                                   oPPSOrderPos.oStates.Prop("State3") = cSetQuantity

                               End If

                           End If
                       End If

                       ' State4 and State5 are skipped completely when bUntilMailPosState is set,
                       ' matching their exclusion from the base value above.
                       If bUntilMailPosState = False Then
                           If orsStateType.Item("SetState4").lValue <> 0 Then
                               cCurrentQuantity = oPPSOrderPos.oStates.cProp("State4")
                               ' Raising State4 writes the field and runs its action without
                               ' touching a sub order. Only the reduction path below updates a
                               ' kept-together sub order.
                               If cSetQuantity > cCurrentQuantity Then


                                   If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State4", cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                                   oPPSOrderPos.oStates.Prop("State4") = cSetQuantity
                                   If mbSetStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 4, lStateTypeID, cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                               Else
                                   'Statussubstraktion
                                   If bReduceQuantity = True And cSetQuantity < cCurrentQuantity Then
                                       If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                           Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                           If lPPSSubOrderID <> 0 Then
                                               Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                               If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 4, cScrapFactor * cSetQuantity, True) = False Then
                                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                                   Return False
                                               End If
                                           End If
                                       End If

                                       If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State4", cSetQuantity, cCurrentQuantity) = False Then
                                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                           Return False
                                       End If
                                       oPPSOrderPos.oStates.Prop("State4") = cSetQuantity

                                   End If
                               End If
                           End If
                           ' State5 behaves like State4: a raise writes the field and runs the
                           ' action, while a reduction writes the field and updates a
                           ' kept-together sub order but runs no action.
                           If orsStateType.Item("SetState5").lValue <> 0 Then
                               cCurrentQuantity = oPPSOrderPos.oStates.cProp("State5")
                               If cSetQuantity > cCurrentQuantity Then


                                   If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State5", cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                                   oPPSOrderPos.oStates.Prop("State5") = cSetQuantity
                                   If mbSetStateAction(oclientinfo, oPPSOrder, oPPSOrderPos, 5, lStateTypeID, cSetQuantity, cCurrentQuantity) = False Then
                                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                       Return False
                                   End If
                               Else
                                   'Statussubstraktion
                                   If bReduceQuantity = True And cSetQuantity < cCurrentQuantity Then
                                       If oPPSOrderPos.oMember.lProp("KeepTogether") = -1 Then
                                           Dim lPPSSubOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSSubOrderID")
                                           If lPPSSubOrderID <> 0 Then
                                               Dim cScrapFactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oclientinfo, lPPSSubOrderID)
                                               If PPSOrderStateFunctions.gbSetOrderState(oclientinfo, lPPSSubOrderID, 5, cScrapFactor * cSetQuantity, True) = False Then
                                                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                                   Return False
                                               End If
                                           End If
                                       End If


                                       If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State5", cSetQuantity, cCurrentQuantity) = False Then
                                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                           Return False
                                       End If
                                       oPPSOrderPos.oStates.Prop("State5") = cSetQuantity

                                   End If
                               End If
                           End If
                       End If
                   End If

                   ' The chain check runs on the in-memory states after this position's writes
                   ' have reached the database; the rollback undoes them. The comparisons go from
                   ' the top state down, so the first broken link is the one reported. Example:
                   ' State3 10 with State4 raised to 12 passes this check and fails the next,
                   ' naming 12 and 10.
                   If oPPSOrderPos.oStates.cProp("State5") > oPPSOrderPos.oStates.cProp("State4") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Fertiggemeldet' $1$ größer als die Menge 'Rückgemeldet' $2$ ist.")
                       ' The $1$ and $2$ placeholders are replaced after translation, so the
                       ' numbers end up in the translated text.
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State5"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State4"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   If oPPSOrderPos.oStates.cProp("State4") > oPPSOrderPos.oStates.cProp("State3") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Rückgemeldet' $1$ größer als die Menge 'Freigegeben' $2$ ist.")
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State4"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State3"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   If oPPSOrderPos.oStates.cProp("State3") > oPPSOrderPos.oStates.cProp("State2") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Freigegeben' $1$ größer als die Menge 'Eingeplant' $2$ ist.")
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State3"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State2"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   ' Last link of the chain. Example: State1 15 with State2 raised to 20 fails
                   ' here.
                   If oPPSOrderPos.oStates.cProp("State2") > oPPSOrderPos.oStates.cProp("State1") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Eingeplant' $1$ größer als die Menge 'Erfasst' $2$ ist.")
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State2"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State1"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
               Next
               ' The commit happens only after every position in this set has passed its chain
               ' check.
               oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
               Return True
           Catch ex As Exception
               ' This catch adds the error text, so the caller sees the reason for False.
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei Setzen des Positionsstatus:") & ex.Message)
               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Sets one named state field to 0 for each position in the tree, children first. It opens
       ''' no transaction, runs no actions and does not update the in-memory oStates. Passing the
       ''' current value makes the journal record a negative delta equal to the old quantity.
       ''' </summary>
       Public Shared Function gbClearState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal sStateField As String) As Boolean
           Try
               For Each oPPSOrderPos As PPSOrderPos In oPPSOrderPositions
                   If gbClearState(oclientinfo, oPPSOrderPos.oPositions, sStateField) = False Then Return False
                   If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), sStateField, 0, oPPSOrderPos.oStates.cProp(sStateField)) = False Then Return False
               Next
               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, String.Concat("Unbekannter Fehler beim zurücksetzen des Auftragsstatus ", sStateField, ":")) & ex.Message)
               Return False
           End Try
       End Function

       ''' <summary>
       ''' Undoes a state type. For each position, children first, each field the type flags is set
       ''' to 0 and its reset action runs. Fields are handled from State5 down to State1, so higher
       ''' states are zeroed before the ones below them.
       ''' </summary>
       Public Shared Function gbReSetState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPositions As PPSOrderPositions, ByVal lStateTypeID As Integer) As Boolean
           Try
               oclientinfo.oDataConn.gbBeginTrans(oclientinfo)
               Dim cCurrentQuantity As Decimal
               Dim orsStateType As Recordset = grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateTypes", "PPSStateTypeID=" & CStr(lStateTypeID), , , wfEnumDataSources.wfSourceServer)
               If orsStateType.EOF = True Then
                   oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "StatusTyp existiert nicht:") & CStr(lStateTypeID))
                   oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                   Return False
               End If
               For Each oPPSOrderPos As PPSOrderPos In oPPSOrderPositions
                   If oPPSOrderPos.bLoadStates(oclientinfo) = False Then
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   ' Children are reset before their parent, and a child that blocks the reset
                   ' stops the whole tree.
                   If oPPSOrderPos.oPositions.lCount > 0 Then
                       If gbReSetState(oclientinfo, oPPSOrderPos.oPositions, lStateTypeID) = False Then
                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                           Return False
                       End If
                   End If

                   ' A position with a quantity in State5 blocks the reset: the transaction rolls
                   ' back and False is returned without adding a message.
                   If orsStateType.Item("SetState5").lValue <> 0 Then
                       cCurrentQuantity = oPPSOrderPos.oStates.cProp("State5")
                       If cCurrentQuantity > 0 Then
                           oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                           Return False
                       End If
                   End If
                   ' Only a positive quantity is zeroed. A field already at 0 gets no write, no
                   ' journal entry and no reset action.
                   If orsStateType.Item("SetState4").lValue <> 0 Then
                       cCurrentQuantity = oPPSOrderPos.oStates.cProp("State4")
                       If cCurrentQuantity > 0 Then
                           If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State4", 0, oPPSOrderPos.oStates.cProp("State4")) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If
                           oPPSOrderPos.oStates.Prop("State4") = 0
                           ' The reset action clears planning and confirmation entries outright
                           ' instead of adjusting them by a delta, which matches a field that is
                           ' now 0.
                           If mbReSetStateAction(oclientinfo, oPPSOrderPos, 4) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If
                       End If
                   End If
                   If orsStateType.Item("SetState3").lValue <> 0 Then
                       cCurrentQuantity = oPPSOrderPos.oStates.cProp("State3")

                       If cCurrentQuantity > 0 Then
                           If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State3", 0, oPPSOrderPos.oStates.cProp("State3")) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If
                           oPPSOrderPos.oStates.Prop("State3") = 0
                           If mbReSetStateAction(oclientinfo, oPPSOrderPos, 3) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If

                       End If
                   End If

                   If orsStateType.Item("SetState2").lValue <> 0 Then
                       cCurrentQuantity = oPPSOrderPos.oStates.cProp("State2")
                       If cCurrentQuantity > 0 Then
                           If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State2", 0, oPPSOrderPos.oStates.cProp("State2")) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If
                           oPPSOrderPos.oStates.Prop("State2") = 0
                           If mbReSetStateAction(oclientinfo, oPPSOrderPos, 2) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If

                       End If
                   End If
                   If orsStateType.Item("SetState1").lValue <> 0 Then
                       cCurrentQuantity = oPPSOrderPos.oStates.cProp("State1")
                       If cCurrentQuantity > 0 Then
                           If mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "State1", 0, oPPSOrderPos.oStates.cProp("State1")) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If
                           oPPSOrderPos.oStates.Prop("State1") = 0
                           If mbReSetStateAction(oclientinfo, oPPSOrderPos, 1) = False Then
                               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                               Return False
                           End If

                       End If
                   End If

                   ' Same chain check as in gbSetOrderPosState. A flagged field goes to 0 while an
                   ' unflagged higher field keeps its value, so a type that flags State3 but not
                   ' State4 fails here when State4 is above 0.
                   If oPPSOrderPos.oStates.cProp("State5") > oPPSOrderPos.oStates.cProp("State4") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Fertiggemeldet' $1$ größer als die Menge 'Rückgemeldet' $2$ ist.")
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State5"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State4"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   If oPPSOrderPos.oStates.cProp("State4") > oPPSOrderPos.oStates.cProp("State3") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Rückgemeldet' $1$ größer als die Menge 'Freigegeben' $2$ ist.")
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State4"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State3"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   If oPPSOrderPos.oStates.cProp("State3") > oPPSOrderPos.oStates.cProp("State2") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Freigegeben' $1$ größer als die Menge 'Eingeplant' $2$ ist.")
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State3"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State2"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
                   If oPPSOrderPos.oStates.cProp("State2") > oPPSOrderPos.oStates.cProp("State1") Then
                       Dim sMessage As String = gsTranslate(oclientinfo, "Die Statusänderung kann nicht durchgeführt werden, da die Menge 'Eingeplant' $1$ größer als die Menge 'Erfasst' $2$ ist.")
                       sMessage = Replace(sMessage, "$1$", oPPSOrderPos.oStates.sProp("State2"))
                       sMessage = Replace(sMessage, "$2$", oPPSOrderPos.oStates.sProp("State1"))
                       oclientinfo.oErrors.bAdd(sMessage)
                       oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                       Return False
                   End If
               Next

               oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
               Return True
           Catch ex As Exception
               ' This catch rolls back but adds no message to the error list.
               oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Removes a position's planning based on its current states. Product planning is lowered by
       ''' State2 and not-confirmed planning by State1, using the same True/False pairing that
       ''' mbSetStateAction uses for ChangeProductPlanningPos and ChangePlanningNotConfirmedPos. The
       ''' allocation plan is then either terminated or deleted.
       ''' </summary>
       Public Shared Function gbClearStateAction(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos) As Boolean
           Try
               ' The result of this load is not checked; the planning calls below use whatever
               ' oStates holds afterwards.
               oPPSOrderPos.bLoadStates(oclientinfo)

               If PPSOrderProductPlannungFunctions.gbOrderPosChangeProductPlanning(oclientinfo, oPPSOrderPos, -1 * oPPSOrderPos.oStates.cProp("State2"), True) = False Then Return False
               If PPSOrderProductPlannungFunctions.gbOrderPosChangeProductPlanning(oclientinfo, oPPSOrderPos, -1 * oPPSOrderPos.oStates.cProp("State1"), False) = False Then Return False
               ' VB compares True as -1, so the terminate branch runs only when the property value
               ' is -1. Any other value, including 1, deletes the allocation plan.
               Dim lSetAllocationToEnd As Integer = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "SetAllocationToEnd")
               If lSetAllocationToEnd = True Then
                   If PPSOrderScheduleFunctions.gbTerminateAllocationPlan(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID")) = False Then Return False
               Else
                   If PPSOrderScheduleFunctions.gbDeleteAllocationPlan(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID")) = False Then Return False
               End If
               Return True

           Catch ex As Exception
               ' Errors end in False without a message.
               Return False
           End Try
       End Function

       ''' <summary>
       ''' Stores the passed value as the new StatePrint total. mbSetStateQuantity writes it
       ''' unchanged and skips the journal for StatePrint.
       ''' </summary>
       Public Shared Function gbSetOrderPosPrintState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, cStateQuantityChange As Decimal) As Boolean
           Return mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "StatePrint", cStateQuantityChange, oPPSOrderPos.oStates.cProp("StatePrint"))
       End Function
       ''' <summary>
       ''' Same body as gbSetOrderPosPrintState: the given value becomes the stored StatePrint
       ''' total.
       ''' </summary>
       Public Shared Function gbReSetOrderPosPrintState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, cStateQuantityChange As Decimal) As Boolean
           Return mbSetStateQuantity(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), "StatePrint", cStateQuantityChange, oPPSOrderPos.oStates.cProp("StatePrint"))
       End Function
       ''' <summary>
       ''' Default overload: negative values are rejected.
       ''' </summary>
       Private Shared Function mbSetStateQuantity(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderPosID As Integer, ByVal sStateField As String, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
           Return mbSetStateQuantity(oclientinfo, lPPSOrderPosID, sStateField, cQuantity, cCurrentQuantity, False)
       End Function
       ''' <summary>
       ''' Writes one state field of one position and journals the change. cQuantity is the new
       ''' total and cCurrentQuantity the value it replaces. Only their difference goes into the
       ''' journal, so callers must pass the real previous value for the journal to add up.
       ''' </summary>
       Private Shared Function mbSetStateQuantity(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderPosID As Integer, ByVal sStateField As String, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal, ByVal bIgnoreQuantityCheck As Boolean) As Boolean
           Try
               ' The check looks only at the new total, so the delta sent to the journal may still
               ' be negative.
               If cQuantity < 0 And bIgnoreQuantityCheck = False Then
                   oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Es wird versucht einnen negativen Positionsstatus zu setzen. Statusfeld:") & sStateField)
                   Return False
               End If
               ' Upsert: an existing states row gets only the named field updated. Otherwise a row
               ' is inserted holding just the position ID and this field.
               Dim bExists As Boolean = gbDBExists(oclientinfo, "PPSOrderPosID", "tdPPSOrderPosStates", "PPSOrderPosID=" & lPPSOrderPosID, wfEnumDataSources.wfSourceServer)
               If bExists = True Then
                   ' Str formats the decimal with a period as separator regardless of the current
                   ' culture, which keeps the SQL literal valid. An update that affects 0 rows is
                   ' treated as a failure.
                   If glDBUpdate(oclientinfo, "tdPPSOrderPosStates", sStateField & "=" & Str(cQuantity), "PPSOrderPosID=" & lPPSOrderPosID) = 0 Then
                       oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler bei Aktualisieren des Positionsstatus:") & lPPSOrderPosID)
                       Return False
                   End If
               Else
                   Dim sSQL As String
                   ' sStateField is placed in the SQL text as a column name, so it has to name a
                   ' column of the states table.
                   sSQL = "Insert tdPPSOrderPosStates(PPSOrderPosID,$1$) VALUES($2$,$3$)"
                   sSQL = Replace(sSQL, "$1$", sStateField)
                   sSQL = Replace(sSQL, "$2$", lPPSOrderPosID)
                   sSQL = Replace(sSQL, "$3$", Str(cQuantity))
                   ' glDBExecute returning 0 is treated as a failed insert.
                   If glDBExecute(oclientinfo, sSQL) = 0 Then
                       oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler bei Einfügen des Positionsstatus:") & lPPSOrderPosID)
                       Return False
                   End If
               End If
               ' StatePrint changes are not journaled.
               If sStateField <> "StatePrint" Then
                   ' One journal ID is shared by all state writes while the session cache holds
                   ' it. The first write reserves the next tdPPSJournals ID and stores it, and
                   ' later writes reuse it.
                   Dim lJournalID As Integer = oclientinfo.oSessionCache.glGetValue("PPS", "CurrentJournal", "JournalID")
                   If lJournalID = 0 Then
                       lJournalID = glGetNextRecordID(oclientinfo, "tdPPSJournals")
                       oclientinfo.oSessionCache.gbSetValue("PPS", "CurrentJournal", "JournalID", lJournalID)
                   End If
                   ' This method creates at most one journal row per journal and position, found
                   ' by this lookup, and that row collects the deltas of all fields.
                   Dim lPPSJournalPosID As Integer = glGetDBValue(oclientinfo, "PPSJournalPosID", "tdPPSJournalOrderPosStates", "PPSJournalID=" & lJournalID & " and PPSOrderPosID=" & lPPSOrderPosID)
                   If lPPSJournalPosID <> 0 Then
                       ' The journal row stores the change, not the new total. Raising State2
                       ' from 40 to 55 writes 15, and reducing it from 55 back to 40 writes -15.
                       ' An existing row for this position and journal gets the delta of this
                       ' call added to that field.
                       If glDBUpdate(oclientinfo, "tdPPSJournalOrderPosStates", sStateField & "=COALESCE(" & sStateField & ",0)+" & Str(cQuantity - cCurrentQuantity), "PPSJournalPosID=" & lPPSJournalPosID) = 0 Then
                           oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler bei Aktualisieren des PositionsJournals:") & lPPSOrderPosID)
                           Return False
                       End If
                   Else
                       ' A new journal row holds the delta for this field only. Example: a first
                       ' write of State1 from 0 to 20 inserts 20; a later State3 change in the
                       ' same journal then updates this row through the branch above.
                       lPPSJournalPosID = glGetNextRecordID(oclientinfo, "tdPPSJournalOrderPosStates")
                       Dim sSQL As String
                       sSQL = "Insert tdPPSJournalOrderPosStates(PPSOrderPosID,$1$,PPSJournalPosID,PPSJournalID) VALUES($2$,$3$,$4$,$5$)"
                       sSQL = Replace(sSQL, "$1$", sStateField)
                       sSQL = Replace(sSQL, "$2$", lPPSOrderPosID)
                       sSQL = Replace(sSQL, "$3$", Str(cQuantity - cCurrentQuantity))
                       sSQL = Replace(sSQL, "$4$", lPPSJournalPosID)
                       sSQL = Replace(sSQL, "$5$", lJournalID)
                       If glDBExecute(oclientinfo, sSQL) = 0 Then
                           oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler bei Einfügen des PositionsJournals:") & lPPSOrderPosID)
                           Return False
                       End If
                   End If
               End If
               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei Einfügen des Positionsstatus (Quantity):") & ex.Message)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Runs the follow-up work set up for one state in tdPPSStateActions, based on the change
       ''' from cCurrentQuantity to cQuantity. Numeric action columns act as signed factors on that
       ''' delta: with a factor of -1 and a change from 40 to 55, planning is adjusted by -15.
       ''' </summary>
       Private Shared Function mbSetStateAction(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal oPPSOrderPos As PPSOrderPos, ByVal sStateID As Integer, ByVal lStateTypeID As Integer, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
           Try
               ' No change means no follow-up, so no planning, reservation or external order is
               ' created for a zero delta.
               If cQuantity = cCurrentQuantity Then Return True
               ' The action row is keyed by the state number 1 to 5, not by the state type, so
               ' every state type that touches a field triggers the same actions for it.
               Dim orsStateAction As Recordset = grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateActions", "StateID=" & sStateID, , , wfEnumDataSources.wfSourceServer)
               If orsStateAction.Item("ChangePlanningNotConfirmedPos").lValue <> 0 Then
                   If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UsePlanningNotConfirmed") = True Then
                       Dim bClearDeliveryDate As Boolean
                       ' An empty delivery date is filled with Now only for the planning call and
                       ' reset to Date.MinValue afterwards, so the position does not keep that
                       ' date.
                       If oPPSOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then
                           oPPSOrderPos.oMember.Prop("DeliveryDate") = Now
                           bClearDeliveryDate = True
                       Else
                           bClearDeliveryDate = False
                       End If
                       ' External positions, and positions that are neither component nor product,
                       ' leave the not-confirmed planning unchanged.
                       If oPPSOrderPos.lIsExternalPos(oclientinfo) = False Then
                           If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
                               If PPSOrderProductPlannungFunctions.gbOrderPosChangeProductPlanning(oclientinfo, oPPSOrderPos, orsStateAction.Item("ChangePlanningNotConfirmedPos").lValue * (cQuantity - cCurrentQuantity), False) = False Then Return False
                           End If
                       End If
                       If bClearDeliveryDate = True Then oPPSOrderPos.oMember.Prop("DeliveryDate") = Date.MinValue
                   End If
               End If
               If orsStateAction.Item("ChangeProductPlanningPos").lValue <> 0 Then

                   ' Here an empty delivery date is taken from the current user's temporary
                   ' scheduling row for this order and position, falling back to Today. Unlike the
                   ' block above, the filled date stays on the in-memory position.
                   If oPPSOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then
                       oPPSOrderPos.oMember.Prop("DeliveryDate") = gdtGetDBValue(oclientinfo, "EndDate", "tsTempPPSScheduling", "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " And PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " and PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"), Today, wfEnumDataSources.wfSourceServer)
                   End If
                   If oPPSOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then oPPSOrderPos.oMember.Prop("DeliveryDate") = Today
                   If oPPSOrderPos.lIsExternalPos(oclientinfo) = False Then
                       If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
                           If PPSOrderProductPlannungFunctions.gbOrderPosChangeProductPlanning(oclientinfo, oPPSOrderPos, orsStateAction.Item("ChangeProductPlanningPos").lValue * (cQuantity - cCurrentQuantity), True) = False Then Return False
                           ' Reservations are added only when the factor is positive, so changes
                           ' that lower product planning add none. Products and components each
                           ' need their own PPS property as well as the general reservation
                           ' switch.
                           If orsStateAction.Item("ChangeProductPlanningPos").lValue > 0 Then
                               If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct And PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseReservationProducts") = True Then
                                   If PPSOrderPosReservationFunctions.gbUseReservation(oclientinfo) Then
                                       If PPSOrderPosReservationFunctions.glAddReservationPosition(oclientinfo, oPPSOrder, oPPSOrderPos, cQuantity, cCurrentQuantity) = 0 Then Return False
                                   End If
                               End If
                               If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent And PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseReservationSubOrder") = True Then
                                   If PPSOrderPosReservationFunctions.gbUseReservation(oclientinfo) Then
                                       If PPSOrderPosReservationFunctions.glAddReservationPosition(oclientinfo, oPPSOrder, oPPSOrderPos, cQuantity, cCurrentQuantity) = 0 Then Return False
                                   End If
                               End If
                           End If
                       End If
                   End If
               End If
               ' Confirmation entries are submitted only for positions where bShowConfirm returns
               ' True.
               If orsStateAction.Item("ChangeStockPos").lValue <> 0 Then
                   If oPPSOrderPos.bShowConfirm(oclientinfo) = True Then
                       Dim lPPSOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSOrderID")
                       Dim lPPSOrderPosID As Integer = oPPSOrderPos.oMember.lProp("PPSOrderPosID")
                       If PPSOrderConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oclientinfo, lPPSOrderID, lPPSOrderPosID) = False Then Return False
                   End If
               End If
               ' This flag is compared with True, which VB treats as -1. Work-process positions
               ' get an external order, and components get one only when they have no sub order.
               If orsStateAction.Item("CreateExternal").lValue = True Then
                   If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
                       If PPSOrderExternalProductionFunctions.gbCreateExternalOrder(oclientinfo, oPPSOrder, oPPSOrderPos, cQuantity, cCurrentQuantity) = False Then Return False
                   End If
                   If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent And oPPSOrderPos.oMember.lProp("PPSSubOrderID") = 0 Then
                       If PPSOrderExternalProductionFunctions.gbCreateExternalOrder(oclientinfo, oPPSOrder, oPPSOrderPos, cQuantity, cCurrentQuantity) = False Then Return False
                   End If
               End If

               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei Einfügen des Positionsstatus (Action):") & ex.Message)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Reset counterpart of mbSetStateAction. Instead of applying a delta, it clears planning
       ''' and deletes confirmation entries, and it creates no external orders or reservations.
       ''' Unlike the set action, it does not check for external positions.
       ''' </summary>
       Private Shared Function mbReSetStateAction(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal lStateID As Integer) As Boolean
           Try
               Dim orsStateAction As Recordset = grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateActions", "StateID=" & lStateID, , , wfEnumDataSources.wfSourceServer)
               If orsStateAction.Item("ChangePlanningNotConfirmedPos").lValue <> 0 Then
                   If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UsePlanningNotConfirmed") = True Then
                       If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
                           If PPSOrderProductPlannungFunctions.gbOrdePosClearProductPlanning(oclientinfo, oPPSOrderPos, False) = False Then Return False
                       End If
                   End If
               End If
               If orsStateAction.Item("ChangeProductPlanningPos").lValue <> 0 Then
                   If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
                       If PPSOrderProductPlannungFunctions.gbOrdePosClearProductPlanning(oclientinfo, oPPSOrderPos, True) = False Then Return False
                   End If
               End If
               If orsStateAction.Item("ChangeStockPos").lValue <> 0 Then
                   Dim lPPSOrderID As Integer = oPPSOrderPos.oMember.lProp("PPSOrderID")
                   Dim lPPSOrderPosID As Integer = oPPSOrderPos.oMember.lProp("PPSOrderPosID")
                   If PPSOrderConfirmFunctions.gbDeletePPSOrderConfirmEntries(oclientinfo, lPPSOrderID, lPPSOrderPosID) = False Then Return False
               End If
               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei Einfügen des Positionsstatus (Action):") & ex.Message)
               Return False
           End Try
       End Function
       ''' <summary>
       ''' Reverses the effects of lowering one state from cCurrentQuantity to cQuantity. The
       ''' reduced amount is positive and the action row's factor is negated, so a factor of 1 and a
       ''' drop from 30 to 12 lower product planning by 18.
       ''' </summary>
       Private Shared Function mbReduceStateAction(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal oPPSOrderPos As PPSOrderPos, ByVal lStateID As Integer, cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
           Try
               Dim cReduceamount As Decimal = cCurrentQuantity - cQuantity
               Dim orsStateAction As Recordset = grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateActions", "StateID=" & lStateID, , , wfEnumDataSources.wfSourceServer)

               If orsStateAction.Item("ChangeProductPlanningPos").lValue <> 0 Then

                   If oPPSOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then
                       oPPSOrderPos.oMember.Prop("DeliveryDate") = gdtGetDBValue(oclientinfo, "EndDate", "tsTempPPSScheduling", "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " And PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " and PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"), Today, wfEnumDataSources.wfSourceServer)
                   End If
                   If oPPSOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then oPPSOrderPos.oMember.Prop("DeliveryDate") = Today
                   If oPPSOrderPos.lIsExternalPos(oclientinfo) = False Then
                       If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
                           If PPSOrderProductPlannungFunctions.gbOrderPosChangeProductPlanning(oclientinfo, oPPSOrderPos, (orsStateAction.Item("ChangeProductPlanningPos").lValue * -1) * cReduceamount, True) = False Then Return False
                       End If
                   End If
               End If
               ' For work-process positions, the reduced quantity is taken back from the scheduled
               ' work plans, starting with the newest journal entries.
               If orsStateAction.Item("ChangeProductPlanningOrder").lValue <> 0 Then
                   If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
                       'Splitting
                       Dim cReduce As Decimal = cReduceamount
                       Dim cSignedReduce As Decimal = cReduce
                       Dim lPPSJournalPosID As Integer
                       ' Rows come from the journal written by mbSetStateQuantity. Each row with a
                       ' positive State2 is a recorded planning increase for this position, and
                       ' sorting by journal-position ID in descending order puts the latest first.
                       Dim orsWorkPlans As Recordset = grsGetDBRecordset(oclientinfo, "*", "tdPPSJournalOrderPosStates", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & " and State2 > 0", , "PPSJournalPosID desc", wfEnumDataSources.wfSourceServer)
                       Do While orsWorkPlans.EOF = False
                           lPPSJournalPosID = orsWorkPlans.Item("PPSJournalPosID").lValue
                           ' Whole rows are used up while the remainder covers them. Example:
                           ' reducing 25 with rows of 10 and 20 removes the 10 row completely,
                           ' leaving 15. The 20 row is larger, so cSignedReduce becomes 20 - 15 =
                           ' 5 and the loop stops.
                           If cReduce >= orsWorkPlans.Item("State2").cValue Then
                               cReduce = cReduce - orsWorkPlans.Item("State2").cValue
                               If PPSOrderWorkPlanFunctions.gbReduceWorkplan(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), lPPSJournalPosID, True) = False Then Return False
                           Else
                               cSignedReduce = orsWorkPlans.Item("State2").cValue - cReduce
                               Exit Do
                           End If
                           orsWorkPlans.MoveNext()
                       Loop
                       ' A partly used row is rescheduled for the quantity that remains (5 in the
                       ' example), and its work plan is then reduced with False, after the new
                       ' scheduling entries exist.
                       If cReduce > 0 Then
                           If PPSOrderScheduleFunctions.gbCreatePPSOrderSchedulingEntries(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderID"), cSignedReduce, 0, oPPSOrderPos.oMember.lProp("PPSOrderPosID")) = False Then Return False
                           If PPSOrderWorkPlanFunctions.gbReduceWorkplan(oclientinfo, oPPSOrderPos.oMember.lProp("PPSOrderPosID"), lPPSJournalPosID, False) = False Then Return False
                       End If
                   End If
               End If

               Return True
           Catch ex As Exception
               oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei Einfügen des Positionsstatus (Action):") & ex.Message)
               Return False
           End Try
       End Function

   End Class
