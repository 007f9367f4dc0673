' Maintains the positions of production orders. It recalculates and changes their quantities, adds
' and deletes positions together with their times, costs, journals and stock movements, copies
' whole position trees from a bill of materials or from another order, and renders positions as
' HTML table rows. The tree operations recurse over each position's in-memory oPositions
' collection and descend into a separate sub-order wherever a position carries a non-zero
' PPSSubOrderID. The mutating entry points open a transaction on oClientinfo.oDataConn and roll it
' back on the first failing step. The private helpers for times, costs and states expect the
' position to be inserted already and run inside whatever transaction the caller holds. Failures
' come back as False, often with a translated message added to oClientinfo.oErrors.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.Entities
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Stock.StockMain

''' <summary>
''' Holds only Shared functions and no fields, so all state travels through the ClientInfo and the
''' position and order objects passed in.
''' </summary>
Public Class PPSOrderPosFunctions

#Region "recalc Quantity"

  ''' <summary>
  ''' Rekursive Neuberechnung der Positionsmenge
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="oPPSOrderPos"></param>
  ''' <returns></returns>
  Public Shared Function gbRecalcPosQuantity(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                       ByVal oPPSOrderPos As PPSOrderPos) As Boolean
    ' Saves the position, resizes a linked sub-order for component positions, then repeats the
    ' same for every child, depth-first. Each call level, including each recursive one, begins and
    ' then commits or rolls back its own transaction on the same connection object. A failure at
    ' any depth therefore rolls back at that level and returns False, and every caller above rolls
    ' back in turn.
    Try
      'Transaktion starten!!!!
      oClientinfo.oDataConn.gbBeginTrans(oClientinfo)
      'Menge neu berechnen.....
      '--------------------------------------------------------
      If oPPSOrderPos.bSave(oClientinfo, True) = False Then
        oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Positionsmengen können nicht korriguert werden. (Position Speichern).")))

        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      ' Only component positions can own a sub-order in this step. Products, work processes and
      ' documents go straight on to their children. The If on lProp treats any non-zero
      ' PPSSubOrderID as present.
      Select Case oPPSOrderPos.lComponentPosTypeID
        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent
          'Position ist eine Stückliste
          If oPPSOrderPos.oMember.lProp("PPSSubOrderID", 0) Then
            ' The sub-order is set to this position's BaseQuantity. False goes in the slot where
            ' gbChangePosComponentQuantity passes its shrink flag, so a recalculation here is
            ' never booked as a reducing change.
            If PPSOrderFunctions.gbChangePPSOrderQuantity(oClientinfo, oPPSOrderPos.oMember.lProp("PPSSubOrderID", 0), oPPSOrderPos.oMember.cProp("BaseQuantity", 0), False) = False Then
              oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Positionsmengen können nicht korriguert werden. (Unterauftrag neu berechnen).")))

              oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
              Return False
            End If
          End If
      End Select

      'Unterpositionen aktualisieren
      '------------------------------
      Dim oPos As PPSOrderPos
      ' Children come from the in-memory oPositions collection and are not reloaded. If the tree
      ' was not loaded on the object passed in, the collection is empty and no children are
      ' recalculated.
      For Each oPos In oPPSOrderPos.oPositions
        If gbRecalcPosQuantity(oClientinfo, oPos) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Positionsmengen können nicht korriguert werden. (Position neu berechnen).")))

          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False
        End If
      Next

      'Transaktion abschliessen
      '--------------------------------------------------------
      oClientinfo.oDataConn.gbCommitTrans(oClientinfo)
      '--------------------------------------------------------

      Return True
    Catch ex As Exception
      ' The Catch rolls back first, then records the exception message after the translated
      ' prefix.
      oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
      oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "unbekannter Fehler beim Neuberechnen der Positionsmengen:") & ex.Message)

      Return False

    End Try

  End Function

#End Region

#Region "change ComponentQuantity"

  'Changes the quanity if component pos (with changing the parent relations)

  ''' <summary>
  ''' ändert die Menge der Position auf cPosQuantity
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="oPPSOrderPos"></param>
  ''' <param name="cPosQuantity"></param>
  ''' <returns></returns>
  Public Shared Function gbChangePosComponentQuantity(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                                      ByVal oPPSOrderPos As PPSOrderPos, _
                                                      ByVal cPosQuantity As Decimal) As Boolean

    ' The requested quantity, expressed in base units per one unit of the parent. It becomes the
    ' new ComponentQuantity and, multiplied by the parent factor, the new BaseComponentQuantity.
    Dim cBaseQuantity As Decimal

    'Alte Mengen
    Dim cOldBaseComponentQuantity As Decimal
    Dim cChangeQuantity As Decimal
    Dim cParentBaseComponentQuantity As Decimal
    Dim lPPSOrderID As Integer
    Dim lParentPosID As Integer
    Dim oParentPPSOrderPos As PPSOrderPos = Nothing
    Dim oPPSOrder As PPSOrder
    Dim oPos As PPSOrderPos
    Dim bIncreaseQuantity As Boolean

    Dim oPositions As New PPSOrderPositions

    ' Sets a position's per-parent quantity and scales everything below it. The position's own
    ' quantities are rewritten and saved. Then either its sub-order is resized or each child is
    ' changed recursively in proportion. Finally the five state quantities are rebooked through
    ' mbSetState. Each call level runs in its own transaction, and any False from a step rolls
    ' back and returns False.
    Try
      'Transaktion starten!!!!
      oClientinfo.oDataConn.gbBeginTrans(oClientinfo)

      lPPSOrderID = oPPSOrderPos.oMember.lProp("PPSOrderID", 0)
      lParentPosID = oPPSOrderPos.oMember.lProp("ParentPosID", 0)

      'Stückliste oder Fertigungsauftrag laden
      '--------------------------------------------------------
      oPPSOrder = New PPSOrder
      ' The owning order is loaded because mbSetState reads the order's state quantities when the
      ' position has no parent.
      oPPSOrder.bLoad(oClientinfo, lPPSOrderID, True, True)

      ' Work processes and documents take cPosQuantity unchanged. Component and product positions
      ' convert it from PosUnit into the referenced article's base unit, using the stored
      ' UnitConversion factor, and the call is given cBaseQuantity to receive the result. Any
      ' other type is rejected before anything is written.
      Select Case oPPSOrderPos.lComponentPosTypeID
        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess,
             PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument

          cBaseQuantity = cPosQuantity

        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent
          Call ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientinfo, _
                                                            cPosQuantity, _
                                                            oPPSOrderPos.oMember.sProp("PosUnit", ""), _
                                                            oPPSOrderPos.oMember.lProp("ReferenceKeyID", 0), _
                                                            cBaseQuantity, _
                                                            oPPSOrderPos.oMember.sProp("BaseUnit", ""), _
                                                            oPPSOrderPos.oMember.cProp("UnitConversion", 0))

        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
          Call ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientinfo, _
                                                            cPosQuantity, _
                                                            oPPSOrderPos.oMember.sProp("PosUnit", ""), _
                                                            oPPSOrderPos.oMember.lProp("ReferenceKeyID", 0), _
                                                            cBaseQuantity, _
                                                            oPPSOrderPos.oMember.sProp("BaseUnit", ""), _
                                                            oPPSOrderPos.oMember.cProp("UnitConversion", 0))

        Case Else
          oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Fehler beim Ändern der Positionsmenge - unzulässiger Positionstyp:") & oPPSOrderPos.lComponentPosTypeID)
          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False
      End Select

      ' A top-level position (ParentPosID 0) scales by 1, so its BaseComponentQuantity equals the
      ' new base quantity. Otherwise the parent is loaded, and its BaseComponentQuantity becomes
      ' the multiplier.
      If lParentPosID Then
        oParentPPSOrderPos = New PPSOrderPos
        oParentPPSOrderPos.bLoad(oClientinfo, lParentPosID, True)
        cParentBaseComponentQuantity = oParentPPSOrderPos.oMember.cProp("BaseComponentQuantity", 0)
      Else
        cParentBaseComponentQuantity = 1
      End If

      ' The old value is captured before it is overwritten because it is the divisor for the
      ' children's new quantities further down.
      cOldBaseComponentQuantity = oPPSOrderPos.oMember.cProp("BaseComponentQuantity", 0)

      cChangeQuantity = cBaseQuantity * cParentBaseComponentQuantity - oPPSOrderPos.oMember.cProp("BaseComponentQuantity", 0)

      ' The flag is True exactly when the stored ComponentQuantity is larger than the new one,
      ' that is, when the quantity shrinks. Example: lowering 4 to 3 gives True, while raising 3
      ' to 4 or keeping it equal gives False. It is passed on as the reduce flag to the sub-order
      ' change and to mbSetState.
      If oPPSOrderPos.oMember.cProp("ComponentQuantity", 0) > cBaseQuantity Then
        bIncreaseQuantity = True
      Else
        bIncreaseQuantity = False
      End If


      ' Example: a parent BaseComponentQuantity of 4 and a new base quantity of 2.5 store
      ' BaseComponentQuantity 10 and ComponentQuantity 2.5.
      oPPSOrderPos.oMember.Prop("BaseComponentQuantity") = cBaseQuantity * cParentBaseComponentQuantity
      oPPSOrderPos.oMember.Prop("ComponentQuantity") = cBaseQuantity

      If oPPSOrderPos.bSave(oClientinfo, True) = False Then
        oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Menge der PPS Auftragsposition kann nicht geändert werden. (Position Speichern).")))

        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      ' A position with a sub-order hands the scaling to that sub-order, passing its stored
      ' BaseQuantity and the shrink flag, and leaves its own oPositions untouched. Only positions
      ' without a sub-order recurse into their children.
      If oPPSOrderPos.oMember.lProp("PPSSubOrderID", 0) Then
        If PPSOrderFunctions.gbChangePPSOrderQuantity(oClientinfo, oPPSOrderPos.oMember.lProp("PPSSubOrderID", 0), oPPSOrderPos.oMember.cProp("BaseQuantity", 0), bIncreaseQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Menge der PPS Auftragsposition kann nicht geändert werden. (Unterauftrag ändern).")))

          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False
        End If

      Else
        'Alle Unterpositionen ändern
        For Each oPos In oPPSOrderPos.oPositions
          ' Each child keeps its ratio to this position: its old BaseComponentQuantity divided by
          ' this position's old one becomes its new per-parent quantity. The recursive call loads
          ' this position as its parent after the save above and multiplies by the new value.
          ' Example: old values of 5 here and 15 on the child give 3, and with the new value of 10
          ' the child ends at 30. An old value of 0 here makes the division fail and lands in the
          ' Catch.
          If gbChangePosComponentQuantity(oClientinfo, oPos, oPos.oMember.cProp("BaseComponentQuantity", 0) / cOldBaseComponentQuantity) = False Then
            oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Menge der PPS Auftragsposition kann nicht geändert werden. (Unterposition ändern).")))

            oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
            Return False
          End If
        Next
      End If

      ' States are rebooked only after all quantities below have been saved. The divisor is the
      ' parent's BaseComponentQuantity, or 1 at the top level.
      If mbSetState(oClientinfo, oPPSOrder, oPPSOrderPos, oParentPPSOrderPos, cParentBaseComponentQuantity, bIncreaseQuantity) = False Then
        oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Menge der PPS Auftragsposition kann nicht geändert werden. (Status setzen).")))

        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      'Transaktion abschliessen
      '--------------------------------------------------------
      oClientinfo.oDataConn.gbCommitTrans(oClientinfo)
      '--------------------------------------------------------

      Return True
    Catch ex As Exception

      oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
      oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Fehler beim Aktualisieren der Menge:") & ex.Message)
      Return False

    End Try

  End Function

#End Region

#Region "Common DeleteStock"

  ''' <summary>
  ''' löscht die Bestandsbuchung einer Position (mit ggf. Unterpositionen)
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="oPPSOrderPos"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function gbDeletePositionStock(ByVal oClientInfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos) As Boolean

    Dim oPos As PPSOrderPos

    ' Removes the stock movements booked for this position, identified by order and position ID,
    ' then does the same for each child, parent before child. There is no transaction and no Try
    ' here, so a caller that needs all-or-nothing has to wrap the call, and exceptions reach the
    ' caller. Processing stops at the first False.
    If PPSOrderConfirmStockFunctions.gbDeleteMovements(oClientInfo, _
                                                       oPPSOrderPos.oMember.lProp("PPSOrderID", 0), _
                                                       oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0)) = False Then

      Return False

    End If


    For Each oPos In oPPSOrderPos.oPositions
      If gbDeletePositionStock(oClientInfo, oPos) = False Then
        Return False
      End If
    Next

    Return True

  End Function

#End Region

#Region "Common Delete Position"

  ''' <summary>
  ''' löscht die Position (rekursiv)
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="oPPSOrderPos"></param>
  ''' <returns></returns>
  Public Shared Function gbDeletePosition(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                          ByVal oPPSOrderPos As PPSOrderPos, _
                                          ByVal bReNumber As Boolean) As Boolean

    Dim lOrderID As Integer
    Dim lPosIndex As Integer
    Dim lParentPosID As Integer
    Dim oPos As PPSOrderPos

    ' Deletes a position and its whole subtree in one transaction. Children go first, then the
    ' position's states are cleared, then its journal, cost, state and time rows, then the
    ' position row itself. If bReNumber is set, the sibling indexes are closed up afterwards.
    Try
      'Transaktion starten!!!!
      oClientinfo.oDataConn.gbBeginTrans(oClientinfo)

      ' These values are read before the row is deleted, because the renumbering step needs them
      ' afterwards.
      lOrderID = oPPSOrderPos.oMember.lProp("PPSOrderID", 0)
      lPosIndex = oPPSOrderPos.oMember.lProp("PosIndex", 0)
      lParentPosID = oPPSOrderPos.oMember.lProp("ParentPosID", 0)

      'Unterpositionen löschen
      '-------------------------------------------------------
      For Each oPos In oPPSOrderPos.oPositions
        If gbDeletePosition(oClientinfo, oPos, False) = False Then
          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False
        End If
      Next

      'Zustände zurücksetzen
      '-------------------------------------------------------
      If PPSOrderPosStateFunctions.gbClearStateAction(oClientinfo, oPPSOrderPos) = False Then

        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      'löschen von Situativer Posdata
      '------------------------------
      glDBDelete(oClientinfo, "tdPPSJournalCosts", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))
      glDBDelete(oClientinfo, "tdPPSJournalStocks", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))
      glDBDelete(oClientinfo, "tdPPSJournalTimes", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))
      glDBDelete(oClientinfo, "tdPPSJournalOrderPosStates", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))

      glDBDelete(oClientinfo, "tdPPSOrderPosCosts", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))
      glDBDelete(oClientinfo, "tdPPSOrderPosStates", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))
      glDBDelete(oClientinfo, "tdPPSOrderPosTimes", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))

      'Position selbst löschen
      '-------------------------------------------------------
      glDBDelete(oClientinfo, "tdPPSOrderPositions", "PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0))

      'Nachfolgende Positionen umnummerieren
      '-------------------------------------------------------
      If bReNumber Then
        ' The deleted row is already gone, so lowering every sibling at or after its PosIndex by
        ' one closes the gap. Example: deleting index 2 among 1 to 4 turns 3 and 4 into 2 and 3.
        ' gbReNumberPositions then recomputes numbering for the whole order.
        glDBUpdate(oClientinfo, "tdPPSOrderPositions", "PosIndex=PosIndex-1", "ParentPosID=" & lParentPosID & " AND PPSOrderID=" & lOrderID & " AND PosIndex >= " & lPosIndex)

        If PPSOrderFunctions.gbReNumberPositions(oClientinfo, lOrderID) = False Then
          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False
        End If
      End If

      'Transaktion abschliessen
      '--------------------------------------------------------
      oClientinfo.oDataConn.gbCommitTrans(oClientinfo)
      '--------------------------------------------------------

      Return True

    Catch ex As Exception

      ' The error text is recorded before the rollback. Either way, the outcome is False with all
      ' changes of this level undone.
      oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Fehler beim Löschen einer Position:") & ex.Message)
      oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
      Return False
    End Try

  End Function

#End Region

#Region "Common Add Postion"


  ''' <summary>
  ''' fügt eine neue Positionin den PPSAuftrag ein
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderID"></param>
  ''' <param name="lParentPosID"></param>
  ''' <param name="lComponentPosTypeID"></param>
  ''' <param name="lReferenceKeyID"></param>
  ''' <param name="lReferenceKeyVariantID"></param>
  ''' <returns></returns>
  Public Shared Function gbAddNewPosition(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                          ByVal lPPSOrderID As Integer, _
                                          ByVal lParentPosID As Integer, _
                                          ByVal lComponentPosTypeID As Integer, _
                                          ByVal lReferenceKeyID As Integer, _
                                          ByVal lReferenceKeyVariantID As Integer) As Boolean
    ' Passing PosIndex 0 makes the full overload append the new position after its last sibling.
    Return gbAddNewPosition(oClientinfo, lPPSOrderID, lParentPosID, lComponentPosTypeID, lReferenceKeyID, lReferenceKeyVariantID, 0)
  End Function

  ''' <summary>
  ''' fügt eine neue Postion unter lParentPos in den PPSAuftrag ein
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderID"></param>
  ''' <param name="lParentPosID"></param>
  ''' <param name="lComponentPosTypeID"></param>
  ''' <param name="lReferenceKeyID"></param>
  ''' <param name="lReferenceKeyVariantID"></param>
  ''' <returns></returns>
  Public Shared Function gbAddNewPosition(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                          ByVal lPPSOrderID As Integer, _
                                          ByVal lParentPosID As Integer, _
                                          ByVal lComponentPosTypeID As Integer, _
                                          ByVal lReferenceKeyID As Integer, _
                                          ByVal lReferenceKeyVariantID As Integer, _
                                          ByVal lPosIndex As Integer) As Boolean

    Dim cQuantity As Decimal

    Dim cParentBaseComponentQuantity As Decimal
    Dim cParentStateQuantity4 As Decimal

    Dim oOrder As New PPSOrder
    Dim oParentPos As PPSOrderPos = Nothing
    Dim oPos As PPSOrderPos

    Dim oPositions As New PPSOrderPositions
    Dim oRs As dorrador.Sys.Data.Recordset
    ' Creates one new position under lParentPosID (0 means top level) in a single transaction. It
    ' loads the order, derives quantities and units, fixes PosIndex and PosNumber, inserts the
    ' row, copies work-process times and costs, renumbers the order, creates confirmation defaults
    ' and finally books the state quantities. Each failed step rolls back and returns False.
    Try

      'Transaktion starten!!!!
      oClientinfo.oDataConn.gbBeginTrans(oClientinfo)

      'Auftrag laden
      '--------------------------------------------------------
      If oOrder.bLoad(oClientinfo, lPPSOrderID, True, True) = False Then
        oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Laden Auftrag")))

        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      'Parent Positon prüfen und ggf. laden
      '--------------------------------------------------------
      If lParentPosID Then
        oParentPos = New PPSOrderPos
        oParentPos.bLoad(oClientinfo, lParentPosID, True)
        cParentBaseComponentQuantity = oParentPos.oMember.cProp("BaseComponentQuantity", 0)
        cParentStateQuantity4 = oParentPos.oStates.cProp("State4", 0)

      Else
        cParentBaseComponentQuantity = 1
        cParentStateQuantity4 = oOrder.cState4(oClientinfo)
      End If

      cQuantity = oOrder.oMember.cProp("BaseQuantity", 0)

      oPos = New PPSOrderPos
      oPos.oMember.Prop("ReferenceKeyID") = lReferenceKeyID
      oPos.oMember.Prop("ReferenceKeyVariantID") = lReferenceKeyVariantID
      oPos.oMember.Prop("ReferenceKeyVersionID") = 0

      ' A new position starts at one unit per unit of its parent. Example: order BaseQuantity 10
      ' and parent BaseComponentQuantity 1 give BaseComponentQuantity 1, ComponentQuantity 0.1 and
      ' BaseQuantity 10. An order BaseQuantity of 0 makes the division fail and lands in the
      ' Catch.
      oPos.oMember.Prop("BaseComponentQuantity") = cParentBaseComponentQuantity
      oPos.oMember.Prop("ComponentQuantity") = cParentBaseComponentQuantity / cQuantity
      oPos.oMember.Prop("BaseQuantity") = cParentBaseComponentQuantity * cQuantity


      ' Products take their base unit and decimals from tdProducts, and the call fails if the
      ' product row is absent. Documents and work processes are counted in Stk with no decimals.
      ' Component positions fall into Case Else and are rejected, so this function does not add
      ' that type.
      Select Case lComponentPosTypeID
        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
          oRs = grsGetDBRecordset(oClientinfo, "*", "tdProducts", "ProductID=" & lReferenceKeyID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
          With oRs
            If .EOF Then
              oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position - Artikel nicht vorhanden:") & lReferenceKeyID))

              oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
              Return False
            End If

            oPos.oMember.Prop("BaseUnit") = .Item("BaseUnit").sValue
            oPos.oMember.Prop("BaseDecimals") = .Item("BaseDecimals").lValue
          End With

        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument
          oPos.oMember.Prop("BaseUnit") = "Stk"
          oPos.oMember.Prop("BaseDecimals") = 0

        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess
          oPos.oMember.Prop("BaseUnit") = "Stk"
          oPos.oMember.Prop("BaseDecimals") = 0

        Case Else
          oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position - unzulässiger Positionstyp:") & lComponentPosTypeID)
          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False

      End Select

      ' The position unit starts equal to the base unit, so PosQuantity equals BaseQuantity and
      ' the conversion factor is 1.
      oPos.oMember.Prop("PosQuantity") = oPos.oMember.cProp("BaseQuantity", 0)
      oPos.oMember.Prop("PosUnit") = oPos.oMember.sProp("BaseUnit", "")
      oPos.oMember.Prop("PosDecimals") = oPos.oMember.lProp("BaseDecimals", 0)
      oPos.oMember.Prop("UnitConversion") = 1

      ' Takes the external production type marked IsDefault for this position type, with 0 as the
      ' lookup default.
      oPos.oMember.Prop("ExternalProduction") = glGetDBValue(oClientinfo, "ExternalProductionTypeID", "tdComponentPosExternalProductionTypes", _
                                                             "ComponentPosTypeID=" & lComponentPosTypeID & " AND IsDefault=-1", 0, PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      ' With lPosIndex 0, the position goes after the highest PosIndex among its siblings in this
      ' order: siblings 1 to 3 give 4. Otherwise every sibling at or after lPosIndex moves up by
      ' one to free the slot. Example: inserting at 2 among 1 to 3 leaves 1, 3 and 4, and the new
      ' position takes 2.
      If lPosIndex = 0 Then
        lPosIndex = glGetDBValue(oClientinfo, "max(PosIndex)", "tdPPSOrderPositions", "ParentPosID=" & lParentPosID & " AND PPSOrderID=" & lPPSOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceDefault) + 1
      Else
        'Nachfolgende Positionen ab lPosIndex erhöhen
        glDBUpdate(oClientinfo, "tdPPSOrderPositions", "PosIndex=PosIndex+1", "ParentPosID=" & lParentPosID & " AND PPSOrderID=" & lPPSOrderID & " AND PosIndex >= " & lPosIndex)
      End If

      'Positionen pflegen
      oPos.oMember.Prop("PPSOrderID") = lPPSOrderID
      oPos.oMember.Prop("PosIndex") = lPosIndex

      oPos.oMember.Prop("ComponentPosTypeID") = lComponentPosTypeID

      oPos.oMember.Prop("DescriptionText") = msGetDescription(oClientinfo, lComponentPosTypeID, lReferenceKeyID, lReferenceKeyVariantID)
      oPos.oMember.Prop("CreationDate") = Now
      oPos.oMember.Prop("CreationUser") = oClientinfo.oClientProperties.sCurrentUser

      oPos.oMember.Prop("ParentPosID") = lParentPosID

      ' PosNumber is the dotted path: a parent numbered 2.1 and PosIndex 3 give 2.1.3. Top-level
      ' positions use the bare PosIndex.
      If lParentPosID Then
        oPos.oMember.Prop("PosNumber") = oParentPos.oMember.sProp("PosNumber", "") & "." & oPos.oMember.lProp("PosIndex", 0)
      Else
        oPos.oMember.Prop("PosNumber") = oPos.oMember.lProp("PosIndex", 0)
      End If

      'einfügen der Postion
      '--------------------------------------------------------
      If oPos.bInsert(oClientinfo) = False Then

        oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Speichern")))

        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      ' The time and cost helpers attach their rows through oPos's PPSOrderPosID, so they run only
      ' after the insert.
      If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
        If mbSetTimeValues(oClientinfo, oPos) = False Then

          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False
        End If
      End If

      ' mbSetCostValues is called for component and product positions as well, but it writes cost
      ' rows only for work processes.
      If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or _
         oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Or _
         oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
        'Kostensatz anlegen
        If mbSetCostValues(oClientinfo, oPos) = False Then

          oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
          Return False
        End If
      End If

      'neunummerieren der Positionen
      '--------------------------------------------------------
      If PPSOrderFunctions.gbReNumberPositions(oClientinfo, lPPSOrderID) = False Then
        oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Neunummerierung)")))

        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      'Anlegen von Rückmeldevorgaben f. neue Position etc...
      '--------------------------------------------------------
      If PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oClientinfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID", 0), cParentStateQuantity4, 0, False) = False Then
        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If


      'Auftrag / Positionsstatus einfügen
      '--------------------------------------------------------
      If mbSetState(oClientinfo, oOrder, oPos, oParentPos, cParentBaseComponentQuantity, False) = False Then
        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
        Return False
      End If

      'Transaktion abschliessen
      '--------------------------------------------------------
      oClientinfo.oDataConn.gbCommitTrans(oClientinfo)

      Return True
    Catch ex As Exception

      oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Unbekannter Fehler beim Einfügen einer neuen Position:") & ex.Message)
      oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
      Return False
    End Try

  End Function

#End Region

#Region "CommonTimes"

  ''' <summary>
  ''' fügt eine neue Zeit in die Position ein
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderPosID"></param>
  ''' <param name="lTimeTypeID"></param>
  ''' <returns></returns>
  Public Shared Function gbAddPositionTime(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal lPPSOrderPosID As Integer, _
                                           ByVal lTimeTypeID As Integer) As Boolean
    ' The short form inserts a time value of 1 in unit m.
    Return gbAddPositionTime(oClientinfo, lPPSOrderPosID, lTimeTypeID, 1, "m")
  End Function

  ''' <summary>
  ''' fügt eine neue Zeit in die Position ein
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderPosID"></param>
  ''' <param name="lTimeTypeID"></param>
  ''' <param name="cTimeValue"></param>
  ''' <param name="sTimeUnit"></param>
  ''' <returns></returns>
  Public Shared Function gbAddPositionTime(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal lPPSOrderPosID As Integer, _
                                           ByVal lTimeTypeID As Integer, _
                                           ByVal cTimeValue As Decimal, _
                                           ByVal sTimeUnit As String) As Boolean
    Dim oPosTime As PPSOrderPosTime

    ' Inserts a single time row for an existing position. There is no transaction or Try here, so
    ' the caller controls rollback, and an exception from bInsert reaches the caller.
    oPosTime = New PPSOrderPosTime
    oPosTime.oMember.Prop("TimeTypeID") = lTimeTypeID
    oPosTime.oMember.Prop("PPSOrderPosID") = lPPSOrderPosID
    oPosTime.oMember.Prop("TimeValue") = cTimeValue
    oPosTime.oMember.Prop("TimeUnit") = sTimeUnit

    If oPosTime.bInsert(oClientinfo) = False Then
      oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Positionszeit konnte nicht eingefügt werden.")))
      Return False
    End If

    Return True
  End Function


  ''' <summary>
  ''' löscht eine Positionszeit
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderPosTimeID"></param>
  ''' <returns></returns>
  Public Shared Function gbDeletePositionTime(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                              ByVal lPPSOrderPosTimeID As Integer) As Boolean

    Try

      ' Deletes by the time row's own key. It returns True unless glDBDelete throws; an exception
      ' becomes a translated message and False.
      glDBDelete(oClientinfo, "tdPPSOrderPosTimes", "PPSOrderPosTimeID=" & lPPSOrderPosTimeID)

      Return True
    Catch ex As Exception
      oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Unerwarteter Fehler beim Löschen der Positionszeit:") & ex.Message))

      Return False
    End Try
  End Function

#End Region

#Region "CommonCosts"

  ''' <summary>
  ''' fügt einen neuen Kostensatz in die Position ein
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderPosID"></param>
  ''' <param name="lCostTypeID"></param>
  ''' <returns></returns>
  Public Shared Function gbAddPositionCost(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal lPPSOrderPosID As Integer, _
                                           ByVal lCostTypeID As Integer) As Boolean
    ' The short form inserts a cost value of 1.
    Return gbAddPositionCost(oClientinfo, lPPSOrderPosID, lCostTypeID, 1)
  End Function

  ''' <summary>
  ''' fügt einen neuen Kostensatz in die Position ein
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderPosID"></param>
  ''' <param name="lCostTypeID"></param>
  ''' <param name="cCostValue"></param>
  ''' <returns></returns>
  Public Shared Function gbAddPositionCost(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal lPPSOrderPosID As Integer, _
                                           ByVal lCostTypeID As Integer, _
                                           ByVal cCostValue As Decimal) As Boolean
    Dim oPosCost As PPSOrderPosCost

    ' Inserts a single cost row with no transaction or Try, in the same way as the time insert
    ' above.
    oPosCost = New PPSOrderPosCost

    oPosCost.oMember.Prop("CostTypeID") = lCostTypeID
    oPosCost.oMember.Prop("PPSOrderPosID") = lPPSOrderPosID
    oPosCost.oMember.Prop("CostValue") = cCostValue

    If oPosCost.bInsert(oClientinfo) = False Then
      oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Die Positionskosten konnten nicht eingefügt werden.")))
      Return False
    End If

    Return True
  End Function


  ''' <summary>
  ''' löscht einen Positionskostensatz
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="lPPSOrderPosCostID"></param>
  ''' <returns></returns>
  Public Shared Function gbDeletePositionCost(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, _
                                              ByVal lPPSOrderPosCostID As Integer) As Boolean

    Try

      ' Deletes by the cost row's own key. It returns True unless glDBDelete throws.
      glDBDelete(oClientinfo, "tdPPSOrderPosCosts", "PPSOrderPosCostID=" & lPPSOrderPosCostID)

      Return True
    Catch ex As Exception
      oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Unerwarteter Fehler beim Löschen der Positionskosten:") & ex.Message))

      Return False
    End Try
  End Function


#End Region

#Region "CreatePPSOrderPositionsFromComponent"

  ''' <summary>
  ''' erzeugt die Auftragspositionen aus der Stückliste (rekursiv)
  ''' </summary>
  ''' <param name="oclientinfo"></param>
  ''' <param name="lComponentID"></param>
  ''' <param name="cBaseComponentQuantity"></param>
  ''' <param name="oPositions"></param>
  ''' <returns></returns>
  Friend Shared Function gbCreatePPSOrderPositionsFromComponent(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
                                                                ByVal lPPSOrderID As Integer, _
                                                                ByVal lComponentID As Integer, _
                                                                ByVal cParentBaseQuantity As Decimal, _
                                                                ByVal cBaseComponentQuantity As Decimal, _
                                                                ByVal oPositions As PPSOrderPositions, _
                                                                ByVal oParentMember As Sys.Tools.DynamicObject, _
                                                                ByRef lLastOrderPosIndex As Integer, _
                                                                ByVal bSetNoStartState As Boolean, _
                                                                ByVal oMainPPSOrder As PPSOrder) As Boolean
    Dim oRS As dorrador.Sys.Data.Recordset
    Dim oPos As PPSOrderPos
    Dim oField As dorrador.Sys.Data.Field
    Dim oSubRS As dorrador.Sys.Data.Recordset

    Dim lReleasedComponentID As Integer
    Dim lPPSOrderSubID As Integer
    Dim sQuantityUnit As String
    Dim lKeepTogether As Integer
    Dim lReduceQuantityType As Integer
    Dim cSplitQuantity As Decimal
    Dim cStockQuantity As Decimal

    Dim oPosParams As dorrador.Sys.Tools.DynamicObject
    Dim lKeepTogetherDefault As Integer

    Dim oPPSOrderParams As dorrador.Sys.Tools.DynamicObject
    Dim lReduceQuantityTypeDefault As Integer

    ' Copies one level of a bill of materials into the order and recurses. Each tdComponentPos row
    ' whose ParentID is the parent's ComponentPosID becomes a new order position, inserted and
    ' added to oPositions in PosIndex order. Fixed component references spawn a sub-order instead
    ' of child positions, and every other row recurses into its own children. lLastOrderPosIndex
    ' is ByRef and shared by the whole recursion, so OrderPosIndex numbers the positions
    ' consecutively in depth-first order.
    Try


      oRS = grsGetDBRecordset(oclientinfo, "*", "tdComponentPos", "ComponentID=" & lComponentID & " and ParentID=" & oParentMember.lProp("ComponentPosID", 0), "", "PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      ' The 1=2 filter returns no rows. The recordset only supplies the column list of
      ' tdPPSOrderPositions, so only columns present in both tables are copied.
      oSubRS = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      With oRS
        While .EOF = False

          oPos = New PPSOrderPos

          For Each oField In oSubRS.Fields
            ' CreationDate and CreationUser are set fresh below, and Quantity is turned into the
            ' quantity fields instead of being copied. The copied values are taken as strings via
            ' sValue.
            If (oField.Name <> "CreationDate") And (oField.Name <> "CreationUser") And (oField.Name <> "Quantity") Then
              If .Fields.bItemExists(oField.Name) Then
                oPos.oMember.Prop(oField.Name) = .Fields(oField.Name).sValue
              End If
            End If
          Next

          oPos.oMember.Prop("CreationDate") = Now
          oPos.oMember.Prop("CreationUser") = oclientinfo.oClientProperties.sCurrentUser
          oPos.oMember.Prop("ParentPosID") = oParentMember.lProp("PPSOrderPosID", 0)
          ' Example: parent BaseQuantity 5, parent BaseComponentQuantity 2 and a row Quantity of 3
          ' give PosQuantity 15, BaseComponentQuantity 6 and ComponentQuantity 3.
          oPos.oMember.Prop("PosQuantity") = cParentBaseQuantity * .Fields("Quantity").cValue
          oPos.oMember.Prop("BaseComponentQuantity") = cBaseComponentQuantity * .Fields("Quantity").cValue
          oPos.oMember.Prop("ComponentQuantity") = .Fields("Quantity").cValue
          oPos.oMember.Prop("PosUnit") = .Fields("ComponentPosUnit").sValue
          oPos.oMember.Prop("PosDecimals") = .Fields("ComponentPosDecimals").lValue

          'Added for ComponentPosReferene
          oPos.oMember.Prop("ComponentPosID") = .Fields("ComponentPosID").lValue
          oPos.oMember.Prop("ReferenceIsFixed") = .Fields("ReferenceIsFixed").lValue

          oPos.oMember.Prop("PPSOrderID") = lPPSOrderID
          oPos.oMember.Prop("OrderPosPrefix") = oParentMember.sProp("OrderPosPrefix", "")

          ' PosIndex comes from the copied component row. PosNumber is the parent's number plus
          ' that index, or the bare index when the parent has no number.
          If oParentMember.sProp("PosNumber", "") = "" Then
            oPos.oMember.Prop("PosNumber") = oPos.oMember.lProp("PosIndex", 0)
          Else
            oPos.oMember.Prop("PosNumber") = oParentMember.sProp("PosNumber", "") & "." & oPos.oMember.lProp("PosIndex", 0)
          End If

          'Numerierung durchführen
          '------------------------
          lLastOrderPosIndex = lLastOrderPosIndex + 1
          oPos.oMember.Prop("OrderPosIndex") = lLastOrderPosIndex

          ' The insert happens before times, costs and recursion because those read this
          ' position's PPSOrderPosID, and the children take it as their ParentPosID.
          If oPos.bInsert(oclientinfo) = False Then
            oclientinfo.oErrors.bAdd((gsTranslate(oclientinfo, "Fehler beim Einfügen de Position")))
            Return False
          End If

          If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
            If mbSetTimeValues(oclientinfo, oPos) = False Then

              Return False
            End If
          End If

          If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or _
             oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Or _
             oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
            'Kostensatz anlegen
            If mbSetCostValues(oclientinfo, oPos) = False Then

              Return False
            End If
          End If


          If oPositions.bAdd(oPos, -1) = False Then
            oclientinfo.oErrors.bAdd((gsTranslate(oclientinfo, "Fehler beim Zuordnen der Position zur Positionsliste")))
            Return False
          End If

          ' Only component rows whose reference is fixed, either Yes or FixToChildComponent, lead
          ' to a sub-order. The test reads the source row rather than the new position.
          If (oRS.Fields("ComponentPosTypeID").lValue = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent) And ((oRS.Fields("ReferenceIsFixed").lValue = PPSEnums.wfEnumComponentPosReferenceIsFixed.wfEnumComponentPosReferenceIsFixedYes) Or (oRS.Fields("ReferenceIsFixed").lValue = PPSEnums.wfEnumComponentPosReferenceIsFixed.wfEnumComponentPosReferenceFixToChildComponent)) Then
            lReleasedComponentID = mlGetReleasedComponent(oclientinfo, oRS.Fields("ReferenceKeyID").lValue, oRS.Fields("ReferenceKeyVariantID").lValue)

            ' cSplitQuantity starts as the full PosQuantity and is reduced by stock according to
            ' the resolved reduce type.
            cSplitQuantity = oPos.oMember.cProp("PosQuantity", 0)
            sQuantityUnit = oRS.Fields("ComponentPosUnit").sValue

            Select Case oRS.Fields("ReferenceIsFixed").lValue
              Case PPSEnums.wfEnumComponentPosReferenceIsFixed.wfEnumComponentPosReferenceIsFixedYes
                ' CurrentOrderSubLevel on the main order is raised before the sub-order is created
                ' and lowered again afterwards, so nested creations see their depth.
                oMainPPSOrder.oMember.Prop("CurrentOrderSubLevel") = oMainPPSOrder.oMember.lProp("CurrentOrderSubLevel", 0) + 1

                oPosParams = New dorrador.Sys.Tools.DynamicObject

                ' These global PPS settings travel to glCreatePPSOrder in oPosParams for use by
                ' the sub-order.
                oPosParams.Prop("KeepTogetherStandardComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "KeepTogetherStandardComponents", 0)
                oPosParams.Prop("KeepTogetherChangedComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "KeepTogetherChangedComponents", 0)
                oPosParams.Prop("ReduceQuantityTypeStandardComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ReduceQuantityTypeStandardComponents", 0)
                oPosParams.Prop("ReduceQuantityTypeChangedComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ReduceQuantityTypeChangedComponents", 0)
                oPosParams.Prop("PosParams") = PPSOrderFunctions.gsGetPPSProperty(oclientinfo, "PosParams", "")

                ' A per-position setting, keyed by ComponentPosID, overrides the global
                ' ReduceQuantityTypeStandardComponents. A value of 0 falls back to the global
                ' setting.
                lReduceQuantityType = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "PosParamReduceQuantityType___" & oPos.oMember.lProp("ComponentPosID", 0), 0)

                If lReduceQuantityType = 0 Then
                  lReduceQuantityType = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ReduceQuantityTypeStandardComponents", 0)
                End If

                ' NoReduce subtracts nothing. ReduceAvailable subtracts gcGetProductStock and
                ' ReduceAvailableStock subtracts gcGetProductAvailableStock, both for the
                ' referenced product and variant in the row's base unit.
                Select Case lReduceQuantityType
                  Case PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosNoReduce
                    lReduceQuantityType = PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosNoReduce
                    cStockQuantity = 0

                  Case PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailable
                    lReduceQuantityType = PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailable
                    cStockQuantity = StockProductInfo.gcGetProductStock(oclientinfo, oRS.Fields("ReferenceKeyID").lValue, oRS.Fields("ReferenceKeyVariantID").lValue, oRS.Fields("BaseUnit").sValue)

                  Case PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailableStock
                    lReduceQuantityType = PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailableStock
                    cStockQuantity = StockProductInfo.gcGetProductAvailableStock(oclientinfo, oRS.Fields("ReferenceKeyID").lValue, oRS.Fields("ReferenceKeyVariantID").lValue, oRS.Fields("BaseUnit").sValue)

                End Select

                ' Example: PosQuantity 12 with 5 in stock leaves 7 for the sub-order. With 20 in
                ' stock the result is clamped to 0, and no sub-order is made.
                cSplitQuantity = cSplitQuantity - cStockQuantity
                If cSplitQuantity < 0 Then cSplitQuantity = 0

                ' Explicit per-position settings resolve to -1 (keep together) or 0 (do not). The
                ' default setting resolves to the global KeepTogetherStandardComponents.
                lKeepTogether = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "PosParamKeepTogether___" & oPos.oMember.lProp("ComponentPosID", 0), 0)

                Select Case lKeepTogether
                  Case PPSEnums.wfEnumPPSOrderPosKeepTogetherType.wfEnumPPSOrderPosKeepTogetherDefault
                    lKeepTogether = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "KeepTogetherStandardComponents", 0)

                  Case PPSEnums.wfEnumPPSOrderPosKeepTogetherType.wfEnumPPSOrderPosDoKeepTogether
                    lKeepTogether = -1

                  Case PPSEnums.wfEnumPPSOrderPosKeepTogetherType.wfEnumPPSOrderPosDoNotKeepTogether
                    lKeepTogether = 0

                End Select


                ' A zero split quantity stores PPSSubOrderID 0. Otherwise the sub-order is created
                ' from the released bill of materials of the referenced product and variant, and a
                ' returned ID of 0 is treated as failure.
                If cSplitQuantity > 0 Then
                  lPPSOrderSubID = PPSOrderFunctions.glCreatePPSOrder(oclientinfo, lReleasedComponentID, cSplitQuantity, sQuantityUnit, oParentMember.lProp("PPSOrderID", 0), bSetNoStartState, oPosParams, oMainPPSOrder, oPos)

                  If lPPSOrderSubID = 0 Then
                    Return False
                  End If

                Else
                  lPPSOrderSubID = 0

                End If

                oMainPPSOrder.oMember.Prop("CurrentOrderSubLevel") = oMainPPSOrder.oMember.lProp("CurrentOrderSubLevel", 0) - 1

                ' The resolved settings and the sub-order link are written back onto the already
                ' inserted position with bSave.
                oPos.oMember.Prop("KeepTogether") = lKeepTogether
                oPos.oMember.Prop("ReduceQuantityType") = lReduceQuantityType
                oPos.oMember.Prop("PPSSubOrderID") = lPPSOrderSubID

                If oPos.bSave(oclientinfo) = False Then

                  Return False
                End If
              ' Follows the same steps as the Yes branch, with two differences. The sub-order is
              ' built by glCreateSpecialPPSOrder from this row's ComponentPosID, with the settings
              ' passed in oPPSOrderParams. The default KeepTogether comes from
              ' KeepTogetherChangedComponents.
              Case PPSEnums.wfEnumComponentPosReferenceIsFixed.wfEnumComponentPosReferenceFixToChildComponent
                '----------------------------
                'fixed, ableiten von Children
                '----------------------------
                oMainPPSOrder.oMember.Prop("CurrentOrderSubLevel") = oMainPPSOrder.oMember.lProp("CurrentOrderSubLevel", 0) + 1

                oPPSOrderParams = New dorrador.Sys.Tools.DynamicObject

                oPPSOrderParams.Prop("KeepTogetherStandardComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "KeepTogetherStandardComponents", 0)
                oPPSOrderParams.Prop("KeepTogetherChangedComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "KeepTogetherChangedComponents", 0)
                oPPSOrderParams.Prop("ReduceQuantityTypeStandardComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ReduceQuantityTypeStandardComponents", 0)
                oPPSOrderParams.Prop("ReduceQuantityTypeChangedComponents") = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ReduceQuantityTypeChangedComponents", 0)
                oPPSOrderParams.Prop("PosParams") = PPSOrderFunctions.gsGetPPSProperty(oclientinfo, "PosParams", "")

                lReduceQuantityTypeDefault = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "PosParamReduceQuantityType___" & oPos.oMember.lProp("ComponentPosID", 0), 0)

                If lReduceQuantityTypeDefault = 0 Then
                  lReduceQuantityTypeDefault = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ReduceQuantityTypeStandardComponents", 0)
                End If

                Select Case lReduceQuantityTypeDefault
                  Case PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosNoReduce
                    lReduceQuantityTypeDefault = PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosNoReduce
                    cStockQuantity = 0

                  Case PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailable
                    lReduceQuantityTypeDefault = PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailable
                    cStockQuantity = StockProductInfo.gcGetProductStock(oclientinfo, oRS.Fields("ReferenceKeyID").lValue, oRS.Fields("ReferenceKeyVariantID").lValue, oRS.Fields("BaseUnit").sValue)

                  Case PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailableStock
                    lReduceQuantityTypeDefault = PPSEnums.wfEnumPPSOrderPosReduceQuantityType.wfEnumPPSOrderPosReduceAvailableStock
                    cStockQuantity = StockProductInfo.gcGetProductAvailableStock(oclientinfo, oRS.Fields("ReferenceKeyID").lValue, oRS.Fields("ReferenceKeyVariantID").lValue, oRS.Fields("BaseUnit").sValue)

                End Select

                cSplitQuantity = cSplitQuantity - cStockQuantity
                If cSplitQuantity < 0 Then cSplitQuantity = 0

                lKeepTogetherDefault = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "PosParamKeepTogether___" & oPos.oMember.lProp("ComponentPosID", 0), 0)

                Select Case lKeepTogetherDefault
                  Case PPSEnums.wfEnumPPSOrderPosKeepTogetherType.wfEnumPPSOrderPosKeepTogetherDefault
                    lKeepTogetherDefault = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "KeepTogetherChangedComponents", 0)

                  Case PPSEnums.wfEnumPPSOrderPosKeepTogetherType.wfEnumPPSOrderPosDoKeepTogether
                    lKeepTogetherDefault = -1

                  Case PPSEnums.wfEnumPPSOrderPosKeepTogetherType.wfEnumPPSOrderPosDoNotKeepTogether
                    lKeepTogetherDefault = 0

                End Select


                If cSplitQuantity > 0 Then
                  lPPSOrderSubID = PPSOrderFunctions.glCreateSpecialPPSOrder(oclientinfo, oRS.Fields("ComponentPosID").lValue, cSplitQuantity, oParentMember.lProp("PPSOrderID", 0), bSetNoStartState, oMainPPSOrder, oPos, oPPSOrderParams)

                  If lPPSOrderSubID = 0 Then
                    Return False
                  End If

                Else
                  lPPSOrderSubID = 0
                End If

                oMainPPSOrder.oMember.Prop("CurrentOrderSubLevel") = oMainPPSOrder.oMember.lProp("CurrentOrderSubLevel", 0) - 1


                oPos.oMember.Prop("KeepTogether") = lKeepTogetherDefault
                oPos.oMember.Prop("ReduceQuantityType") = lReduceQuantityTypeDefault
                oPos.oMember.Prop("PPSSubOrderID") = lPPSOrderSubID


                If oPos.bSave(oclientinfo) = False Then

                  Return False
                End If
            End Select

          Else
            ' All other rows recurse with this position as the parent. Its BaseQuantity and
            ' BaseComponentQuantity become the multipliers, and its oPositions collects the
            ' children. A row without children yields an empty recordset, and that call returns
            ' True.
            If gbCreatePPSOrderPositionsFromComponent(oclientinfo, lPPSOrderID, lComponentID, oPos.oMember.cProp("BaseQuantity", 0), _
                                                      oPos.oMember.cProp("BaseComponentQuantity", 0), oPos.oPositions, _
                                                      oPos.oMember, lLastOrderPosIndex, bSetNoStartState, oMainPPSOrder) Then
            Else
              Return False
            End If
          End If

          .MoveNext()
        End While

      End With

      Return True
    Catch ex As Exception
      ' Any exception, including one from a nested level, ends this level with a translated
      ' message and False. Rows already inserted are left to the caller's transaction.
      oclientinfo.oErrors.bAdd((gsTranslate(oclientinfo, "Die Positionen der Stückliste konnte nicht im Auftrag übernommen werden. unerwarteter Fehler:") & ex.Message))
      Return False
    End Try

  End Function

#End Region

#Region "CreatePPSOderPositionsFromPPSOrder"

  ''' <summary>
  ''' erzeugt die Auftragspositionen aus einem existierenden FertigungsAuftrag (rekursiv)
  ''' </summary>
  ''' <param name="oclientinfo"></param>
  ''' <param name="lPPSOrderID"></param>
  ''' <param name="oBasePPSOrder"></param>
  ''' <param name="oBasePPSOrderPos"></param>
  ''' <param name="cParentBaseQuantity"></param>
  ''' <param name="cBaseComponentQuantity"></param>
  ''' <param name="oPositions"></param>
  ''' <param name="oParentMember"></param>
  ''' <param name="lLastOrderPosIndex"></param>
  ''' <returns></returns>
  Friend Shared Function gbCreatePPSOrderPositionsFromPPSOrder(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
                                                                ByVal lPPSOrderID As Integer, _
                                                                ByVal oBasePPSOrder As PPSOrder, _
                                                                ByVal oBasePPSOrderPos As PPSOrderPos, _
                                                                ByVal cParentBaseQuantity As Decimal, _
                                                                ByVal cBaseComponentQuantity As Decimal, _
                                                                ByVal oPositions As PPSOrderPositions, _
                                                                ByVal oParentMember As Sys.Tools.DynamicObject, _
                                                                ByRef lLastOrderPosIndex As Integer, _
                                                                ByVal bSetNoStartState As Boolean) As Boolean
    Dim oRS As dorrador.Sys.Data.Recordset
    Dim oPos As PPSOrderPos
    Dim oRefPos As PPSOrderPos
    Dim oRefPositions As PPSOrderPositions
    Dim oField As dorrador.Sys.Data.Field

    Dim oPosTime As PPSOrderPosTime
    Dim oPosCost As PPSOrderPosCost
    Dim lPPSOrderSubID As Integer

    ' Clones the position tree of an existing order into order lPPSOrderID. The source level is
    ' the order's top positions when oBasePPSOrderPos is Nothing, otherwise that position's
    ' children. Each source position is copied column by column, inserted, given its times and
    ' costs, and added to oPositions. Then either its sub-order is cloned as a new order or its
    ' children are cloned recursively. lLastOrderPosIndex is shared ByRef for consecutive
    ' OrderPosIndex values.
    Try


      If oBasePPSOrderPos Is Nothing Then
        oRefPositions = oBasePPSOrder.oPositions
      Else
        oRefPositions = oBasePPSOrderPos.oPositions
      End If

      ' An empty query used only for the target table's column list, as in the bill-of-materials
      ' copy.
      oRS = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      For Each oRefPos In oRefPositions

        oPos = New PPSOrderPos

        For Each oField In oRS.Fields
          If (oField.Name <> "CreationDate") And (oField.Name <> "CreationUser") And (oField.Name <> "Quantity") Then
            ' Values come from the in-memory source member. A column that the member lacks stays
            ' unset on the copy.
            If oRefPos.oMember.bPropExists(oField.Name) Then
              oPos.oMember.Prop(oField.Name) = oRefPos.oMember.sProp(oField.Name, "")
            End If
          End If
        Next

        oPos.oMember.Prop("CreationDate") = Now
        oPos.oMember.Prop("CreationUser") = oclientinfo.oClientProperties.sCurrentUser
        oPos.oMember.Prop("ParentPosID") = oParentMember.lProp("PPSOrderPosID", 0)
        ' Quantities are recomputed from the source's ComponentQuantity and this level's
        ' multipliers. Example: multipliers 5 and 2 with ComponentQuantity 3 give PosQuantity 15
        ' and BaseComponentQuantity 6.
        oPos.oMember.Prop("PosQuantity") = cParentBaseQuantity * oRefPos.oMember.cProp("ComponentQuantity", 0)
        oPos.oMember.Prop("BaseComponentQuantity") = cBaseComponentQuantity * oRefPos.oMember.cProp("ComponentQuantity", 0)
        oPos.oMember.Prop("ComponentQuantity") = oRefPos.oMember.cProp("ComponentQuantity", 0)
        oPos.oMember.Prop("PosUnit") = oRefPos.oMember.sProp("PosUnit", "")
        oPos.oMember.Prop("PosDecimals") = oRefPos.oMember.lProp("PosDecimals", 0)

        'Added for ComponentPosReferene
        oPos.oMember.Prop("ComponentPosID") = oRefPos.oMember.lProp("ComponentPosID", 0)

        oPos.oMember.Prop("PPSOrderID") = lPPSOrderID

        If oParentMember.sProp("PosNumber", "") = "" Then
          oPos.oMember.Prop("PosNumber") = oRefPos.oMember.lProp("PosIndex", 0)
        Else
          ' The number is built from the source position's PosIndex, prefixed with the new
          ' parent's PosNumber when it has one.
          oPos.oMember.Prop("PosNumber") = oParentMember.sProp("PosNumber", "") & "." & oRefPos.oMember.lProp("PosIndex", 0)
        End If

        'Numerierung durchführen
        '------------------------
        lLastOrderPosIndex = lLastOrderPosIndex + 1
        oPos.oMember.Prop("OrderPosIndex") = lLastOrderPosIndex

        If oPos.bInsert(oclientinfo) = False Then
          oclientinfo.oErrors.bAdd((gsTranslate(oclientinfo, "Fehler beim Einfügen de Position")))
          Return False
        End If

        'Zeiten einfügen
        '----------------
        If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
          ' The source time objects are reused rather than duplicated: their PPSOrderPosID is
          ' pointed at the new position and they are inserted again, so afterwards they carry the
          ' copy's ID.
          For Each oPosTime In oRefPos.oTimes

            oPosTime.oMember.Prop("PPSOrderPosID") = oPos.oMember.lProp("PPSOrderPosID", 0)

            If oPosTime.bInsert(oclientinfo) = False Then
              Return False
            End If
          Next
        End If

        'Kosten einfügen
        '----------------
        If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or _
           oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Or _
           oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then

          ' Costs are handled like the times, by re-pointing and inserting the source cost
          ' objects.
          For Each oPosCost In oRefPos.oCosts

            oPosCost.oMember.Prop("PPSOrderPosID") = oPos.oMember.lProp("PPSOrderPosID", 0)

            If oPosCost.bInsert(oclientinfo) = False Then
              Return False
            End If
          Next
        End If


        If oPositions.bAdd(oPos, -1) = False Then
          oclientinfo.oErrors.bAdd((gsTranslate(oclientinfo, "Fehler beim Zuordnen der Position zur Positionsliste")))
          Return False
        End If

        ' The source's sub-order is copied by glCreatePPSOrderFromPPSOrder into a new order under
        ' lPPSOrderID, for the source's PosQuantity and unit, with empty parameters. The new ID is
        ' saved on the copy, and 0 counts as failure. Positions with a sub-order are not descended
        ' into here.
        If oRefPos.oMember.lProp("PPSSubOrderID", 0) Then
          Dim oSubOrderParams As New dorrador.Sys.Tools.DynamicObject
          lPPSOrderSubID = PPSOrderFunctions.glCreatePPSOrderFromPPSOrder(oclientinfo, oRefPos.oMember.lProp("PPSSubOrderID", 0), oRefPos.oMember.cProp("PosQuantity", 0), oRefPos.oMember.sProp("PosUnit", ""), lPPSOrderID, oSubOrderParams, bSetNoStartState)

          If lPPSOrderSubID = 0 Then
            Return False
          End If

          oPos.oMember.Prop("PPSSubOrderID") = lPPSOrderSubID

          If oPos.bSave(oclientinfo) = False Then
            Return False
          End If
        Else

          ' Without a sub-order, the source position becomes oBasePPSOrderPos for the next level,
          ' so its children are read from its own oPositions.
          If gbCreatePPSOrderPositionsFromPPSOrder(oclientinfo, lPPSOrderID, oBasePPSOrder, oRefPos, oPos.oMember.cProp("BaseQuantity", 0), _
                                                    oPos.oMember.cProp("BaseComponentQuantity", 0), oPos.oPositions, _
                                                    oPos.oMember, lLastOrderPosIndex, bSetNoStartState) Then
          Else
            Return False
          End If
        End If
      Next
      Return True
    Catch ex As Exception
      oclientinfo.oErrors.bAdd((gsTranslate(oclientinfo, "Die Positionen der Stückliste konnte nicht im Auftrag übernommen werden. unerwarteter Fehler:") & ex.Message))
      Return False
    End Try

  End Function

#End Region

#Region "PosPrint"

  ''' <summary>
  ''' erzeugt die HTML Druckdaten für die Positionen (rekursiv)
  ''' </summary>
  ''' <param name="oclientInfo"></param>
  ''' <param name="oPositions"></param>
  ''' <param name="oHTML"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Shared Function gbGetPPSOrderPosPrintHTML(ByVal oclientInfo As ClientInfo, _
                                                   ByVal oPositions As PPSOrderPositions, _
                                                   ByVal oHTML As FastString, _
                                                   ByVal sPosPrefix As String, _
                                                   ByVal cQuantity As Decimal) As Boolean

    Dim sTagB1 As String
    Dim sTagB2 As String
    Dim oPos As PPSOrderPos
    Dim oComponent As PPSOrder

    Dim sUnit As String


    ' Writes one five-cell HTML table row per printable position (IsPrintable -1): number with
    ' prefix, referenced name, description, formatted quantity and translated unit. Positions are
    ' walked depth-first. A position's sub-order, if any, is loaded and printed in its place, and
    ' non-printable positions still have their children printed. Errors are only logged through
    ' LogSysEvent, not added to oErrors.
    Try
      For Each oPos In oPositions
        If oPos.oMember.lProp("IsPrintable", 0) = -1 Then

          ' Component positions are printed in bold in every cell of their row.
          If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Then
            sTagB1 = "<B>"
            sTagB2 = "</B>"
          Else
            sTagB1 = ""
            sTagB2 = ""
          End If


          oHTML.bAppend("<TR>")

          oHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sTagB1)
          oHTML.bAppend(sPosPrefix & oPos.oMember.sProp("PosNumber", "") & "&nbsp;")
          oHTML.bAppend(sTagB2 & "</NOBR></TD>")

          oHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sTagB1)

          ' The printed quantity is cQuantity times ComponentQuantity; cQuantity 4 and
          ' ComponentQuantity 2.5 show 10. Components and products format it with the product's
          ' unit rules, documents and work processes print the bare number, and other types print
          ' nothing. The name cell shows the product or work-process description, or a blank for
          ' documents.
          Select Case oPos.lComponentPosTypeID
            Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent
              sUnit = ProductUnits.ProductUnit.gsFormatUnit(oclientInfo, _
                                                            oPos.oMember.lProp("ReferenceKeyID", 0), _
                                                            oPos.oMember.sProp("PosUnit", ""), cQuantity * oPos.oMember.cProp("ComponentQuantity", 0))
              oHTML.bAppend(gsGetEntityDesc(oclientInfo, "Products", oPos.oMember.sProp("ReferenceKeyID", ""), 1))

            Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument
              sUnit = gsCStr(cQuantity * oPos.oMember.cProp("ComponentQuantity", 0))
              oHTML.bAppend("&nbsp;")

            Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
              oHTML.bAppend(gsGetEntityDesc(oclientInfo, "Products", oPos.oMember.sProp("ReferenceKeyID", ""), 1))

              sUnit = ProductUnits.ProductUnit.gsFormatUnit(oclientInfo, _
                                                            oPos.oMember.lProp("ReferenceKeyID", 0), _
                                                            oPos.oMember.sProp("PosUnit", ""), cQuantity * oPos.oMember.cProp("ComponentQuantity", 0))

            Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess
              sUnit = gsCStr(cQuantity * oPos.oMember.cProp("ComponentQuantity", 0))
              oHTML.bAppend(gsGetEntityDesc(oclientInfo, "WorkProcesses", oPos.oMember.sProp("ReferenceKeyID", ""), 1))

            Case Else
              sUnit = ""
          End Select

          oHTML.bAppend(sTagB2 & "</NOBR></TD>")

          oHTML.bAppend("<TD width=""*"" class=""clsComb"" >" & sTagB1)
          oHTML.bAppend(oPos.oMember.sProp("DescriptionText", ""))
          oHTML.bAppend(sTagB2 & "</TD>")

          oHTML.bAppend("<TD align=""right"" class=""clsComb"" ><NOBR>" & sTagB1)
          oHTML.bAppend(sUnit)
          oHTML.bAppend(sTagB2 & "</NOBR></TD>")

          oHTML.bAppend("<TD  class=""clsComb"" ><NOBR>&nbsp;" & sTagB1)
          oHTML.bAppend(gsTranslate(oclientInfo, oPos.oMember.sProp("PosUnit", "")))
          oHTML.bAppend(sTagB2 & "</NOBR></TD>")


          oHTML.bAppend("</TR>")
        End If

        ' Sub-order positions are printed with this position's PosNumber and a dot as their
        ' prefix, so sub-order position 1 under position 3 prints as 3.1. The prefix does not
        ' include sPosPrefix, and cQuantity is passed on unchanged at every level.
        If oPos.oMember.lProp("PPSSubOrderID", 0) Then

          oComponent = New PPSOrder
          oComponent.bLoad(oclientInfo, oPos.oMember.lProp("PPSSubOrderID", 0))

          If gbGetPPSOrderPosPrintHTML(oclientInfo, oComponent.oPositions, oHTML, oPos.oMember.sProp("PosNumber", "") & ".", _
                                       cQuantity) = False Then
            Return False
          End If
        Else
          ' Children in the same order keep the incoming prefix, since the PosNumber values built
          ' in this class already contain the parent's number.
          If gbGetPPSOrderPosPrintHTML(oclientInfo, oPos.oPositions, oHTML, sPosPrefix, cQuantity) = False Then
            Return False
          End If
        End If

      Next

      Return True
    Catch ex As Exception
      oclientInfo.LogSysEvent("Unbekannter Fehler gsGetPPSOrderPosPrintHTML:" & ex.Message)

      Return False
    End Try

  End Function

