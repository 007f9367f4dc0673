' Books production order progress as quantities in five state fields, State1 to State5, and keeps
' the order's state row, a per-session journal and the order's positions in step. The
' gbSetOrderState overloads all lead to the seven-argument version. That version reads the flags
' of one state type from tdPPSStateTypes and works out the confirmed quantity. It books that
' quantity onto the positions, then writes each flagged order state through mbSetStateQuantity and
' runs the side effects configured per state in tdPPSStateActions (planning, scheduling, stock,
' external orders) through mbCheckStateAction, mbPreStateAction and mbSetStateAction.
' gbReSetOrderState zeroes states 3, 2 and 1 in that order through mbReSetStateAction, while
' gbClearOrderState, gbUpdateStateAction and gbSetOrderState4 open no transaction and rely on the
' caller's. Each state write through mbSetStateQuantity and each set, pre or reset action raises a
' named after-event, and a failing handler aborts the booking.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main

''' <summary>
''' Has no fields; every member is Shared and uses the passed ClientInfo for the data connection,
''' the error list and the session cache.
''' </summary>
Public Class PPSOrderStateFunctions
    ''' <summary>
    ''' Shorthand for booking by order ID with bReduceState fixed to False.
    ''' </summary>
    Public Shared Function gbSetOrderState(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lStateTypeID As Integer, ByVal cStateQuantityAdd As Decimal, ByVal bIsQuantitySum As Boolean) As Boolean
        Return gbSetOrderState(oclientinfo, lPPSOrderID, lStateTypeID, cStateQuantityAdd, bIsQuantitySum, False)
    End Function

    ''' <summary>
    ''' A zero change returns True before the order is loaded, so it needs no valid order ID;
    ''' otherwise the order is loaded with the flags shown and a load failure returns False.
    ''' </summary>
    Public Shared Function gbSetOrderState(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lStateTypeID As Integer, ByVal cStateQuantityAdd As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bReduceState As Boolean) As Boolean
        Dim oPPSOrder As New PPSOrder
        If cStateQuantityAdd = 0 Then Return True
        If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True, True) Then
            Return False
        Else
            ' bReduceQuantity is passed as False here, so on this path bReduceState only lets a
            ' total that does not exceed the confirmed quantity get past the early exit.
            Return gbSetOrderState(oclientinfo, oPPSOrder, lStateTypeID, cStateQuantityAdd, bIsQuantitySum, False, bReduceState)
        End If
    End Function

    ''' <summary>
    ''' Variant for an already loaded order; neither the quantity nor the state is reduced.
    ''' </summary>
    Public Shared Function gbSetOrderState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean) As Boolean
        Return gbSetOrderState(oclientinfo, oPPSOrder, lStateTypeID, cStateQuantityChange, bIsQuantitySum, False)
    End Function

    ''' <summary>
    ''' Adds bReduceState as False.
    ''' </summary>
    Public Shared Function gbSetOrderState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bReduceQuantity As Boolean) As Boolean
        Return gbSetOrderState(oclientinfo, oPPSOrder, lStateTypeID, cStateQuantityChange, bIsQuantitySum, bReduceQuantity, False)
    End Function


    ''' <summary>
    ''' With bIsQuantitySum True, cStateQuantityChange is a total to reach; otherwise it is an
    ''' increment on the currently confirmed quantity. bReduceQuantity skips the position top-ups
    ''' and makes the final loop walk states 3 down to 1. bReduceState only disables the early exit
    ''' for a total that is already reached.
    ''' </summary>
    Public Shared Function gbSetOrderState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateTypeID As Integer, ByVal cStateQuantityChange As Decimal, ByVal bIsQuantitySum As Boolean, ByVal bReduceQuantity As Boolean, ByVal bReduceState As Boolean) As Boolean
        Dim cOrderState As Decimal
        Dim cStateQuantity As Decimal
        ' bState1Set is raised by any of SetState1, SetState2, SetState3 or SetState5, so it means
        ' a confirm quantity applies; bState4Set stands on its own.
        Dim bState1Set As Boolean
        Dim bState4Set As Boolean
        Dim cStateNr As Integer
        Dim cCurrentStateQuantity As Decimal
        Dim cState As Decimal
        Dim oPPSOrderPos As PPSOrderPos
        Dim rsStateTypes As Recordset
        ' The part of the confirm quantity above the order's BaseQuantity.
        Dim cAdditionalConfirmQuantity As Decimal
        Dim cConfirmQuantity As Decimal
        ' A zero change returns True without opening a transaction.
        If cStateQuantityChange = 0 Then Return True

        ' States are loaded before the transaction starts, so a failure here returns False with
        ' nothing to roll back.
        If Not oPPSOrder.bLoadStates(oclientinfo) Then Return False

        Try
            ' From here on every exit either commits or rolls back this transaction, including the
            ' early exit for a total that is already reached.
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)

            ' The state type row decides which of State1 to State5 this booking touches; each
            ' SetStateN column is read as a flag, with nonzero meaning set.
            rsStateTypes = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateTypes", "PPSStateTypeID=" & lStateTypeID, "", "", PublicEnums.wfEnumDataSources.wfSQL)

            'Ist State1 auszulösen
            If rsStateTypes.Item("SetState1").lValue <> 0 Then
                'State1 auszulösen -> an Fremdfertigungsaufträge berücksichtigen 
                cConfirmQuantity = oPPSOrder.oStates.cProp("State1")
                bState1Set = True
            End If
            ' Each later flag overwrites cConfirmQuantity, so when several of states 1, 2, 3 and 5
            ' are flagged, the last one checked supplies the current confirmed value.
            If rsStateTypes.Item("SetState2").lValue <> 0 Then
                'State2 auszulösen -> an Fremdfertigungsaufträge berücksichtigen
                cConfirmQuantity = oPPSOrder.oStates.cProp("State2")
                bState1Set = True
            End If

            If rsStateTypes.Item("SetState3").lValue <> 0 Then
                'State3 auszulösen -> an Fremdfertigungsaufträge berücksichtigen
                cConfirmQuantity = oPPSOrder.oStates.cProp("State3")
                bState1Set = True
            End If
            ' State4 gets no confirm quantity here; its trigger comes from cOrderState further
            ' down.
            If rsStateTypes.Item("SetState4").lValue <> 0 Then
                'State4 auszulösen
                bState4Set = True
            End If
            If rsStateTypes.Item("SetState5").lValue <> 0 Then
                cConfirmQuantity = oPPSOrder.oStates.cProp("State5")
                bState1Set = True
            End If

            ' In total mode cOrderState is the gap to what is already confirmed. Example: a total
            ' of 10 with 6 confirmed gives cOrderState 4 and cConfirmQuantity 10.
            If bIsQuantitySum Then
                If bState1Set Then
                    cOrderState = cStateQuantityChange - cConfirmQuantity
                    ' Example: a total of 5 with 6 confirmed gives -1. Unless a reduce flag is
                    ' set, the booking is already covered, so the empty transaction is committed
                    ' and True is returned.
                    If cOrderState <= 0 And Not bReduceQuantity And bReduceState = False Then
                        oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
                        Return True
                    End If
                    ' The confirm target becomes the requested total itself.
                    cConfirmQuantity = cStateQuantityChange
                End If
                ' With State4 flagged in total mode, cOrderState becomes the whole total and
                ' overrides the gap just computed.
                If bState4Set Then
                    cOrderState = cStateQuantityChange
                End If
            Else
                ' In increment mode, 6 confirmed plus a change of 3 gives cOrderState 3 and
                ' cConfirmQuantity 9. If none of states 1, 2, 3 or 5 is flagged, cConfirmQuantity
                ' starts at 0 and simply becomes the change.
                cOrderState = cStateQuantityChange
                cConfirmQuantity = cConfirmQuantity + cStateQuantityChange
            End If


            ' Caps the confirm target at the order's BaseQuantity and takes the excess off
            ' cOrderState as well. Example: BaseQuantity 8, target 9 and cOrderState 3 give an
            ' excess of 1, leaving 8 and 2.
            If oPPSOrder.oMember.cProp("BaseQuantity") < cConfirmQuantity Then
                cAdditionalConfirmQuantity = cConfirmQuantity - oPPSOrder.oMember.cProp("BaseQuantity")
                cOrderState = cOrderState - cAdditionalConfirmQuantity
                cConfirmQuantity = cConfirmQuantity - cAdditionalConfirmQuantity
            End If

            'Erzeugte Menge (Confirm-Menge) auf die Positionen buchen
            If bState1Set Then
                ' The top-up only runs when adding: for each of states 1 to 3 that is flagged, it
                ' compares the quantity the positions already cover with the confirm target.
                If Not bReduceQuantity Then
                    'Positionsstück kann nicht größer sein als die Auftragsmenge
                    'Hier dürfen Sie bei neuerungen zukünftig nicht des cConfirmQuantity heranziehen.
                    For cStateNr = 1 To 3
                        ' Reset per state so that the minimum is searched afresh.
                        cStateQuantity = 0
                        If rsStateTypes.Item("SetState" & cStateNr).lValue <> 0 Then
                            'auf positionsebene die State befüllen 
                            For Each oPPSOrderPos In oPPSOrder.oPositions
                                ' A position's coverage in order units is its state quantity
                                ' divided by its BaseComponentQuantity. The smallest nonzero
                                ' coverage wins and zeros are skipped. Example: 20 at 4 per unit
                                ' gives 5 and 9 at 3 gives 3, so the result is 3; if every
                                ' position is 0, the result stays 0.
                                cState = oPPSOrderPos.oStates.cProp("State" & cStateNr) / oPPSOrderPos.oMember.cProp("BaseComponentQuantity")
                                If cState <> 0 Then
                                    If cStateQuantity > cState Or cStateQuantity = 0 Then cStateQuantity = cState
                                End If
                            Next

                            ' The positions cover less than the target, so mbPreStateAction gets
                            ' the covered amount as its quantity and the target as its current
                            ' quantity, for example 3 and 8.
                            If cStateQuantity < cConfirmQuantity Then
                                'Wir müssen uns zusätzliches Material buchen,
                                '   kann Unterauftrag sein
                                '   kann Unteraggregat sein
                                '   oder es gibt keine mehr buchbare Menge an Bestand, bzw. Positionen
                                If Not mbPreStateAction(oclientinfo, oPPSOrder, cStateNr, lStateTypeID, cStateQuantity, cConfirmQuantity) Then
                                    ' Undoes the state and scheduling work done so far in this
                                    ' call.
                                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If

                'Zuerst Confirmmenge unter Positionen buchen, damit bei der Eingangsprüfung die Verfügbarkeit an 
                'fertigen Unteraggregaten berücksichtigt werden kann
                If Not PPSOrderPosStateFunctions.gbSetOrderPosState(oclientinfo, oPPSOrder, oPPSOrder.oPositions, lStateTypeID, cConfirmQuantity, _
                                                                        True, True, PPSEnums.wfEnumPPSOrderPosTypes.ppPPSOrderPosTypeAll, bReduceQuantity) Then
                    ' A failed position booking rolls back everything done in this call, including
                    ' any pre-state scheduling entries.
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If

            End If
            ' Confirm entries are created only when State4 is flagged together with one of states
            ' 1, 2, 3 or 5, and they use the capped confirm target.
            If bState4Set And bState1Set Then
                'Zuerst buchen von ConfirmQuantity->Fertig für den Fall, das Bestände auf zwischen buchungen benötigt werden

                If Not PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), 0, cConfirmQuantity, 0, False) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If

            End If

            ' Reloads the position states from the database so that the coverage loops below read
            ' current values rather than those loaded with the order.
            If bState4Set Then
                For Each oPPSOrderPos In oPPSOrder.oPositions
                    oPPSOrderPos.bLoadStates(oclientinfo)
                Next
            End If

            If bState1Set Then
                ' Same position booking as the first one except that its seventh argument is
                ' False; it runs after the confirm entries and, when State4 is flagged, after the
                ' position states were reloaded.
                If Not PPSOrderPosStateFunctions.gbSetOrderPosState(oclientinfo, oPPSOrder, oPPSOrder.oPositions, lStateTypeID, cConfirmQuantity, _
                                                                        True, False, PPSEnums.wfEnumPPSOrderPosTypes.ppPPSOrderPosTypeAll, bReduceQuantity) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
            End If

            ' Resets the scratch value before the order-level loops reuse it.
            cState = Nothing

            cStateNr = 0
            ' The adding path walks states 1 to 5 upward; the reduce path walks states 3 to 1
            ' downward and never touches State4 or State5.
            If Not bReduceQuantity Then
                For cStateNr = 1 To 5

                    ' Each flagged state recomputes its order quantity from scratch.
                    cStateQuantity = 0
                    If rsStateTypes.Item("SetState" & cStateNr).lValue <> 0 Then
                        ' The order's current value, kept so that the writer and the actions can
                        ' work on the difference.
                        cCurrentStateQuantity = oPPSOrder.oStates.cProp("State" & cStateNr)
                        'nur den normalen Aufträgen einen Namen vergeben
                        If cStateNr = 1 Then
                            ' The first time State1 is booked, the placeholder number "PA*Neu*" is
                            ' replaced by the next formatted number for PPSOrders and saved at
                            ' once inside the transaction.
                            If oPPSOrder.oMember.sProp("PPSOrderNumber") = "PA*Neu*" Then
                                oPPSOrder.oMember.set_Prop("PPSOrderNumber", dorrador.Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oclientinfo, "*", "PPSOrders"))
                                If Not oPPSOrder.bSave(oclientinfo) Then
                                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                    Return False
                                End If
                            End If
                        End If
                        ' State4 acts as a marker rather than a quantity. It is written as -1 only
                        ' while it is still 0 and cOrderState is -1 or positive; once set, it is
                        ' left alone. Example: a total of 10 in total mode gives cOrderState 10,
                        ' so 0 becomes -1.
                        If cStateNr = 4 Then
                            'positionsstücke sind immer positiv oder leer von der stückliste hier werden diese gleich mit dem häcken
                            'gesetzen auf fertig gesetzt
                            If (cCurrentStateQuantity = 0) And (cOrderState = -1 Or cOrderState > 0) Then
                                'Den Bestand des Baugruppensatzes wieder auf null setzen,
                                'da der Bestand nicht im Baugruppensatz ersichtlich sein soll. Dieser Menge wird wieder
                                'in der analyse bei Baugruppensatz in Positionsstück zerlegen eingetragen
                                mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), "State4", -1, cCurrentStateQuantity)
                                oPPSOrder.oStates.set_Prop("State4", -1)
                            End If
                        Else
                            ' Same minimum-coverage rule as in the top-up loop, now applied to the
                            ' reloaded position states.
                            For Each oPPSOrderPos In oPPSOrder.oPositions
                                cState = oPPSOrderPos.oStates.cProp("State" & cStateNr) / oPPSOrderPos.oMember.cProp("BaseComponentQuantity")
                                If cState <> 0 Then
                                    If cStateQuantity > cState Or cStateQuantity = 0 Then cStateQuantity = cState
                                End If
                            Next

                            ' Validation runs before the write, so missing external production
                            ' data stops the booking before the order row changes.
                            If Not mbCheckStateAction(oclientinfo, oPPSOrder, cStateNr, lStateTypeID, cStateQuantity, cCurrentStateQuantity) Then
                                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                Return False
                            End If

                            ' The order row and the journal receive the quantity derived from the
                            ' positions, not the requested change.
                            If Not mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), "State" & cStateNr, cStateQuantity, cCurrentStateQuantity) Then
                                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                Return False
                            End If
                            ' The in-memory copy follows the database so that later steps, such as
                            ' the auto-close check, see the new value.
                            oPPSOrder.oStates.set_Prop("State" & cStateNr, cStateQuantity)

                            ' Side effects run after the write and see both the old and the new
                            ' value; an unchanged quantity makes them a no-op.
                            If Not mbSetStateAction(oclientinfo, oPPSOrder, cStateNr, lStateTypeID, cStateQuantity, cCurrentStateQuantity) Then
                                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                                Return False
                            End If
                        End If
                    End If
                Next

            Else
                'kann auch der erste job sein oder job 3 wenn ein job 4 oder 5 gemeldet wird

                For cStateNr = 3 To 1 Step -1
                    ' The reduce path handles the later state before the earlier one; its coverage
                    ' comes from positions already reduced by the position booking above.
                    cStateQuantity = 0
                    If rsStateTypes.Item("SetState" & cStateNr).lValue <> 0 Then
                        cCurrentStateQuantity = oPPSOrder.oStates.cProp("State" & cStateNr)
                        For Each oPPSOrderPos In oPPSOrder.oPositions
                            cState = oPPSOrderPos.oStates.cProp("State" & cStateNr) / oPPSOrderPos.oMember.cProp("BaseComponentQuantity")
                            If cState <> 0 Then
                                If cStateQuantity > cState Or cStateQuantity = 0 Then cStateQuantity = cState
                            End If
                        Next
                        'Check Loop by this State

                        'hier muss eine ausnahme bei der prüfung rein, da nur positiv gerechnet werden kann
                        If Not mbCheckStateAction(oclientinfo, oPPSOrder, cStateNr, lStateTypeID, cStateQuantity, cCurrentStateQuantity) Then
                            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                            Return False
                        End If

                        ' Update State in Order
                        If Not mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), "State" & cStateNr, cStateQuantity, cCurrentStateQuantity) Then
                            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                            Return False
                        End If
                        ' Keeps the in-memory copy equal to the value just written.
                        oPPSOrder.oStates.set_Prop("State" & cStateNr, cStateQuantity)

                        'Reset
                        If Not mbSetStateAction(oclientinfo, oPPSOrder, cStateNr, lStateTypeID, cStateQuantity, cCurrentStateQuantity) Then
                            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                            Return False
                        End If


                    End If
                Next
            End If

            ' Closes the order once State1 equals State5 and is positive, for example 8 and 8 but
            ' not 0 and 0, and only when the PPSOrderAutoClose property is -1; the default when
            ' unset is 0.
            If oPPSOrder.oStates.cProp("State1") = oPPSOrder.oStates.cProp("State5") And oPPSOrder.oStates.cProp("State1") > 0 Then
                'Check if Order close is automatically
                If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "PPSOrderAutoClose", 0) = -1 Then
                    ' IsClosed is set in memory first and that same value is then persisted
                    ' through gbSetClosed.
                    oPPSOrder.oMember.set_Prop("IsClosed", -1)
                    If Not PPSOrderFunctions.gbSetClosed(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), oPPSOrder.oMember.lProp("IsClosed")) Then
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        Return False
                    End If
                End If
            End If

            ' Commits all state, journal, position, stock and planning writes of this call
            ' together.
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
            Return True

        Catch ex As Exception
            ' Any exception rolls back the transaction; nothing is added to oErrors here, so
            ' callers only see what the inner calls reported.
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reruns the not-confirmed planning effect of state lStateID for an order without changing any
    ''' state quantity. It opens no transaction and saves nothing itself.
    ''' </summary>
    Public Shared Function gbUpdateStateAction(ByVal oclientInfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateID As Integer) As Boolean
        Dim rs As Recordset
        Dim dDeliveryDate As DateTime
        Try

            ' The action row is keyed by the state number, not by a state type.
            rs = DataMethods.grsGetDBRecordsetCache(oclientInfo, "*", "tdPPSStateActions", "StateID=" & lStateID, "", "", PublicEnums.wfEnumDataSources.wfSQL)

            'State Daten ableiten
            If rs.Item("ChangePlanningNotConfirmedOrder").lValue <> 0 Then
                'zusätzliche Buchung nur wenn Umschaltung an ist
                If PPSOrderFunctions.glGetPPSProperty(oclientInfo, "UsePlanningNotConfirmed") = -1 Then
                    'wenn State4 erstes mal gesetzt werden soll dann zAuftragsstatus Daten lesen
                    If Not oPPSOrder.bLoadStates(oclientInfo) Then
                        Return False
                    End If
                    'Nur wenn noch keine Menge von State4 gesetzt ist
                    If oPPSOrder.oStates.cProp("State" & lStateID) > 0 Then
                        ' Runs only when that state holds a positive quantity. DeliveryDate is
                        ' captured so that it can be written back after the planning calls.
                        dDeliveryDate = oPPSOrder.oMember.dtProp("DeliveryDate")
                        If Not PPSOrderProductPlannungFunctions.gbOrderSetState1DeliveryDate(oclientInfo, oPPSOrder) Then
                            Return False
                        End If
                        ' Planning is changed with a quantity of 0 here, unlike mbSetStateAction,
                        ' which passes a factor times the difference.
                        If Not PPSOrderProductPlannungFunctions.gbOrderChangeProductPlanning(oclientInfo, oPPSOrder, 0, False) Then
                            Return False
                        End If
                        ' Restores the previous delivery date in memory only.
                        oPPSOrder.oMember.set_Prop("DeliveryDate", dDeliveryDate)

                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            ' The exception text is appended to the translated message.
            oclientInfo.oErrors.bAdd(Dictionary.gsTranslate(oclientInfo, "unbekannter Fehler bei Aktualisieren des Auftragsstatus (State):") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears one state field: the positions first, then the order value is written as 0, so the
    ''' journal records minus the current value, for example 7 becomes -7. sStateField is used
    ''' directly as a column name in both state tables. The in-memory oStates is not changed, and no
    ''' transaction is opened.
    ''' </summary>
    Public Shared Function gbClearOrderState(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal sStateField As String) As Boolean
        Try
            'Check States in Order
            If Not PPSOrderPosStateFunctions.gbClearState(oclientinfo, oPPSOrder.oPositions, sStateField) Then Return False

            'All Orderstates to Actualstate
            If Not mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), sStateField, 0, oPPSOrder.oStates.cProp(sStateField)) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler beim korrigieren des Positionsstatus (State):") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes a state type back to zero for one order inside its own transaction and refuses state
    ''' types that set State5.
    ''' </summary>
    Public Shared Function gbReSetOrderState(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lStateTypeID As Integer) As Boolean
        Dim cOrderState As Decimal
        Dim oPPSOrder As New PPSOrder
        Dim rsStateTypes As Recordset
        'Auftrag lesen
        If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True) Then Return False
        Try
            'für stateLoop
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)

            ' Same state type flags as in the booking, read from the cache.
            rsStateTypes = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateTypes", "PPSStateTypeID=" & lStateTypeID, "", "", PublicEnums.wfEnumDataSources.wfSQL)

            ' The positions are reset before the State5 refusal, so that refusal's rollback also
            ' undoes the position reset.
            If Not PPSOrderPosStateFunctions.gbReSetState(oclientinfo, oPPSOrder.oPositions, lStateTypeID) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If
            If rsStateTypes.Item("SetState5").lValue <> 0 Then
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Dieser Status kann nicht zurückgesetzt werden, da der Auftrag schon fertig gemeldet wurde."))
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            ' The database value of State4 becomes 0; because State4 is journalled as an absolute
            ' value, the journal row for State4 is set to 0 as well.
            If rsStateTypes.Item("SetState4").lValue <> 0 Then
                'Den Bestand des Baugruppensatzes wieder auf null setzen,
                'da der Bestand nicht im Baugruppensatz ersichtlich sein soll. Dieser Menge wird wieder
                'in der analyse bei Baugruppensatz in Positionsstück zerlegen eingetragen
                cOrderState = oPPSOrder.oStates.cProp("State4")
                mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), "State4", 0, cOrderState)
                oPPSOrder.oStates.set_Prop("State4", -1)
            End If

            ' States are zeroed from 3 down to 1, each followed by its reset action, mirroring the
            ' reduce path of the booking.
            If rsStateTypes.Item("SetState3").lValue <> 0 Then
                'Reset State3 to state 2
                cOrderState = oPPSOrder.oStates.cProp("State3")
                'All Orderstates to 0
                If Not mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), "State3", 0, cOrderState) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
                oPPSOrder.oStates.set_Prop("State3", 0)

                ' The reset action runs after the write, so its event sees the order with this
                ' state already at 0.
                If Not mbReSetStateAction(oclientinfo, oPPSOrder, 3, lStateTypeID) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
            End If

            If rsStateTypes.Item("SetState2").lValue <> 0 Then
                cOrderState = oPPSOrder.oStates.cProp("State2")
                'All Orderstates to 0
                If Not mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), "State2", 0, cOrderState) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
                oPPSOrder.oStates.set_Prop("State2", 0)

                'Reset
                If Not mbReSetStateAction(oclientinfo, oPPSOrder, 2, lStateTypeID) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
            End If

            If rsStateTypes.Item("SetState1").lValue <> 0 Then
                cOrderState = oPPSOrder.oStates.cProp("State1")
                'All Orderstates to 0
                If Not mbSetStateQuantity(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), "State1", 0, cOrderState) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
                oPPSOrder.oStates.set_Prop("State1", 0)


                If Not mbReSetStateAction(oclientinfo, oPPSOrder, 1, lStateTypeID) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
            End If

            ' Commits the position reset, the zeroed states and the reset actions together.
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
            Return True


        Catch ex As Exception
            ' Rolls back without adding a message of its own.
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks State4 as set by writing -1. mbSetStateQuantity treats the current State4 value as 0,
    ''' so the journal also gets -1. No transaction is opened and no state action is run.
    ''' </summary>
    Public Shared Function gbSetOrderState4(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        Return mbSetStateQuantity(oclientinfo, lPPSOrderID, "State4", -1, -1)
    End Function

    ''' <summary>
    ''' Returns the ID of the state type whose IsStartState is -1, or 0 when no row matches.
    ''' </summary>
    Public Shared Function glGetPPSStateTypeIDStart(ByVal oClientinfo As ClientInfo) As Integer
        Return DataMethods.glGetDBValue(oClientinfo, "PPSStateTypeID", "tdPPSStateTypes", "IsStartState=-1", 0, PublicEnums.wfEnumDataSources.wfSQL)
    End Function


    Rem --protected--

    'Functionality
    Private Shared Function mbSetStateQuantity(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal sStateField As String, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
        ' Sets sStateField on the order's tdPPSOrderStates row to cQuantity, inserting the row if
        ' it is missing. It then adds the change to the session's journal row and raises
        ' SetOrderStateQuantity. cCurrentQuantity is used only for the journal difference and the
        ' event.
        Dim bRecordExist As Boolean
        Dim lJournalID As Integer
        Dim oDynamic As New DynamicObject
        Dim sSql As String, sError As String
        Try
            'Update Lager
            bRecordExist = DataMethods.gbDBExists(oclientinfo, "PPSOrderID", "tdPPSOrderStates", "PPSOrderID=" & lPPSOrderID, PublicEnums.wfEnumDataSources.wfSQL)
            If bRecordExist Then
                If DataMethods2.glDBUpdate(oclientinfo, "tdPPSOrderStates", sStateField & "=" & DataTypeFunctions.Str(cQuantity), "PPSOrderID=" & lPPSOrderID) = 0 Then
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler bei Aktualisieren des Auftragsstatus:") & lPPSOrderID)
                    Return False
                End If
            Else
                'Insert Record
                sSql = "Insert tdPPSOrderStates(PPSOrderID,$1$) VALUES($2$,$3$)"
                ' Fills the column name, order ID and formatted quantity into the insert template.
                sSql = StringFunctions.Replace(sSql, "$1$", sStateField, True)
                sSql = StringFunctions.Replace(sSql, "$2$", lPPSOrderID, True)
                sSql = StringFunctions.Replace(sSql, "$3$", DataTypeFunctions.Str(cQuantity), True)
                If DataMethods2.glDBExecute(oclientinfo, sSql) = 0 Then
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler bei Einfügen des Auftragsstatus:") & lPPSOrderID)
                    Return False
                End If
            End If

            'Journal-Daten eintragen
            lJournalID = oclientinfo.oSessionCache.glGetValue(Of Integer)("PPS", "CurrentJournal", "JournalID", 0)
            ' The journal ID is shared through the session cache, so the first write of a session
            ' allocates the next record ID from tdPPSJournals and stores it. Every later write in
            ' that session adds to the same journal.
            If lJournalID = 0 Then
                lJournalID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSJournals")
                oclientinfo.oSessionCache.gbSetValue("PPS", "CurrentJournal", "JournalID", lJournalID)
            End If

            ' State4 is journalled as an absolute value: with the current value forced to 0, the
            ' difference equals cQuantity.
            If sStateField = "State4" Then
                cCurrentQuantity = 0
            End If

            'Update Journal
            bRecordExist = DataMethods.gbDBExists(oclientinfo, "PPSJournalID", "tdPPSJournalOrderStates", "PPSJournalID=" & lJournalID & " AND PPSOrderID=" & lPPSOrderID, PublicEnums.wfEnumDataSources.wfSQL)
            ' An existing row for this journal and order accumulates. Example: a row holding
            ' State2 = 3 and a move from 8 to 10 ends at 5.
            If bRecordExist Then

                ' The journal stores this call's difference. Example: 5 to 8 stores 3. An existing
                ' row gets the difference added; State4 keeps its full value.
                If DataMethods2.glDBUpdate(oclientinfo, "tdPPSJournalOrderStates", sStateField & "=" & If(sStateField = "State4", "", "isnull(" & sStateField & ",0)+") & DataTypeFunctions.Str(cQuantity - cCurrentQuantity), "PPSJournalID=" & lJournalID & " AND PPSOrderID=" & lPPSOrderID) = 0 Then
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler bei Aktualisieren des Auftragsjournals:") & lPPSOrderID)
                    Return False
                End If
            Else
                'Insert Record
                sSql = "Insert tdPPSJournalOrderStates(PPSJournalID,PPSOrderID,$1$,ChangeUser,ChangeDate) VALUES($4$,$2$,$3$,$5$,$6$)"
                ' A new journal row also records the current user and the current time.
                sSql = StringFunctions.Replace(sSql, "$1$", sStateField, True)
                sSql = StringFunctions.Replace(sSql, "$2$", lPPSOrderID, True)
                sSql = StringFunctions.Replace(sSql, "$3$", DataTypeFunctions.Str(cQuantity - cCurrentQuantity), True)
                sSql = StringFunctions.Replace(sSql, "$4$", lJournalID, True)
                sSql = StringFunctions.Replace(sSql, "$5$", DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), True)
                sSql = StringFunctions.Replace(sSql, "$6$", DataTools.gsDate2Sql(Date.Now()), True)
                If DataMethods2.glDBExecute(oclientinfo, sSql) = 0 Then
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler bei Einfügen des Auftragsjournals:") & lPPSOrderID)
                    Return False
                End If
            End If
            ' eigener Eventhandler, der beim Bestand mitrechnet die bereitstellbestand stammen kann
            oDynamic = New DynamicObject
            ' The event payload carries the forced 0 as the current value for State4.
            oDynamic.set_Prop("PPSOrderID", lPPSOrderID)
            oDynamic.set_Prop("StateField", sStateField)
            oDynamic.set_Prop("Quantity", cQuantity)
            oDynamic.set_Prop("CurrentQuantity", cCurrentQuantity)

            sError = ""
            ' A failing handler's error text goes to oErrors and the write counts as failed, which
            ' makes the calling methods roll back.
            If Not SysEvents.gbRaiseAfterEventObject(oclientinfo, "PPS", "SetOrderStateQuantity", "", oDynamic, sError) Then
                oclientinfo.oErrors.bAdd(sError)
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Any exception is reported with the order ID only.
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Fehler bei Einfügen des Positionsstatus:") & lPPSOrderID)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the side effects configured in tdPPSStateActions for state lStateID after its order
    ''' value moved from cCurrentQuantity to cQuantity. The factor columns are multiplied by the
    ''' difference, so their sign sets the direction of planning and stock changes.
    ''' </summary>
    Private Shared Function mbSetStateAction(ByVal oClientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateID As Integer, ByVal lStateTypeID As Integer, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
        Dim cOrderMinusState As Decimal
        Dim rs As Recordset
        Dim dtTemp As DateTime
        Dim oPPSOrderPos As PPSOrderPos
        Dim oExternalOrderPos As PPSOrderPos
        Dim sError As String
        Dim oDynamic As New DynamicObject

        Try

            ' An unchanged value means no side effects and no event.
            If cQuantity = cCurrentQuantity Then Return True

            rs = DataMethods.grsGetDBRecordsetCache(oClientinfo, "*", "tdPPSStateActions", "StateID=" & lStateID, "", "", PublicEnums.wfEnumDataSources.wfSQL)

            'State Daten ableiten
            If rs.Item("ChangePlanningNotConfirmedOrder").lValue <> 0 Then
                'zusätzliche Buchung nur wenn Umschaltung an ist
                If PPSOrderFunctions.glGetPPSProperty(oClientinfo, "UsePlanningNotConfirmed") = -1 Then

                    ' DeliveryDate is kept and restored around the planning calls, in memory only.
                    dtTemp = oPPSOrder.oMember.dtProp("DeliveryDate")
                    If Not PPSOrderProductPlannungFunctions.gbOrderSetState1DeliveryDate(oClientinfo, oPPSOrder) Then
                        Return False
                    End If
                    ' Example: a factor of -1 and a move from 5 to 8 pass -3 to the planning
                    ' change.
                    If Not PPSOrderProductPlannungFunctions.gbOrderChangeProductPlanning(oClientinfo, oPPSOrder, rs.Item("ChangePlanningNotConfirmedOrder").lValue * (cQuantity - cCurrentQuantity), False) Then
                        Return False
                    End If
                    oPPSOrder.oMember.set_Prop("DeliveryDate", dtTemp)
                End If
            End If

            If rs.Item("ChangeProductPlanningOrder").lValue <> 0 Then
                ' Difference between the new and old value, scaled by the factor below.
                cOrderMinusState = cQuantity - cCurrentQuantity

                ' Scheduling is submitted first so that the temporary scheduling table can supply
                ' a delivery date.
                If Not PPSOrderScheduleFunctions.gbSubmitScheduling(oClientinfo, oPPSOrder) Then
                    Return False
                End If
                'Terminierung ist nicht ermittelt D@nach suchen
                'Hint: Wir wullen kein Fehlerhandeling einbauen, Was ist wenn nun das Lieferdatum nicht ermittelt werden
                '       kann.
                If oPPSOrder.oMember.dtProp("DeliveryDate", Nothing) = Nothing Then
                    ' Fallback: the latest EndDate in tsTempPPSScheduling for the current user and
                    ' this order, or Today when there is none.
                    oPPSOrder.oMember.set_Prop("DeliveryDate", DataMethods.gdtGetDBValue(oClientinfo, "max(EndDate)", "tsTempPPSScheduling", "UserInitials=" & DataTools.gsStr2Sql(oClientinfo.oClientProperties.sCurrentUser) & " And PPSOrderID=" & oPPSOrder.oMember.lProp("PPSOrderID"), Date.Today, PublicEnums.wfEnumDataSources.wfSQL))
                End If

                ' A second fallback to Today, so the planning change always has a delivery date.
                If oPPSOrder.oMember.dtProp("DeliveryDate", Nothing) = Nothing Then
                    oPPSOrder.oMember.set_Prop("DeliveryDate", Date.Today)
                End If

                ' Example: a factor of 1 and a move from 5 to 8 give 3.
                cOrderMinusState = rs.Item("ChangeProductPlanningOrder").lValue * cOrderMinusState
                If Not PPSOrderProductPlannungFunctions.gbOrderChangeProductPlanning(oClientinfo, oPPSOrder, cOrderMinusState, True) Then
                    Return False
                End If
                ' Nextstartdate is cleared and the order is saved inside the caller's transaction.
                oPPSOrder.oMember.set_Prop("Nextstartdate", "")
                If Not oPPSOrder.bSave(oClientinfo) Then
                    Return False
                End If
            End If

            ' Cost info receives the new absolute quantity, not the difference.
            If rs.Item("ChangeStockOrder").lValue <> 0 Then
                'Kosten Eintragen 
                'kosten buchen
                If Not PPSOrderCalculationFunctions.gbSetJournalCostInfo(oClientinfo, oPPSOrder, cQuantity) Then
                    Return False
                End If
                '
                ' Buchung auf Baugruppe
                ' Menge muss die Menge vom Planauftrag sein also die Differenzmenge cStateQuantityChange

                cOrderMinusState = cQuantity - cCurrentQuantity
                ' Stock booking happens only when the order has no external position.
                oPPSOrderPos = oPPSOrder.oGetExternal(oClientinfo)

                If oPPSOrderPos Is Nothing Then 'Keine Extern vergabe
                    ' A WarehouseIn of 0 is replaced by the product's default incoming warehouse.
                    If oPPSOrder.oMember.lProp("WarehouseIn") = 0 Then
                        oPPSOrder.oMember.set_Prop("WarehouseIn", PPSOrderStockFunctions.glGetWarehouseIn(oClientinfo, oPPSOrder.oMember.lProp("ProductID")))
                    End If

                    'Stockin nur anlegen wenn Manuell angehakt 
                    If (PPSOrderFunctions.glGetPPSProperty(oClientinfo, "AutoStockIn", 0) = -1) Or oClientinfo.oSessionCache.gbExistsValue("PPSGeneralProperties", "PropertyValue", "AutoStockIn") Then
                        ' Stock-in entries for the difference are created only when the
                        ' AutoStockIn property is -1 or the session cache holds that value.
                        If Not PPSOrderStockFunctions.gbCreateStockInEntries(oClientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), cOrderMinusState) Then
                            Return False
                        End If
                    End If
                    ' The stock change is the ChangeProductPlanningOrder factor, negated, times
                    ' the difference, with cQuantity passed as the new total. Example: factor 1
                    ' and a move from 5 to 8 give -3.
                    If Not PPSOrderStockFunctions.gbOrderChangeStock(oClientinfo, oPPSOrder, rs.Item("ChangeProductPlanningOrder").lValue * -1 * (cQuantity - cCurrentQuantity), cQuantity) Then
                        Return False
                    End If


                End If
            End If
            'Create External
            If rs.Item("CreateExternal").lValue = -1 Then

                ' CreateExternal must be exactly -1. An external order with both quantities is
                ' created only when an external position exists; mbCheckStateAction has already
                ' required its supplier and product.
                oExternalOrderPos = oPPSOrder.oGetExternal(oClientinfo)

                If Not oExternalOrderPos Is Nothing Then
                    'Create External Order
                    If Not PPSOrderExternalProductionFunctions.gbCreateExternalOrder(oClientinfo, oPPSOrder, oExternalOrderPos, cQuantity, cCurrentQuantity) Then
                        Return False
                    End If
                End If
            End If
            'invoke Event
            oDynamic = New DynamicObject
            ' The payload also carries the action row so that handlers can read the configured
            ' flags.
            oDynamic.set_Prop("PPSOrderID", oPPSOrder.oMember.lProp("PPSOrderID"))
            oDynamic.set_Prop("StateID", lStateID)
            oDynamic.set_Prop("StateTypeID", lStateTypeID)
            oDynamic.set_Prop("Quantity", cQuantity)
            oDynamic.set_Prop("CurrentQuantity", cCurrentQuantity)
            oDynamic.set_Prop("rs", rs)

            sError = ""
            ' A failing handler's error text becomes the error of the whole booking.
            If Not SysEvents.gbRaiseAfterEventObject(oClientinfo, "PPS", "SetOrderStateAction", "", oDynamic, sError) Then
                oClientinfo.oErrors.bAdd(sError)
                Return False
            End If

            Return True

        Catch ex As Exception
            ' The exception text is appended to the translated message.
            oClientinfo.oErrors.bAdd(Dictionary.gsTranslate(oClientinfo, "unbekannter Fehler bei Einfügen des Auftragsstatus (State):") & ex.Message)
            Return False

        End Try

    End Function

    '
    ' Reset Stock, ProductPlanning if States will set
    '
    'Hint: Kein ResetState for Pre State Action, to avoid States Action with Change Order by current state 5 or 1
    Private Shared Function mbPreStateAction(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateID As Integer, ByVal lStateTypeID As Integer, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
        ' Called when the positions cover less than the confirm target: cQuantity is the covered
        ' amount and cCurrentQuantity is the target. It touches only scheduling and raises
        ' ChangeOrderPreStateAction.
        Dim cOrderMinusState As Decimal
        Dim rs As Recordset
        Dim sError As String
        Dim oDynamic As New DynamicObject
        Try
            ' No gap means no scheduling and no event.
            If cQuantity = cCurrentQuantity Then Return True

            rs = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateActions", "StateID=" & lStateID, "", "", PublicEnums.wfEnumDataSources.wfSQL)

            If rs.Item("ChangeProductPlanningOrder").lValue <> 0 Then
                ' Target minus covered amount; a target of 8 with 3 covered gives 5.
                cOrderMinusState = cCurrentQuantity - cQuantity

                ' The AutoScheduling default is 0 when unset, so scheduling entries are created
                ' only when it is explicitly -1 and the factor is exactly 1.
                If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "AutoScheduling", 0) = -1 Then
                    'create negativ PPSOrderScheduling
                    If rs.Item("ChangeProductPlanningOrder").lValue = 1 Then
                        If Not PPSOrderScheduleFunctions.gbCreatePPSOrderSchedulingEntries(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"), cOrderMinusState) Then
                            Return False
                        End If
                        'Alle Einträge wieder auf true setzen
                        If Not PPSOrderScheduleFunctions.gbSetPPSOrderSchedulingValues(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID")) Then
                            Return False
                        End If
                    End If
                End If

            End If

            ' The same payload shape as the set action, so handlers can share code.
            oDynamic = New DynamicObject
            oDynamic.set_Prop("PPSOrderID", oPPSOrder.oMember.lProp("PPSOrderID"))
            oDynamic.set_Prop("StateID", lStateID)
            oDynamic.set_Prop("StateTypeID", lStateTypeID)
            oDynamic.set_Prop("Quantity", cQuantity)
            oDynamic.set_Prop("CurrentQuantity", cCurrentQuantity)
            oDynamic.set_Prop("rs", rs)

            sError = ""
            ' A failing handler's error text becomes the error of the whole booking.
            If Not SysEvents.gbRaiseAfterEventObject(oclientinfo, "PPS", "ChangeOrderPreStateAction", "", oDynamic, sError) Then
                oclientinfo.oErrors.bAdd(sError)
                Return False
            End If


            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler bei vorabsetzen des Auftragsstatus (State):") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Undoes side effects when a state goes back to 0. Not-confirmed planning is cleared when that
    ''' switch is on; for product planning, scheduling is deleted before the planning is cleared. No
    ''' quantities are involved, so the event carries only the IDs and the action row.
    ''' </summary>
    Private Shared Function mbReSetStateAction(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateID As Integer, ByVal lStateTypeID As Integer) As Boolean
        Dim rs As Recordset
        Dim sError As String
        Dim oDynamic As New DynamicObject

        Try

            rs = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateActions", "StateID=" & lStateID, "", "", PublicEnums.wfEnumDataSources.wfSQL)


            ' Any nonzero factor counts here; its sign plays no role in a reset.
            If rs.Item("ChangePlanningNotConfirmedOrder").lValue <> 0 Then
                If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UsePlanningNotConfirmed") = -1 Then
                    If Not PPSOrderProductPlannungFunctions.gbOrderClearProductPlanning(oclientinfo, oPPSOrder, False) Then
                        Return False
                    End If
                End If
            End If

            If rs.Item("ChangeProductPlanningOrder").lValue <> 0 Then
                ' Scheduling is deleted before the planning is cleared, and a failure in either
                ' stops the reset.
                If Not PPSOrderScheduleFunctions.gbDeleteScheduling(oclientinfo, oPPSOrder) Then
                    Return False
                End If
                If Not PPSOrderProductPlannungFunctions.gbOrderClearProductPlanning(oclientinfo, oPPSOrder, True) Then
                    Return False
                End If
            End If

            If rs.Item("ChangeStockOrder").lValue <> 0 Then

            End If

            'invoke Event
            oDynamic = New DynamicObject
            oDynamic.set_Prop("PPSOrderID", oPPSOrder.oMember.lProp("PPSOrderID"))
            oDynamic.set_Prop("StateID", lStateID)
            oDynamic.set_Prop("StateTypeID", lStateTypeID)
            oDynamic.set_Prop("rs", rs)

            sError = ""
            ' A failing handler's error text becomes the error of the reset.
            If Not SysEvents.gbRaiseAfterEventObject(oclientinfo, "PPS", "ResetOrderStateAction", "", oDynamic, sError) Then
                oclientinfo.oErrors.bAdd(sError)
                Return False
            End If

            Return True

        Catch ex As Exception
            ' The exception text is appended to the translated message.
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler bei Einfügen des Positionsstatus (State):") & ex.Message)
            Return False
        End Try

    End Function

    'for all prozess
    Private Shared Function mbCheckStateAction(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal lStateID As Integer, ByVal lStateTypeID As Integer, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
        ' Validation only; nothing is written. It returns True when the value is unchanged or no
        ' external position exists. With CreateExternal set to -1 and an external position
        ' present, both ExternalSupplierID and ExternalProductID must be nonzero, and a missing
        ' value counts as 0.
        Dim rs As Recordset
        Dim oExternalOrderPos As PPSOrderPos
        Try
            If cQuantity = cCurrentQuantity Then Return True
            'State Daten ableiten
            rs = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSStateActions", "StateID=" & lStateID, "", "", PublicEnums.wfEnumDataSources.wfSQL)
            If rs.Item("CreateExternal").lValue = -1 Then
                oExternalOrderPos = oPPSOrder.oGetExternal(oclientinfo)
                If Not oExternalOrderPos Is Nothing Then
                    'Create External Order
                    If oExternalOrderPos.oMember.lProp("ExternalSupplierID", 0) = 0 Or oExternalOrderPos.oMember.lProp("ExternalProductID", 0) = 0 Then
                        ' Adds a translated message naming the missing external production data,
                        ' and the booking is rolled back by the caller.
                        oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Es sind nicht alle Fremdfertigungsinformationen an der Baugruppe hinterlegt"))
                        Return False
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler bei Einfügen des Positionsstatus (State):") & ex.Message)
            Return False
        End Try

    End Function


End Class
