Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: reported times of production orders (confirmation into the journal, pre-confirmation).</summary>
<Collection("Core")>
Public Class PPSTimeTests
    ''' <summary>
    ''' The CoreFixture is shared through the "Core" collection. Each test still builds its own
    ''' order, through a fresh ClientInfo.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>An order of 2 whose only position takes 30 minutes per piece; hands back that position.</summary>
    Private Function mlNewOrder(ByVal oClientInfo As ClientInfo, ByRef lPPSOrderPosID As Integer) As Integer
        ' The part is needed only so the bill of materials has a position. Its warehouses let the
        ' confirmation find an out-warehouse.
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        gSetWarehouses(oClientInfo, lPartID, 2, 1)
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 1D), 2D, "Stk")
        lPPSOrderPosID = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        Dim lTimeTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdComponentTimeTypes")
        ' The time type is created per unit, so the position's 30 minutes count once per piece of
        ' the order.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsTimePerUnit) VALUES (@p0, 'Ruesten', -1)", PublicEnums.glDataSourceCustomer, lTimeTypeID)
        ' gbAddPositionTime adds 30 "min" to the single order position returned through
        ' lPPSOrderPosID.
        Assert.True(PPSOrderPosFunctions.gbAddPositionTime(oClientInfo, lPPSOrderPosID, lTimeTypeID, 30D, "min"), oClientInfo.oErrors.sErrText)
        Return lPPSOrderID
    End Function

    ''' <summary>
    ''' Confirmed times go first into tsTempPPSConfirmTimes and reach tdPPSJournalTimes only after
    ''' the submit.
    ''' </summary>
    <Fact>
    Public Sub ConfirmedTimesGoIntoJournal()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderPosID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lPPSOrderPosID)

        Assert.True(PPSOrderConfirmFunctions.gbCreatePPSOrderConfirmEntries(oClientInfo, lPPSOrderID, 0, 2D), oClientInfo.oErrors.sErrText)
        Assert.True(gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tsTempPPSConfirmTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID) > 0)
        Assert.True(PPSOrderConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)

        ' Two pieces × 30 minutes = 60 minutes, and the sum expected is 3600, so the journal's
        ' base time values are in seconds.
        Assert.Equal(3600D, gcPPSValue(oClientInfo, "SELECT SUM(BaseTimeValue) FROM tdPPSJournalTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
    End Sub

    ''' <summary>
    ''' Pre-confirmation keeps its times in tdPPSPreConfirmTimes, per user, instead of writing them
    ''' to the journal.
    ''' </summary>
    <Fact>
    Public Sub PreConfirmedTimesAreKept()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderPosID As Integer
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, lPPSOrderPosID)

        ' Creating the pre-confirmation entries fills tsTempPPSPreConfirmTimes from the position's
        ' planned times; the entry reported below is added on top of them.
        Assert.True(PPSOrderPreConfirmFunctions.gbCreatePPSOrderPreConfirmEntries(oClientInfo, lPPSOrderID, 0), oClientInfo.oErrors.sErrText)
        Assert.True(gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tsTempPPSPreConfirmTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID) > 0)
        ' The worker reports an hour on the position's time.
        Dim lPPSOrderPosTimeID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosTimeID FROM tdPPSOrderPosTimes WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        ' The time type is read from the position's own time row, and the hour is given both as 1
        ' "h" and as 3600 base time. The call returns the new entry's ID, which must be above 0.
        Assert.True(PPSOrderPreConfirmFunctions.glAddNewTimeEntry(oClientInfo, lPPSOrderID, lPPSOrderPosID, lPPSOrderPosTimeID, 0, CInt(gcPPSValue(oClientInfo, "SELECT TimeTypeID FROM tdPPSOrderPosTimes WHERE PPSOrderPosTimeID=@p0", lPPSOrderPosTimeID)), 1D, "h", 3600D) > 0, oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderPreConfirmFunctions.gbSubmitPPSOrderConfirmEntries(oClientInfo, lPPSOrderID, lPPSOrderPosID), oClientInfo.oErrors.sErrText)

        ' Only rows of the current user are summed, which proves the pre-confirmed hour is stored
        ' under PreConfirmUser.
        Assert.Equal(3600D, gcPPSValue(oClientInfo, "SELECT SUM(BaseTimeValue) FROM tdPPSPreConfirmTimes WHERE PPSOrderPosID=@p0 AND PreConfirmUser=@p1", lPPSOrderPosID, oClientInfo.oClientProperties.sCurrentUser))
    End Sub

End Class