#End Region

#Region "Private Helper"

  ''' <summary>
  ''' liefert die aktive StückListe für ein Produkt
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="lProductID"></param>
  ''' <param name="lVariantID"></param>
  ''' <returns></returns>
  Private Shared Function mlGetReleasedComponent(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                                 ByVal lProductID As Integer, _
                                                 ByVal lVariantID As Integer) As Integer
    ' Looks up the component with Status 1 for this product and variant, with 0 as the lookup
    ' default when nothing matches.
    Return glGetDBValue(oClientInfo, "ComponentID", "tdComponents", _
                        "ProductID=" & lProductID & " AND VariantID=" & lVariantID & " AND Status=1", 0, PublicEnums.wfEnumDataSources.wfDataSourceDefault)

  End Function


  ''' <summary>
  ''' liefert den Beschreibungstext der Positon
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="lComponentPosTypeID"></param>
  ''' <param name="lReferenceKeyID"></param>
  ''' <param name="lReferenceKeyVariantID"></param>
  ''' <returns></returns>
  Private Shared Function msGetDescription(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal lComponentPosTypeID As Integer, _
                                           ByVal lReferenceKeyID As Integer, _
                                           ByVal lReferenceKeyVariantID As Integer) As String
    ' For products, Name1 is followed by a dash and the variant description when a variant ID is
    ' given. Work processes and documents use their own description columns. Component positions
    ' and any other type get an empty string.
    Select Case lComponentPosTypeID
      Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
        msGetDescription = gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" & lReferenceKeyID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

        If lReferenceKeyVariantID Then
          msGetDescription = msGetDescription & "-" & gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & lReferenceKeyVariantID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
        End If

      Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess
        msGetDescription = gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" & lReferenceKeyID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument
        msGetDescription = gsGetDBValue(oClientInfo, "DocumentDesc", "tdDocuments", "DocumentID=" & lReferenceKeyID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      Case Else
        msGetDescription = ""

    End Select


  End Function


  ''' <summary>
  ''' einfügen der Zeiten in die PPSOrderPos-Zeiten Tabelle
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="oPos"></param>
  ''' <returns></returns>
  Private Shared Function mbSetTimeValues(ByVal oClientInfo As ClientInfo, ByVal oPos As PPSOrderPos) As Boolean

    Dim lResourceID As Integer
    Dim oPosTime As PPSOrderPosTime
    Dim oRS As Recordset

    'Arbeitsplatz bestimmen
    '----------------------
    If oPos.oMember.lProp("WorkCenterID", 0) Then
      ' When the position names a work center, that center's resource is the fallback for time
      ' rows that name neither a resource nor a resource group.
      lResourceID = glGetDBValue(oClientInfo, "ResourceID", "tdWorkcenters", "WorkCenterID=" & oPos.oMember.lProp("WorkCenterID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceDefault)
    End If

    'Zeiten kopieren, Parameter aus Arbeitsgang beziehen
    '---------------------------------------------------
    oRS = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessTimes", "WorkProcessID=" & oPos.oMember.lProp("ReferenceKeyID", 0), "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

    With oRS
      While .EOF = False
        oPosTime = New PPSOrderPosTime

        If gbInit(oPosTime.oMember, oRS) = False Then
          oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Fehler beim Einlesen der Zeiteigenschaften des Arbeitsgangs")))
          Return False
        End If

        oPosTime.oMember.Prop("PPSOrderPosID") = oPos.oMember.lProp("PPSOrderPosID", 0)

        ' Example: a row with ResourceID 0 and ResourceGroupID 0 takes the work center's resource,
        ' while a row with only a resource group keeps resource 0.
        If (oPosTime.oMember.lProp("ResourceID", 0) = 0) And (oPosTime.oMember.lProp("ResourceGroupID", 0) = 0) And (lResourceID <> 0) Then
          'Resource Übergeben aus Arbeitsplatz
          oPosTime.oMember.Prop("ResourceID") = lResourceID
        End If

        If oPosTime.bInsert(oClientInfo) = False Then
          oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Die Positionszeit konnte nicht eingefügt werden.")))
          Return False
        End If
        oPos.oTimes.bAdd(oPosTime, -1)

        .MoveNext()
      End While
    End With

    'Full Resource Times Übernehmen
    '-------------------------------
    oRS = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResourceTimes", "WorkProcessID=" & oPos.oMember.lProp("ReferenceKeyID", 0), "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

    With oRS
      While .EOF = False
        oPosTime = New PPSOrderPosTime

        If gbInit(oPosTime.oMember, oRS) = False Then
          oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Fehler beim Einlesen der Zeiteigenschaften des Arbeitsgangs")))
          Return False
        End If

        oPosTime.oMember.Prop("PPSOrderPosID") = oPos.oMember.lProp("PPSOrderPosID", 0)

        If (oPosTime.oMember.lProp("ResourceID", 0) = 0) And (oPosTime.oMember.lProp("ResourceGroupID", 0) = 0) And (lResourceID <> 0) Then
          'Resource Übergeben aus Arbeitsplatz
          oPosTime.oMember.Prop("ResourceID") = lResourceID
        End If

        If oPosTime.bInsert(oClientInfo) = False Then
          oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Die Positionszeit konnte nicht eingefügt werden.")))
          Return False
        End If
        oPos.oTimes.bAdd(oPosTime, -1)

        .MoveNext()
      End While

    End With
    Return True

  End Function

  ''' <summary>
  ''' einfügen der Kostensätze in die PPSOrderPos-Kosten Tabelle
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="oPos"></param>
  ''' <returns></returns>
  Private Shared Function mbSetCostValues(ByVal oClientInfo As ClientInfo, ByVal oPos As PPSOrderPos) As Boolean

    Dim lResourceID As Integer
    Dim oPosCost As PPSOrderPosCost
    Dim oRS As Recordset

    ' Only work process positions get cost rows, copied from tdWorkProcessCosts and then
    ' tdWorkProcessResourceCosts with the same work-center resource fallback as the times. Any
    ' other type returns True without writing anything.
    If oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
      'Arbeitsplatz bestimmen
      '----------------------
      If oPos.oMember.lProp("WorkCenterID", 0) Then
        lResourceID = glGetDBValue(oClientInfo, "ResourceID", "tdWorkcenters", "WorkCenterID=" & oPos.oMember.lProp("WorkCenterID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceDefault)
      End If

      'Kosten kopieren, Parameter aus Arbeitsgang beziehen
      '---------------------------------------------------
      oRS = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessCosts", "WorkProcessID=" & oPos.oMember.lProp("ReferenceKeyID", 0), "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      With oRS
        While .EOF = False
          oPosCost = New PPSOrderPosCost

          If gbInit(oPosCost.oMember, oRS) = False Then
            oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Fehler beim Einlesen der Arbeitsgangkosten")))
            Return False
          End If

          oPosCost.oMember.Prop("PPSOrderPosID") = oPos.oMember.lProp("PPSOrderPosID", 0)

          If (oPosCost.oMember.lProp("ResourceID", 0) = 0) And (oPosCost.oMember.lProp("ResourceGroupID", 0) = 0) And (lResourceID <> 0) Then
            'Resource Übergeben aus Arbeitsplatz
            oPosCost.oMember.Prop("ResourceID") = lResourceID
          End If

          If oPosCost.bInsert(oClientInfo) = False Then
            oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Die Arbeitsgangkosten konnte nicht eingefügt werden.")))
            Return False
          End If

          oPos.oCosts.bAdd(oPosCost, -1)

          .MoveNext()
        End While
      End With

      'Full Resource Costs Übernehmen
      '-------------------------------
      oRS = grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResourceCosts", "WorkProcessID=" & oPos.oMember.lProp("ReferenceKeyID", 0), "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

      With oRS
        While .EOF = False
          oPosCost = New PPSOrderPosCost

          If gbInit(oPosCost.oMember, oRS) = False Then
            oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Fehler beim Einlesen der Arbeitsgangkosten (Resourcen)")))
            Return False
          End If

          oPosCost.oMember.Prop("PPSOrderPosID") = oPos.oMember.lProp("PPSOrderPosID", 0)

          If (oPosCost.oMember.lProp("ResourceID", 0) = 0) And (oPosCost.oMember.lProp("ResourceGroupID", 0) = 0) And (lResourceID <> 0) Then
            'Resource Übergeben aus Arbeitsplatz
            oPosCost.oMember.Prop("ResourceID") = lResourceID
          End If

          If oPosCost.bInsert(oClientInfo) = False Then
            oClientInfo.oErrors.bAdd((gsTranslate(oClientInfo, "Die Arbeitsgangkosten konnte nicht eingefügt werden. (Resourcen)")))
            Return False
          End If
          oPos.oCosts.bAdd(oPosCost, -1)

          .MoveNext()
        End While

      End With

    End If

    Return True

  End Function


  ''' <summary>
  ''' setzt den Status auf neue Positionsmenge
  ''' </summary>
  ''' <param name="oClientinfo"></param>
  ''' <param name="oPPSOrder"></param>
  ''' <param name="oPos"></param>
  ''' <param name="oParentPos"></param>
  ''' <param name="cParentQuantity"></param>
  ''' <returns></returns>
  Private Shared Function mbSetState(ByVal oClientinfo As ClientInfo, _
                                     ByVal oPPSOrder As PPSOrder, _
                                     ByVal oPos As PPSOrderPos, _
                                     ByVal oParentPos As PPSOrderPos, _
                                     ByVal cParentQuantity As Decimal, _
                                     ByVal bReduceQuantity As Boolean) As Boolean
    Dim cState As Decimal
    Dim lState As Integer
    Dim oPPSOrderPositions As PPSOrderPositions

    ' Books the position's quantity for each of the five position states through
    ' gbSetOrderPosState, using a one-element collection that holds only oPos. Each target
    ' quantity is the parent position's state quantity, or the order's when there is no parent,
    ' divided by cParentQuantity. The order's fourth state comes from cState4 rather than from
    ' oStates.
    Try
      oPPSOrderPositions = New PPSOrderPositions
      oPPSOrderPositions.bAdd(oPos, -1)
      'Auftrag / Positionsstatus einfügen
      '--------------------------------------------------------
      If bReduceQuantity = False Then
        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateConfirmed
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State1", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State1", 0) / cParentQuantity
        End If

        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, True, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Erfasst Status)")))

          Return False
        End If

        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStatePlanned
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State2", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State2", 0) / cParentQuantity
        End If
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, True, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Eingeplant Status)")))

          Return False
        End If

        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateReleasedToProduction
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State3", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State3", 0) / cParentQuantity
        End If
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, True, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Freigegeben Status)")))

          Return False
        End If

        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateConfirmedInProduction
        If oParentPos Is Nothing Then
          cState = oPPSOrder.cState4(oClientinfo) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State4", 0) / cParentQuantity
        End If
        ' The last two states pass False as the sixth argument, whereas the first three pass True.
        ' The reducing branch keeps the same pairing.
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, False, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Rückmelde Status)")))

          Return False
        End If

        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateInProductionFinishConfirmed
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State5", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State5", 0) / cParentQuantity
        End If

        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, False, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Rückmelde Status)")))

          Return False
        End If

      Else
        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateInProductionFinishConfirmed
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State5", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State5", 0) / cParentQuantity
        End If
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, False, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Rückmelde Status)")))

          Return False
        End If

        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateConfirmedInProduction
        If oParentPos Is Nothing Then
          cState = oPPSOrder.cState4(oClientinfo) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State4", 0) / cParentQuantity
        End If
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, False, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Rückmelde Status)")))

          Return False
        End If


        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateReleasedToProduction
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State3", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State3", 0) / cParentQuantity
        End If
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, True, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Freigegeben Status)")))

          Return False
        End If

        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStatePlanned
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State2", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State2", 0) / cParentQuantity
        End If
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, True, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Eingeplant Status)")))

          Return False
        End If

        lState = PPSEnums.wfEnumPPSOrderPosStates.wfPPSOrderPosStateConfirmed
        If oParentPos Is Nothing Then
          cState = oPPSOrder.oStates.cProp("State1", 0) / cParentQuantity
        Else
          cState = oParentPos.oStates.cProp("State1", 0) / cParentQuantity
        End If
        If PPSOrderPosStateFunctions.gbSetOrderPosState(oClientinfo, oPPSOrder, oPPSOrderPositions, lState, cState, True, True, PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeUnknown, bReduceQuantity) = False Then
          oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position (Erfasst Status)")))

          Return False
        End If

      End If

      Return True
    Catch ex As Exception
      oClientinfo.oErrors.bAdd((gsTranslate(oClientinfo, "Unbekannter Fehler beim Einfügen einer neuen Position (Status)") & ex.Message))
      Return False
    End Try

  End Function
