Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: production order functions that ERP pages call (sub-orders, quantity, delete, settings).</summary>
<Collection("Core")>
Public Class PPSOrderFunctionTests
    ''' <summary>
    ''' Shared fixture of the "Core" collection. Each test below asks it for a new ClientInfo
    ''' through goNewClientInfo and uses that object's oErrors text as the failure message of its
    ''' assertions.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit passes the collection fixture in through this constructor because the class is in the
    ''' "Core" collection.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' An order of 2 of a product made of 3 parts and 4 sub-assemblies (each made of 2 parts,
    ''' with their own sub-order). Returns the order; hands back the sub-assembly position.
    ''' </summary>
    Private Function mlNewOrderWithSubOrder(ByVal oClientInfo As ClientInfo, ByRef lComponentPosID As Integer, ByRef lPartID As Integer) As Integer
        ' The part is created first because both the sub-assembly's bill and the product's bill
        ' point to it through lPartID.
        lPartID = glNewProduct(oClientInfo, 1)
        Dim lSubID As Integer = glNewProduct(oClientInfo, 8)
        ' The sub-assembly's own bill has 2 parts per sub-assembly, so a sub-order for 8
        ' sub-assemblies needs 2 x 8 = 16 parts.
        glNewBOM(oClientInfo, lSubID, lPartID, 2D)
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        ' glNewBOM returns the bill's ComponentID, and glCreatePPSOrder takes that ID rather than
        ' the product ID.
        Dim lComponentID As Integer = glNewBOM(oClientInfo, lProductID, lPartID, 3D)
        ' This is the sub-assembly position with 4 per product. Callers use lComponentPosID to
        ' find the order position whose PPSSubOrderID points to the sub-order. An order of 2 asks
        ' for 2 x 4 = 8 sub-assemblies.
        lComponentPosID = glNewSubAssemblyPos(oClientInfo, lComponentID, lSubID, 4D)
        ' The order is for 2 pieces in unit "Stk". Callers treat a result of 0 or less as failure
        ' and show oErrors.sErrText.
        Return PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 2D, "Stk")
    End Function

    ''' <summary>A bill of materials of 3 parts with, nested below the parts, 4 sub-assemblies (each made of 2 parts). Returns the ComponentID.</summary>
    Private Function mlNewNestedSubAssemblyBOM(ByVal oClientInfo As ClientInfo) As Integer
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        Dim lSubID As Integer = glNewProduct(oClientInfo, 8)
        ' This is the same 2-part sub-assembly bill as in mlNewOrderWithSubOrder.
        glNewBOM(oClientInfo, lSubID, lPartID, 2D)
        ' The product is created inline because only the bill's ComponentID is needed afterwards.
        Dim lComponentID As Integer = glNewBOM(oClientInfo, glNewProduct(oClientInfo, 8), lPartID, 3D)
        ' glNewSubAssemblyPos runs while the argument list is evaluated, so the sub-assembly
        ' position exists before the UPDATE. The UPDATE then sets that position's ParentID to the
        ' bill's lowest ComponentPosID, so it no longer has ParentID 0 at the top of the bill.
        DataParams.glParamExecute(oClientInfo, "UPDATE tdComponentPos SET ParentID=(SELECT MIN(ComponentPosID) FROM tdComponentPos WHERE ComponentID=@p0) WHERE ComponentPosID=@p1", PublicEnums.glDataSourceCustomer,
                                  lComponentID, glNewSubAssemblyPos(oClientInfo, lComponentID, lSubID, 4D))
        Return lComponentID
    End Function

    ''' <summary>
    ''' Creating an order of 2 must also create a sub-order for the sub-assembly position and link
    ''' it to the main order's position through PPSSubOrderID.
    ''' </summary>
    <Fact>
    Public Sub OrderGetsSubOrderForFixedSubAssembly()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lComponentPosID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrderWithSubOrder(oClientInfo, lComponentPosID, lPartID)

        Assert.True(lPPSOrderID > 0, oClientInfo.oErrors.sErrText)
        ' The sub-order is reached through the main order's position for the sub-assembly. That
        ' position's PPSSubOrderID holds the sub-order's PPSOrderID.
        Dim lSubOrderID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSSubOrderID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ComponentPosID=@p1", lPPSOrderID, lComponentPosID))
        ' 2 ordered products x 4 sub-assemblies each = 8 as the sub-order's BaseQuantity.
        Assert.Equal(8D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSOrders WHERE PPSOrderID=@p0", lSubOrderID))
        ' 8 sub-assemblies x 2 parts each = 16 on the sub-order's part position.
        Assert.Equal(16D, gcPPSValue(oClientInfo, "SELECT PosQuantity FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lSubOrderID, lPartID))
        ' With True, the clause takes in the main order and its sub-order, main order first, as an
        ' SQL IN condition on PPSOrderID.
        Assert.Equal("PPSOrderID in (" & lPPSOrderID & "," & lSubOrderID & ")", PPSOrderFunctions.gsGetPPSSubClause(oClientInfo, lPPSOrderID, True))
    End Sub

    ''' <summary>A new end date saved on the order goes on to its sub-orders that are kept together with it.</summary>
    <Fact>
    Public Sub SavedEndDateReachesSubOrder()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lComponentPosID, lPartID As Integer
        ' The setting goes into the cache before the order is built, so the sub-order is created
        ' under it. The test expects the end date to reach only sub-orders kept together with the
        ' main order.
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "DefaultKeepTogetherStandardComponents", "-1")
        Dim lPPSOrderID As Integer = mlNewOrderWithSubOrder(oClientInfo, lComponentPosID, lPartID)
        Dim lSubOrderID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSSubOrderID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ComponentPosID=@p1", lPPSOrderID, lComponentPosID))
        Dim oOrder As New PPSOrder
        ' The main order is loaded as an object so one member property can be changed and written
        ' back through bSave.
        Assert.True(oOrder.bLoad(oClientInfo, lPPSOrderID, False, True))

        ' Only the main order's NextEnddate is changed. bSave has to carry it down to the
        ' sub-order.
        oOrder.oMember.Prop("NextEnddate") = New Date(2027, 5, 20)
        Assert.True(oOrder.bSave(oClientInfo), oClientInfo.oErrors.sErrText)

        ' The date is read from the sub-order's row, not the main order's. This shows that saving
        ' passed it down.
        Assert.Equal(New Date(2027, 5, 20), CDate(gvPPSValue(oClientInfo, "SELECT NextEnddate FROM tdPPSOrders WHERE PPSOrderID=@p0", lSubOrderID)))
    End Sub

    ''' <summary>The start state follows a new quantity: State1 (created) and, for the planning target, State2.</summary>
    <Theory>
    <InlineData(1, 5, 0)>
    <InlineData(2, 5, 5)>
    Public Sub ChangesStartState(ByVal lTargetStateTypeID As Integer, ByVal lState1 As Integer, ByVal lState2 As Integer)
        ' Each InlineData row runs on its own new order.
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        ' Order of 4 pieces with 3 parts per piece.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, glNewProduct(oClientInfo, 1), 3D), 4D, "Stk")
        ' The quantity first goes from 4 to 5, so the start state has a new quantity to follow.
        Assert.True(PPSOrderFunctions.gbChangePPSOrderQuantity(oClientInfo, lPPSOrderID, 5D, False), oClientInfo.oErrors.sErrText)

        ' Target state type 1 is expected to set only State1 to 5 and leave State2 at 0. Type 2
        ' also sets State2 to 5.
        Assert.True(PPSOrderFunctions.gbChangePPSOrderStartState(oClientInfo, lPPSOrderID, 5D, lTargetStateTypeID), oClientInfo.oErrors.sErrText)

        ' The state values are compared as Decimal, so the Integer InlineData value is converted
        ' with CDec first. An Integer would not equal the Decimal read back.
        Assert.Equal(CDec(lState1), gcPPSValue(oClientInfo, "SELECT State1 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.Equal(CDec(lState2), gcPPSValue(oClientInfo, "SELECT State2 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>
    ''' A special sub-order can be created straight from the sub-assembly's bill position, next to
    ''' the ordinary sub-order that came with the main order.
    ''' </summary>
    <Fact>
    Public Sub CreatesSpecialSubOrderFromBOMPosition()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lComponentPosID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrderWithSubOrder(oClientInfo, lComponentPosID, lPartID)

        Dim oMainOrder As New PPSOrder
        Dim oParentPos As New PPSOrderPos
        ' glCreateSpecialPPSOrder takes the loaded main order and parent position objects as well
        ' as their IDs, so both are loaded first.
        Assert.True(oMainOrder.bLoad(oClientInfo, lPPSOrderID, True))
        ' The parent position is the main order's position for the sub-assembly, found by its
        ' ComponentPosID.
        Assert.True(oParentPos.bLoad(oClientInfo, CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ComponentPosID=@p1", lPPSOrderID, lComponentPosID)), False, True))

        ' Quantity 2 is passed together with the main order's ID. The expected BaseQuantity of 8
        ' below equals 2 x the 4 sub-assemblies per product.
        Dim lSpecialID As Integer = PPSOrderFunctions.glCreateSpecialPPSOrder(oClientInfo, lComponentPosID, 2D, lPPSOrderID, False, oMainOrder, oParentPos, Nothing)

        Assert.True(lSpecialID > 0, oClientInfo.oErrors.sErrText)
        ' IsChangedSubOrder -1 marks this sub-order apart from the ordinary one created with the
        ' main order.
        Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT IsChangedSubOrder FROM tdPPSOrders WHERE PPSOrderID=@p0", lSpecialID))
        Assert.Equal(8D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSOrders WHERE PPSOrderID=@p0", lSpecialID))
    End Sub

    ''' <summary>A nested sub-assembly whose sub-order a subscriber refuses fails the order, as it does at the top level.</summary>
    <Fact>
    Public Sub RefusedNestedSubOrderFailsOrder()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        ' Here the sub-assembly is nested under a part position, so its sub-order is requested
        ' below the top level of the bill.
        Dim lComponentID As Integer = mlNewNestedSubAssemblyBOM(oClientInfo)

        ' While the refusal is registered for "CreatePPSOrder", glCreatePPSOrder must return 0
        ' instead of an order ID. A refused nested sub-order therefore fails the whole creation.
        Assert.Equal(0, mbWithSubOrderRefusal(oClientInfo, "CreatePPSOrder", Function() PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 2D, "Stk")))
    End Sub

    ''' <summary>Copying an order whose nested sub-order a subscriber refuses to copy fails the copy.</summary>
    <Fact>
    Public Sub RefusedNestedSubOrderCopyFailsCopy()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        ' The order is created before any refusal is registered, so this creation itself goes
        ' through.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, mlNewNestedSubAssemblyBOM(oClientInfo), 2D, "Stk")
        ' Exactly one sub-order below the order shows the nested sub-assembly got its own. The
        ' copy therefore has a sub-order whose copy can be refused.
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrders WHERE ParentPPSOrderID=@p0", lPPSOrderID))

        ' The order is copied to quantity 5 with the refusal registered for
        ' "CreatePPSOrderFromPPSOrder". A result of 0 means no copy ID came back.
        Assert.Equal(0, mbWithSubOrderRefusal(oClientInfo, "CreatePPSOrderFromPPSOrder", Function() PPSOrderFunctions.glCreatePPSOrderFromPPSOrder(oClientInfo, lPPSOrderID, 5D, "Stk", 0, Nothing, False)))
    End Sub

    ''' <summary>
    ''' Changing an order's quantity must carry through to its part positions.
    ''' </summary>
    <Fact>
    Public Sub ChangesOrderQuantity()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        ' Order of 4 pieces with 3 parts each, so 12 parts before the change.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 4D, "Stk")

        ' The quantity goes from 4 to 10. The part position must follow at 3 per piece: 10 x 3 =
        ' 30.
        Assert.True(PPSOrderFunctions.gbChangePPSOrderQuantity(oClientInfo, lPPSOrderID, 10D, False), oClientInfo.oErrors.sErrText)

        Assert.Equal(10D, gcPPSValue(oClientInfo, "SELECT BaseQuantity FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.Equal(30D, gcPPSValue(oClientInfo, "SELECT PosQuantity FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lPPSOrderID, lPartID))
    End Sub

    ''' <summary>
    ''' Deleting a main order must also remove its sub-order, all their positions and their planning
    ''' rows.
    ''' </summary>
    <Fact>
    Public Sub DeletesOrderWithSubOrders()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lComponentPosID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrderWithSubOrder(oClientInfo, lComponentPosID, lPartID)
        ' The sub-order ID is read before the delete, because afterwards the position that holds
        ' it is gone.
        Dim lSubOrderID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSSubOrderID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ComponentPosID=@p1", lPPSOrderID, lComponentPosID))

        ' Only the main order is deleted. The sub-order has to go along with it.
        Assert.True(PPSOrderFunctions.gbDeletePPSOrder(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

        ' After the delete, neither order's row remains.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrders WHERE PPSOrderID IN (@p0, @p1)", lPPSOrderID, lSubOrderID))
        ' Neither order has any positions left.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderPositions WHERE PPSOrderID IN (@p0, @p1)", lPPSOrderID, lSubOrderID))
        ' Planning rows are keyed by MainPosID, which holds the order ID here, so neither order
        ' has planning left.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdProductPlanning WHERE MainPosID IN (@p0, @p1)", lPPSOrderID, lSubOrderID))
    End Sub

    ''' <summary>A sub-order whose delete a subscriber refuses keeps the whole order: the delete fails.</summary>
    <Fact>
    Public Sub RefusedSubOrderDeleteKeepsOrder()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lComponentPosID, lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrderWithSubOrder(oClientInfo, lComponentPosID, lPartID)

        ' With the refusal registered for "DeletePPSOrder", the delete must return False.
        Assert.False(mbWithSubOrderRefusal(oClientInfo, "DeletePPSOrder", Function() PPSOrderFunctions.gbDeletePPSOrder(oClientInfo, lPPSOrderID)))

        ' The main order row must still exist, so a refused sub-order delete blocks the whole
        ' delete.
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>
    ''' Closing an order and resetting its lock are separate calls, and each changes only its own
    ''' column.
    ''' </summary>
    <Fact>
    Public Sub ClosesOrderAndResetsLock()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, glNewProduct(oClientInfo, 1), 3D), 4D, "Stk")
        ' LockMode is set directly in the table, so there is a lock for gbResetPPSOrderLock to
        ' clear.
        DataParams.glParamExecute(oClientInfo, "UPDATE tdPPSOrders SET LockMode=1 WHERE PPSOrderID=@p0", PublicEnums.glDataSourceCustomer, lPPSOrderID)

        ' -1 closes the order, the same value that is read back from IsClosed.
        Assert.True(PPSOrderFunctions.gbSetClosed(oClientInfo, lPPSOrderID, -1), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderFunctions.gbResetPPSOrderLock(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

        Assert.Equal(-1D, gcPPSValue(oClientInfo, "SELECT IsClosed FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT LockMode FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID))
        ' After closing, the order has no rows left in tdProductPlanning.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdProductPlanning WHERE MainPosID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>
    ''' Renumbering rebuilds PosNumber from the positions' order.
    ''' </summary>
    <Fact>
    Public Sub RenumbersPositions()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        ' The bill has two part positions (3 and 1 per product), so there are two rows to number.
        Dim lComponentID As Integer = glNewBOM(oClientInfo, lProductID, glNewProduct(oClientInfo, 1), 3D, glNewProduct(oClientInfo, 1), 1D)
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 1D, "Stk")
        ' Both positions get the same placeholder number and index. Only gbReNumberPositions can
        ' then produce the expected "1,2".
        DataParams.glParamExecute(oClientInfo, "UPDATE tdPPSOrderPositions SET PosNumber='x', OrderPosIndex=0 WHERE PPSOrderID=@p0", PublicEnums.glDataSourceCustomer, lPPSOrderID)

        Assert.True(PPSOrderFunctions.gbReNumberPositions(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

        ' The numbers are read in PosIndex order, so "1,2" means the numbering follows PosIndex.
        Assert.Equal("1,2", String.Join(",", mlsValues(oClientInfo, "SELECT PosNumber FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 ORDER BY PosIndex", lPPSOrderID)))
    End Sub

    ''' <summary>
    ''' For a sales position without a production order, the print HTML is built from the product's
    ''' released bill of materials.
    ''' </summary>
    <Fact>
    Public Sub PrintsBillOfMaterialsOfSalesPosition()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        ' The part name "Schraube" gives the test text to find in the HTML.
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1, "Schraube")
        glNewBOM(oClientInfo, lProductID, lPartID, 3D)

        ' A sales position without a production order prints the released bill of materials.
        Dim sHTML As String = PPSOrderFunctions.gsGetComponentPrintHTML(oClientInfo, RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPos"), lProductID, 0, 2D, 0, False)

        ' The test expects the part's "P" plus its ID as a cell, its name, and 2 x 3 = 6 as the
        ' quantity cell.
        Assert.StartsWith("<TABLE", sHTML)
        Assert.Contains(">P" & lPartID & "<", sHTML)
        Assert.Contains("Schraube", sHTML)
        Assert.Contains(">6<", sHTML)
    End Sub

    <Fact>
    Public Sub PrintsProductionOrderOfSalesPosition()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1, "Mutter")
        ' A new tdSalesOrderPos ID is taken without writing a sales position row here. The order
        ' below is tied to it only through its parameters.
        Dim lSalesOrderPosID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPos")
        Dim oParams As New dorrador.Sys.Tools.DynamicObject
        oParams.Prop("SalesOrderPosID") = lSalesOrderPosID
        ' SalesOrderPosID in the parameter object links the new order of 2 to that sales position.
        PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk", 0, False, oParams)

        ' -1 is passed where the bill test passes 0. With an order linked, the cell shows the
        ' order's part quantity with its unit: 2 x 3 = ">6 Stk<".
        Dim sHTML As String = PPSOrderFunctions.gsGetComponentPrintHTML(oClientInfo, lSalesOrderPosID, lProductID, 0, 2D, -1, False)

        Assert.Contains("Mutter", sHTML)
        Assert.Contains(">6 Stk<", sHTML)
    End Sub

    ''' <summary>Runs oAction while PPSSubOrderRefusal is registered for the PPS event sEventName.</summary>
    Private Function mbWithSubOrderRefusal(Of T)(ByVal oClientInfo As ClientInfo, ByVal sEventName As String, ByVal oAction As Func(Of T)) As T
        ' PPSSubOrderRefusal from this test assembly is registered as an active subscriber for one
        ' PPS event in the system data source. The fixed EventID lets the Finally remove exactly
        ' this row.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active, EventKind) VALUES (90901, 'PPS', @p0, 'dorrador.Tests', 'dorrador.Tests.PPSSubOrderRefusal', 1, -1, 1)", PublicEnums.glDataSourceSystem, sEventName)
        Try
            ' The action runs while the row is in place, and its result is returned as is. That is
            ' 0 for a refused creation or copy, and False for a refused delete.
            Return oAction()
        Finally
            ' The row is removed even if the action throws. Later tests in the shared collection
            ' then run without the refusal.
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsSysEvents WHERE EventID=90901", PublicEnums.glDataSourceSystem)
        End Try
    End Function

    ''' <summary>
    ''' Collects the first column of every row as text, in the query's order. A query with no rows
    ''' gives an empty list.
    ''' </summary>
    Private Function mlsValues(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object) As List(Of String)
        Dim colValues As New List(Of String)
        Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, avValues)
        Do While Not rs.EOF
            ' Only column 0 is read, so the query should select the wanted column first.
            colValues.Add(rs(0).sValue)
            rs.MoveNext()
        Loop
        Return colValues
    End Function

End Class

''' <summary>A subscriber of the production-order events that refuses sub-orders: creating or copying one, deleting one on its own.</summary>
Public Class PPSSubOrderRefusal
    Implements dorrador.Sys.Main.ISysEvents2

    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore
        ' The subscriber expects the event's parameter object to be a DynamicObject.
        Dim oDyn As dorrador.Sys.Tools.DynamicObject = CType(oParam, dorrador.Sys.Tools.DynamicObject)
        ' WithSubOrders falls back to True when it is missing. For example, WithSubOrders True and
        ' MainPPSOrderID 0 let the call pass. WithSubOrders False, or any non-zero MainPPSOrderID,
        ' cancels it.
        bCancel = Not oDyn.bProp("WithSubOrders", True) OrElse oDyn.lProp("MainPPSOrderID") <> 0
        ' The message is set only when the call is cancelled.
        If bCancel Then sMsg = "Unterauftrag abgelehnt"
    End Sub

    ''' <summary>
    ''' Nothing happens after the event or on info; the refusal acts only in OnBefore.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter
    End Sub

    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo
    End Sub
End Class
