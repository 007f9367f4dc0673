Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: confirmations, their submit into stock and journals, and the stock-in of finished products.</summary>
<Collection("Core")>
Public Class PPSStockTests
    ''' <summary>
    ''' The CoreFixture is shared by every test class in the "Core" collection, so all of them work
    ''' against the same database. Each test here therefore makes its own products and orders,
    ''' through a fresh ClientInfo from goNewClientInfo.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit hands in the collection's single CoreFixture instance; the class keeps only this
    ''' reference.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>An order of 2 of a product (into warehouse 2) made of 3 parts each (out of warehouse 1).</summary>
    Private Function mlNewOrder(ByVal oClientInfo As ClientInfo, ByRef lProductID As Integer, ByRef lPartID As Integer) As Integer
        ' The two IDs go back through ByRef so the tests can query the product's and the part's
        ' stock. Type 8 marks the product as made in production; the part gets type 1.
        lProductID = glNewProduct(oClientInfo, 8)
        lPartID = glNewProduct(oClientInfo, 1)
        ' Both products take warehouse 2 as the production in-warehouse and warehouse 1 as the
        ' out-warehouse. gSetWarehouses also gives each a valuation price of 2, which
        ' JournalCostsOfConfirmedParts relies on.
        gSetWarehouses(oClientInfo, lProductID, 2, 1)
        gSetWarehouses(oClientInfo, lPartID, 2, 1)
        ' The bill of materials has one position of 3 parts per product, and the order is for 2
        ' "Stk". So every full confirmation needs 2 × 3 = 6 parts out of warehouse 1.
        Return PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk")
    End Function

    ''' <summary>
    ''' Confirmation runs in two steps: create entries in the temporary tables, then submit them for
    ''' one order position into stock and the journal.
    ''' </summary>
    <Fact>
    Public Sub ConfirmationBooksPartsOutOfStock()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        ' The order has a single position, the part of the bill of materials, so this query yields
        ' exactly that position.
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))

        ' Creating the entries books nothing yet. It only fills tsTempPPSConfirmStock, so the
        ' quantity can be checked before the submit.
        Assert.True(PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oClientInfo, lPPSOrderID, 0, 2D), oClientInfo.oErrors.sErrText)
        ' With a reported quantity of 2, the temporary stock entry holds 2 × 3 = 6 parts.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tsTempPPSConfirmStock WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        Assert.True(PPSOrderConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)

        ' The part is new and was never booked in, so stock starts at 0, and the submit of 6
        ' leaves -6 in out-warehouse 1.
        Assert.Equal(-6D, gcStock(oClientInfo, lPartID, 1))
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tdPPSJournalStocks WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' The stock movement points back to the order position: its ReferenceEntity is
        ' 'PPSOrderPositions', and its ReferenceInfo holds that position's ID.
        Assert.Equal(CDec(lPPSOrderPosID), gcPPSValue(oClientInfo, "SELECT ReferenceInfo FROM tdStockSessionPos WHERE ReferenceEntity='PPSOrderPositions' AND ProductID=@p0", lPartID))
    End Sub

    ''' <summary>
    ''' Stock-in entries for the finished product are only created in tsTempPPSFinalStock here;
    ''' nothing is submitted, so no stock is checked.
    ''' </summary>
    <Fact>
    Public Sub StockInEntriesOfFinishedProduct()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)

        Assert.True(PPSOrderStockFunctions.gbCreateStockInEntries(oClientInfo, lPPSOrderID, 2D), oClientInfo.oErrors.sErrText)

        ' The entry takes the quantity of 2 passed in, one entry row per order and product.
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tsTempPPSFinalStock WHERE PPSOrderID=@p0 AND ProductID=@p1", lPPSOrderID, lProductID))
        ' Warehouse 2 is the product's ManufacturingWarehouseIn from gSetWarehouses. Products come
        ' into the in-warehouse, while parts leave the out-warehouse.
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT WarehouseID FROM tsTempPPSFinalStock WHERE PPSOrderID=@p0 AND ProductID=@p1", lPPSOrderID, lProductID))
    End Sub

    ''' <summary>The journal costs of confirmed parts are valued with the cost-type default (here the valuation price 2).</summary>
    <Fact>
    Public Sub JournalCostsOfConfirmedParts()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' The cost type and its default are made for this test alone, so the assertions can filter
        ' tdPPSOrderCalculation by this cost type ID.
        Dim lCostTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdCostTypes")
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit) VALUES (@p0, 'Material', -1)", PublicEnums.glDataSourceCustomer, lCostTypeID)
        ' tdCalculationCostTypeDefaults is not tied to this test's order. The Finally block
        ' deletes the row even when an assertion fails, so no later test in the shared database
        ' picks it up; the cost type row itself stays.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdCalculationCostTypeDefaults (CostTypeID, ValuationID, UseProductionPos) VALUES (@p0, -1, 0)", PublicEnums.glDataSourceCustomer, lCostTypeID)
        Try
            Assert.True(PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oClientInfo, lPPSOrderID, 0, 2D), oClientInfo.oErrors.sErrText)
            Assert.True(PPSOrderConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)

            ' gbSetJournalCostInfo values journal rows, so it must run after the submit has
            ' written tdPPSJournalStocks. Before that there would be no rows with PPSJournalID >
            ' 0.
            Assert.True(PPSOrderCalculationFunctions.gbSetJournalCostInfo(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

            ' The cost value is the part's valuation price of 2 from gSetWarehouses, and the
            ' quantity is the 6 parts booked out.
            Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT CostValue FROM tdPPSOrderCalculation WHERE PPSOrderID=@p0 AND CostTypeID=@p1 AND PPSJournalID>0", lPPSOrderID, lCostTypeID))
            Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tdPPSOrderCalculation WHERE PPSOrderID=@p0 AND CostTypeID=@p1 AND PPSJournalID>0", lPPSOrderID, lCostTypeID))
        Finally
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdCalculationCostTypeDefaults WHERE CostTypeID=@p0", PublicEnums.glDataSourceCustomer, lCostTypeID)
        End Try
    End Sub

    ''' <summary>A part kept in variants is booked out in the variant of its position, and the journal keeps the variant.</summary>
    <Fact>
    Public Sub ConfirmationBooksVariantOfPart()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        ' The product gets no warehouse settings here. Only the part needs its out-warehouse,
        ' since this test checks only the booking-out.
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        gSetWarehouses(oClientInfo, lPartID, 2, 1)
        Dim lDimensionID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdDimensions")
        Dim lVariantID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdProductVariants")
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdDimensions (DimensionID, DimensionName) VALUES (@p0, 'Farbe')", PublicEnums.glDataSourceCustomer, lDimensionID)
        ' The dimension is attached to the part as mandatory, so the part is kept in variants and
        ' its stock is counted per variant.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdProductDimensions (ProductID, DimensionID, Mandetory) VALUES (@p0, @p1, -1)", PublicEnums.glDataSourceCustomer, lPartID, lDimensionID)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc) VALUES (@p0, @p1, 'rot')", PublicEnums.glDataSourceCustomer, lVariantID, lPartID)
        Dim lComponentID As Integer = glNewBOM(oClientInfo, lProductID, lPartID, 3D)
        ' The variant is set on the bill's positions before the order is created, so the order
        ' position copies it from there.
        DataParams.glParamExecute(oClientInfo, "UPDATE tdComponentPos SET ReferenceKeyVariantID=@p0 WHERE ComponentID=@p1", PublicEnums.glDataSourceCustomer, lVariantID, lComponentID)
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 2D, "Stk")
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))

        Assert.True(PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oClientInfo, lPPSOrderID, 0, 2D), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)

        ' Stock is read by variant ID, not through gcStock, which always asks for variant 0. The
        ' -6 therefore shows the parts left the variant "rot" in warehouse 1.
        Assert.Equal(-6D, dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetWarehouseStock(oClientInfo, lPartID, lVariantID, 1, 0))
        ' The variant quantity lives in tdPPSJournalStockVariants, linked through
        ' PPSJournalStockPosID to the journal's stock row of the order position.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT v.Quantity FROM tdPPSJournalStockVariants v INNER JOIN tdPPSJournalStocks s ON s.PPSJournalStockPosID = v.PPSJournalStockPosID WHERE s.PPSOrderPosID=@p0 AND v.VariantID=@p1", lPPSOrderPosID, lVariantID))
    End Sub

    ''' <summary>Deleting an order books its confirmed parts back into stock (ResetStockOnDelete).</summary>
    <Fact>
    Public Sub DeletingOrderResetsStock()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.True(PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oClientInfo, lPPSOrderID, 0, 2D), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)
        ' This first confirms the same booking-out as ConfirmationBooksPartsOutOfStock, so the
        ' deletion has something to reverse.
        Assert.Equal(-6D, gcStock(oClientInfo, lPartID, 1))

        Assert.True(PPSOrderFunctions.gbDeletePPSOrder(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

        ' The 6 parts are booked back into warehouse 1, returning its stock to 0.
        Assert.Equal(0D, gcStock(oClientInfo, lPartID, 1))
        ' Besides the stock, the deletion also removes the journal's stock rows of the position.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSJournalStocks WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
    End Sub

    ''' <summary>A stock-in entry added by hand is changed in the grid and deleted again.</summary>
    <Fact>
    Public Sub EditsStockInEntry()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)

        ' glAddNewStockInEntry returns the new TempPPSFinalStockID, and that ID is the key for the
        ' update and the delete below. A value of 0 or less counts as failure, with the reason in
        ' oErrors.
        Dim lEntryID As Integer = PPSOrderStockFunctions.glAddNewStockInEntry(oClientInfo, lPPSOrderID, lProductID, "")
        Assert.True(lEntryID > 0, oClientInfo.oErrors.sErrText)
        ' The grid passes the field name and value as strings, so "1.5" arrives as text and is
        ' stored as the decimal 1.5.
        Assert.True(PPSOrderStockFunctions.gbUpdateStockInEntry(oClientInfo, lPPSOrderID, lEntryID, "Quantity", "1.5"), oClientInfo.oErrors.sErrText)
        Assert.Equal(1.5D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tsTempPPSFinalStock WHERE TempPPSFinalStockID=@p0", lEntryID))
        Assert.True(PPSOrderStockFunctions.gbDeleteStockInEntry(oClientInfo, lPPSOrderID, lEntryID), oClientInfo.oErrors.sErrText)
        ' COUNT(*) gives 0 once the row is gone; reading Quantity instead would not tell a deleted
        ' entry from a zero quantity.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tsTempPPSFinalStock WHERE TempPPSFinalStockID=@p0", lEntryID))
    End Sub

    ''' <summary>
    ''' Finishing a released order (state type 7: State5 with the confirmation flag) books the parts out,
    ''' the product in (AutoStockIn), ends the planning and closes the order (PPSOrderAutoClose).
    ''' </summary>
    <Fact>
    Public Sub FinishingOrderBooksStockAndCloses()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        ' AutoStockIn is cached as "-1" for this ClientInfo only, so the finishing step also books
        ' the product in.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "AutoStockIn", "-1")
        ' States 2 and 3 are set first, with quantity 2, to bring the order to the released point
        ' that state 7 expects.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 2D, True), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 3, 2D, True), oClientInfo.oErrors.sErrText)

        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 7, 2D, True), oClientInfo.oErrors.sErrText)

        ' The finishing quantity of 2 is stored in State5.
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT State5 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
        ' Parts out: 2 × 3 = 6 from warehouse 1. Products in: 2 into warehouse 2, the product's
        ' in-warehouse.
        Assert.Equal(-6D, gcStock(oClientInfo, lPartID, 1))
        Assert.Equal(2D, gcStock(oClientInfo, lProductID, 2))
        ' IsClosed is -1 once the order has been closed.
        Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT IsClosed FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

End Class
