' Links production orders to stock reservations, with one reservation header per order and one
' reservation position per order position. glAddReservationPosition is the entry point; it calls
' glCreateReservation, which either reuses the ReservationID already stored on the order or
' inserts a new header and saves its ID back onto the order. Later positions of the same order
' therefore attach to the same header. gbUseReservation only reads the general property
' UseReservation, which defaults to False. Failures are added to oclientinfo.oErrors and signalled
' by a return value of 0 instead of an exception.
Imports wfBaseProductUnits
Public Class PPSOrderPosReservationFunctions
    Public Shared Function gbUseReservation(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo) As Boolean
        Return dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oclientinfo, "UseReservation", False)

    End Function
    ''' <summary>
    ''' Returns the order's reservation ID, or 0 on any failure. Because the new ID is written back
    ''' to the order and checked on entry, each order gets at most one header.
    ''' </summary>
    Public Shared Function glCreateReservation(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal oPPSOrder As dorrador.BusinessTasks.PPS.PPSOrders.PPSOrder) As Integer
        Dim oReservation As dorrador.BusinessTasks.Stock.StockReservation.Reservation = New dorrador.BusinessTasks.Stock.StockReservation.Reservation
        Dim lReservationID As Integer
        Try
            ' An order that already carries a positive ReservationID is returned unchanged, so
            ' repeated calls from each position share one header.
            If oPPSOrder.oMember.get_lProp("ReservationID", 0) > 0 Then
                Return oPPSOrder.oMember.get_lProp("ReservationID", 0)
            End If

            ' The header points back to the order through its PPSOrderID, paired with entity ID
            ' 11000.
            oReservation.oMember.set_Prop("ShowReferenceID", oPPSOrder.oMember.get_lProp("PPSOrderID", 0))
            oReservation.oMember.set_Prop("ShowReferenceEntityID", 11000)


            oReservation.oMember.set_Prop("DivisionNr", oPPSOrder.oMember.get_lProp("DivisionNr", 0))
            ' Matchcode joins the number and description with one space, e.g. number A100 with
            ' description Frame gives "A100 Frame".
            oReservation.oMember.set_Prop("Matchcode", oPPSOrder.oMember.get_sProp("PPSOrderNumber", "") & " " & oPPSOrder.oMember.get_sProp("DescriptionText", ""))
            oReservation.oMember.set_Prop("AddressID", oPPSOrder.lGetAddressID(oclientinfo))
            If Not oReservation.bInsert(oclientinfo) Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Reservierung kann nicht angelegt werden"))
                Return 0
            End If
            ' The ID is read back after the insert, because the header has none before it.
            lReservationID = oReservation.oMember.get_lProp("ReservationID", 0)
            oPPSOrder.oMember.set_Prop("ReservationID", lReservationID)
            ' The order must be saved so that the stored ReservationID is found by the next call;
            ' a failed save returns 0.
            If Not oPPSOrder.bSave(oclientinfo) Then Return 0

            Return lReservationID
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler beí der Anlage der Reservierung:") & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the new reservation position ID. It returns -1 when the already assigned quantity
    ''' covers cQuantity, and 0 on failure, including any exception, since Exit Function leaves the
    ''' Integer default.
    ''' </summary>
    Public Shared Function glAddReservationPosition(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal oPPSOrder As dorrador.BusinessTasks.PPS.PPSOrders.PPSOrder, ByVal oPPSOrderPos As dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderPos, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Integer
        Dim oReservationPosition As dorrador.BusinessTasks.Stock.StockReservation.ReservationPosition
        Dim cQuantityToReserved As Decimal
        Dim cQuantityReserved As Decimal
        Dim cQuantityBase As Decimal
        Dim lReservationPosID As Integer
        Dim sVariantInfo As String


        Try

            oReservationPosition = New dorrador.BusinessTasks.Stock.StockReservation.ReservationPosition
            ' Sums the base quantities already assigned to stock for every reservation position of
            ' this order position (RelReferenceEntityID 11100). The left joins let positions
            ' without assignments contribute nothing, and 0D is passed as the default.
            cQuantityReserved = CDec(dorrador.Sys.Data.DataMethods.gcGetDBValue(oclientinfo, "sum(tdStockReservationAssignStocks.BaseQuantity) as Assigned ", "tdStockReservationPositions left join tdStockReservationPosAssignments on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID", "RelReferenceEntityID=11100 and RelReferenceID=" & oPPSOrderPos.oMember.get_lProp("PPSOrderPosID", 0), 0D))
            ' Only the uncovered part is reserved: cQuantity 10 with 4 assigned reserves 6, while
            ' cQuantity 5 with 5 or more assigned returns -1.
            cQuantityToReserved = cQuantity - cQuantityReserved
            If cQuantityToReserved <= 0 Then Return -1

            ' Converts the remaining quantity from the position unit for the product in
            ' ReferenceKeyID, writing the result into cQuantityBase.
            dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oclientinfo, cQuantityToReserved, oPPSOrderPos.oMember.get_sProp("PosUnit", ""), oPPSOrderPos.oMember.get_lProp("ReferenceKeyID", 0), cQuantityBase)


            sVariantInfo = oPPSOrderPos.gsGetVariantInfo(oclientinfo, cQuantityToReserved)


            ' Gets or creates the order's reservation header; an ID of 0 means glCreateReservation
            ' has already logged the error.
            oReservationPosition.oMember.set_Prop("ReservationID", PPSOrderPosReservationFunctions.glCreateReservation(oclientinfo, oPPSOrder))
            If oReservationPosition.oMember.get_lProp("ReservationID", 0) = 0 Then Return 0
            oReservationPosition.oMember.set_Prop("ProductID", oPPSOrderPos.oMember.get_lProp("ReferenceKeyID", 0))
            oReservationPosition.oMember.set_Prop("VariantInfo", sVariantInfo)
            oReservationPosition.oMember.set_Prop("Quantity", cQuantityBase)
            oReservationPosition.oMember.set_Prop("Unit", oPPSOrderPos.oMember.get_sProp("PosUnit", ""))
            ' Both the reservation end and the delivery date come from the position's
            ' DeliveryDate, which is Date.MinValue when unset.
            oReservationPosition.oMember.set_Prop("ReservationUntil", oPPSOrderPos.oMember.get_dtProp("DeliveryDate", Date.MinValue))
            oReservationPosition.oMember.set_Prop("DeliveryDate", oPPSOrderPos.oMember.get_dtProp("DeliveryDate", Date.MinValue))
            oReservationPosition.oMember.set_Prop("RelReferenceID", oPPSOrderPos.oMember.get_lProp("PPSOrderPosID", 0))
            oReservationPosition.oMember.set_Prop("RelReferenceEntityID", 11100)

            If Not oReservationPosition.bInsert(oclientinfo) Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beí dem Einfügen einer der Reservierungposition"))
                Return 0
            End If
            lReservationPosID = oReservationPosition.oMember.get_lProp("ReservationPosID", 0)
            ' An insert that reports success but leaves no ID is also treated as a failure.
            If lReservationPosID = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beí dem Einfügen einer der Reservierungposition"))
                Return 0
            End If
            ' Automatic stock assignment runs only when AutoAssignmentProducts is -1, the position
            ' is a product and glProductDimensions returns 0. The non-short-circuit And evaluates
            ' both of the outer conditions.
            If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "AutoAssignmentProducts") = -1 And oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then
                If PPSOrderStockFunctions.glProductDimensions(oclientinfo, oPPSOrderPos.oMember.get_lProp("ReferenceKeyID", 0), True) = 0 Then
                    ' Assigns the new position against the position's outgoing warehouse, variant
                    ' ID and variant info; if the assignment fails, the function returns 0.
                    If Not dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gbAssignReservation(oclientinfo, lReservationPosID, oPPSOrderPos.oMember.get_lProp("WarehouseOut", 0), oPPSOrderPos.oMember.get_lProp("ReferenceKeyVariantID", 0), sVariantInfo) Then
                        oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beí der Zuordnung der Reservierungposition"))
                        Return 0
                    End If
                End If

            End If
            Return lReservationPosID
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler beí dem Einfügen einer der Reservierungposition:") & ex.Message)
            Exit Function
        End Try
    End Function

End Class
