Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: work handed to suppliers (external production) and the plan costs of orders.</summary>
<Collection("Core")>
Public Class PPSExternalTests
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    Private Sub mExec(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object)
        ' Runs parameterised SQL on the customer data source for the given client.
        DataParams.glParamExecute(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, avValues)
    End Sub

    ''' <summary>Releasing an order into production (State3) orders its external work process from the supplier.</summary>
    <Fact>
    Public Sub ReleaseOrdersExternalWork()
        ' Each test logs in its own client and takes its IDs from RecordID, so its rows do not
        ' collide with other tests' rows.
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lSupplierID As Integer = glNewSupplier(oClientInfo)
        Dim lServiceID As Integer = glNewProduct(oClientInfo, 9, "Lohnhaerten")
        Dim lWorkProcessID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcesses")
        mExec(oClientInfo, "INSERT INTO tdWorkProcesses (WorkProcessID, Name1, WorkCenterID) VALUES (@p0, 'Haerten', 0)", lWorkProcessID)
        ' Links the work process to the supplier and to the service product that is bought from
        ' it.
        mExec(oClientInfo, "INSERT INTO tdWorkprocessExternalProduction (WorkProcessID, SupplierID, ProductID, AskExternal) VALUES (@p0, @p1, @p2, 0)", lWorkProcessID, lSupplierID, lServiceID)
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lComponentID As Integer = glNewBOM(oClientInfo, lProductID)
        ' The bill-of-materials position has type 3, references the work process, and has
        ' ExternalProduction set to 3.
        mExec(oClientInfo, "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, Quantity, ComponentPosUnit, ReferenceIsFixed, ExternalProduction) VALUES (@p0, @p1, 0, 1, 3, @p2, 1, 'Stk', 0, 3)",
              RecordID.glGetNextRecordID(oClientInfo, "tdComponentPos"), lComponentID, lWorkProcessID)
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 2D, "Stk")
        ' The states are set in order: 2 first, then 3. On failure the assertion message is the
        ' client's error text.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 2D, True), oClientInfo.oErrors.sErrText)

        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 3, 2D, True), oClientInfo.oErrors.sErrText)

        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' Release buys the service in the order quantity: 2 Stk ordered gives a purchase position
        ' of 2, marked ExternalProduction -1.
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tdPurchaseOrderPos WHERE PPSOrderPosID=@p0 AND ProductID=@p1 AND ExternalProduction=-1", lPPSOrderPosID, lServiceID))
        ' The purchase order header must name the linked supplier. The ID is converted with CDec
        ' to match the decimal that gcPPSValue returns.
        Assert.Equal(CDec(lSupplierID), gcPPSValue(oClientInfo, "SELECT o.SupplierID FROM tdPurchaseOrders o INNER JOIN tdPurchaseOrderPos p ON p.OrderID = o.OrderID WHERE p.PPSOrderPosID=@p0", lPPSOrderPosID))
    End Sub

    ''' <summary>A new order's plan costs: the product's cost rate times the part quantity.</summary>
    <Fact>
    Public Sub PlanCostsOfNewOrder()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        Dim lCostTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdCostTypes")
        ' IsCostPerUnit is -1, and the part is given a CostValue of 2.5 for this cost type.
        mExec(oClientInfo, "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit) VALUES (@p0, 'Material', -1)", lCostTypeID)
        mExec(oClientInfo, "INSERT INTO tdProductCostTypes (ProductCostID, ProductID, CostTypeID, CostValue) VALUES (@p0, @p1, @p2, 2.5)", RecordID.glGetNextRecordID(oClientInfo, "tdProductCostTypes"), lPartID, lCostTypeID)

        ' The bill of materials needs 3 of the part per product. Ordering 2 products therefore
        ' needs 2 × 3 = 6 parts.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk")

        ' The calculation row with PPSJournalID=0 holds the part quantity, 6.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tdPPSOrderCalculation WHERE PPSOrderID=@p0 AND CostTypeID=@p1 AND PPSJournalID=0", lPPSOrderID, lCostTypeID))
        ' CostValue stays the unit rate, 2.5, rather than the total, which would be 6 × 2.5 = 15.
        Assert.Equal(2.5D, gcPPSValue(oClientInfo, "SELECT CostValue FROM tdPPSOrderCalculation WHERE PPSOrderID=@p0 AND CostTypeID=@p1 AND PPSJournalID=0", lPPSOrderID, lCostTypeID))
    End Sub

End Class
