Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Stock.StockReservation

    ''' <summary>
    ''' A stock reservation head (tdStockReservations) for a document of another module, named by
    ''' ShowReferenceEntityID / ShowReferenceID.
    ''' </summary>
    Public Class Reservation

        ''' <summary>
        ''' Holds the head's column values. bInsert reads ShowReferenceID, ShowReferenceEntityID,
        ''' DivisionNr, Matchcode and AddressID from it, each falling back to 0 or empty text when
        ''' absent, and writes ReservationID back into it.
        ''' </summary>
        Public oMember As New DynamicObject

        ''' <summary>
        ''' Inserts the reservation; its new ID is put into oMember("ReservationID").
        ''' </summary>
        Public Function bInsert(ByVal oClientInfo As ClientInfo) As Boolean
            Dim lReservationID As Integer

            Try
                ' The ID is drawn before the INSERT runs. If the INSERT throws, the Catch reports
                ' it and oMember gets no ReservationID.
                lReservationID = RecordID.glGetNextRecordID(oClientInfo, "tdStockReservations")
                ' CreationUser and CreationDate come from the current client user and the clock,
                ' not from oMember. IsComplete starts at 0, the flag gbSetAllComplete later sets
                ' to -1.
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockReservations (ReservationID, ShowReferenceID, ShowReferenceEntityID, DivisionNr, Matchcode, AddressID, CreationUser, CreationDate, IsComplete) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 0)",
                                       lReservationID, oMember.lProp("ShowReferenceID", 0), oMember.lProp("ShowReferenceEntityID", 0), oMember.lProp("DivisionNr", 0),
                                       oMember.sProp("Matchcode", ""), oMember.lProp("AddressID", 0), oClientInfo.oClientProperties.sCurrentUser, Date.Now)
                ' Set only after the INSERT succeeded, so positions can take this ID as their
                ' ReservationID.
                oMember.set_Prop("ReservationID", lReservationID)
                Return True
            Catch ex As Exception
                ' The exception text is appended to the translated message in the client's error
                ' list, and the caller gets False instead of an exception.
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Reservierung konnte nicht gespeichert werden:") & ex.Message)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' One reserved product quantity (tdStockReservationPositions), in the base unit, tied to a
    ''' record of another module by RelReferenceEntityID / RelReferenceID.
    ''' </summary>
    Public Class ReservationPosition

        ''' <summary>
        ''' Carries the position's columns. ReservationID must already be set, such as the one
        ''' Reservation.bInsert writes into its own oMember.
        ''' </summary>
        Public oMember As New DynamicObject

        ''' <summary>
        ''' Inserts the position; its new ID is put into oMember("ReservationPosID").
        ''' </summary>
        Public Function bInsert(ByVal oClientInfo As ClientInfo) As Boolean
            Dim lReservationPosID As Integer

            Try
                ' A position without a head is refused before glGetNextRecordID is called, so no
                ' record ID is drawn for it.
                If oMember.lProp("ReservationID", 0) = 0 Then
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Reservierungsposition hat keine Reservierung."))
                    Return False
                End If
                lReservationPosID = RecordID.glGetNextRecordID(oClientInfo, "tdStockReservationPositions")
                ' Quantity is stored as given, in the unit named by Unit. Absent dates are read as
                ' Date.MinValue and passed through BTDataAccess.gvDate before binding. IsComplete
                ' starts at 0.
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockReservationPositions (ReservationPosID, ReservationID, ProductID, VariantInfo, Quantity, Unit, ReservationUntil, DeliveryDate, RelReferenceID, RelReferenceEntityID, IsComplete) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 0)",
                                       lReservationPosID, oMember.lProp("ReservationID", 0), oMember.lProp("ProductID", 0), oMember.sProp("VariantInfo", ""),
                                       oMember.cProp("Quantity", 0), oMember.sProp("Unit", ""), BTDataAccess.gvDate(oMember.dtProp("ReservationUntil", Date.MinValue)),
                                       BTDataAccess.gvDate(oMember.dtProp("DeliveryDate", Date.MinValue)), oMember.lProp("RelReferenceID", 0), oMember.lProp("RelReferenceEntityID", 0))
                oMember.set_Prop("ReservationPosID", lReservationPosID)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Reservierungsposition konnte nicht gespeichert werden:") & ex.Message)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Works on reservations by their IDs: completing a whole reservation, assigning warehouse
    ''' stock to a position and reading a position's variant info.
    ''' </summary>
    Public Class ReservationFunctions

        ''' <summary>
        ''' Marks a reservation and all its positions complete, which releases the reserved
        ''' quantities.
        ''' </summary>
        Public Shared Function gbSetAllComplete(ByVal oClientInfo As ClientInfo, ByVal lReservationID As Integer) As Boolean
            Try
                ' Positions are closed before the head, both with -1 as the completed flag. An ID
                ' with no rows changes nothing and still returns True.
                BTDataAccess.glExecute(oClientInfo, "UPDATE tdStockReservationPositions SET IsComplete=-1 WHERE ReservationID=@p0", lReservationID)
                BTDataAccess.glExecute(oClientInfo, "UPDATE tdStockReservations SET IsComplete=-1 WHERE ReservationID=@p0", lReservationID)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Reservierung konnte nicht abgeschlossen werden:") & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Assigns stock of a warehouse to a reservation position. Without cQuantity the still
        ''' unassigned quantity of the position is assigned. Unless bOverbook, no more than the
        ''' warehouse stock is assigned; with bPartial a smaller assignment than asked is kept,
        ''' otherwise nothing is assigned when the stock does not cover it.
        ''' </summary>
        Public Shared Function gbAssignReservation(ByVal oClientInfo As ClientInfo, ByVal lReservationPosID As Integer, ByVal lWarehouseID As Integer, ByVal lVariantID As Integer, ByVal sVariantInfo As String,
                                                   Optional ByVal cQuantity As Decimal = 0, Optional ByVal bOverbook As Boolean = False, Optional ByVal bPartial As Boolean = True) As Boolean
            Dim rs As Recordset
            Dim cOpen As Decimal
            Dim cStock As Decimal
            ' Links the assignment row to the stock row inserted right after it.
            Dim lAssignID As Integer

            Try
                rs = BTDataAccess.grsQuery(oClientInfo, "SELECT ProductID, Quantity FROM tdStockReservationPositions WHERE ReservationPosID=@p0", lReservationPosID)
                If rs.EOF Then
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Reservierungsposition wurde nicht gefunden."))
                    Return False
                End If
                ' The open quantity is the position's Quantity minus the base quantities already
                ' booked through its assignments' stock rows. Example: Quantity 10 with earlier
                ' assignments of 3 and 2 gives cOpen 5.
                cOpen = rs("Quantity").cValue - BTDataAccess.gcScalarDec(oClientInfo, "SELECT SUM(s.BaseQuantity) FROM tdStockReservationPosAssignments a INNER JOIN tdStockReservationAssignStocks s ON s.ReservationPosAssignID = a.ReservationPosAssignID WHERE a.ReservationPosID=@p0", lReservationPosID)
                ' A zero request, or one above the open quantity, becomes the open quantity. With
                ' cOpen 5, asking 0 or 8 gives 5, while asking 4 keeps 4.
                If cQuantity = 0 Or cQuantity > cOpen Then cQuantity = cOpen
                If Not bOverbook Then
                    ' Stock is read for the position's product in the given variant and warehouse.
                    ' It is skipped entirely when bOverbook is set.
                    cStock = StockMain.StockProductInfo.gcGetWarehouseStock(oClientInfo, rs("ProductID").lValue, lVariantID, lWarehouseID, 0)
                    If cQuantity > cStock Then
                        ' Example: 5 asked, stock 3. With bPartial, 3 is assigned. Without it,
                        ' nothing is written and the result is True, just as for a full
                        ' assignment.
                        If Not bPartial Then Return True
                        cQuantity = cStock
                    End If
                End If
                ' Ends without writing for a fully assigned position (cOpen 0), an over-assigned
                ' one (cOpen negative) and zero or negative stock. True is returned in each case.
                If cQuantity <= 0 Then Return True

                lAssignID = RecordID.glGetNextRecordID(oClientInfo, "tdStockReservationPosAssignments")
                ' Each call adds a new assignment row with one stock row beneath it holding the
                ' quantity. Earlier assignments to the same warehouse and variant are not merged.
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockReservationPosAssignments (ReservationPosAssignID, ReservationPosID, WarehouseID, VariantID, VariantInfo) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                       lAssignID, lReservationPosID, lWarehouseID, lVariantID, sVariantInfo)
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockReservationAssignStocks (ReservationAssignStockID, ReservationPosAssignID, BaseQuantity) VALUES (@p0, @p1, @p2)",
                                       RecordID.glGetNextRecordID(oClientInfo, "tdStockReservationAssignStocks"), lAssignID, cQuantity)
                Return True
            Catch ex As Exception
                ' Any failure along the way, including the stock lookup, is reported here and
                ' answered with False. Rows already inserted are not removed.
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Reservierung konnte nicht zugeordnet werden:") & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The variant info of a reservation position: the one of its first assignment, else its
        ''' own.
        ''' </summary>
        Public Shared Function gsXMLGetVariantInfo(ByVal oClientInfo As ClientInfo, ByVal lReservationPosID As Integer) As String
            Dim rs As Recordset

            ' Only assignments with non-empty VariantInfo count, and the one with the lowest
            ' ReservationPosAssignID wins.
            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT VariantInfo FROM tdStockReservationPosAssignments WHERE ReservationPosID=@p0 AND VariantInfo <> '' ORDER BY ReservationPosAssignID", lReservationPosID)
            If Not rs.EOF Then Return rs("VariantInfo").sValue
            ' Falls back to the position's own VariantInfo. An unknown position yields empty text.
            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT VariantInfo FROM tdStockReservationPositions WHERE ReservationPosID=@p0", lReservationPosID)
            If rs.EOF Then Return ""
            Return rs("VariantInfo").sValue
        End Function

    End Class

End Namespace
