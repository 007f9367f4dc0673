Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: the production order life cycle as library calls.</summary>
<Collection("Core")>
Public Class PPSOrderLifeCycleTests
    ''' <summary>
    ''' Shared "Core" fixture; each test takes its own ClientInfo from it.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit passes the collection fixture in because the class is in the "Core" collection.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' An order created from a bill gets its quantity, its part positions and its start state in
    ''' one call.
    ''' </summary>
    <Fact>
    Public Sub CreatesOrderFromBOM()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        Dim lComponentID As Integer = glNewBOM(oClientInfo, lProductID, lPartID, 3D)

        ' Order of 4 pieces in unit "Stk".
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 4D, "Stk")

        Assert.True(lPPSOrderID > 0, oClientInfo.oErrors.sErrText)
        Assert.Equal(4D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
        ' 4 pieces x 3 parts = 12 on the part position, found by ReferenceKeyID = part ID.
        Assert.Equal(12D, gcPPSValue(oClientInfo, "SELECT PosQuantity FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lPPSOrderID, lPartID))
        ' A new order starts with its whole quantity, 4, in State1.
        Assert.Equal(4D, gcPPSValue(oClientInfo, "SELECT State1 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>A made product with a released bill of materials of 3 parts each; returns the ComponentID.</summary>
    Private Function mlNewBOM(ByVal oClientInfo As ClientInfo, ByRef lProductID As Integer, ByRef lPartID As Integer) As Integer
        ' The product and part IDs go back through ByRef so tests can filter rows by them. The
        ' return value is the bill's ComponentID.
        lProductID = glNewProduct(oClientInfo, 8)
        lPartID = glNewProduct(oClientInfo, 1)
        ' 3 parts per product, the factor behind the 12 and 15 expected in this class.
        Return glNewBOM(oClientInfo, lProductID, lPartID, 3D)
    End Function

    ''' <summary>
    ''' An order taken from a proposal records how much of the proposal it covers and links the two.
    ''' </summary>
    <Fact>
    Public Sub CreatesOrderFromProposal()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        ' Only the product ID is used afterwards. The bill is made so the proposal's product has
        ' one.
        mlNewBOM(oClientInfo, lProductID, lPartID)
        ' Proposal for 10 of the product.
        Dim lPPSProposalID As Integer = PPSProposalFunctions.glCreatePPSProposal(oClientInfo, lProductID, 0, 10D)
        Assert.True(lPPSProposalID > 0, oClientInfo.oErrors.sErrText)

        ' Only 6 of the proposal's 10 are turned into an order.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrderFromProposal(oClientInfo, lPPSProposalID, 6D)

        Assert.True(lPPSOrderID > 0, oClientInfo.oErrors.sErrText)
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
        ' The proposal records the 6 ordered from it, not its own 10.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT QuantityPPSOrder FROM tdPPSProposals WHERE PPSProposalID=@p0", lPPSProposalID))
        ' The link row ties the proposal to the new order's ID.
        Assert.Equal(lPPSOrderID, CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderID FROM tdPPSProposalOrders WHERE PPSProposalID=@p0", lPPSProposalID)))
    End Sub

    <Fact>
    Public Sub CreatesOrderFromOrder()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, mlNewBOM(oClientInfo, lProductID, lPartID), 2D, "Stk")

        ' Copies the order with the new quantity 5.
        Dim lCopyID As Integer = PPSOrderFunctions.glCreatePPSOrderFromPPSOrder(oClientInfo, lPPSOrderID, 5D, "Stk", 0, Nothing, False)

        ' A positive ID different from the source shows a new order was made, not the source
        ' returned.
        Assert.True(lCopyID > 0 And lCopyID <> lPPSOrderID, oClientInfo.oErrors.sErrText)
        Assert.Equal(5D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSOrders WHERE PPSOrderID=@p0", lCopyID))
        ' 5 pieces x 3 parts = 15 on the copy's part position.
        Assert.Equal(15D, gcPPSValue(oClientInfo, "SELECT PosQuantity FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lCopyID, lPartID))
    End Sub

    <Fact>
    Public Sub SetsAndResetsOrderStates()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, mlNewBOM(oClientInfo, lProductID, lPartID), 4D, "Stk")

        ' State 2 is set to the order's full 4.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 4D, True), oClientInfo.oErrors.sErrText)
        Assert.Equal(4D, gcPPSValue(oClientInfo, "SELECT State2 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
        ' The position's State2 follows at 3 parts per piece: 4 x 3 = 12.
        Assert.Equal(12D, gcPPSValue(oClientInfo, "SELECT s.State2 FROM tdPPSOrderPosStates s INNER JOIN tdPPSOrderPositions p ON p.PPSOrderPosID = s.PPSOrderPosID WHERE p.PPSOrderID=@p0", lPPSOrderID))

        ' Resetting state 2 brings it back to 0 on the order.
        Assert.True(PPSOrderStateFunctions.gbReSetOrderState(oClientInfo, lPPSOrderID, 2), oClientInfo.oErrors.sErrText)
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT State2 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>Two changes of one state in one session are journaled as their sum, for the order and its position.</summary>
    <Fact>
    Public Sub JournalsStateChangesOfOneSessionAsSum()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, mlNewBOM(oClientInfo, lProductID, lPartID), 4D, "Stk")

        ' The values given are state totals, not increments: first 1.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 1D, True), oClientInfo.oErrors.sErrText)
        ' Then 4, a further difference of 3.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 4D, True), oClientInfo.oErrors.sErrText)

        ' The journal's State2 is 4, the sum of the differences 1 + 3. The position's is 4 x 3 =
        ' 12.
        Assert.Equal(4D, gcPPSValue(oClientInfo, "SELECT State2 FROM tdPPSJournalOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.Equal(12D, gcPPSValue(oClientInfo, "SELECT j.State2 FROM tdPPSJournalOrderPosStates j INNER JOIN tdPPSOrderPositions p ON p.PPSOrderPosID = j.PPSOrderPosID WHERE p.PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>
    ''' Creating the order alone already writes planning: the product as incoming, the parts as
    ''' outgoing.
    ''' </summary>
    <Fact>
    Public Sub StartStateActionPlansProductAndParts()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, mlNewBOM(oClientInfo, lProductID, lPartID), 4D, "Stk")

        ' The order's product comes in (negative planned quantity), its parts go out.
        Assert.Equal(-4D, gcPPSValue(oClientInfo, "SELECT SUM(Quantity) FROM tdProductPlanning WHERE MainPosID=@p0 AND ProductID=@p1", lPPSOrderID, lProductID))
        ' 4 pieces x 3 parts = 12 parts planned to go out, shown as a positive quantity.
        Assert.Equal(12D, gcPPSValue(oClientInfo, "SELECT SUM(Quantity) FROM tdProductPlanning WHERE MainPosID=@p0 AND ProductID=@p1", lPPSOrderID, lPartID))
    End Sub

    ''' <summary>The not-confirmed planning of the order changes by the state action's factor times the state's difference.</summary>
    <Fact>
    Public Sub NotConfirmedPlanningFollowsStateDifference()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        ' The not-confirmed planning is switched on in the cache before the order is made.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "UsePlanningNotConfirmed", "-1")
        ' The factor is 1 for state 1 and -1 for state 2. The not-confirmed planning changes by
        ' factor x state difference.
        DataParams.glParamExecute(oClientInfo, "UPDATE tdPPSStateActions SET ChangePlanningNotConfirmedOrder=CASE StateID WHEN 1 THEN 1 ELSE -1 END WHERE StateID IN (1, 2)", PublicEnums.glDataSourceCustomer)
        ' The Try lets the Finally put the factors back even when an assertion fails.
        Try
            Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, mlNewBOM(oClientInfo, lProductID, lPartID), 4D, "Stk")
            ' State 2 goes from 0 to 1, a difference of 1.
            Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 1D, True), oClientInfo.oErrors.sErrText)
            ' Then from 1 to 3, a difference of 2, so 3 in all under the -1 factor.
            Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 3D, True), oClientInfo.oErrors.sErrText)

            ' Created 4 (-4), then 1 and 2 more of state 2 taken off: -1.
            Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT SUM(Quantity) FROM tdProductPlanning WHERE MainPosID=@p0 AND ProductID=@p1 AND IsConfirmed=0", lPPSOrderID, lProductID))
        Finally
            ' Both factors are set to 0 whatever the outcome, since the tdPPSStateActions rows are
            ' shared with the Core collection's other tests.
            DataParams.glParamExecute(oClientInfo, "UPDATE tdPPSStateActions SET ChangePlanningNotConfirmedOrder=0 WHERE StateID IN (1, 2)", PublicEnums.glDataSourceCustomer)
        End Try
    End Sub

    ''' <summary>
    ''' Print entries take part quantities into a print job and add them to the positions' print
    ''' state.
    ''' </summary>
    <Fact>
    Public Sub CreatesPrintEntries()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, mlNewBOM(oClientInfo, lProductID, lPartID), 4D, "Stk")

        ' Prints 2 of the order's 4 pieces. The order ID is passed twice, as the call takes it.
        Dim lPPSPrintJobID As Integer = PPSOrderPrintFunctions.glCreatePrintEntries(oClientInfo, lPPSOrderID, 0, 2D, 0, lPPSOrderID, 1)

        Assert.True(lPPSPrintJobID > 0, oClientInfo.oErrors.sErrText)
        ' 2 pieces x 3 parts = 6 parts in the job for the part.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT SUM(BaseQuantity) FROM tdPPSPrintJobPositions WHERE PPSPrintJobID=@p0 AND ProductID=@p1", lPPSPrintJobID, lPartID))
        ' The same 6 show up as the position's StatePrint.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT s.StatePrint FROM tdPPSOrderPosStates s INNER JOIN tdPPSOrderPositions p ON p.PPSOrderPosID = s.PPSOrderPosID WHERE p.PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>
    ''' A proposal's quantity and closed flag are changed through their own functions, without an
    ''' order.
    ''' </summary>
    <Fact>
    Public Sub ChangesAndClosesProposal()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPPSProposalID As Integer = PPSProposalFunctions.glCreatePPSProposal(oClientInfo, lProductID, 0, 10D)

        ' The proposal's quantity goes from 10 to 7.
        Assert.True(PPSProposalFunctions.gbChangePPSProposalQuantity(oClientInfo, lPPSProposalID, 7D), oClientInfo.oErrors.sErrText)
        Assert.Equal(7D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSProposals WHERE PPSProposalID=@p0", lPPSProposalID))
        ' -1 closes the proposal, the same value that is read back from IsClosed.
        Assert.True(PPSProposalFunctions.gbSetClosed(oClientInfo, lPPSProposalID, -1), oClientInfo.oErrors.sErrText)
        Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT IsClosed FROM tdPPSProposals WHERE PPSProposalID=@p0", lPPSProposalID))
    End Sub

End Class