#End Region

#Region "glGet Orderstocks"

  ''' <summary>
  ''' liefert den Auslagerungslagerplatz
  ''' </summary>
  ''' <param name="oClientInfo"></param>
  ''' <param name="lProductID"></param>
  ''' <returns></returns>
  Public Shared Function glGetWarehouseOut(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                                           ByVal lProductID As Integer) As Integer
    Dim lDivisionDependency As Integer
    Dim sWhere As String
    Dim lWarehouseOutID As Integer
    Dim oRS_ProductData As Recordset
    Dim oRs As Recordset

    ' Finds the production stock-out warehouse of a product from tdProductStockInfo. Products
    ' without division dependency use the row with DivisionNr 0, and all others use the row of the
    ' client's current division. ManufacturingWarehouseOut takes precedence, with MainWarehouse as
    ' the fallback. The result is 0 when the product or its stock info row is absent, or when both
    ' fields are 0.
    oRS_ProductData = grsGetDBRecordset(oClientInfo, "DivisionDependency", "tdProducts", _
                               "ProductID=" & lProductID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

    If oRS_ProductData.EOF Then
      Return 0
    End If

    lDivisionDependency = oRS_ProductData.Item("DivisionDependency").lValue

    sWhere = "ProductID=" & lProductID

    If lDivisionDependency = 0 Then
      sWhere = sWhere & " and DivisionNr=0"
    Else
      sWhere = sWhere & " and DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr
    End If

    oRs = grsGetDBRecordset(oClientInfo, "ManufacturingWarehouseOut,MainWarehouse", "tdProductStockInfo", sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

    If oRs.EOF Then
      Return 0
    End If

    ' lWarehouseOutID is still 0 here, so this first check always takes ManufacturingWarehouseOut.
    If lWarehouseOutID = 0 Then
      lWarehouseOutID = oRs.Item("ManufacturingWarehouseOut").lValue
    End If

    If lWarehouseOutID = 0 Then
      lWarehouseOutID = oRs.Item("MainWarehouse").lValue
    End If

    Return lWarehouseOutID
  End Function

#End Region

End Class
