' Keeps production planning records (PPS orders and proposals) in step with sales orders. OnBefore
' marks a newly saved order through a session cache flag. It also deletes a position's linked
' orders and proposals before a sales order or position is deleted, and cancels the delete when
' one of them has already been processed. OnAfter reads that flag once to copy PPS orders for
' positions taken over from an offer. It then walks the type-8 positions and, based on the
' PPSOrderSalesCreateDirect setting, creates a proposal or an order, or updates an existing
' order's end date, project, quantity and start state. The two helper functions return an empty
' string when they succeed and a message text otherwise.
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.Sys.Constants
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Public Class EventPPSOrderSales
    Implements ISysEvents2

#Region "Überschriebene Ereignisprozeduren"

    ''' <summary>
    ''' A failed create or update call puts the error text into sMsg and leaves the whole event, so
    ''' later positions are not processed. bError is set only when no component is found.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter
        Dim bIsOffer As Boolean = False
        Dim dQuantity, dPPSOrderState1 As Decimal
        Dim lComponentID As Integer
        Dim lPPSOrderID, lPPSProposalID As Integer
        Dim lProductID As Integer
        Dim lStateOutput As Integer
        Dim lVariantID As Integer
        Dim lWaitDaysScheduling As Integer
        Dim llTask As Integer
        Dim oSalesOrder As SalesOrder
        Dim oSalesOrderPos As SalesOrderPos
        Dim oSalesOrderPosVar As SalesOrderPosVar
        Dim oPPSOrder As PPSOrder
        Dim oPPSProposal As PPSProposal
        Dim oRst As Recordset
        Dim sUnit, sProductionUnit As String
        Dim lPPSOrderSalesCreateDirect As Integer
        Dim oParams As DynamicObject
        Dim oProposalParams As DynamicObject
        Dim oOrderParams As DynamicObject
        Dim bChangeDeliveryDate As Boolean
        Dim bChangeProjectID As Boolean
        Dim bChangeQuantity As Boolean
        Dim dtNextEnddate As Date

        Try
            'Verfeinerung 04.03.19
            If Not PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo) Then Exit Sub

            ' oParam must be a SalesOrder; any other object fails here and ends up in the Catch
            ' block, where it is only logged.
            oSalesOrder = oParam
            ' A missing order type row gives 0 and False, so the check that follows exits.
            lStateOutput = glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" & oSalesOrder.oMember.lProp("OrderType"), 0, wfEnumDataSources.wfglStammdaten)
            bIsOffer = gbGetDBValue(oClientInfo, "IsOffer", "tdSalesOrderTypes", "OrderType=" & oSalesOrder.oMember.lProp("OrderType"), False, wfEnumDataSources.wfglStammdaten)

            ' Only offers, or order types whose StateOutput is 1, go any further.
            If Not (bIsOffer Or lStateOutput = 1) Then Exit Sub

            ' Einmaliges Löschen des Cache um erzeugte FD gelöschte zu berücksichtigen
            If oClientInfo.oSessionCache.glGetValue("PPS", "SalesEvent", "PPSCheckForCreatePPSOrderFromOffer", 0) = -1 Then
                oClientInfo.oSessionCache.gbClearValue("PPS", "SalesEvent", "PPSCheckForCreatePPSOrderFromOffer")
                oSalesOrder.oMember.Prop("PPSCheckForCreatePPSOrderFromOffer") = 0
                If Not lStateOutput = 1 Then
                    Exit Sub
                End If

                For Each oSalesOrderPos In oSalesOrder.Positions
                    lPPSOrderID = 0
                    lPPSProposalID = 0

                    If oSalesOrderPos.oMember.lProp("ProductionOrderID") = 0 Then
                        ' The position must already carry PPSOrderCreated = -1. Its PPS order is
                        ' looked up under ReferencePosID, not the position's own ID, and only the
                        ' first record found is used.
                        If oSalesOrderPos.oMember.lProp("ProductType") = 8 And oSalesOrderPos.oMember.lProp("PPSOrderCreated") = -1 Then
                            oRst = grsGetDBRecordset(oClientInfo, "PPSOrderID", "tdPPSOrders", "SalesOrderPosID=" & oSalesOrderPos.oMember.lProp("ReferencePosID"), "", "", wfEnumDataSources.wfglStammdaten)

                            If Not oRst.EOF Then
                                dQuantity = oSalesOrderPos.oMember.cProp("BaseQuantity")
                                sUnit = oSalesOrderPos.oMember.sProp("BaseUnit")

                                oParams = New DynamicObject()

                                lWaitDaysScheduling = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "WaitDaysScheduling")
                                oParams.Prop("SalesOrderPosID") = oSalesOrderPos.oMember.lProp("OrderPosID")
                                ' Example: a delivery date D with WaitDaysScheduling 3 gives
                                ' NextEnddate D minus 3 days. With no delivery date, an empty
                                ' string is passed instead.
                                If oSalesOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then
                                    oParams.Prop("NextEnddate") = ""
                                Else
                                    oParams.Prop("NextEnddate") = oSalesOrderPos.oMember.dtProp("DeliveryDate").AddDays(-1 * lWaitDaysScheduling)
                                End If

                                oParams.Prop("ProjectID") = oSalesOrder.oMember.lProp("ProjectID")

                                ' Copies the referenced PPS order using this position's base
                                ' quantity and unit. SalesOrderPosID in oParams links the copy to
                                ' the new position.
                                lPPSOrderID = PPSOrderFunctions.glCreatePPSOrderFromPPSOrder(oClientInfo, oRst("PPSOrderID").lValue, dQuantity, sUnit, 0, oParams, True)

                                ' A result of 0 means failure. Orders already created for earlier
                                ' positions stay in place.
                                If lPPSOrderID = 0 Then
                                    sMsg = oClientInfo.oErrors.sErrText
                                    Exit Sub
                                End If

                                ' The flag is written both to the database and to the in-memory
                                ' position, so the two agree for the rest of this call.
                                glDBUpdate(oClientInfo, "tdSalesOrderPos", "PPSOrderCreated=-1", "OrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"))
                                oSalesOrderPos.oMember.Prop("PPSOrderCreated") = -1

                            End If

                        End If

                    End If

                Next

            End If


            ' When sParams is "0", everything below is skipped, but the cache block above has
            ' already run.
            If sParams = "0" Then Exit Sub

            ' For offers this loop only marks positions that already have a PPS order under their
            ' own ID; no order is created here.
            If bIsOffer Then
                For Each oSalesOrderPos In oSalesOrder.Positions
                    If oSalesOrderPos.oMember.lProp("ProductionOrderID") = 0 Then
                        If oSalesOrderPos.oMember.lProp("ProductType") = 8 Then
                            lPPSOrderID = glGetDBValue(oClientInfo, "PPSOrderID", "tdPPSOrders", "SalesOrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"), 0, wfEnumDataSources.wfglStammdaten)
                            If Not lPPSOrderID = 0 Then
                                glDBUpdate(oClientInfo, "tdSalesOrderPos", "PPSOrderCreated=-1", "OrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"))
                                oSalesOrderPos.oMember.Prop("PPSOrderCreated") = -1

                            End If
                        End If
                    End If
                Next
            End If

            ' The setting is read once. Values handled below: 1 creates a proposal; -1 creates or
            ' updates an order; -2 does the same and also sets order state 2. Later steps can
            ' change it to -1 inside the loop, and it is not reset, so the change carries over to
            ' the following positions.
            lPPSOrderSalesCreateDirect = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "PPSOrderSalesCreateDirect")
            For Each oSalesOrderPos In oSalesOrder.Positions
                lPPSOrderID = 0
                lPPSProposalID = 0
                dPPSOrderState1 = 0
                If oSalesOrderPos.oMember.lProp("ProductionOrderID") = 0 And oSalesOrderPos.oMember.lProp("ProductType") = 8 Then

                    oRst = grsGetDBRecordset(oClientInfo, "PPSOrderID", "tdPPSOrders", "SalesOrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"), "", "", wfEnumDataSources.wfglStammdaten)
                    ' Loads every PPS order linked to the position and keeps the ID of the first
                    ' one. A load failure only sets sMsg, and the loop goes on.
                    Do While Not oRst.EOF
                        oPPSOrder = New PPSOrder()
                        If Not oPPSOrder.bLoad(oClientInfo, oRst.Fields("PPSOrderID").lValue, True, True) Then sMsg = oClientInfo.oErrors.sErrText

                        If lPPSOrderID = 0 Then lPPSOrderID = oRst.Fields("PPSOrderID").lValue
                        dPPSOrderState1 += oPPSOrder.oStates.cProp("State1")
                        oRst.MoveNext()
                    Loop

                    ' The first linked proposal ID is kept in the same way.
                    oRst = grsGetDBRecordset(oClientInfo, "PPSProposalID", "tdPPSProposals", "SalesOrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"), "", "", wfEnumDataSources.wfglStammdaten)
                    Do While Not oRst.EOF
                        oPPSProposal = New PPSProposal()
                        If Not oPPSProposal.bLoad(oClientInfo, oRst.Fields("PPSProposalID").lValue) Then sMsg = oClientInfo.oErrors.sErrText
                        If lPPSProposalID = 0 Then lPPSProposalID = oRst.Fields("PPSProposalID").lValue
                        oRst.MoveNext()
                    Loop

                    'Schutz um bereits erzeugte FD/FA nicht nochmal anzulegen wenn diese gelöscht wurden
                    If lPPSOrderSalesCreateDirect = 1 And Not lPPSOrderID = 0 And lPPSProposalID = 0 Then
                        lPPSOrderSalesCreateDirect = -1
                    End If

                    ' When both exist, clearing the order ID skips the order sync below. In mode
                    ' -1 or -2 the order creation branch then runs for this position.
                    If Not lPPSOrderID = 0 And Not lPPSProposalID = 0 Then
                        lPPSOrderID = 0
                    End If

                    ' A proposal is created only for non-offers that have none yet. It uses the
                    ' sales Quantity and Unit, not the base values.
                    If lPPSOrderSalesCreateDirect = 1 And lPPSProposalID = 0 And bIsOffer = False Then
                        oProposalParams = New DynamicObject()
                        dQuantity = oSalesOrderPos.oMember.cProp("Quantity")
                        sProductionUnit = oSalesOrderPos.oMember.sProp("Unit")
                        lProductID = oSalesOrderPos.oMember.lProp("ProductID")
                        ' Only the first variant's ID is used; with no variants, 0 is used.
                        If Not oSalesOrderPos.Variants Is Nothing Then
                            If oSalesOrderPos.Variants.Count > 0 Then
                                oSalesOrderPosVar = oSalesOrderPos.Variants.Item(0)
                                lVariantID = oSalesOrderPosVar.oMember.lProp("VariantID")
                            Else
                                lVariantID = 0
                            End If
                        Else
                            lVariantID = 0
                        End If

                        oProposalParams.Prop("SalesOrderPosID") = oSalesOrderPos.oMember.lProp("OrderPosID")
                        lPPSProposalID = PPSProposalFunctions.glCreatePPSProposal(oClientInfo, lProductID, lVariantID, dQuantity, sProductionUnit, oProposalParams)

                        ' A proposal ID of 0 means creation failed, and the event stops for all
                        ' remaining positions.
                        If lPPSProposalID = 0 Then
                            ' Meldung ausgeben
                            sMsg = oClientInfo.oErrors.sErrText
                            Exit Sub
                        End If

                        glDBUpdate(oClientInfo, "tdSalesOrderPos", "PPSProposalCreated=-1", "OrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"))
                        oSalesOrderPos.oMember.Prop("PPSProposalCreated") = -1

                    End If


                    ' An offer that reaches this branch ends the whole event, not just this
                    ' position.
                    If (lPPSOrderSalesCreateDirect = -1 Or lPPSOrderSalesCreateDirect = -2) And lPPSOrderID = 0 Then
                        If bIsOffer Then Exit Sub

                        dQuantity = oSalesOrderPos.oMember.cProp("BaseQuantity")
                        sUnit = oSalesOrderPos.oMember.sProp("BaseUnit")

                        If Not oSalesOrderPos.Variants Is Nothing Then
                            If oSalesOrderPos.Variants.Count > 0 Then
                                oSalesOrderPosVar = oSalesOrderPos.Variants.Item(0)
                                lVariantID = oSalesOrderPosVar.oMember.lProp("VariantID")
                            Else
                                lVariantID = 0
                            End If
                        Else
                            lVariantID = 0
                        End If

                        ' A component ID of 0 or less leads to the error branch, which reports
                        ' that the bill of materials has no released version.
                        lComponentID = PPSOrderFunctions.glGetComponentID(oClientInfo, oSalesOrderPos.oMember.lProp("ProductID"), lVariantID, 0)

                        If lComponentID > 0 Then
                            oOrderParams = New DynamicObject()
                            lWaitDaysScheduling = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "WaitDaysScheduling")

                            oOrderParams.Prop("SalesOrderPosID") = oSalesOrderPos.oMember.lProp("OrderPosID")
                            ' PlanningType 1 is set only when a delivery date exists to schedule
                            ' against.
                            If oSalesOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then
                                oOrderParams.Prop("NextEnddate") = ""
                            Else
                                oOrderParams.Prop("NextEnddate") = oSalesOrderPos.oMember.dtProp("DeliveryDate").AddDays(-1 * lWaitDaysScheduling)
                                oOrderParams.Prop("PlanningType") = 1
                            End If

                            oOrderParams.Prop("ProjectID") = oSalesOrder.oMember.lProp("ProjectID")

                            ' bIsOffer is always False here, because offers have already exited
                            ' above.
                            lPPSOrderID = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, dQuantity, sUnit, 0, bIsOffer, oOrderParams)

                            If lPPSOrderID = 0 Then
                                sMsg = oClientInfo.oErrors.sErrText
                                Exit Sub
                            End If

                            'Autosplitting deaktiviert & instantproduction für diesen Auftrag aktiviert
                            If lPPSOrderSalesCreateDirect = -2 Then
                                PPSOrderFunctions.gbSetPPSProperty(oClientInfo, "AutoScheduling", "-1")
                                If Not PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, dQuantity, True) Then
                                    sMsg = oClientInfo.oErrors.sErrText
                                    Exit Sub
                                End If
                            End If

                            glDBUpdate(oClientInfo, "tdSalesOrderPos", "PPSOrderCreated=-1", "OrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"))
                            oSalesOrderPos.oMember.Prop("PPSOrderCreated") = -1

                        Else
                            ' bError is set together with the message. When the product row is
                            ' missing, the $1$ and $2$ placeholders stay in the text.
                            bError = True
                            sMsg = gsTranslate(oClientInfo, "Für die Stückliste $1$: $2$ gibt es keine freigegebene Version.")
                            oRst = grsGetDBRecordset(oClientInfo, "ProductNumber, Matchcode", "tdProducts", "ProductID=" & oSalesOrderPos.oMember.lProp("ProductID"), "", "", wfEnumDataSources.wfglStammdaten)
                            If Not oRst.EOF Then
                                sMsg = StringFunctions.Replace(sMsg, "$1$", oRst("ProductNumber").sValue, True)
                                sMsg = StringFunctions.Replace(sMsg, "$2$", oRst("Matchcode").sValue, True)
                            End If
                            Exit Sub
                        End If
                    Else
                        ' An existing proposal in mode 1 is brought up to date with the position's
                        ' BaseQuantity and the sales order's ProjectID.
                        If Not lPPSProposalID = 0 Then
                            If Not bIsOffer Then
                                If lPPSOrderSalesCreateDirect = 1 Then
                                    dQuantity = oSalesOrderPos.oMember.cProp("BaseQuantity")

                                    If Not PPSProposalFunctions.gbChangePPSProposalQuantity(oClientInfo, lPPSProposalID, dQuantity) Then
                                        sMsg = oClientInfo.oErrors.sErrText
                                        Exit Sub
                                    End If

                                    If Not PPSProposalFunctions.gbChangePPSProposalProjectID(oClientInfo, lPPSProposalID, oSalesOrder.oMember.lProp("ProjectID")) Then
                                        sMsg = oClientInfo.oErrors.sErrText
                                        Exit Sub
                                    End If

                                End If
                            End If

                        End If

                        ' Syncs an existing order with the position and the sales order. Each
                        ' change flag starts False for this position.
                        If Not lPPSOrderID = 0 Then
                            'check for DeliveryDate changed
                            bChangeDeliveryDate = False
                            bChangeProjectID = False
                            bChangeQuantity = False

                            oPPSOrder = New PPSOrder()
                            If Not oPPSOrder.bLoad(oClientInfo, lPPSOrderID, True, True) Then
                                sMsg = oClientInfo.oErrors.sErrText
                                Exit Sub
                            End If

                            dQuantity = oSalesOrderPos.oMember.cProp("BaseQuantity")

                            sUnit = oSalesOrderPos.oMember.sProp("BaseUnit")

                            lWaitDaysScheduling = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "WaitDaysScheduling")

                            ' Example: delivery D and WaitDaysScheduling 2 with NextEnddate D
                            ' minus 2 means no change. An empty NextEnddate counts as changed only
                            ' when the position has a delivery date.
                            dtNextEnddate = oPPSOrder.oMember.dtProp("NextEnddate")
                            If dtNextEnddate = Nothing Then
                                If oSalesOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then
                                    bChangeDeliveryDate = False
                                Else
                                    bChangeDeliveryDate = True
                                End If
                            Else
                                If dtNextEnddate = oSalesOrderPos.oMember.dtProp("DeliveryDate").AddDays(-1 * lWaitDaysScheduling) Then
                                    bChangeDeliveryDate = False
                                Else
                                    bChangeDeliveryDate = True
                                End If
                            End If
                            'Termin wurde verändert. OPPlanning alten Termin in Activity übernehmen, neuen Termin übernehmen und OPPlanning eintragen. State_1 Datum neuen Termin übernehmen
                            If bChangeDeliveryDate Then
                                If oSalesOrderPos.oMember.dtProp("DeliveryDate") = Nothing Then
                                    ' An empty string clears the order's end date when the
                                    ' position no longer has a delivery date.
                                    oPPSOrder.oMember.Prop("NextEnddate") = ""
                                Else
                                    oPPSOrder.oMember.Prop("NextEnddate") = oSalesOrderPos.oMember.dtProp("DeliveryDate").AddDays(-1 * lWaitDaysScheduling)
                                    ' PlanningType bei Änderung des Termins einfach aus dem Verkauf auf Plantyp 1 setzen; Sollte automatisches Planen nicht gewollt sein dann muss der Benutzer aus dem Fertigungsauftrag das flag auf Fix setzen
                                    oPPSOrder.oMember.Prop("PlanningType") = 1
                                End If
                            End If

                            'Projekt wurde verändert. Projekt aktualisieren
                            If Not (oPPSOrder.oMember.lProp("ProjectID") = oSalesOrder.oMember.lProp("ProjectID")) Then
                                bChangeProjectID = True
                            End If

                            If bChangeProjectID Then
                                oPPSOrder.oMember.Prop("ProjectID") = oSalesOrder.oMember.lProp("ProjectID")
                            End If

                            ' The order is saved only when the date or the project changed.
                            If bChangeDeliveryDate Or bChangeProjectID Then
                                If Not oPPSOrder.bSave(oClientInfo) Then
                                    sMsg = oClientInfo.oErrors.sErrText
                                    Exit Sub
                                End If
                            End If

                            'Wenn Snapshot noch erzeugt werden soll State1 auf 0 setzen
                            If Not bIsOffer And lPPSProposalID = 0 Then
                                ' With no proposal and State1 still 0, the setting is forced
                                ' to -1 so the order's quantity and start state are written
                                ' below.
                                If oPPSOrder.oStates.cProp("State1") = 0 Then
                                    lPPSOrderSalesCreateDirect = -1
                                End If
                            End If

                            ' Mode -1 uses task 1 and mode -2 uses task 2. The third argument is
                            ' True only when the quantity shrinks. Example: order 10 and position
                            ' 8 gives True; order 10 and position 12 gives False. The start state
                            ' is then set for the same quantity.
                            If Not bIsOffer Then
                                If lPPSOrderSalesCreateDirect = -1 Or lPPSOrderSalesCreateDirect = -2 Then
                                    If lPPSOrderSalesCreateDirect = -1 Then
                                        llTask = 1
                                    End If

                                    If lPPSOrderSalesCreateDirect = -2 Then
                                        llTask = 2
                                    End If

                                    If Not PPSOrderFunctions.gbChangePPSOrderQuantity(oClientInfo, lPPSOrderID, dQuantity, (dQuantity < oPPSOrder.oMember.cProp("BaseQuantity"))) Then
                                        sMsg = oClientInfo.oErrors.sErrText
                                        Exit Sub
                                    End If
                                    If Not PPSOrderFunctions.gbChangePPSOrderStartState(oClientInfo, lPPSOrderID, dQuantity, llTask) Then
                                        sMsg = oClientInfo.oErrors.sErrText
                                        Exit Sub
                                    End If
                                End If
                            End If

                        End If

                    End If
                End If
            Next

        Catch ex As Exception

            ' Exceptions are only logged. bError keeps the value it came in with, and sMsg keeps
            ' any text set before the failure.
            oClientInfo.LogSysEvent("Error in wfPPSOrders.EventPPSOrderSales.OnAfter:" & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Runs before the event, for whole sales orders and for single positions. bCancel = True stops
    ''' the delete, and sMsg carries the reason.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore
        Dim oParams As DynamicObject
        Dim oSalesOrder As SalesOrder
        Dim oSalesOrderPos As SalesOrderPos

        'Verfeinerung 04.03.19
        If Not PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo) Then Exit Sub

        Select Case sPublisher
            Case "SalesOrder"
                oSalesOrder = oParam

                If sEventName = "Save" Then
                    ' Einmaliges Löschen des Cache um erzeugte FD gelöschte zu berücksichtigen
                    If oSalesOrder.oMember.lProp("OrderID") = 0 Then
                        oClientInfo.oSessionCache.gbSetValue("PPS", "SalesEvent", "PPSCheckForCreatePPSOrderFromOffer", -1)
                    End If
                End If

                If sEventName = "Delete" Then
                    ' When sParams is "0", the checks are skipped. Each position is checked for
                    ' PPS orders first and then for proposals. The first message cancels the
                    ' delete, but links already deleted for earlier positions stay deleted.
                    If sParams = "0" Then Exit Sub
                    For Each oSalesOrderPos In oSalesOrder.Positions
                        sMsg = sCheckDeletePO(oClientInfo, oSalesOrderPos)
                        If Not sMsg = "" Then
                            bCancel = True
                            Exit Sub
                        Else
                            bCancel = False
                        End If

                        sMsg = sCheckDeleteProposal(oClientInfo, oSalesOrderPos)
                        If Not sMsg = "" Then
                            bCancel = True
                            Exit Sub
                        Else
                            bCancel = False
                        End If
                    Next
                End If

            Case "SalesOrderPos"
                ' A position delete passes a DynamicObject that holds the position under the name
                ' "SalesOrderPos".
                oParams = CType(oParam, DynamicObject)
                If sEventName = "Delete" Then
                    If sParams = "0" Then Exit Sub
                    oSalesOrderPos = oParams.vntProp("SalesOrderPos")
                    sMsg = sCheckDeletePO(oClientInfo, oSalesOrderPos)
                    If Not sMsg = "" Then
                        bCancel = True
                        Exit Sub
                    Else
                        bCancel = False
                    End If

                    sMsg = sCheckDeleteProposal(oClientInfo, oSalesOrderPos)
                    If Not sMsg = "" Then
                        bCancel = True
                        Exit Sub
                    Else
                        bCancel = False
                    End If
                End If
        End Select
    End Sub

    Public Sub OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo
    End Sub

    ''' <summary>
    ''' Orders are deleted one by one as they are visited. The first order with a nonzero State2
    ''' returns the message, and any orders deleted before it stay deleted. A load or delete failure
    ''' returns the error text, and an empty string means every linked order was removed.
    ''' </summary>
    Private Function sCheckDeletePO(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal oSalesOrderPos As SalesOrderPos) As String
        Dim oPPSOrder As PPSOrder
        Dim oRst As Recordset

        oRst = grsGetDBRecordset(oClientInfo, "PPSOrderID", "tdPPSOrders", "SalesOrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"), "", "", wfEnumDataSources.wfglStammdaten)
        If Not oRst.EOF Then
            Do While Not oRst.EOF
                oPPSOrder = New PPSOrder()
                If Not oPPSOrder.bLoad(oClientInfo, oRst.Fields("PPSOrderID").lValue, True, True) Then Return oClientInfo.oErrors.sErrText
                'Hier neuen Stornostate abfragen
                If Not (oPPSOrder.oStates.cProp("State2") = 0) Then
                    Return gsTranslate(oClientInfo, "Die Verkaufsbelegposition kann nicht gelöscht werden, da sie mit einem bereits weiterverarbeiteten Produktionsauftrag verknüpft ist")
                Else
                    If Not PPSOrderFunctions.gbDeletePPSOrder(oClientInfo, oRst.Fields("PPSOrderID").lValue, True) Then Return oClientInfo.oErrors.sErrText
                End If
                oRst.MoveNext()
            Loop
        Else
            Return ""
        End If

        Return ""

    End Function

    ''' <summary>
    ''' A nonzero QuantityPPSOrder is checked before QuantityPurchaseOrder, so its message wins when
    ''' both are set. Proposals visited before a blocked one have already been deleted, and an empty
    ''' string means all were removed.
    ''' </summary>
    Private Function sCheckDeleteProposal(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal oSalesOrderPos As SalesOrderPos) As String
        Dim oPPSProposal As PPSProposal
        Dim oRst As Recordset

        oRst = grsGetDBRecordset(oClientInfo, "PPSProposalID", "tdPPSProposals", "SalesOrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"), "", "", wfEnumDataSources.wfglStammdaten)
        If Not oRst.EOF Then
            Do While Not oRst.EOF
                oPPSProposal = New PPSProposal()
                If Not oPPSProposal.bLoad(oClientInfo, oRst.Fields("PPSProposalID").lValue) Then Return oClientInfo.oErrors.sErrText
                If Not (oPPSProposal.oMember.cProp("QuantityPPSOrder") = 0) Then
                    Return gsTranslate(oClientInfo, "Die Verkaufsbelegposition kann nicht gelöscht werden, da zu dem zugeordneten Fertigungsdispoeintrag schon Produktionsaufträge erzeugt wurden.")
                ElseIf Not (oPPSProposal.oMember.cProp("QuantityPurchaseOrder") = 0) Then
                    Return gsTranslate(oClientInfo, "Die Verkaufsbelegposition kann nicht gelöscht werden, da zu dem zugeordneten Fertigungsdispoeintrag schon Bestellungen erzeugt wurden.")
                Else
                    If Not PPSProposalFunctions.gbDeletePPSProposal(oClientInfo, oRst.Fields("PPSProposalID").lValue) Then Return oClientInfo.oErrors.sErrText
                End If
                oRst.MoveNext()
            Loop
        Else
            Return ""
        End If

        Return ""

    End Function

#End Region

End Class
