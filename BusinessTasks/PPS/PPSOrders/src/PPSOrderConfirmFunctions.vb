' Builds, clears and submits a per-user scratch set of production-order confirmation rows in
' tsTempPPSConfirmStock, tsTempPPSConfirmTimes and tsTempPPSConfirmCosts, with every row tagged
' with the current user's initials. Each public create method first clears the order's old scratch
' rows and loads the order or a single position. It then walks the position tree recursively in a
' stock pass, a time pass and a cost pass, scaling the quantity at each level by the child's
' component quantity. A change path rebuilds stock and time rows from amounts already done, and
' pre-confirmed times can be merged into the time rows or released again. Submitting hands the
' scratch rows to the stock, time and cost save functions under one journal id that is kept in the
' session cache.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.PPS

''' <summary>
''' Holds only Shared functions and keeps no fields. All state it works on lives in the scratch
''' tables, the journal tables and the session cache entry for the current journal.
''' </summary>
Public Class PPSOrderConfirmFunctions

    ''' <summary>
    ''' Rebuilds only the product stock rows for a backflush of cQuantity. Time and cost rows of the
    ''' order are deleted by the clear step but are not recreated here. The method returns False as
    ''' soon as any step fails, and the step leaves its message in oErrors.
    ''' </summary>
    Public Shared Function gbCreatePPSOrderBackflashStockEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal cQuantity As Decimal, ByVal lShowPPSOrderID As Integer, ByVal bWithRelatingSuborders As Boolean) As Boolean
        Try
            Dim oOrder As New PPSOrder
            Dim oPos As New PPSOrderPos
            Dim bMain As Boolean

            ' A zero lShowPPSOrderID marks the outermost call. Only then does the clear also
            ' remove rows of orders linked through MainPPSOrderID, and only then does the order
            ' become its own display id. Recursive calls from mbCreateStockEntries pass a nonzero
            ' display id, so bMain stays False and only that suborder's own rows are cleared.
            If lShowPPSOrderID = 0 Then
                bMain = True
                lShowPPSOrderID = lPPSOrderID
            End If

            ' Clearing runs before the load. A failing load therefore leaves the order with no
            ' scratch rows at all rather than with stale ones.
            If gbClearPPSOrderConfirmEntries(oclientinfo, lPPSOrderID, bMain) = False Then Return False
            ' With no position given, the whole order is loaded and the walk starts with oPos
            ' Nothing, so cQuantity reaches the top-level positions unscaled. Otherwise the walk
            ' starts at the loaded position itself, and that position's State4 and component
            ' quantity apply to it.
            If lPPSOrderPosID = 0 Then
                If oOrder.bLoad(oclientinfo, lPPSOrderID, False, True) = False Then Return False

                If mbCreateStockEntries(oclientinfo, lPPSOrderID, Nothing, oOrder.oPositions, cQuantity, lShowPPSOrderID, bWithRelatingSuborders, True) = False Then Return False
            Else
                If oPos.bLoad(oclientinfo, lPPSOrderPosID, True) = False Then Return False

                If mbCreateStockEntries(oclientinfo, lPPSOrderID, oPos, oPos.oPositions, cQuantity, lShowPPSOrderID, bWithRelatingSuborders, True) = False Then Return False
            End If

            Return True

        Catch ex As System.Exception
            ' Any exception raised below, including one from a nested call, is turned into a
            ' translated message plus the exception text, and the method returns False.
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Informationen (retrograde Lagerentnahme) ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Top-level overload. Display id 0 makes the order its own display id and clears its
    ''' suborders, and related suborders are not followed.
    ''' </summary>
    Public Shared Function gbCreatePPSOrderConfirmEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal cQuantity As Decimal) As Boolean

        Return gbCreatePPSOrderConfirmEntries(oclientinfo, lPPSOrderID, lPPSOrderPosID, cQuantity, 0, False)

    End Function

    ''' <summary>
    ''' Rebuilds the full confirmation in a fixed order: clear, then the stock pass over product and
    ''' component positions, then the time pass, then the cost pass, all over the same tree with the
    ''' same starting quantity. The first failing pass ends the method, and rows already written by
    ''' earlier passes stay in place.
    ''' </summary>
    Public Shared Function gbCreatePPSOrderConfirmEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal cQuantity As Decimal, ByVal lShowPPSOrderID As Integer, ByVal bWithRelatingSuborders As Boolean) As Boolean
        Try
            Dim oOrder As New PPSOrder
            Dim oPos As New PPSOrderPos
            Dim bMain As Boolean

            If lShowPPSOrderID = 0 Then
                bMain = True
                lShowPPSOrderID = lPPSOrderID
            End If

            If gbClearPPSOrderConfirmEntries(oclientinfo, lPPSOrderID, bMain) = False Then Return False
            If lPPSOrderPosID = 0 Then
                If oOrder.bLoad(oclientinfo, lPPSOrderID, False, True) = False Then Return False

                If mbCreateStockEntries(oclientinfo, lPPSOrderID, Nothing, oOrder.oPositions, cQuantity, lShowPPSOrderID, bWithRelatingSuborders, False) = False Then Return False
                If mbCreateTimeEntries(oclientinfo, lPPSOrderID, Nothing, oOrder.oPositions, cQuantity) = False Then Return False
                If mbCreateCostEntries(oclientinfo, lPPSOrderID, Nothing, oOrder.oPositions, cQuantity) = False Then Return False
            Else
                If oPos.bLoad(oclientinfo, lPPSOrderPosID, True) = False Then Return False

                If mbCreateStockEntries(oclientinfo, lPPSOrderID, oPos, oPos.oPositions, cQuantity, lShowPPSOrderID, bWithRelatingSuborders, False) = False Then Return False
                If mbCreateTimeEntries(oclientinfo, lPPSOrderID, oPos, oPos.oPositions, cQuantity) = False Then Return False
                If mbCreateCostEntries(oclientinfo, lPPSOrderID, oPos, oPos.oPositions, cQuantity) = False Then Return False
            End If

            ' Only a property value of -1 enables the merge. The merge must come after
            ' mbCreateTimeEntries, because it overwrites the time rows created there by matching
            ' the position time id.
            If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseAutoPreConfirm") = -1 Then
                If gbGetPreConfirmed(oclientinfo, lPPSOrderID, lPPSOrderPosID) = False Then Return False
            End If

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Informationen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overload that also clears the rows of every order whose MainPPSOrderID equals lPPSOrderID.
    ''' </summary>
    Public Shared Function gbClearPPSOrderConfirmEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean

        Return gbClearPPSOrderConfirmEntries(oclientinfo, lPPSOrderID, True)

    End Function

    ''' <summary>
    ''' Deletes the current user's scratch stock, time and cost rows for the order, whatever
    ''' position they belong to. When bClearSubOrders is set, it does the same for each order whose
    ''' MainPPSOrderID equals this id. No further levels are followed here. Rows of other users are
    ''' never touched, because every delete filters on UserInitials.
    ''' </summary>
    Public Shared Function gbClearPPSOrderConfirmEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal bClearSubOrders As Boolean) As Boolean
        Try
            Dim oRS As Recordset
            If mbDeleteStockEntries(oclientinfo, lPPSOrderID) = False Then Return False
            If mbDeleteTimeEntries(oclientinfo, lPPSOrderID) = False Then Return False
            If mbDeleteCostEntries(oclientinfo, lPPSOrderID) = False Then Return False

            If bClearSubOrders Then
                oRS = DataMethods.grsGetDBRecordset(oclientinfo, "PPSOrderID", "tdPPSOrders", "MainPPSOrderID=" & lPPSOrderID)
                ' An empty recordset skips the loop. A failing delete returns False at once, so
                ' any remaining suborders keep their rows.
                While oRS.EOF = False
                    If mbDeleteStockEntries(oclientinfo, oRS.Item("PPSOrderID").lValue) = False Then Return False
                    If mbDeleteTimeEntries(oclientinfo, oRS.Item("PPSOrderID").lValue) = False Then Return False
                    If mbDeleteCostEntries(oclientinfo, oRS.Item("PPSOrderID").lValue) = False Then Return False
                    oRS.MoveNext()
                End While
            End If

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der Informationen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds scratch rows for a changed quantity of one position. The order's stock, time and cost
    ''' rows are deleted, but suborders are not, and only stock and time rows are rebuilt.
    ''' lPPSOrderPosID must refer to a position that can be loaded, because both change walks reject
    ''' a missing position.
    ''' </summary>
    Public Shared Function gbCreateChangeConfirmEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal cQuantity As Decimal) As Boolean
        Try
            Dim cNewQuantity As Decimal
            Dim cComponentQuantity As Decimal
            Dim oOrder As New PPSOrder
            Dim oMainPos As New PPSOrderPos
            Dim oPos As New PPSOrderPos

            If mbDeleteStockEntries(oclientinfo, lPPSOrderID) = False Then Return False
            If mbDeleteTimeEntries(oclientinfo, lPPSOrderID) = False Then Return False
            If mbDeleteCostEntries(oclientinfo, lPPSOrderID) = False Then Return False

            If oMainPos.bLoad(oclientinfo, lPPSOrderPosID, True) = False Then Return False

            ' Example: BaseComponentQuantity 10 and ComponentQuantity 5 give a ratio of 2, so a
            ' cQuantity of 3 becomes cNewQuantity 6. A ComponentQuantity of 0 throws on the
            ' Decimal division, and the catch below reports it.
            cComponentQuantity = oMainPos.oMember.cProp("BaseComponentQuantity") / oMainPos.oMember.cProp("ComponentQuantity")
            cNewQuantity = cComponentQuantity * cQuantity
            ' The top-level change call passes the main position's ratio as the parent quantity for
            ' the time pass and 0 as lShowPPSOrderID.
            If mbCreateChangeStockEntries(oclientinfo, lPPSOrderID, oMainPos, oMainPos.oPositions, cNewQuantity, 0) = False Then Return False
            If mbCreateChangeTimeEntries(oclientinfo, lPPSOrderID, oMainPos, oMainPos.oPositions, cNewQuantity, cComponentQuantity, 0) = False Then Return False

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Informationen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Persists the current user's scratch rows for the order or position by calling the stock,
    ''' time and cost save functions, all with the same journal id.
    ''' </summary>
    Public Shared Function gbSubmitPPSOrderConfirmEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean
        Try
            Dim sJournalStockID As String = ""
            Dim oPositions As New PPSOrderPositions
            Dim oPos As New PPSOrderPos
            ' The journal id is cached per session under PPS / CurrentJournal / JournalID. A value
            ' of 0 means no id has been drawn yet, so a new one is taken from the tdPPSJournals
            ' counter and stored. Every later submit in the same session then reuses that id.
            Dim lJournalID As Integer = oclientinfo.oSessionCache.glGetValue("PPS", "CurrentJournal", "JournalID")

            If lJournalID = 0 Then
                lJournalID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSJournals")
                oclientinfo.oSessionCache.gbSetValue("PPS", "CurrentJournal", "JournalID", lJournalID)
            End If

            ' The saves run strictly in stock, time, cost order and stop at the first failure.
            ' Nothing in this method undoes a save that already succeeded.
            If PPSOrderConfirmStockFunctions.gbSaveMovements(oclientinfo, lPPSOrderID, lPPSOrderPosID, lJournalID) = False Then Return False

            If PPSOrderConfirmTimeFunctions.gbSaveTimes(oclientinfo, lPPSOrderID, lPPSOrderPosID, lJournalID) = False Then Return False
            If PPSOrderConfirmCostFunctions.gbSaveCosts(oclientinfo, lPPSOrderID, lPPSOrderPosID, lJournalID) = False Then Return False

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Speichern der Rückmeldung ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Delegates deletion to the stock, time and cost modules in that order, using the same
    ''' stop-at-first-failure rule as submit.
    ''' </summary>
    Public Shared Function gbDeletePPSOrderConfirmEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean
        Try
            If PPSOrderConfirmStockFunctions.gbDeleteMovements(oclientinfo, lPPSOrderID, lPPSOrderPosID) = False Then Return False
            If PPSOrderConfirmTimeFunctions.gbDeleteTimes(oclientinfo, lPPSOrderID, lPPSOrderPosID) = False Then Return False
            If PPSOrderConfirmCostFunctions.gbDeleteCosts(oclientinfo, lPPSOrderID, lPPSOrderPosID) = False Then Return False

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der Rückmeldung ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Merges pre-confirmed times into the scratch time rows. With a position id it covers that
    ''' position and its subtree; otherwise it covers every top-level position of the order. Call it
    ''' after the time pass, because it replaces matching time rows instead of adding to them.
    ''' </summary>
    Public Shared Function gbGetPreConfirmed(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean
        Try
            Dim oOrder As New PPSOrder
            Dim oPos As New PPSOrderPos
            Dim oMainOrder As New PPSOrder

            If lPPSOrderPosID <> 0 Then
                If oPos.bLoad(oclientinfo, lPPSOrderPosID, True) = False Then Return False

                If mbGetPreConfirmedTimes(oclientinfo, lPPSOrderID, oPos, oPos.oPositions) = False Then Return False
            Else
                If oMainOrder.bLoad(oclientinfo, lPPSOrderID, False, False) = False Then Return False

                If mbGetPreConfirmedTimes(oclientinfo, lPPSOrderID, Nothing, oMainOrder.oPositions) = False Then Return False
            End If

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Informationen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets every pre-confirmed time in the chosen subtree that is marked -1 back to 0. Scratch
    ''' time rows written by gbGetPreConfirmed stay as they are.
    ''' </summary>
    Public Shared Function gbAbordPreConfirmed(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean
        Try
            Dim oOrder As New PPSOrder
            Dim oPos As New PPSOrderPos
            Dim oMainOrder As New PPSOrder

            If lPPSOrderPosID <> 0 Then
                If oPos.bLoad(oclientinfo, lPPSOrderPosID, True) = False Then Return False

                If mbAbordPreConfirmedTimes(oclientinfo, lPPSOrderID, oPos, oPos.oPositions) = False Then Return False
            Else
                If oMainOrder.bLoad(oclientinfo, lPPSOrderID, False, False) = False Then Return False

                If mbAbordPreConfirmedTimes(oclientinfo, lPPSOrderID, Nothing, oMainOrder.oPositions) = False Then Return False
            End If

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Informationen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overload that takes the warehouse from PPSOrderPosFunctions.glGetWarehouseOut for the
    ''' product.
    ''' </summary>
    Public Shared Function glAddNewStockEntry(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal cQuantity As Decimal, ByVal sUnit As String) As Integer
        Dim lWarehouseID As Integer = PPSOrderPosFunctions.glGetWarehouseOut(oClientInfo, lProductID)
        Return glAddNewStockEntry(oClientInfo, lPPSOrderID, lPPSOrderPosID, lProductID, lVariantID, cQuantity, sUnit, lWarehouseID)
    End Function

    ''' <summary>
    ''' Overload that records nothing as already removed and uses display id 0.
    ''' </summary>
    Public Shared Function glAddNewStockEntry(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lWarehouseID As Integer) As Integer

        Return glAddNewStockEntry(oClientInfo, lPPSOrderID, lPPSOrderPosID, lProductID, lVariantID, cQuantity, sUnit, lWarehouseID, 0, 0)

    End Function

    ''' <summary>
    ''' Inserts one or more scratch stock rows for a product on a position. It returns 0 after a
    ''' validation or database error, with the message in oErrors, and -1 when the product's type is
    ''' not a stock type, in which case nothing is written. Callers in this class test only for 0,
    ''' so -1 counts as success for them. Otherwise it returns the id of the last row it inserted.
    ''' </summary>
    Public Shared Function glAddNewStockEntry(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal lWarehouseID As Integer, ByVal cRemoved As Decimal, ByVal lShowPPSOrderID As Integer) As Integer
        Try
            Dim cQuantityBaseUnit As Decimal
            Dim cLeftQuantity As Decimal
            Dim cLeftQuantityPos As Decimal
            Dim cAssignQuantity As Decimal
            Dim lTempPPSConfirmStockID As Integer
            Dim lReservationPosID As Integer
            Dim sStmt As String
            Dim oRS As Recordset
            Dim lState As Integer
            Dim sBaseUnit As String
            Dim bIsStock As Integer

            If lPPSOrderID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Lagererfassungsposition wurde kein Produktionsauftrag übergeben."))
                Return 0
            End If
            If lPPSOrderPosID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Lagererfassungsposition wurde keine Auftragsposition übergeben."))
                Return 0
            End If
            If lProductID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Lagererfassungsposition wurde kein Artikel übergeben."))
                Return 0
            End If
            ' An empty unit falls back to the product's BaseUnit, so the stored unit and the unit
            ' used for conversion agree.
            If sUnit = "" Then sUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID)

            ' IsStock is read through the product's type. A value of 0 means no row is written and
            ' the caller receives -1.
            bIsStock = DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes inner join tdProducts on tdProductTypes.ProductTypeID = tdProducts.ProductType", "ProductID=" & lProductID)
            If bIsStock = 0 Then
                Return -1
            End If

            ' The conversion fills cQuantityBaseUnit, and the reservation split below works in
            ' that base quantity. The inserted rows still carry sUnit.
            ProductUnit.gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cQuantityBaseUnit)


            If PPSOrderPosReservationFunctions.gbUseReservation(oClientInfo) Then
                ' Returns one row per reservation position of this order position and product,
                ' filtered on a fixed RelReferenceEntityID, with Assigned and Delivered summed
                ' over its stock assignments. The LEFT JOINs keep reservation positions that have
                ' no assignments.
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "tdStockReservationPositions.ReservationPosID, sum(tdStockReservationAssignStocks.BaseQuantity) as Assigned,  sum(tdStockReservationAssignStocks.QuantityRemoved) as Delivered", "tdStockReservationPositions LEFT JOIN tdStockReservationPosAssignments on tdStockReservationPosAssignments.ReservationPosID = tdStockReservationPositions.ReservationPosID LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID", "RelReferenceEntityID=11100  and RelReferenceID=" & lPPSOrderPosID & " and ProductID=" & lProductID, "tdStockReservationPositions.ReservationPosID")
            Else
                ' The always-false filter 0=1 returns an empty recordset, so when reservations are
                ' off the single-row branch below runs.
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "tdStockReservationPositions.ReservationPosID", "tdStockReservationPositions", "0=1")
            End If

            ' With no reservation positions, one row is written with the caller's quantity in
            ' sUnit and ReservationPosID left at 0.
            If oRS.EOF Then
                lTempPPSConfirmStockID = RecordID.glGetNextRecordID(oClientInfo, "tsTempPPSConfirmStock")
                ' Each placeholder is delimited by $ on both sides, so replacing $1$ cannot alter
                ' $10$, $11$ or $12$. Numbers go through Str, which always writes a period as the
                ' decimal separator, so the SQL literal does not depend on culture settings.
                sStmt = "INSERT tsTempPPSConfirmStock(UserInitials,TempPPSConfirmStockID,PPSOrderID,PPSOrderPosID,ProductID,MainVariantID,Quantity,Unit,WarehouseID,ReservationPosID,QuantityRemoved,ShowPPSOrderID) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$)" '####0218

                sStmt = Replace(sStmt, "$1$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
                sStmt = Replace(sStmt, "$2$", lTempPPSConfirmStockID)
                sStmt = Replace(sStmt, "$3$", lPPSOrderID)
                sStmt = Replace(sStmt, "$4$", lPPSOrderPosID)
                sStmt = Replace(sStmt, "$5$", lProductID)
                sStmt = Replace(sStmt, "$6$", lVariantID)
                sStmt = Replace(sStmt, "$7$", Str(cQuantity))
                sStmt = Replace(sStmt, "$8$", DataTools.gsStr2Sql(sUnit))
                sStmt = Replace(sStmt, "$9$", lWarehouseID)
                sStmt = Replace(sStmt, "$10$", lReservationPosID)
                '####0218
                sStmt = Replace(sStmt, "$11$", Str(cRemoved))
                sStmt = Replace(sStmt, "$12$", lShowPPSOrderID)
                '####0218 Ende

                DataMethods2.glDBExecute(oClientInfo, sStmt)

            Else
                ' The first pass sums the open amount, Assigned minus Delivered, over all
                ' reservation positions. MoveFirst then rewinds the recordset for the allocation
                ' pass.
                While oRS.EOF = False
                    cLeftQuantity += oRS.Item("Assigned").cValue - oRS.Item("Delivered").cValue
                    oRS.MoveNext()
                End While
                oRS.MoveFirst()

                ' In the allocation pass, each reservation position with an open amount, or with
                ' nothing assigned, gets a row for the smaller of its open amount and the base
                ' quantity still to place. Example: 10 requested and one position with Assigned 6
                ' and Delivered 0 give cLeftQuantity 6 and cAssignQuantity min(10, 6) = 6. The
                ' adjustment below then makes it 6 - 6 + 10 = 10, so all 10 are tied to that
                ' reservation and cQuantityBaseUnit drops to 0.
                If cLeftQuantity > 0 Then
                    While oRS.EOF = False
                        cLeftQuantityPos = oRS.Item("Assigned").cValue - oRS.Item("Delivered").cValue
                        If cLeftQuantityPos > 0 Or oRS.Item("Assigned").cValue = 0 Then
                            lReservationPosID = oRS.Item("ReservationPosID").lValue
                            If cQuantityBaseUnit > cLeftQuantityPos Then
                                cAssignQuantity = cLeftQuantityPos
                            Else
                                cAssignQuantity = cQuantityBaseUnit
                            End If
                            ' When the total open amount is below the request, the first
                            ' qualifying row also takes the excess. cLeftQuantity is then set to
                            ' 0, so the excess is added only once.
                            If cLeftQuantity < cQuantityBaseUnit And cLeftQuantity <> 0 Then
                                cAssignQuantity = cAssignQuantity - cLeftQuantity + cQuantityBaseUnit
                                cLeftQuantity = 0
                            End If
                            cQuantityBaseUnit = cQuantityBaseUnit - cAssignQuantity
                            ' Each allocated part is converted from the base unit back to sUnit
                            ' before insertion, so every row of one call carries the caller's
                            ' unit.
                            ProductUnit.gbConvertToTargetUnit(oClientInfo, cAssignQuantity, sUnit, lProductID, cAssignQuantity)
                            lTempPPSConfirmStockID = RecordID.glGetNextRecordID(oClientInfo, "tsTempPPSConfirmStock")
                            sStmt = "INSERT tsTempPPSConfirmStock(UserInitials,TempPPSConfirmStockID,PPSOrderID,PPSOrderPosID,ProductID,MainVariantID,Quantity,Unit,WarehouseID,ReservationPosID,QuantityRemoved,ShowPPSOrderID) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$)" '####0218
                            sStmt = Replace(sStmt, "$1$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
                            sStmt = Replace(sStmt, "$2$", lTempPPSConfirmStockID)
                            sStmt = Replace(sStmt, "$3$", lPPSOrderID)
                            sStmt = Replace(sStmt, "$4$", lPPSOrderPosID)
                            sStmt = Replace(sStmt, "$5$", lProductID)
                            sStmt = Replace(sStmt, "$6$", lVariantID)
                            sStmt = Replace(sStmt, "$7$", Str(cAssignQuantity))
                            sStmt = Replace(sStmt, "$8$", DataTools.gsStr2Sql(sUnit))
                            sStmt = Replace(sStmt, "$9$", lWarehouseID)
                            sStmt = Replace(sStmt, "$10$", lReservationPosID)
                            sStmt = Replace(sStmt, "$11$", Str(cRemoved))
                            sStmt = Replace(sStmt, "$12$", lShowPPSOrderID)
                            DataMethods2.glDBExecute(oClientInfo, sStmt)
                        End If
                        oRS.MoveNext()
                    End While
                Else
                    ' Reservations exist, but none has an open amount. In that case a single row
                    ' is written with the full caller quantity and no reservation link.
                    lTempPPSConfirmStockID = RecordID.glGetNextRecordID(oClientInfo, "tsTempPPSConfirmStock")
                    sStmt = "INSERT tsTempPPSConfirmStock(UserInitials,TempPPSConfirmStockID,PPSOrderID,PPSOrderPosID,ProductID,MainVariantID,Quantity,Unit,WarehouseID,ReservationPosID,QuantityRemoved,ShowPPSOrderID) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$)" '####0218

                    sStmt = Replace(sStmt, "$1$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
                    sStmt = Replace(sStmt, "$2$", lTempPPSConfirmStockID)
                    sStmt = Replace(sStmt, "$3$", lPPSOrderID)
                    sStmt = Replace(sStmt, "$4$", lPPSOrderPosID)
                    sStmt = Replace(sStmt, "$5$", lProductID)
                    sStmt = Replace(sStmt, "$6$", lVariantID)
                    sStmt = Replace(sStmt, "$7$", Str(cQuantity))
                    sStmt = Replace(sStmt, "$8$", DataTools.gsStr2Sql(sUnit))
                    sStmt = Replace(sStmt, "$9$", lWarehouseID)
                    sStmt = Replace(sStmt, "$10$", lReservationPosID)
                    '####0218
                    sStmt = Replace(sStmt, "$11$", Str(cRemoved))
                    sStmt = Replace(sStmt, "$12$", lShowPPSOrderID)
                    '####0218 Ende

                    DataMethods2.glDBExecute(oClientInfo, sStmt)
                End If
            End If


            ' On the allocation path this is the id of the last row inserted. At least one row is
            ' inserted there, because a positive total requires some position with a positive open
            ' amount.
            Return lTempPPSConfirmStockID

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Lagererfassungsposition ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Deletes one scratch stock row of the current user by id. Another user's row with the same id
    ''' is left alone.
    ''' </summary>
    Public Shared Function gbDeleteStockEntry(ByVal oClientInfo As ClientInfo, ByVal lTempPPSConfirmStockID As Integer) As Boolean
        Try
            DataMethods2.glDBDelete(oClientInfo, "tsTempPPSConfirmStock", "UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and TempPPSConfirmStockID=" & lTempPPSConfirmStockID)

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Löschen eines alten Lagereintrags ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all of the current user's scratch stock rows for one order, across all of its
    ''' positions.
    ''' </summary>
    Private Shared Function mbDeleteStockEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        Try
            DataMethods2.glDBDelete(oclientinfo, "tsTempPPSConfirmStock", "UserInitials=" & DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID)

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der alten Lagereinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recursive stock pass. When oPos is Nothing the call is the root, and the quantity passes
    ''' unchanged to the given positions. A real position for which bShowConfirm is False ends its
    ''' whole subtree. Product and component positions get a row for the part of cQuantity above
    ''' State4, with bOnlyProducts limiting those rows to product positions. Children are visited
    ''' for every position type.
    ''' </summary>
    Private Shared Function mbCreateStockEntries(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal oPos As PPSOrderPos, ByVal oPositions As PPSOrderPositions, ByVal cQuantity As Decimal, ByVal lShowPPSOrderID As Integer, ByVal bWithRelatingSuborders As Boolean, ByVal bOnlyProducts As Boolean) As Boolean
        Try
            Dim lTempPPSConfirmStockID As Integer
            Dim cBackflashQuantity As Decimal
            Dim oSubOrder As PPSOrder
            Dim cScrapFactor As Decimal
            Dim oPosLoop As PPSOrderPos
            Dim oRS As Recordset
            Dim cLoopQuantity As Decimal

            If oPos Is Nothing = False Then
                If oPos.bShowConfirm(oClientInfo) = False Then Return True

                If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Or oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Then
                    ' Example: cQuantity 10 and State4 4 give 6. A State4 of 12 would give -2,
                    ' which is clamped to 0, and a row with quantity 0 is still written.
                    cLoopQuantity = cQuantity - oPos.oStates.cProp("State4")
                    If cLoopQuantity < 0 Then cLoopQuantity = 0

                    ' Components with an integrated fixed reference and ExternalProduction 3 get
                    ' neither a row of their own nor suborder handling. The journal scan and the
                    ' recursion below still run for them.
                    If Not (oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent And oPos.lReferenceIsFixed = PPSEnums.wfEnumPPSOrderReferenceIsFixed.wfEnumPPSOrderReferenceIsFixedIntegrated And oPos.oMember.lProp("ExternalProduction") = 3) Then
                        'Abkoppelung ausnehmen

                        If (bOnlyProducts = True And oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct) Or bOnlyProducts = False Then
                            ' The position's WarehouseOut is used rather than the product default,
                            ' and oPos(oClientInfo) is stored as the row's removed quantity.
                            lTempPPSConfirmStockID = glAddNewStockEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID"), oPos.oMember.lProp("ReferenceKeyID"), oPos.oMember.lProp("ReferenceKeyVariantID"), cLoopQuantity, oPos.oMember.sProp("PosUnit"), oPos.oMember.lProp("WarehouseOut"), oPos(oClientInfo), lShowPPSOrderID)
                            If lTempPPSConfirmStockID = 0 Then Return False
                        End If

                        ' Suborders are followed only when bWithRelatingSuborders is set and only
                        ' for positions whose KeepTogether is -1.
                        If oPos.oMember.lProp("PPSSubOrderID") <> 0 And bWithRelatingSuborders = True Then
                            If oPos.oMember.lProp("KeepTogether") = -1 Then
                                'wenn die suborder komplett zurückgemeldet werden kann
                                oSubOrder = New PPSOrder
                                If oSubOrder.bLoad(oClientInfo, oPos.oMember.lProp("PPSSubOrderID"), True, True) = False Then Return False

                                ' The amount demanded from the suborder is the scrap factor times
                                ' the loop quantity. Example: factor 1.1 and loop quantity 10
                                ' demand 11. When the suborder's cState4 already reaches that
                                ' amount, its rows are only cleared, without touching its own
                                ' suborders.
                                cScrapFactor = PPSOrderFunctions.gcGetOrderScrapFactor(oClientInfo, oSubOrder)
                                If bOnlyProducts = True Then
                                    If oSubOrder.cState4(oClientInfo) < cScrapFactor * cLoopQuantity Then
                                        ' The backflush recursion passes on the display id and
                                        ' bWithRelatingSuborders. Suborder rows are therefore
                                        ' shown under the originating order, and deeper suborders
                                        ' are followed as well.
                                        If gbCreatePPSOrderBackflashStockEntries(oClientInfo, oPos.oMember.lProp("PPSSubOrderID"), 0, cScrapFactor * cLoopQuantity, lShowPPSOrderID, bWithRelatingSuborders) = False Then Return False
                                    Else
                                        If gbClearPPSOrderConfirmEntries(oClientInfo, oPos.oMember.lProp("PPSSubOrderID"), False) = False Then Return False
                                    End If
                                Else
                                    If oSubOrder.cState4(oClientInfo) < cScrapFactor * cLoopQuantity Then
                                        ' The short overload passes display id 0 and False. A
                                        ' suborder's rows therefore carry its own id, orders
                                        ' linked to it through MainPPSOrderID are cleared, and
                                        ' deeper suborders are not followed.
                                        If gbCreatePPSOrderConfirmEntries(oClientInfo, oPos.oMember.lProp("PPSSubOrderID"), 0, cScrapFactor * cLoopQuantity) = False Then Return False
                                    Else
                                        If gbClearPPSOrderConfirmEntries(oClientInfo, oPos.oMember.lProp("PPSSubOrderID"), False) = False Then Return False
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' Sums the journal stock bookings already made for this position, grouped by
                    ' product and variant, along with the product's base unit.
                    oRS = DataMethods.grsGetDBRecordset(oClientInfo, "tdPPSJournalStocks.ProductID,tdPPSJournalStocks.MainVariantID,sum(tdPPSJournalStocks.BaseQuantity) as Quantity, min(BaseUnit) as BaseUnit", "tdPPSJournalStocks INNER JOIN tdProducts on tdProducts.ProductID = tdPPSJournalStocks.ProductID", "PPSOrderID=" & oPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID"), "tdPPSJournalStocks.ProductID,tdPPSJournalStocks.MainVariantID")
                    While oRS.EOF = False
                        ' A booking is skipped when it is for the position's own reference
                        ' product, or when its variant equals the position's nonzero variant.
                        ' Every other booking gets a row with quantity 0, warehouse 0, and the
                        ' summed booked quantity as the removed quantity.
                        If oRS.Item("ProductID").lValue <> oPos.oMember.lProp("ReferenceKeyID") And (oRS.Item("MainVariantID").lValue <> oPos.oMember.lProp("ReferenceKeyVariantID") Or oRS.Item("MainVariantID").lValue = 0) Then
                            lTempPPSConfirmStockID = glAddNewStockEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID"), oRS.Item("ProductID").lValue, oRS.Item("MainVariantID").lValue, 0, oRS.Item("BaseUnit").sValue, 0, oRS.Item("Quantity").cValue, lShowPPSOrderID)
                            If lTempPPSConfirmStockID = 0 Then Return False
                        End If
                        oRS.MoveNext()
                    End While
                End If


                ' Child quantities are per unit of this position's BaseComponentQuantity, and the
                ' unclamped cQuantity is what gets scaled. Example: cQuantity 20 with
                ' BaseComponentQuantity 10, and a child with BaseComponentQuantity 3, gives the
                ' child 6. A zero BaseComponentQuantity throws on the Decimal division and is
                ' reported by the catch.
                cBackflashQuantity = cQuantity / oPos.oMember.cProp("BaseComponentQuantity")
            Else
                cBackflashQuantity = cQuantity
            End If

            ' A zero quantity stops the descent, so nothing below this point gets rows.
            If cBackflashQuantity <> 0 Then
                For Each oPosLoop In oPositions
                    If mbCreateStockEntries(oClientInfo, lPPSOrderID, oPosLoop, oPosLoop.oPositions, cBackflashQuantity * oPosLoop.oMember.cProp("BaseComponentQuantity"), lShowPPSOrderID, bWithRelatingSuborders, bOnlyProducts) = False Then Return False
                Next
            End If

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Lagereinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Change variant of the stock pass. It requires a position and gives each product or component
    ''' position one row for the growth of its done amount in proportion to the new quantity. Unlike
    ''' mbCreateStockEntries, it has no bShowConfirm check, no product-only filter, no suborders and
    ''' no journal scan.
    ''' </summary>
    Private Shared Function mbCreateChangeStockEntries(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal oPos As PPSOrderPos, ByVal oPositions As PPSOrderPositions, ByVal cNewQuantity As Decimal, ByVal lShowPPSOrderID As Integer) As Boolean
        Try
            Dim lTempPPSConfirmStockID As Integer
            Dim oPosLoop As PPSOrderPos
            Dim cDone As Decimal
            Dim cLoopQuantity As Decimal
            Dim cComponentQuantity As Decimal
            Dim cNewOrderQuantity As Decimal

            If oPos Is Nothing Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Lagereinträge wurde die Auftragsposition nicht übergeben."))
                Return False
            End If

            cDone = oPos.oStates.cProp("State4")
            cComponentQuantity = oPos.oMember.cProp("BaseComponentQuantity")

            ' Example: cNewQuantity 12, BaseComponentQuantity 10 and State4 5 give 12 / 10 * 5 =
            ' 6, so the row is for 6 - 5 = 1. When cNewQuantity is below BaseComponentQuantity the
            ' difference is negative, and it is clamped to 0 while a row is still written.
            cNewOrderQuantity = cNewQuantity / cComponentQuantity * cDone

            If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Or oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Then
                cLoopQuantity = cNewOrderQuantity - cDone
                If cLoopQuantity < 0 Then cLoopQuantity = 0

                lTempPPSConfirmStockID = glAddNewStockEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID"), oPos.oMember.lProp("ReferenceKeyID"), oPos.oMember.lProp("ReferenceKeyVariantID"), cLoopQuantity, oPos.oMember.sProp("PosUnit"), oPos.oMember.lProp("WarehouseOut"), oPos(oClientInfo), lShowPPSOrderID)
                If lTempPPSConfirmStockID = 0 Then Return False
            End If

            If cNewQuantity <> 0 Then
                For Each oPosLoop In oPositions
                    ' Children are scaled by ComponentQuantity, not by BaseComponentQuantity as in
                    ' the normal passes. Example: cNewQuantity 6 and a child ComponentQuantity of
                    ' 2 give the child 12.
                    cLoopQuantity = cNewQuantity * oPosLoop.oMember.cProp("ComponentQuantity")
                    If mbCreateChangeStockEntries(oClientInfo, lPPSOrderID, oPosLoop, oPosLoop.oPositions, cLoopQuantity, lShowPPSOrderID) = False Then Return False
                Next
            End If

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Lagereinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks the order, position and time type ids, then inserts one scratch time row and returns
    ''' its new id, or 0 after an error. BaseTimeUnit is always written as 's', so cBaseTimeValue
    ''' must already be in that unit. The callers supply it from BaseTimeValue or from sums of
    ''' BaseTimeValue.
    ''' </summary>
    Public Shared Function glAddNewTimeEntry(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lPPSOrderPosTimeID As Integer, ByVal lResourceID As Integer, ByVal lTimeTypeID As Integer, ByVal cTimeValue As Decimal, ByVal sTimeUnit As String, ByVal cBaseTimeValue As Decimal, ByVal cWageperTime As Decimal, ByVal sWageTimeUnit As String, ByVal lCostTypeID As Integer, ByVal cTimeFactor As Decimal) As Integer
        Try
            Dim lTempPPSConfirmTime As Integer
            Dim sStmt As String

            If lPPSOrderID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Zeiterfassungsposition wurde kein Produktionsauftrag übergeben."))
                Return 0
            End If
            If lPPSOrderPosID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Zeiterfassungsposition wurde keine Auftragsposition übergeben."))
                Return 0
            End If
            If lTimeTypeID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Zeiterfassungsposition wurde kein Zeittyp übergeben."))
                Return 0
            End If

            lTempPPSConfirmTime = RecordID.glGetNextRecordID(oClientInfo, "tsTempPPSConfirmTimes")

            sStmt = "INSERT tsTempPPSConfirmTimes(UserInitials,TempPPSConfirmTimeID,PPSOrderID,PPSOrderPosID,PPSOrderPosTimeID,ResourceID,TimeTypeID,TimeValue,TimeUnit,BaseTimeValue,BaseTimeUnit,WagePerTime,WageTimeUnit,CostTypeID,TimeFactor) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$,$15$)"

            sStmt = Replace(sStmt, "$1$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            sStmt = Replace(sStmt, "$2$", lTempPPSConfirmTime)
            sStmt = Replace(sStmt, "$3$", lPPSOrderID)
            sStmt = Replace(sStmt, "$4$", lPPSOrderPosID)
            sStmt = Replace(sStmt, "$5$", lPPSOrderPosTimeID)
            sStmt = Replace(sStmt, "$6$", lResourceID)
            sStmt = Replace(sStmt, "$7$", lTimeTypeID)
            sStmt = Replace(sStmt, "$8$", Str(cTimeValue))
            sStmt = Replace(sStmt, "$9$", DataTools.gsStr2Sql(sTimeUnit))
            sStmt = Replace(sStmt, "$10$", Str(cBaseTimeValue))
            sStmt = Replace(sStmt, "$11$", "'s'")
            sStmt = Replace(sStmt, "$12$", Str(cWageperTime))
            sStmt = Replace(sStmt, "$13$", DataTools.gsStr2Sql(sWageTimeUnit))
            sStmt = Replace(sStmt, "$14$", lCostTypeID)
            sStmt = Replace(sStmt, "$15$", Str(cTimeFactor))

            DataMethods2.glDBExecute(oClientInfo, sStmt)

            Return lTempPPSConfirmTime

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Zeiterfassungsposition ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Deletes one scratch time row of the current user by id.
    ''' </summary>
    Public Shared Function gbDeleteTimeEntry(ByVal oClientInfo As ClientInfo, ByVal lTempPPSConfirmTimeID As Integer) As Boolean
        Try
            DataMethods2.glDBDelete(oClientInfo, "tsTempPPSConfirmTimes", "UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and TempPPSConfirmTimeID=" & lTempPPSConfirmTimeID)

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Löschen eines alten Zeiteintrags ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all of the current user's scratch time rows for one order.
    ''' </summary>
    Private Shared Function mbDeleteTimeEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        Try
            DataMethods2.glDBDelete(oclientinfo, "tsTempPPSConfirmTimes", "UserInitials=" & DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID)

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der alten Zeiteinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recursive time pass, with the root handled as in the stock pass. A visible position loads
    ''' its times, and only when cQuantity exceeds State4 does each time get a row. Only then do the
    ''' children receive a scaled quantity. When nothing is left (cQuantity at or below State4), the
    ''' children receive 0 and the whole subtree gets no time rows, unlike in the stock pass.
    ''' </summary>
    Private Shared Function mbCreateTimeEntries(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal oPos As PPSOrderPos, ByVal oPositions As PPSOrderPositions, ByVal cQuantity As Decimal) As Boolean
        Try
            Dim cBackflushQuantity As Decimal
            Dim cBackflushBaseTime As Decimal
            Dim cNewTimeValue As Decimal
            Dim lTempPPSConfirmTimeID As Integer
            Dim oPosLoop As PPSOrderPos
            Dim oTimeLoop As PPSOrderPosTime
            Dim cFixedFactor As Decimal

            If oPos Is Nothing = False Then
                If oPos.bShowConfirm(oClientInfo) = False Then Return True

                If oPos.bLoadTimes(oClientInfo) = False Then Return False

                If cQuantity - oPos.oStates.cProp("State4") > 0 Then

                    For Each oTimeLoop In oPos.oTimes

                        ' A time fixed for the whole order counts once. Its factor is 0 if
                        ' tdPPSJournalTimes already holds an entry for this position and position
                        ' time, and 1 otherwise. A time without a PPSOrderPosTimeID cannot be
                        ' matched against the journal and always counts 1.
                        If oTimeLoop.oMember.bProp("IsFixedAll") = True Then
                            If oTimeLoop.oMember.lProp("PPSOrderPosTimeID") <> 0 Then
                                If DataMethods.glGetDBValue(oClientInfo, "PPSJournalTimePosID", "tdPPSJournalTimes", "PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID") & " and PPSOrderPosTimeID=" & oTimeLoop.oMember.lProp("PPSOrderPosTimeID")) > 0 Then
                                    cFixedFactor = 0
                                Else
                                    cFixedFactor = 1
                                End If
                            Else
                                cFixedFactor = 1
                            End If
                        End If

                        ' The flags are checked in sequence, so a later flag overrides an earlier
                        ' one. Example: cQuantity 10, State4 4 and ComponentQuantity 2 give a
                        ' per-process factor of 3 and a per-unit factor of 6. With BaseTimeValue
                        ' 60 that means 180 or 360 base time.
                        If oTimeLoop.oMember.bProp("IsFixedPerProcess") = True Then
                            cFixedFactor = (cQuantity - oPos.oStates.cProp("State4")) / oPos.oMember.cProp("ComponentQuantity")
                        End If

                        If oTimeLoop.oMember.bProp("IsTimePerUnit") = True Then
                            cFixedFactor = cQuantity - oPos.oStates.cProp("State4")
                        End If

                        cBackflushBaseTime = cFixedFactor * oTimeLoop.oMember.cProp("BaseTimeValue")
                        ' The scaled base time is also converted into the time's own TimeUnit. The
                        ' row stores both the converted value and the base value.
                        cNewTimeValue = PPSOrderScheduleFunctions.gcConvert2TargetTimeValue(oClientInfo, cBackflushBaseTime, oTimeLoop.oMember.sProp("TimeUnit"))

                        lTempPPSConfirmTimeID = glAddNewTimeEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID"), oTimeLoop.oMember.lProp("PPSOrderPosTimeID"), oTimeLoop.oMember.lProp("ResourceID"), oTimeLoop.oMember.lProp("TimeTypeID"), cNewTimeValue, oTimeLoop.oMember.sProp("TimeUnit"), cBackflushBaseTime, oTimeLoop.oMember.cProp("WagePerTime"), oTimeLoop.oMember.sProp("WageTimeUnit"), oTimeLoop.oMember.lProp("CostTypeID"), cFixedFactor)

                        If lTempPPSConfirmTimeID = 0 Then Return False

                    Next

                    ' Descent uses cQuantity, not the remaining part, divided by this position's
                    ' BaseComponentQuantity, as in the stock pass.
                    cBackflushQuantity = cQuantity / oPos.oMember.cProp("BaseComponentQuantity")
                Else
                    cBackflushQuantity = 0
                End If

            Else
                cBackflushQuantity = cQuantity
            End If

            If cBackflushQuantity <> 0 Then
                For Each oPosLoop In oPositions
                    If mbCreateTimeEntries(oClientInfo, lPPSOrderID, oPosLoop, oPosLoop.oPositions, cBackflushQuantity * oPosLoop.oMember.cProp("BaseComponentQuantity")) = False Then Return False
                Next
            End If

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Zeiteinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recursive merge of pre-confirmed times into the scratch time rows. For each position it
    ''' first releases earlier marks and then, if the position is visible, sums the unmarked
    ''' pre-confirmed times and writes them into the matching scratch rows.
    ''' </summary>
    Private Shared Function mbGetPreConfirmedTimes(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal oPos As PPSOrderPos, ByVal oPositions As PPSOrderPositions) As Boolean
        Try
            Dim lTempPPSConfirmTimeID As Integer
            Dim oPosLoop As PPSOrderPos
            Dim oRS As Recordset
            Dim cSumBaseTimeValue As Decimal
            Dim cNewTimeValue As Decimal

            If oPos Is Nothing = False Then
                ' Marks set by an earlier run go back to 0 first, so repeated calls re-sum
                ' everything instead of skipping rows they already counted. This happens before
                ' the bShowConfirm check, so hidden positions also lose their marks.
                DataMethods2.glDBUpdate(oClientInfo, "tdPPSPreConfirmTimes", "ConfirmedMode=0", "PPSOrderID=" & lPPSOrderID & " and PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID") & " and ConfirmedMode=-1")

                ' A hidden position returns here, so its children are not visited.
                If oPos.bShowConfirm(oClientInfo) = False Then Return True

                ' Groups the unmarked pre-confirmed times by position time, resource and time
                ' type, summing their base time. The unit comes from the joined position time, or
                ' 's' when there is none.
                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "tdPPSPreConfirmTimes.PPSOrderPosTimeID,tdPPSPreConfirmTimes.ResourceID,tdPPSPreConfirmTimes.TimeTypeID,sum(tdPPSPreConfirmTimes.BaseTimeValue) as sumBaseTimeValue,isnull(min(tdPPSOrderPosTimes.TimeUnit),'s') as TimeUnit", "tdPPSPreConfirmTimes left join tdPPSOrderPosTimes on tdPPSPreConfirmTimes.PPSOrderPosTimeID = tdPPSOrderPosTimes.PPSOrderPosTimeID", "tdPPSPreConfirmTimes.PPSOrderID=" & lPPSOrderID & " and tdPPSPreConfirmTimes.PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID") & " and ConfirmedMode=0", "tdPPSPreConfirmTimes.PPSOrderPosTimeID,tdPPSPreConfirmTimes.ResourceID,tdPPSPreConfirmTimes.TimeTypeID")
                While oRS.EOF = False

                    ' The lookup matches on order, position and position time only, not on
                    ' resource or time type. It yields 0 when no scratch row exists.
                    lTempPPSConfirmTimeID = DataMethods.glGetDBValue(oClientInfo, "TempPPSConfirmTimeID", "tsTempPPSConfirmTimes", "UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID & " and PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID") & " and PPSOrderPosTimeID=" & oRS.Item("PPSOrderPosTimeID").lValue)

                    'als Rückmeldung übernehmen
                    DataMethods2.glDBUpdate(oClientInfo, "tdPPSPreConfirmTimes", "ConfirmedMode=-1", "PPSOrderID=" & lPPSOrderID & " and PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID") & " and PPSOrderPosTimeID=" & oRS.Item("PPSOrderPosTimeID").lValue & " and ResourceID=" & oRS.Item("ResourceID").lValue & " and TimeTypeID=" & oRS.Item("TimeTypeID").lValue & " and ConfirmedMode=0")

                    ' The summed rows have just been marked -1, which ties them to this scratch
                    ' row until gbAbordPreConfirmed or the next run resets them.
                    cSumBaseTimeValue = oRS.Item("sumBaseTimeValue").cValue
                    cNewTimeValue = PPSOrderScheduleFunctions.gcConvert2TargetTimeValue(oClientInfo, cSumBaseTimeValue, oRS.Item("TimeUnit").sValue)

                    ' A new row gets wage 0, wage unit 's', cost type 0 and factor 0. An existing
                    ' row has its time value replaced by the sum, so any backflushed amount in it
                    ' is discarded.
                    If lTempPPSConfirmTimeID = 0 Then
                        lTempPPSConfirmTimeID = glAddNewTimeEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID"), oRS.Item("PPSOrderPosTimeID").lValue, oRS.Item("ResourceID").lValue, oRS.Item("TimeTypeID").lValue, cNewTimeValue, oRS.Item("TimeUnit").sValue, cSumBaseTimeValue, 0, "s", 0, 0)
                        If lTempPPSConfirmTimeID = 0 Then Return False
                    Else
                        DataMethods2.glDBUpdate(oClientInfo, "tsTempPPSConfirmTimes", "TimeValue=" & Str(cNewTimeValue) & ",TimeUnit=" & DataTools.gsStr2Sql(oRS.Item("TimeUnit").sValue) & ",BaseTimeValue=" & Str(cSumBaseTimeValue), "TempPPSConfirmTimeID=" & lTempPPSConfirmTimeID)
                    End If
                    oRS.MoveNext()
                End While
            End If

            ' Children are visited even when oPos is Nothing, which is how the whole-order call
            ' reaches every top-level position.
            For Each oPosLoop In oPositions
                If mbGetPreConfirmedTimes(oClientInfo, lPPSOrderID, oPosLoop, oPosLoop.oPositions) = False Then Return False
            Next

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Übernehmen der Zeiterfassungsdaten ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recursively resets the -1 marks to 0 for every position in the tree, including hidden ones,
    ''' without touching scratch rows.
    ''' </summary>
    Private Shared Function mbAbordPreConfirmedTimes(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal oPos As PPSOrderPos, ByVal oPositions As PPSOrderPositions) As Boolean
        Try
            Dim oPosLoop As PPSOrderPos

            If oPos Is Nothing = False Then
                DataMethods2.glDBUpdate(oClientInfo, "tdPPSPreConfirmTimes", "ConfirmedMode=0", "PPSOrderID=" & lPPSOrderID & " and PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID") & " and ConfirmedMode=-1")
            End If

            For Each oPosLoop In oPositions
                If mbAbordPreConfirmedTimes(oClientInfo, lPPSOrderID, oPosLoop, oPosLoop.oPositions) = False Then Return False
            Next

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Zurücksetzen der Zeiterfassungsdaten ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Change variant of the time walk. Only work process positions that already have a done
    ''' amount get entries. cNewParentQuantity is the parent's new quantity, and the main position's
    ''' component ratio at the top.
    ''' </summary>
    Private Shared Function mbCreateChangeTimeEntries(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal oPos As PPSOrderPos, ByVal oPositions As PPSOrderPositions, ByVal cNewQuantity As Decimal, ByVal cNewParentQuantity As Decimal, ByVal lShowPPSOrderID As Integer) As Boolean
        ' oPos must be set, and the error message added for a missing position carries no
        ' exception text.
        Try
            Dim cBackflushBaseTime As Decimal
            Dim cNewTimeValue As Decimal
            Dim lTempPPSConfirmTimeID As Integer
            Dim oPosLoop As PPSOrderPos
            Dim oTimeLoop As PPSOrderPosTime
            Dim cFixedFactor As Decimal
            Dim cDone As Decimal
            Dim cComponentQuantity As Decimal
            Dim cLoopQuantity As Decimal
            Dim cNewOrderQuantity As Decimal

            If oPos Is Nothing Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Zeiteinträge ist ein unbekannter Fehler aufgeteten:"))
                Return False
            End If

            If oPos.bLoadTimes(oClientInfo) = False Then Return False

            cDone = oPos.oStates.cProp("State4")
            cComponentQuantity = oPos.oMember.cProp("BaseComponentQuantity")
            ' Same proportion as in the stock change pass. Example: cNewQuantity 12,
            ' BaseComponentQuantity 10 and State4 5 give 6, so the loop quantity is 1.
            cNewOrderQuantity = cNewQuantity / cComponentQuantity * cDone

            If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
                cLoopQuantity = cNewOrderQuantity - cDone
                If cLoopQuantity < 0 Then cLoopQuantity = 0
                ' Positions with State4 0 get no time rows. Other work process positions get one
                ' row per time, even when the loop quantity is 0.
                If cDone <> 0 Then
                    For Each oTimeLoop In oPos.oTimes

                        ' A time fixed for the whole order contributes 0 in a change.
                        If oTimeLoop.oMember.bProp("IsFixedAll") = True Then
                            cFixedFactor = 0
                        End If

                        ' Example: a child reached with cNewParentQuantity 6,
                        ' BaseComponentQuantity 4 and ComponentQuantity 2 gets factor 6 - 2 = 4,
                        ' and BaseTimeValue 30 then gives 120. At the top, cNewParentQuantity is
                        ' the main position's ratio.
                        If oTimeLoop.oMember.bProp("IsFixedPerProcess") = True Then
                            cFixedFactor = cNewParentQuantity - (cComponentQuantity / oPos.oMember.cProp("ComponentQuantity"))
                        End If

                        If oTimeLoop.oMember.bProp("IsTimePerUnit") = True Then
                            cFixedFactor = cLoopQuantity
                        End If

                        cBackflushBaseTime = cFixedFactor * oTimeLoop.oMember.cProp("BaseTimeValue")
                        cNewTimeValue = PPSOrderScheduleFunctions.gcConvert2TargetTimeValue(oClientInfo, cBackflushBaseTime, oTimeLoop.oMember.sProp("TimeUnit"))

                        lTempPPSConfirmTimeID = glAddNewTimeEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID"), oTimeLoop.oMember.lProp("PPSOrderPosTimeID"), oTimeLoop.oMember.lProp("ResourceID"), oTimeLoop.oMember.lProp("TimeTypeID"), cNewTimeValue, oTimeLoop.oMember.sProp("TimeUnit"), cBackflushBaseTime, oTimeLoop.oMember.cProp("WagePerTime"), oTimeLoop.oMember.sProp("WageTimeUnit"), oTimeLoop.oMember.lProp("CostTypeID"), cFixedFactor)


                        If lTempPPSConfirmTimeID = 0 Then Return False

                    Next

                End If
            End If

            If cNewQuantity <> 0 Then
                For Each oPosLoop In oPositions
                    cLoopQuantity = cNewQuantity * oPosLoop.oMember.cProp("ComponentQuantity")
                    ' The child receives this level's cNewQuantity times its ComponentQuantity as
                    ' its new quantity, and this level's cNewQuantity as its parent quantity.
                    If mbCreateChangeTimeEntries(oClientInfo, lPPSOrderID, oPosLoop, oPosLoop.oPositions, cLoopQuantity, cNewQuantity, lShowPPSOrderID) = False Then Return False
                Next
            End If

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Zeiteinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks the order, position and cost type ids, then inserts one scratch cost row and returns
    ''' its new id, or 0 after an error.
    ''' </summary>
    Public Shared Function glAddNewCostEntry(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lPPSOrderPosCostID As Integer, ByVal lResourceID As Integer, ByVal lCostTypeID As Integer, ByVal cCostValue As Decimal, ByVal cCostFactor As Decimal) As Integer
        Try
            Dim lTempPPSConfirmCostID As Integer
            Dim sStmt As String

            If lPPSOrderID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Kostenerfassungsposition wurde kein Produktionsauftrag übergeben."))
                Return 0
            End If
            If lPPSOrderPosID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Kostenerfassungsposition wurde keine Auftragsposition übergeben."))
                Return 0
            End If
            If lCostTypeID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Kostenerfassungsposition wurde kein Kostentyp übergeben."))
                Return 0
            End If

            lTempPPSConfirmCostID = RecordID.glGetNextRecordID(oClientInfo, "tsTempPPSConfirmCosts")

            sStmt = "INSERT tsTempPPSConfirmCosts(UserInitials,TempPPSConfirmCostID,PPSOrderID,PPSOrderPosID,PPSOrderPosCostID,ResourceID,CostTypeID,CostValue,CostFactor) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"

            sStmt = Replace(sStmt, "$1$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            sStmt = Replace(sStmt, "$2$", lTempPPSConfirmCostID)
            sStmt = Replace(sStmt, "$3$", lPPSOrderID)
            sStmt = Replace(sStmt, "$4$", lPPSOrderPosID)
            sStmt = Replace(sStmt, "$5$", lPPSOrderPosCostID)
            sStmt = Replace(sStmt, "$6$", lResourceID)
            sStmt = Replace(sStmt, "$7$", lCostTypeID)
            sStmt = Replace(sStmt, "$8$", Str(cCostValue))
            sStmt = Replace(sStmt, "$9$", Str(cCostFactor))

            DataMethods2.glDBExecute(oClientInfo, sStmt)

            Return lTempPPSConfirmCostID

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Kostenerfassungsposition ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Deletes one scratch cost row of the current user by id.
    ''' </summary>
    Public Shared Function gbDeleteCostEntry(ByVal oClientInfo As ClientInfo, ByVal lTempPPSConfirmCostID As Integer) As Boolean
        Try
            DataMethods2.glDBDelete(oClientInfo, "tsTempPPSConfirmCosts", "UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and TempPPSConfirmCostID=" & lTempPPSConfirmCostID)

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Löschen eines alten Kosteneintrags ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all of the current user's scratch cost rows for one order.
    ''' </summary>
    Private Shared Function mbDeleteCostEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        Try
            DataMethods2.glDBDelete(oclientinfo, "tsTempPPSConfirmCosts", "UserInitials=" & DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID)

            Return True

        Catch ex As System.Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der alten Kosteneinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recursive cost pass, mirroring the time pass. Each cost of a visible position gets a row
    ''' only when cQuantity exceeds State4. Otherwise the subtree receives 0 and gets no cost rows.
    ''' </summary>
    Private Shared Function mbCreateCostEntries(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal oPos As PPSOrderPos, ByVal oPositions As PPSOrderPositions, ByVal cQuantity As Decimal) As Boolean
        Try
            Dim cBackflushQuantity As Decimal
            Dim cCostValue As Decimal
            Dim lTempPPSConfirmCostID As Integer
            Dim oPosLoop As PPSOrderPos
            Dim oCostLoop As PPSOrderPosCost
            Dim cFixedFactor As Decimal

            If oPos Is Nothing = False Then
                If oPos.bShowConfirm(oClientInfo) = False Then Return True

                If oPos.bLoadCosts(oClientInfo) = False Then Return False

                If cQuantity - oPos.oStates.cProp("State4") > 0 Then

                    For Each oCostLoop In oPos.oCosts
                        ' A cost fixed for the whole order counts once. Its factor is 0 if
                        ' tdPPSJournalCosts already holds an entry for this position and position
                        ' cost, and 1 otherwise, including when no PPSOrderPosCostID is set.
                        If oCostLoop.oMember.bProp("IsFixedAll") = True Then
                            If oCostLoop.oMember.lProp("PPSOrderPosCostID") <> 0 Then
                                If DataMethods.glGetDBValue(oClientInfo, "PPSJournalCostPosID", "tdPPSJournalCosts", "PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID") & " and PPSOrderPosCostID=" & oCostLoop.oMember.lProp("PPSOrderPosCostID")) > 0 Then
                                    cFixedFactor = 0
                                Else
                                    cFixedFactor = 1
                                End If
                            Else
                                cFixedFactor = 1
                            End If
                        End If

                        ' The checks run in sequence, so a later flag overrides an earlier one.
                        ' Example: cQuantity 10, State4 4, ComponentQuantity 2 and CostValue 50
                        ' give 150 per process (factor 3) or 300 per unit (factor 6).
                        If oCostLoop.oMember.bProp("IsFixedPerProcess") = True Then
                            cFixedFactor = (cQuantity - oPos.oStates.cProp("State4")) / oPos.oMember.cProp("ComponentQuantity")
                        End If

                        If oCostLoop.oMember.bProp("IsCostPerUnit") = True Then
                            cFixedFactor = cQuantity - oPos.oStates.cProp("State4")
                        End If

                        cCostValue = cFixedFactor * oCostLoop.oMember.cProp("CostValue")

                        ' The factor is stored next to the scaled cost value, so the row keeps
                        ' both the amount and the multiplier that produced it.
                        lTempPPSConfirmCostID = glAddNewCostEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID"), oCostLoop.oMember.lProp("PPSOrderPosCostID"), oCostLoop.oMember.lProp("ResourceID"), oCostLoop.oMember.lProp("CostTypeID"), cCostValue, cFixedFactor)

                        If lTempPPSConfirmCostID = 0 Then Return False

                    Next

                    ' The children receive cQuantity divided by this position's
                    ' BaseComponentQuantity, times their own BaseComponentQuantity, as in the time
                    ' pass.
                    cBackflushQuantity = cQuantity / oPos.oMember.cProp("BaseComponentQuantity")
                Else
                    cBackflushQuantity = 0
                End If

            Else
                cBackflushQuantity = cQuantity
            End If

            If cBackflushQuantity <> 0 Then
                For Each oPosLoop In oPositions
                    If mbCreateCostEntries(oClientInfo, lPPSOrderID, oPosLoop, oPosLoop.oPositions, cBackflushQuantity * oPosLoop.oMember.cProp("BaseComponentQuantity")) = False Then Return False
                Next
            End If

            Return True

        Catch ex As System.Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Kosteneinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

End Class
