Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: proposals, the release check, follow-up assignments, edit-grid quantities and print variants.</summary>
<Collection("Core")>
Public Class PPSPlanningTests
    ''' <summary>
    ''' The shared fixture from the "Core" collection; each test asks it for a ClientInfo of its own
    ''' through goNewClientInfo, so rows written by one test are reached only through the IDs that
    ''' test creates.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit passes in the collection fixture here, so every test in the class works against the
    ''' same CoreFixture instance.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    <Fact>
    Public Sub ProposalOpenQuantityAndReferences()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        ' Two proposals for the same product, of 4 and 6, so that the open quantity below has to
        ' add them up.
        PPSProposalFunctions.glCreatePPSProposal(oClientInfo, lProductID, 0, 4D)
        Dim lPPSProposalID As Integer = PPSProposalFunctions.glCreatePPSProposal(oClientInfo, lProductID, 0, 6D)
        Dim lPlanningID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdProductPlanning")
        ' A raw planning row with its key taken from RecordID, so it cannot collide with existing
        ' rows; its OrderPosID 77 is what the reference check below looks for.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdProductPlanning (PlanningID, OrderPosID, PlanningType, ProductID, Quantity) VALUES (@p0, 77, 2, @p1, 6)", PublicEnums.glDataSourceCustomer, lPlanningID, lProductID)

        ' The open quantity is expected to be 4 + 6 = 10, the sum of both proposals; the planning
        ' row of 6 inserted above does not lower it.
        Assert.Equal(10D, PPSProposalFunctions.gcGetOpenPPSProposalQuantity(oClientInfo, lProductID, 0))
        ' References are passed as a string of planning IDs; on failure the ClientInfo error text
        ' becomes the assert message.
        Assert.True(PPSProposalFunctions.gbInsertReferences(oClientInfo, lPPSProposalID, CStr(lPlanningID)), oClientInfo.oErrors.sErrText)
        ' The reference row is expected to carry OrderPosID 77, copied from the planning row found
        ' by its ID.
        Assert.Equal(77D, gcPPSValue(oClientInfo, "SELECT OrderPosID FROM tdPPSProposalReferences WHERE PPSProposalID=@p0 AND PlanningType=2", lPPSProposalID))
    End Sub

    <Fact>
    Public Sub ProposalBecomesPurchaseOrder()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lSupplierID As Integer = glNewSupplier(oClientInfo)
        Dim lProductID As Integer = glNewProduct(oClientInfo, 1)
        DataParams.glParamExecute(oClientInfo, "UPDATE tdProducts SET MainSupplier=@p0 WHERE ProductID=@p1", PublicEnums.glDataSourceCustomer, lSupplierID, lProductID)
        Dim lPPSProposalID As Integer = PPSProposalFunctions.glCreatePPSProposal(oClientInfo, lProductID, 0, 5D)

        ' Only 3 of the proposal's 5 are ordered; any result above zero counts as success.
        Assert.True(PPSProposalFunctions.glCreatePurchaseOrder(oClientInfo, lPPSProposalID, 3D) > 0, oClientInfo.oErrors.sErrText)

        ' The new purchase order is found through the tdPPSProposalOrders row that links it to the
        ' proposal.
        Dim lOrderID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT OrderID FROM tdPPSProposalOrders WHERE PPSProposalID=@p0", lPPSProposalID))
        Assert.Equal(CDec(lSupplierID), gcPPSValue(oClientInfo, "SELECT SupplierID FROM tdPurchaseOrders WHERE OrderID=@p0", lOrderID))
        Assert.Equal(3D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tdPurchaseOrderPos WHERE OrderID=@p0 AND ProductID=@p1", lOrderID, lProductID))
        ' The proposal records the ordered 3 as its purchase-order quantity, not the proposal's
        ' own 5.
        Assert.Equal(3D, gcPPSValue(oClientInfo, "SELECT QuantityPurchaseOrder FROM tdPPSProposals WHERE PPSProposalID=@p0", lPPSProposalID))
    End Sub

    ''' <summary>The release check sums the parts the selected orders need and sets the stock against them.</summary>
    <Fact>
    Public Sub ReleaseCheckSetsStockAgainstNeeds()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        ' An order for 4 of a product whose BOM needs 3 of the part per piece.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 4D, "Stk")
        gAddStock(oClientInfo, lPartID, 1, 5D)

        ' Release-check entries are cleared first, so the result table holds only what this test
        ' sets up.
        Assert.True(PPSOrderReleaseCheckFunctions.gbClearEntries(oClientInfo))
        ' Within the check the order quantity becomes 2, so the part need is 2 × 3 = 6 rather than
        ' 4 × 3 = 12.
        Assert.True(PPSOrderReleaseCheckFunctions.gbChangeOrderQuantity(oClientInfo, lPPSOrderID, 2D), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderReleaseCheckFunctions.gbSetProofValue(oClientInfo, 0, Date.MinValue), oClientInfo.oErrors.sErrText)

        ' The need is 6, showing that the changed quantity and not the order's own quantity of 4
        ' is used.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tsTempPPSReleaseCheckResult WHERE ProductID=@p0", lPartID))
        ' The checked quantity is 5, the stock booked above, which falls short of the need of 6.
        Assert.Equal(5D, gcPPSValue(oClientInfo, "SELECT QuantityChecked FROM tsTempPPSReleaseCheckResult WHERE ProductID=@p0", lPartID))
    End Sub

    ''' <summary>A follow-up assignment is written, changed, and removed again by a zero quantity.</summary>
    <Theory>
    <InlineData(2, 1)>
    <InlineData(0, 0)>
    Public Sub FollowUpAssignment(ByVal lQuantity As Integer, ByVal lRows As Integer)
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        ' The order ID is only reserved from RecordID; the assignment is written against it
        ' without an order row.
        Dim lPPSOrderID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPPSOrders")
        Dim lAddID As Integer = glNewProduct(oClientInfo, 8)
        ' A first assignment of quantity 1 makes sure a row exists before the call under test.
        Assert.True(PPSOrderFollowUpFunctions.gbSetFollowUpAssignment(oClientInfo, lPPSOrderID, lAddID, 0, 0, 5, 9, 0, 0, 1D))

        ' The same keys with a new quantity change the existing row; a quantity of 0 removes it.
        Assert.True(PPSOrderFollowUpFunctions.gbSetFollowUpAssignment(oClientInfo, lPPSOrderID, lAddID, 0, 0, 5, 9, 0, 0, lQuantity), oClientInfo.oErrors.sErrText)

        ' With 2 the count is 1, not 2, so the second call updates rather than adds; with 0 the
        ' count is 0.
        Assert.Equal(CDec(lRows), gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderFollowUpAssignments WHERE PPSOrderID=@p0", lPPSOrderID))
        ' QuantityRemove is checked only when a row remains.
        If lRows > 0 Then Assert.Equal(CDec(lQuantity), gcPPSValue(oClientInfo, "SELECT QuantityRemove FROM tdPPSOrderFollowUpAssignments WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    <Fact>
    Public Sub EditGridQuantities()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPPSOrders")

        ' A second call for the same order overwrites the first; the changed second value, 2.5, is
        ' the one stored in OpenState3.
        Assert.True(PPSOrderEditFunctions.gbSetQuantity(oClientInfo, lPPSOrderID, 1D, 2D, 3D, 4D))
        Assert.True(PPSOrderEditFunctions.gbSetQuantity(oClientInfo, lPPSOrderID, 1D, 2.5D, 3D, 4D))
        Assert.Equal(2.5D, gcPPSValue(oClientInfo, "SELECT OpenState3 FROM tsTempPPSOrderEdit WHERE PPSOrderID=@p0", lPPSOrderID))
        ' Clearing is per order, so afterwards no edit row for this order remains.
        Assert.True(PPSOrderEditFunctions.gbClearEntries(oClientInfo, lPPSOrderID))
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tsTempPPSOrderEdit WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    <Fact>
    Public Sub PrintVariantReports()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lID As Integer = PPSOrderPrintFunctions.glAddPrintVariantReport(oClientInfo, 1, 4711)

        ' The column is named as a string and its value is passed as text; "12" is stored as the
        ' number 12.
        Assert.True(PPSOrderPrintFunctions.gbUpdatePrintVariantReport(oClientInfo, lID, "DefaultBatchID", "12"))
        Assert.Equal(12D, gcPPSValue(oClientInfo, "SELECT DefaultBatchID FROM tdPPSPrintVariantReports WHERE PrintVariantReportID=@p0", lID))
        ' A column name of "x;y" is refused with False.
        Assert.False(PPSOrderPrintFunctions.gbUpdatePrintVariantReport(oClientInfo, lID, "x;y", "1"))
        Assert.True(PPSOrderPrintFunctions.gbDeletePrintVariantReport(oClientInfo, lID))
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSPrintVariantReports WHERE PrintVariantReportID=@p0", lID))
    End Sub

End Class
