Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: editing the positions of a production order (positions, times, costs).</summary>
<Collection("Core")>
Public Class PPSPositionTests
    ''' <summary>
    ''' The shared "Core" fixture; each test takes its own ClientInfo from it.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>An order of 2 of a product made of 3 parts each.</summary>
    Private Function mlNewOrder(ByVal oClientInfo As ClientInfo, ByRef lPartID As Integer) As Integer
        ' The part ID is handed back ByRef so that tests can find the position that references it.
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        lPartID = glNewProduct(oClientInfo, 1)
        ' BOM of 3 parts per product and an order quantity of 2; the new order starts with a
        ' single position for the part.
        Return PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk")
    End Function

    ''' <summary>
    ''' Finds the position by order and ReferenceKeyID, here the part ID, and asserts that it loads,
    ''' so a test fails here rather than later.
    ''' </summary>
    Private Function moLoadPos(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lReferenceKeyID As Integer) As PPSOrderPos
        Dim oPos As New PPSOrderPos
        Assert.True(oPos.bLoad(oClientInfo, CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lPPSOrderID, lReferenceKeyID)), True))
        Return oPos
    End Function

    <Fact>
    Public Sub AddsPosition()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lPartID)
        Dim lNewPartID As Integer = glNewProduct(oClientInfo, 1)

        Assert.True(PPSOrderPosFunctions.gbAddNewPosition(oClientInfo, lPPSOrderID, 0, 2, lNewPartID, 0), oClientInfo.oErrors.sErrText)

        ' One position for the new part and two in total: the BOM part plus the added one.
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lPPSOrderID, lNewPartID))
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    <Fact>
    Public Sub ChangesPositionQuantity()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lPartID)

        ' The component quantity per product becomes 5.
        Assert.True(PPSOrderPosFunctions.gbChangePosComponentQuantity(oClientInfo, moLoadPos(oClientInfo, lPPSOrderID, lPartID), 5D), oClientInfo.oErrors.sErrText)

        ' PosQuantity is 5 × the order quantity of 2 = 10.
        Assert.Equal(10D, gcPPSValue(oClientInfo, "SELECT PosQuantity FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lPPSOrderID, lPartID))
    End Sub

    <Fact>
    Public Sub DeletesPosition()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lPartID)

        ' Deletes the order's only position, so the count below must fall to zero.
        Assert.True(PPSOrderPosFunctions.gbDeletePosition(oClientInfo, moLoadPos(oClientInfo, lPPSOrderID, lPartID), True), oClientInfo.oErrors.sErrText)

        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    <Fact>
    Public Sub AddsAndDeletesTimesAndCosts()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPartID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lPartID)
        ' The position ID is read from the loaded object's member, as the time and cost rows are
        ' keyed by it.
        Dim lPPSOrderPosID As Integer = moLoadPos(oClientInfo, lPPSOrderID, lPartID).oMember.lProp("PPSOrderPosID")

        Assert.True(PPSOrderPosFunctions.gbAddPositionTime(oClientInfo, lPPSOrderPosID, 1, 30D, "min"), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderPosFunctions.gbAddPositionCost(oClientInfo, lPPSOrderPosID, 1, 12.5D), oClientInfo.oErrors.sErrText)
        ' 30 "min" is stored as 1800, that is 30 × 60 seconds.
        Assert.Equal(1800D, gcPPSValue(oClientInfo, "SELECT BaseTimeValue FROM tdPPSOrderPosTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' The cost is stored as given, 12.5.
        Assert.Equal(12.5D, gcPPSValue(oClientInfo, "SELECT CostValue FROM tdPPSOrderPosCosts WHERE PPSOrderPosID=@p0", lPPSOrderPosID))

        Assert.True(PPSOrderPosFunctions.gbDeletePositionTime(oClientInfo, CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosTimeID FROM tdPPSOrderPosTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID))), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderPosFunctions.gbDeletePositionCost(oClientInfo, CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosCostID FROM tdPPSOrderPosCosts WHERE PPSOrderPosID=@p0", lPPSOrderPosID))), oClientInfo.oErrors.sErrText)
        ' Both counts are added, so the sum is zero only when the time row and the cost row are
        ' both gone.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderPosTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID) + gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderPosCosts WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
    End Sub

End Class
