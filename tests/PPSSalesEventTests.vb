Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports dorrador.BusinessTasks.Sales.Orders
Imports Xunit

''' <summary>Part 009: its sales-order event handlers, run by the framework's dispatcher.</summary>
<Collection("Core")>
Public Class PPSSalesEventTests
    ''' <summary>
    ''' Collection fixture; each test takes a fresh ClientInfo from it.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>A saved sales order with two positions (5 and 2) of a made product.</summary>
    Private Function moSaveSalesOrder(ByVal oClientInfo As ClientInfo, ByRef lOrderPosID As Integer, ByRef lProductID As Integer) As SalesOrder
        ' The product's bill of materials needs 2 of one new part per piece, which is enough for
        ' the save to create production orders.
        lProductID = glNewProduct(oClientInfo, 8)
        glNewBOM(oClientInfo, lProductID, glNewProduct(oClientInfo, 1), 2D)
        Dim oOrder As SalesOrder = goNewSalesOrder(oClientInfo, glNewSalesOrderType(oClientInfo, False), lProductID, 5D, New Date(2027, 3, 10))
        ' A second order of the same type is built only to lend its one position of 2, which is
        ' added to oOrder. Both positions therefore share the product and the delivery date.
        oOrder.Positions.bAdd(goNewSalesOrder(oClientInfo, oOrder.oMember.lProp("OrderType"), lProductID, 2D, New Date(2027, 3, 10)).Positions(0))
        ' The save runs the sales-order event handlers, and the tests below check what those
        ' handlers wrote.
        Assert.True(SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder) > 0)
        ' The position ID is read after the save because it is assigned there; lOrderPosID always
        ' refers to the 5-piece position.
        lOrderPosID = oOrder.Positions(0).oMember.lProp("OrderPosID")
        Return oOrder
    End Function

    ''' <summary>The production orders of the order's positions.</summary>
    Private Function mcCountPPSOrders(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder) As Decimal
        ' Counts production orders over both positions, so 2 means neither was deleted.
        Return gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrders WHERE SalesOrderPosID IN (@p0, @p1)", oOrder.Positions(0).oMember.lProp("OrderPosID"), oOrder.Positions(1).oMember.lProp("OrderPosID"))
    End Function

    <Fact>
    Public Sub SavingSalesOrderCreatesProductionOrder()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lOrderPosID, lProductID As Integer

        moSaveSalesOrder(oClientInfo, lOrderPosID, lProductID)

        ' The production order is found through its SalesOrderPosID link to the first position.
        Dim lPPSOrderID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderID FROM tdPPSOrders WHERE SalesOrderPosID=@p0", lOrderPosID))
        Assert.True(lPPSOrderID > 0, oClientInfo.oErrors.sErrText)
        ' The production quantity equals the position's 5.
        Assert.Equal(5D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
        ' The end date is the delivery date less WaitDaysScheduling (2).
        Assert.Equal(New Date(2027, 3, 8), CDate(gvPPSValue(oClientInfo, "SELECT NextEnddate FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID)))
        ' The position is marked with -1 once its production order exists.
        Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT PPSOrderCreated FROM tdSalesOrderPos WHERE OrderPosID=@p0", lOrderPosID))
    End Sub

    ''' <summary>A made product without a released bill of materials: the order is saved, the handler's message reaches the caller.</summary>
    <Fact>
    Public Sub SavingSalesOrderReportsMissingBOM()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        ' A product of kind 8 with no bill of materials at all, so the handler has no released
        ' version to use.
        Dim oOrder As SalesOrder = goNewSalesOrder(oClientInfo, glNewSalesOrderType(oClientInfo, False), glNewProduct(oClientInfo, 8), 1D, New Date(2027, 3, 10))

        ' The save still returns an ID; the missing version does not stop it.
        Assert.True(SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder) > 0)

        ' The handler's text appears both in the order's Message and in the client's error text.
        Assert.Contains("keine freigegebene Version", oOrder.oMember.sProp("Message"))
        Assert.Contains("keine freigegebene Version", oClientInfo.oErrors.sErrText)
    End Sub

    <Fact>
    Public Sub SavingSalesOrderCreatesProposalWhenSetSo()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lOrderPosID, lProductID As Integer
        ' With this property set to "1", saving makes proposals instead of orders.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "PPSOrderSalesCreateDirect", "1")

        moSaveSalesOrder(oClientInfo, lOrderPosID, lProductID)

        ' One proposal per position carries the position's quantity of 5.
        Assert.Equal(5D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tdPPSProposals WHERE SalesOrderPosID=@p0 AND ProductID=@p1", lOrderPosID, lProductID))
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrders WHERE SalesOrderPosID=@p0", lOrderPosID))
        ' The position is flagged with PPSProposalCreated instead of PPSOrderCreated.
        Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT PPSProposalCreated FROM tdSalesOrderPos WHERE OrderPosID=@p0", lOrderPosID))
    End Sub

    ''' <summary>Deleting the sales order deletes its production orders (none made anew), unless production has begun (State2).</summary>
    <Theory>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub DeletingSalesOrder(ByVal bStarted As Boolean, ByVal bDeleted As Boolean)
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lOrderPosID, lProductID As Integer
        Dim oOrder As SalesOrder = moSaveSalesOrder(oClientInfo, lOrderPosID, lProductID)
        Dim lPPSOrderID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderID FROM tdPPSOrders WHERE SalesOrderPosID=@p0", lOrderPosID))
        ' Booking 1 into state 2 marks production as begun for the first position's order only.
        If bStarted Then Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 1D, True), oClientInfo.oErrors.sErrText)

        ' The delete result itself reports whether the sales order could be removed.
        Assert.Equal(bDeleted, SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, oOrder))

        ' 0 means both orders are gone and the delete made none anew. 2 means a single begun order
        ' blocked the whole delete, so the other position's order also stays.
        Assert.Equal(If(bDeleted, 0D, 2D), mcCountPPSOrders(oClientInfo, oOrder))
        ' The refusal text reaches the order's Message.
        If Not bDeleted Then Assert.Contains("weiterverarbeiteten Produktionsauftrag", oOrder.oMember.sProp("Message"))
    End Sub

    ''' <summary>
    ''' Deleting a position deletes its production order, which the next save does not make anew
    ''' (the handler logs no error); when production has begun the refusal reaches the caller.
    ''' </summary>
    <Theory>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub DeletingSalesPosition(ByVal bStarted As Boolean, ByVal bDeleted As Boolean)
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lOrderPosID, lProductID As Integer
        Dim oOrder As SalesOrder = moSaveSalesOrder(oClientInfo, lOrderPosID, lProductID)
        If bStarted Then Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderID FROM tdPPSOrders WHERE SalesOrderPosID=@p0", lOrderPosID)), 2, 1D, True), oClientInfo.oErrors.sErrText)
        ' Collects Trace output written during the position delete only; the listener is removed
        ' in Finally so it does not stay on the process-wide Trace.Listeners.
        Dim oLog As New System.IO.StringWriter
        Dim oListener As New System.Diagnostics.TextWriterTraceListener(oLog)
        System.Diagnostics.Trace.Listeners.Add(oListener)
        Try
            Assert.Equal(bDeleted, SalesOrderPosMethods.gbDeletePosition(oClientInfo, oOrder, oOrder.Positions(0)))
        Finally
            System.Diagnostics.Trace.Listeners.Remove(oListener)
        End Try

        If bDeleted Then
            Assert.True(SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder) > 0)
            ' No trace written during the delete mentions the EventPPSOrderSales handler.
            Assert.DoesNotContain("EventPPSOrderSales", oLog.ToString())
        Else
            ' When the delete is refused, the reason is in the client's error text.
            Assert.Contains("weiterverarbeiteten Produktionsauftrag", oClientInfo.oErrors.sErrText)
        End If
        ' The deleted position has no order left, while a refused delete keeps its single order.
        Assert.Equal(If(bDeleted, 0D, 1D), gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrders WHERE SalesOrderPosID=@p0", lOrderPosID))
        ' The second position's order is untouched in both cases.
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrders WHERE SalesOrderPosID=@p0", oOrder.Positions(1).oMember.lProp("OrderPosID")))
    End Sub

End Class
