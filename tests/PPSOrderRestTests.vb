Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>
''' Part 009: the confirmation grid (delete and abort), the variant dialog, the stock-in check and
''' its price from a calculation scheme, workplan reduction, ending and deleting resource plans,
''' and the backward booking of the set-state process.
''' </summary>
<Collection("Core")>
Public Class PPSOrderRestTests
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

    Private Sub mExec(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, avValues)
    End Sub

    ''' <summary>An order of 2 of a product (into warehouse 2) made of 3 parts each (out of warehouse 1).</summary>
    Private Function mlNewOrder(ByVal oClientInfo As ClientInfo, ByRef lProductID As Integer, ByRef lPartID As Integer) As Integer
        ' The product and part IDs go back through ByRef so tests can check stock and rows per
        ' product.
        lProductID = glNewProduct(oClientInfo, 8)
        lPartID = glNewProduct(oClientInfo, 1)
        ' Warehouse settings 2 and 1 for the product. The variant dialog later reports warehouse 1
        ' for a part set up the same way.
        gSetWarehouses(oClientInfo, lProductID, 2, 1)
        ' The same setting for the part. The confirmation test later finds the 6 consumed parts
        ' missing from warehouse 1.
        gSetWarehouses(oClientInfo, lPartID, 2, 1)
        ' Order of 2 pieces with 3 parts each, so 6 parts on the part position.
        Return PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk")
    End Function

    ''' <summary>
    ''' An order of 2 made in one work process (30 minutes per piece on a machine), scheduled back
    ''' from ten days ahead; its workplan books the machine. Hands back the work process position.
    ''' </summary>
    Private Function mlNewScheduledOrder(ByVal oClientInfo As ClientInfo, ByRef lPPSOrderPosID As Integer) As Integer
        ' All IDs are fetched first so the inserts can refer to one another.
        Dim lResourceID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdResources")
        Dim lWorkCenterID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdWorkcenters")
        Dim lWorkProcessID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcesses")
        Dim lTimeTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdComponentTimeTypes")
        ' The resource, work center and work process form a chain: the work center points to the
        ' resource, the process to the work center.
        mExec(oClientInfo, "INSERT INTO tdResources (ResourceID, ResourceDesc, ResourceGroupID, InActive) VALUES (@p0, 'Fraese', 0, 0)", lResourceID)
        mExec(oClientInfo, "INSERT INTO tdWorkcenters (WorkCenterID, ResourceID) VALUES (@p0, @p1)", lWorkCenterID, lResourceID)
        mExec(oClientInfo, "INSERT INTO tdWorkProcesses (WorkProcessID, Name1, WorkCenterID) VALUES (@p0, 'Fraesen', @p1)", lWorkProcessID, lWorkCenterID)
        ' The time type is flagged per unit, so the 30 minutes apply to each piece.
        mExec(oClientInfo, "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsTimePerUnit) VALUES (@p0, 'Bearbeiten', -1)", lTimeTypeID)
        ' The work process ID value is also used as the WorkProcessTimeID. The time is 30 'min' of
        ' the new type.
        mExec(oClientInfo, "INSERT INTO tdWorkProcessTimes (WorkProcessTimeID, WorkProcessID, TimeTypeID, TimeValue, TimeUnit) VALUES (@p0, @p1, @p2, 30, 'min')", lWorkProcessID, lWorkProcessID, lTimeTypeID)
        ' A bill for a new product, created without parts.
        Dim lComponentID As Integer = glNewBOM(oClientInfo, glNewProduct(oClientInfo, 8))
        ' A position of type 3 that points to the work process by ReferenceKeyID. Quantity 1
        ' 'Stk', top level with ParentID 0.
        mExec(oClientInfo, "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, Quantity, ComponentPosUnit, ReferenceIsFixed) VALUES (@p0, @p1, 0, 1, 3, @p2, 1, 'Stk', 0)",
              RecordID.glGetNextRecordID(oClientInfo, "tdComponentPos"), lComponentID, lWorkProcessID)
        ' Automatic scheduling is switched on in the cache before the order is created.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "AutoScheduling", "-1")
        ' DefaultScheduling is emptied before creation, so only the parameters below shape the
        ' schedule.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "DefaultScheduling", "")
        Dim oParams As New dorrador.Sys.Tools.DynamicObject
        ' The end date is set from Date.Today, so it always lies ten days after the run day.
        oParams.Prop("NextEnddate") = Date.Today.AddDays(10)
        oParams.Prop("PlanningType") = 1
        ' The parameters go in with the order of 2, so it is scheduled and its workplan is booked
        ' on creation.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 2D, "Stk", 0, False, oParams)
        Assert.True(lPPSOrderID > 0, oClientInfo.oErrors.sErrText)
        ' Expected to be the work-process position, the one position inserted into the bill above.
        lPPSOrderPosID = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        Return lPPSOrderID
    End Function

    ''' <summary>Single rows of the confirmation grid are deleted: a stock row, a time row, a cost row.</summary>
    <Theory>
    <InlineData("Stock")>
    <InlineData("Times")>
    <InlineData("Costs")>
    Public Sub DeletesConfirmationEntry(ByVal sKind As String)
        ' Each InlineData value runs on its own new order.
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' One new ID serves as both cost type and time type, so the time and cost entries can
        ' share lTypeID.
        Dim lTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdCostTypes")
        mExec(oClientInfo, "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit) VALUES (@p0, 'Ruesten', -1)", lTypeID)
        mExec(oClientInfo, "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsTimePerUnit) VALUES (@p0, 'Ruesten', -1)", lTypeID)
        Dim lEntryID As Integer
        Select Case sKind
            Case "Stock"
                ' A stock entry of 1 part on the order's part position.
                lEntryID = PPSOrderConfirmFunctions.glAddNewStockEntry(oClientInfo, lPPSOrderID, lPPSOrderPosID, lPartID, 0, 1D, "Stk")
            Case "Times"
                lEntryID = PPSOrderConfirmFunctions.glAddNewTimeEntry(oClientInfo, lPPSOrderID, lPPSOrderPosID, 0, 0, lTypeID, 1D, "h", 3600D, 0D, "h", 0, 1D)
            Case Else
                lEntryID = PPSOrderConfirmFunctions.glAddNewCostEntry(oClientInfo, lPPSOrderID, lPPSOrderPosID, 0, 0, lTypeID, 5D, 1D)
        End Select
        Assert.True(lEntryID > 0, oClientInfo.oErrors.sErrText)
        ' Builds the count query per kind. "Stock" gives tsTempPPSConfirmStock with
        ' TempPPSConfirmStockID. "Times" gives tsTempPPSConfirmTimes with TempPPSConfirmTimeID,
        ' since TrimEnd drops the s. "Costs" gives tsTempPPSConfirmCosts with
        ' TempPPSConfirmCostID.
        Dim sCount As String = "SELECT COUNT(*) FROM tsTempPPSConfirm" & sKind & " WHERE TempPPSConfirm" & If(sKind = "Stock", "Stock", sKind.TrimEnd("s"c)) & "ID=@p0"
        ' The entry must exist first, so the zero count afterwards is due to the delete.
        Assert.Equal(1D, gcPPSValue(oClientInfo, sCount, lEntryID))

        Select Case sKind
            ' Each kind of entry has its own delete function, matched to the kind used to add it.
            Case "Stock" : Assert.True(PPSOrderConfirmFunctions.gbDeleteStockEntry(oClientInfo, lEntryID), oClientInfo.oErrors.sErrText)
            Case "Times" : Assert.True(PPSOrderConfirmFunctions.gbDeleteTimeEntry(oClientInfo, lEntryID), oClientInfo.oErrors.sErrText)
            Case Else : Assert.True(PPSOrderConfirmFunctions.gbDeleteCostEntry(oClientInfo, lEntryID), oClientInfo.oErrors.sErrText)
        End Select

        ' The same query, now expecting the row gone.
        Assert.Equal(0D, gcPPSValue(oClientInfo, sCount, lEntryID))
    End Sub

    ''' <summary>Deleting a submitted confirmation books the parts back and removes the journal.</summary>
    <Fact>
    Public Sub DeletesSubmittedConfirmation()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' Confirmation entries for 2 pieces, so 6 parts.
        Assert.True(PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oClientInfo, lPPSOrderID, 0, 2D), oClientInfo.oErrors.sErrText)
        ' Submitting books the entries.
        Assert.True(PPSOrderConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)
        ' The part is new, so consuming 6 at warehouse 1 leaves its stock at -6.
        Assert.Equal(-6D, gcStock(oClientInfo, lPartID, 1))

        ' Deleting the submitted confirmation must reverse the booking.
        Assert.True(PPSOrderConfirmFunctions.gbDeletePPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)

        ' The 6 parts are booked back, so warehouse 1 holds 0 again.
        Assert.Equal(0D, gcStock(oClientInfo, lPartID, 1))
        ' The stock journal rows for the position are gone as well.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSJournalStocks WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
    End Sub

    ''' <summary>
    ''' Pre-confirmed times are taken over into the confirmation (ConfirmedMode -1, a time row of
    ''' their sum); aborting gives them back (ConfirmedMode 0).
    ''' </summary>
    <Fact>
    Public Sub TakesOverAndAbortsPreConfirmedTimes()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' One new ID is used as the pre-confirmation key, the position time ID and the time type
        ' ID. The taken-over time row can then be found by PPSOrderPosTimeID.
        Dim lPreConfirmID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPPSPreConfirmTimes")
        mExec(oClientInfo, "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsTimePerUnit) VALUES (@p0, 'Ruesten', -1)", lPreConfirmID)
        ' ConfirmedMode 0 marks the pre-confirmed time as not yet taken over. It carries a
        ' BaseTimeValue of 3600.
        mExec(oClientInfo, "INSERT INTO tdPPSPreConfirmTimes (PPSOrderPosTimePreConfirmID, PPSOrderID, PPSOrderPosID, PPSOrderPosTimeID, ResourceID, TimeTypeID, BaseTimeValue, ConfirmedMode) VALUES (@p0, @p1, @p2, @p0, 0, @p0, 3600, 0)", lPreConfirmID, lPPSOrderID, lPPSOrderPosID)

        ' Taking the pre-confirmed times over must set ConfirmedMode to -1 and write a time row.
        Assert.True(PPSOrderConfirmFunctions.gbGetPreConfirmed(oClientInfo, lPPSOrderID, 0), oClientInfo.oErrors.sErrText)
        Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT ConfirmedMode FROM tdPPSPreConfirmTimes WHERE PPSOrderPosTimePreConfirmID=@p0", lPreConfirmID))
        ' With one pre-confirmed row, the sum written to the time row is its own 3600.
        Assert.Equal(3600D, gcPPSValue(oClientInfo, "SELECT BaseTimeValue FROM tsTempPPSConfirmTimes WHERE PPSOrderPosID=@p0 AND PPSOrderPosTimeID=@p1", lPPSOrderPosID, lPreConfirmID))
        ' Aborting must hand the time back.
        Assert.True(PPSOrderConfirmFunctions.gbAbordPreConfirmed(oClientInfo, lPPSOrderID, 0), oClientInfo.oErrors.sErrText)

        ' ConfirmedMode is back to 0, ready to be taken over again.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT ConfirmedMode FROM tdPPSPreConfirmTimes WHERE PPSOrderPosTimePreConfirmID=@p0", lPreConfirmID))
    End Sub

    ''' <summary>The variant dialog of a confirmation row of a part kept in variants gets its product, quantity and warehouse; its answer sets the row's quantity.</summary>
    <Fact>
    Public Sub VariantDialogOfConfirmationRow()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        ' Only the part gets warehouse settings here. The dialog is expected to report warehouse 1
        ' for it.
        gSetWarehouses(oClientInfo, lPartID, 2, 1)
        Dim lDimensionID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdDimensions")
        ' A dimension for the part.
        mExec(oClientInfo, "INSERT INTO tdDimensions (DimensionID, DimensionName) VALUES (@p0, 'Farbe')", lDimensionID)
        ' The dimension is mandatory (-1) for the part.
        mExec(oClientInfo, "INSERT INTO tdProductDimensions (ProductID, DimensionID, Mandetory) VALUES (@p0, @p1, -1)", lPartID, lDimensionID)
        ' One variant of the part, so the part is kept in variants.
        mExec(oClientInfo, "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc) VALUES (@p0, @p1, 'rot')", RecordID.glGetNextRecordID(oClientInfo, "tdProductVariants"), lPartID)
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk")
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' A stock entry of 4 parts, whose quantity the dialog answer will change.
        Dim lEntryID As Integer = PPSOrderConfirmFunctions.glAddNewStockEntry(oClientInfo, lPPSOrderID, lPPSOrderPosID, lPartID, 0, 4D, "Stk")
        Assert.True(lEntryID > 0, oClientInfo.oErrors.sErrText)

        ' The dialog comes back as XML; the assertions look for tag text in it.
        Dim sXml As String = PPSOrderConfirmStockFunctions.gsGetVariantInfoDialog(oClientInfo, lEntryID, "", 0D)

        Assert.Contains("<ProductID>" & lPartID & "</ProductID>", sXml)
        ' The closing tag is left off so any decimals written after 4 still match.
        Assert.Contains("<Quantity>4", sXml)
        Assert.Contains("<HasVariants>-1</HasVariants>", sXml)
        Assert.Contains("<WarehouseID>1</WarehouseID>", sXml)
        ' An answer with QuantitySelected 3 for MainVariantID 0 must set the entry's quantity to
        ' 3.
        Assert.True(PPSOrderConfirmStockFunctions.gbSetVariantInfo(oClientInfo, lEntryID, "<VariantInfo><Configs><MainVariantID>0</MainVariantID><QuantitySelected>3</QuantitySelected></Configs></VariantInfo>"), oClientInfo.oErrors.sErrText)
        Assert.Equal(3D, gcPPSValue(oClientInfo, "SELECT Quantity FROM tsTempPPSConfirmStock WHERE TempPPSConfirmStockID=@p0", lEntryID))
    End Sub

    ''' <summary>The stock-in check passes while every entry has a warehouse and fails on one without.</summary>
    <Theory>
    <InlineData(2, True)>
    <InlineData(0, False)>
    Public Sub StockInCheckNeedsWarehouses(ByVal lWarehouseID As Integer, ByVal bExpected As Boolean)
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        ' Stock-in entries for 2 pieces of the product.
        Assert.True(PPSOrderStockFunctions.gbCreateStockInEntries(oClientInfo, lPPSOrderID, 2D), oClientInfo.oErrors.sErrText)
        ' The test expects the order to have one stock-in entry and takes its ID.
        Dim lEntryID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT TempPPSFinalStockID FROM tsTempPPSFinalStock WHERE PPSOrderID=@p0", lPPSOrderID))
        ' The entry's WarehouseID is set by column name with a string value. "2" lets the check
        ' pass; "0" makes it fail.
        Assert.True(PPSOrderStockFunctions.gbUpdateStockInEntry(oClientInfo, lPPSOrderID, lEntryID, "WarehouseID", CStr(lWarehouseID)), oClientInfo.oErrors.sErrText)

        ' gbCheckStockIn answers for the whole order.
        Assert.Equal(bExpected, PPSOrderStockFunctions.gbCheckStockIn(oClientInfo, lPPSOrderID))
    End Sub

    ''' <summary>
    ''' With GetStockInType 2 the stock-in price is the stock-in line of the calculation scheme
    ''' over the planned costs (4 pieces x 3 parts at 1.75 = 21.00) spread over the ordered quantity 4.
    ''' </summary>
    <Fact>
    Public Sub StockInPriceFromCalculationScheme()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        gSetWarehouses(oClientInfo, lProductID, 2, 1)
        Dim lCostTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdCostTypes")
        ' A per-unit cost type for the part's cost.
        mExec(oClientInfo, "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit) VALUES (@p0, 'Material', -1)", lCostTypeID)
        ' The part costs 1.75 per unit of that cost type.
        mExec(oClientInfo, "INSERT INTO tdProductCostTypes (ProductCostID, ProductID, CostTypeID, CostValue) VALUES (@p0, @p1, @p2, 1.75)", RecordID.glGetNextRecordID(oClientInfo, "tdProductCostTypes"), lPartID, lCostTypeID)
        ' A new record ID from tdCalculationSchemePositions is used as the SchemeID.
        Dim lSchemeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdCalculationSchemePositions")
        ' The scheme's one position, for version 1, is marked as the stock-in line (PPSStockIn
        ' '-1') and sums the cost type.
        mExec(oClientInfo, "INSERT INTO tdCalculationSchemePositions (SchemeID, VersionID, PosIndex, PosDesc, CostTypeID, PPSStockIn) VALUES (@p0, 1, 1, 'Herstellkosten', @p1, '-1')", lSchemeID, lCostTypeID)
        ' Order of 4 pieces with 3 parts each, so 12 parts.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 4D, "Stk")
        ' GetStockInType 2 selects the price from the calculation scheme.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "GetStockInType", "2")
        ' CalculationSchemeID and VersionID name the scheme and version inserted above.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "CalculationSchemeID", CStr(lSchemeID))
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "VersionID", "1")
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "UseJournal", "0")

        Assert.True(PPSOrderStockFunctions.gbCreateStockInEntries(oClientInfo, lPPSOrderID, 4D), oClientInfo.oErrors.sErrText)

        ' 4 x 3 parts x 1.75 = 21.00 in planned costs. Spread over the 4 ordered, that gives 5.25
        ' per piece.
        Assert.Equal(5.25D, gcPPSValue(oClientInfo, "SELECT Price FROM tsTempPPSFinalStock WHERE PPSOrderID=@p0 AND ProductID=@p1", lPPSOrderID, lProductID))
    End Sub

    ''' <summary>
    ''' Reducing a workplan position of a journal row: completely it goes with its workplan and
    ''' resource plan; partly it stays flagged IsReduced and only its resource plan goes.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ReducesWorkplan(ByVal bReduceComplete As Boolean)
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderPosID As Integer
        ' The scheduled order's workplan has booked the machine.
        Dim lPPSOrderID As Integer = mlNewScheduledOrder(oClientInfo, lPPSOrderPosID)
        ' The workplan position must carry a journal row, which gbReduceWorkplan takes as its
        ' second argument.
        Dim lPPSJournalPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSJournalPosID FROM tdPPSOrderWorkplanPositions WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        Assert.True(lPPSJournalPosID > 0)

        ' bReduceComplete chooses between removing the workplan and flagging it as reduced.
        Assert.True(PPSOrderWorkPlanFunctions.gbReduceWorkplan(oClientInfo, lPPSOrderPosID, lPPSJournalPosID, bReduceComplete), oClientInfo.oErrors.sErrText)

        ' Either way the position's resource plan goes: PlanningTypeID 4 with EntityMasterID =
        ' position ID.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourcePlannings WHERE PlanningTypeID=4 AND EntityMasterID=@p0", lPPSOrderPosID))
        If bReduceComplete Then
            ' A complete reduction also leaves the order with no workplan.
            Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderWorkplans WHERE PPSOrderID=@p0", lPPSOrderID))
        Else
            ' A partial one keeps the workplan position, flagged IsReduced -1.
            Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT IsReduced FROM tdPPSOrderWorkplanPositions WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        End If
    End Sub

    ''' <summary>
    ''' The resource plan of a scheduled position whose booking has begun: ending it cuts the
    ''' booking at now and keeps the plan; deleting it removes the plan and its calendar bookings.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub EndsOrDeletesAllocationPlan(ByVal bTerminate As Boolean)
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderPosID As Integer
        ' Only the position ID is needed, so the order ID is dropped.
        mlNewScheduledOrder(oClientInfo, lPPSOrderPosID)
        ' The plan's ID keys both allocation tables changed below.
        Dim lPlanningID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PlanningID FROM tdResourcePlannings WHERE PlanningTypeID=4 AND EntityMasterID=@p0", lPPSOrderPosID))
        ' The planned window is moved to one hour before and one hour after now, so the booking
        ' has begun and is still running.
        mExec(oClientInfo, "UPDATE tdResourcePlanningAllocation SET FromTime=@p0, ToTime=@p1 WHERE PlanningID=@p2", Date.Now.AddHours(-1), Date.Now.AddHours(1), lPlanningID)
        ' The calendar booking gets the same window.
        mExec(oClientInfo, "UPDATE tdResourceAllocation SET AllocFrom=@p0, AllocTo=@p1 WHERE AllocationPlanID=@p2", Date.Now.AddHours(-1), Date.Now.AddHours(1), lPlanningID)

        If bTerminate Then
            Assert.True(PPSOrderScheduleFunctions.gbTerminateAllocationPlan(oClientInfo, lPPSOrderPosID), oClientInfo.oErrors.sErrText)
            ' Ending cuts the booking at the moment of the call, so AllocTo is now at or before
            ' Date.Now.
            Assert.True(CDate(gvPPSValue(oClientInfo, "SELECT AllocTo FROM tdResourceAllocation WHERE AllocationPlanID=@p0", lPlanningID)) <= Date.Now)
            ' The plan itself is kept.
            Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourcePlannings WHERE PlanningID=@p0", lPlanningID))
        Else
            Assert.True(PPSOrderScheduleFunctions.gbDeleteAllocationPlan(oClientInfo, lPPSOrderPosID), oClientInfo.oErrors.sErrText)
            ' Deleting removes the calendar bookings.
            Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourceAllocation WHERE AllocationPlanID=@p0", lPlanningID))
            ' It also removes the plan.
            Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourcePlannings WHERE PlanningID=@p0", lPlanningID))
        End If
    End Sub

    ''' <summary>
    ''' Booking backward without an edited quantity (ChangeAction 1) books the previous state's
    ''' lead over this one: State2 2 and State3 1 give 1 more, State3 2.
    ''' </summary>
    <Fact>
    Public Sub SetStateBooksBackward()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        ' State2 set to 2.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 2D, True), oClientInfo.oErrors.sErrText)
        ' State3 set to 1, which leaves State3 1 behind State2.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 3, 1D, True), oClientInfo.oErrors.sErrText)
        ' The process is created by assembly and class name and run as an IServerProcess, the same
        ' route a page takes.
        Dim oProcess As dorrador.Sys.Main.IServerProcess = CType(dorrador.Sys.Tools.BasicFunctions.CreateObject("dorrador.BusinessTasks.PPS.PPSOrders", "dorrador.BusinessTasks.PPS.PPSOrders.ProcessPPSSetState"), dorrador.Sys.Main.IServerProcess)

        ' The parameters ask for state 3 with ChangeAction 1 for a one-order PPSOrderIDs list.
        Dim sResult As String = dorrador.Web.ServerProcessPage.gsRunProcess(oClientInfo, oProcess, "ProcessPPSSetState", "<Params><State>3</State><ChangeAction>1</ChangeAction><PPSOrderIDs>" & lPPSOrderID & "</PPSOrderIDs></Params>", 0)

        ' The result HTML signals success with data-ok="1".
        Assert.True(sResult.Contains("data-ok=""1"""), oClientInfo.oErrors.sErrText)
        ' State3 1 plus the lead of 2 - 1 = 1 gives 2.
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT State3 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>Deleting a print job gives its quantity back to the positions' print state.</summary>
    <Fact>
    Public Sub DeletesPrintJob()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' Prints 2 of the order's 2 pieces: 6 parts.
        Dim lPPSPrintJobID As Integer = PPSOrderPrintFunctions.glCreatePrintEntries(oClientInfo, lPPSOrderID, 0, 2D, 0, lPPSOrderID, 1)
        Assert.True(lPPSPrintJobID > 0, oClientInfo.oErrors.sErrText)
        ' The position's print state holds those 6 before the delete.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT StatePrint FROM tdPPSOrderPosStates WHERE PPSOrderPosID=@p0", lPPSOrderPosID))

        ' Deleting the job must take its 6 back out of the print state.
        Assert.True(PPSOrderPrintFunctions.gbDeletePrintJob(oClientInfo, lPPSPrintJobID), oClientInfo.oErrors.sErrText)

        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT StatePrint FROM tdPPSOrderPosStates WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' The job's positions are removed too.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSPrintJobPositions WHERE PPSPrintJobID=@p0", lPPSPrintJobID))
    End Sub

    ''' <summary>
    ''' A position reported directly as worked on (3 of its 6 parts) keeps that much when the
    ''' planned and produced states of the order are reduced.
    ''' </summary>
    <Fact>
    Public Sub ReducesPositionStatesToReported()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' State2 set to 2, so 6 parts on the position.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 2D, True), oClientInfo.oErrors.sErrText)
        ' State3 set to 2, also 6 parts on the position.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 3, 2D, True), oClientInfo.oErrors.sErrText)

        ' State4 of the position is set directly to 3, half of its 6 parts.
        Assert.True(PPSOrderPosStateFunctions.gbSetOrderPosStateDirect(oClientInfo, lPPSOrderPosID, 4, 3D, lPPSOrderID), oClientInfo.oErrors.sErrText)
        Assert.Equal(3D, gcPPSValue(oClientInfo, "SELECT State4 FROM tdPPSOrderPosStates WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' The reduction is requested for the order with the arguments 0 and 2.
        Assert.True(PPSOrderPosStateFunctions.gbReducePosState(oClientInfo, lPPSOrderID, 0, 2), oClientInfo.oErrors.sErrText)

        ' State3 falls from 6 to the 3 reported in State4, not below.
        Assert.Equal(3D, gcPPSValue(oClientInfo, "SELECT State3 FROM tdPPSOrderPosStates WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' State2 falls from 6 to the same 3.
        Assert.Equal(3D, gcPPSValue(oClientInfo, "SELECT State2 FROM tdPPSOrderPosStates WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
    End Sub

    ''' <summary>
    ''' A change confirmation of a position with 3 of its 6 parts reported, for the new quantity 4
    ''' (of the 2 per order unit), enters the 1 part more that the new quantity takes.
    ''' </summary>
    <Fact>
    Public Sub ChangeConfirmationEntersDifference()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        ' States 2 and 3 set to 2, so 6 parts each on the position.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 2D, True), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 3, 2D, True), oClientInfo.oErrors.sErrText)
        ' 3 of the 6 parts reported directly in State4.
        Assert.True(PPSOrderPosStateFunctions.gbSetOrderPosStateDirect(oClientInfo, lPPSOrderPosID, 4, 3D, lPPSOrderID), oClientInfo.oErrors.sErrText)

        ' Change confirmation of the position for the new quantity 4.
        Assert.True(PPSOrderConfirmFunctions.gbCreateChangeConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID, 4D), oClientInfo.oErrors.sErrText)

        ' 4 minus the 3 already reported leaves 1 part to enter.
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT SUM(Quantity) FROM tsTempPPSConfirmStock WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
    End Sub

    ''' <summary>Deleting the scheduling plans of an order removes the temporary resource plan of its new scheduling.</summary>
    <Fact>
    Public Sub DeletesTemporarySchedulingPlans()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderPosID As Integer
        Dim lPPSOrderID As Integer = mlNewScheduledOrder(oClientInfo, lPPSOrderPosID)
        ' Scheduling entries for 2 pieces of the scheduled order.
        Assert.True(PPSOrderScheduleFunctions.gbCreatePPSOrderSchedulingEntries(oClientInfo, lPPSOrderID, 2D), oClientInfo.oErrors.sErrText)
        ' Setting the scheduling values writes a temporary resource plan.
        Assert.True(PPSOrderScheduleFunctions.gbSetPPSOrderSchedulingValues(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)
        ' The newest temporary plan shown for this order is the one to check.
        Dim lTempPlanningID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT MAX(TempPlanningID) FROM tsTempPPSScheduling WHERE ShowPPSOrderID=@p0", lPPSOrderID))
        ' Before the delete it exists as a resource plan.
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourcePlannings WHERE PlanningID=@p0", lTempPlanningID))

        ' Deleting the order's scheduling plans must remove that temporary plan.
        Assert.True(PPSOrderScheduleFunctions.gbPPSOrderDeletePlannung(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourcePlannings WHERE PlanningID=@p0", lTempPlanningID))
    End Sub

    ''' <summary>Clearing a state of an order sets it to 0 on the order and its positions.</summary>
    <Fact>
    Public Sub ClearsOrderState()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        ' State2 set to 2, so 6 parts on the position.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 2D, True), oClientInfo.oErrors.sErrText)
        Dim oPPSOrder As New PPSOrder
        ' gbClearOrderState takes the loaded order object rather than its ID, so the order is
        ' loaded with the flags shown.
        Assert.True(oPPSOrder.bLoad(oClientInfo, lPPSOrderID, False, True, True), oClientInfo.oErrors.sErrText)

        ' The state is named by its column, "State2".
        Assert.True(PPSOrderStateFunctions.gbClearOrderState(oClientInfo, oPPSOrder, "State2"), oClientInfo.oErrors.sErrText)

        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT State2 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
        ' The SUM over all positions must be 0, not just one position's value.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT SUM(s.State2) FROM tdPPSOrderPosStates s INNER JOIN tdPPSOrderPositions p ON p.PPSOrderPosID = s.PPSOrderPosID WHERE p.PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>A backflush enters only the parts (no times); clearing removes the user's entries of the order.</summary>
    <Fact>
    Public Sub BackflushEntersPartsOnlyAndClears()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lProductID, lPartID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        Dim lTimeTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdComponentTimeTypes")
        mExec(oClientInfo, "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsTimePerUnit) VALUES (@p0, 'Ruesten', -1)", lTimeTypeID)
        ' A 30-minute time is added to the position, so the order has a time that a backflush
        ' could enter.
        Assert.True(PPSOrderPosFunctions.gbAddPositionTime(oClientInfo, lPPSOrderPosID, lTimeTypeID, 30D, "min"), oClientInfo.oErrors.sErrText)

        ' Backflush for 2 pieces: 2 x 3 = 6 parts.
        Assert.True(PPSOrderConfirmFunctions.gbCreatePPSOrderBackflashStockEntries(oClientInfo, lPPSOrderID, 0, 2D, 0, False), oClientInfo.oErrors.sErrText)
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT SUM(Quantity) FROM tsTempPPSConfirmStock WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' No time rows, although the position has a time.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tsTempPPSConfirmTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' Clearing is done for the order as a whole.
        Assert.True(PPSOrderConfirmFunctions.gbClearPPSOrderConfirmEntries(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

        ' No stock entries of the order remain.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tsTempPPSConfirmStock WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

End Class
