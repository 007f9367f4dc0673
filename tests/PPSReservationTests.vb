Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: stock reservations of the parts production orders need.</summary>
<Collection("Core")>
Public Class PPSReservationTests
    ''' <summary>
    ''' Collection fixture; each test builds its own ClientInfo from it.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>With reservations in use, a new order reserves its parts, and the stock on hand is assigned (AutoAssignmentProducts).</summary>
    <Fact>
    Public Sub NewOrderReservesItsParts()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        gSetWarehouses(oClientInfo, lPartID, 2, 1)
        ' Only 4 parts are put in stock, in warehouse 1.
        gAddStock(oClientInfo, lPartID, 1, 4D)
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "UseReservationProducts", "-1")
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "AutoAssignmentProducts", "-1")
        ' Reservations are switched on both as PPS properties and as a general property before the
        ' order is created, so that its creation reserves parts.
        Assert.True(dorrador.Sys.Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "UseReservation", "-1"))
        Try
            ' 2 products at 3 parts each need 6 parts.
            Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk")

            Assert.True(lPPSOrderID > 0, oClientInfo.oErrors.sErrText)
            Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
            ' The reservation is tied to the order (entity 11000) and its part position (entity
            ' 11100) and covers the full need of 6.
            Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT p.Quantity FROM tdStockReservationPositions p INNER JOIN tdStockReservations r ON r.ReservationID = p.ReservationID WHERE r.ShowReferenceID=@p0 AND r.ShowReferenceEntityID=11000 AND p.RelReferenceID=@p1 AND p.RelReferenceEntityID=11100", lPPSOrderID, lPPSOrderPosID))
            ' Only the 4 on hand can be assigned to the position, fewer than the 6 reserved.
            Assert.Equal(4D, gcPPSValue(oClientInfo, "SELECT SUM(s.BaseQuantity) FROM tdStockReservationPositions p INNER JOIN tdStockReservationPosAssignments a ON a.ReservationPosID = p.ReservationPosID INNER JOIN tdStockReservationAssignStocks s ON s.ReservationPosAssignID = a.ReservationPosAssignID WHERE p.RelReferenceID=@p0", lPPSOrderPosID))
        Finally
            ' Cleared in Finally so that the general property does not stay set after a failed
            ' assertion.
            dorrador.Sys.Main.GeneralProperties.gbSetGeneralProperty(oClientInfo, "UseReservation", "")
        End Try
    End Sub

End Class
