Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: scheduling of production orders on resources with time models, and their workplans.</summary>
<Collection("Core")>
Public Class PPSSchedulingTests
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    Private Sub mExec(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, avValues)
    End Sub

    ''' <summary>A work process of 30 minutes per piece on a machine of its own (lResourceID).</summary>
    Private Function mlNewWorkProcess(ByVal oClientInfo As ClientInfo, ByRef lResourceID As Integer) As Integer
        lResourceID = RecordID.glGetNextRecordID(oClientInfo, "tdResources")
        Dim lWorkCenterID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdWorkcenters")
        Dim lWorkProcessID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcesses")
        Dim lTimeTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdComponentTimeTypes")
        mExec(oClientInfo, "INSERT INTO tdResources (ResourceID, ResourceDesc, ResourceGroupID, InActive) VALUES (@p0, 'Fraese', 0, 0)", lResourceID)
        mExec(oClientInfo, "INSERT INTO tdWorkcenters (WorkCenterID, ResourceID) VALUES (@p0, @p1)", lWorkCenterID, lResourceID)
        mExec(oClientInfo, "INSERT INTO tdWorkProcesses (WorkProcessID, Name1, WorkCenterID) VALUES (@p0, 'Fraesen', @p1)", lWorkProcessID, lWorkCenterID)
        mExec(oClientInfo, "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsTimePerUnit) VALUES (@p0, 'Bearbeiten', -1)", lTimeTypeID)
        mExec(oClientInfo, "INSERT INTO tdWorkProcessTimes (WorkProcessTimeID, WorkProcessID, TimeTypeID, TimeValue, TimeUnit) VALUES (@p0, @p1, @p2, 30, 'min')", lWorkProcessID, lWorkProcessID, lTimeTypeID)
        Return lWorkProcessID
    End Function

    ''' <summary>With automatic scheduling, an order of 2 of the bill of materials with the work processes added, due in ten days.</summary>
    Private Function mlNewScheduledOrder(ByVal oClientInfo As ClientInfo, ByVal lComponentID As Integer, ByVal ParamArray alWorkProcessIDs() As Integer) As Integer
        For lIndex As Integer = 0 To alWorkProcessIDs.Length - 1
            mExec(oClientInfo, "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, Quantity, ComponentPosUnit, ReferenceIsFixed) VALUES (@p0, @p1, 0, @p2, 3, @p3, 1, 'Stk', 0)",
                  RecordID.glGetNextRecordID(oClientInfo, "tdComponentPos"), lComponentID, lIndex + 5, alWorkProcessIDs(lIndex))
        Next
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "AutoScheduling", "-1")
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "DefaultScheduling", "")

        Dim oParams As New dorrador.Sys.Tools.DynamicObject
        oParams.Prop("NextEnddate") = Date.Today.AddDays(10)
        oParams.Prop("PlanningType") = 1

        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, lComponentID, 2D, "Stk", 0, False, oParams)
        Assert.True(lPPSOrderID > 0, oClientInfo.oErrors.sErrText)
        Return lPPSOrderID
    End Function

    ''' <summary>
    ''' With automatic scheduling an order of 2 of a product made in one work process (30 minutes
    ''' per piece on a machine), due in ten days, is scheduled back from its end on the machine's
    ''' time model, and its workplan books the machine.
    ''' </summary>
    <Fact>
    Public Sub ScheduledOrderBooksResourceInWorkplan()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lResourceID As Integer
        Dim lWorkProcessID As Integer = mlNewWorkProcess(oClientInfo, lResourceID)

        Dim lPPSOrderID As Integer = mlNewScheduledOrder(oClientInfo, glNewBOM(oClientInfo, glNewProduct(oClientInfo, 8)), lWorkProcessID)

        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.Equal(CDec(lResourceID), gcPPSValue(oClientInfo, "SELECT ResourceID FROM tdPPSOrderWorkplanPositions WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        Assert.Equal(3600D, gcPPSValue(oClientInfo, "SELECT Duration FROM tdPPSOrderWorkplanPositions WHERE PPSOrderPosID=@p0", lPPSOrderPosID))
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourceAllocation WHERE ResourceID=@p0", lResourceID))

        ' Scheduled back from its end, the order starts when its work process starts, before that end.
        Dim dtStartDate As Date
        Assert.True(PPSOrderScheduleFunctions.gbSetPPSOrderSchedulingValues(oClientInfo, lPPSOrderID, Date.Today.AddDays(10), 1, dtStartDate), oClientInfo.oErrors.sErrText)
        Assert.True(dtStartDate < Date.Today.AddDays(10), dtStartDate.ToString())

        ' Scheduled again to end ten days later and submitted, the order gets a second workplan; the first keeps its dates.
        ' The second takes its dates from this user's schedule, not from another user's scheduling of the order (ending in 40 days).
        Dim sFirstEnd As String = CStr(gvPPSValue(oClientInfo, "SELECT EndDate FROM tdPPSOrderWorkplans WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.True(PPSOrderScheduleFunctions.gbSetPPSOrderSchedulingValues(oClientInfo, lPPSOrderID, Date.Today.AddDays(20), 1, dtStartDate), oClientInfo.oErrors.sErrText)
        mExec(oClientInfo, "INSERT INTO tsTempPPSScheduling (UserInitials, PPSOrderID, PPSOrderPosID, StartDate, EndDate, Duration) VALUES ('XY', @p0, @p1, @p2, @p2, 3600)", lPPSOrderID, lPPSOrderPosID, Date.Today.AddDays(40))
        Dim oPPSOrder As New PPSOrder
        Assert.True(oPPSOrder.bLoad(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)
        Assert.True(PPSOrderScheduleFunctions.gbSubmitScheduling(oClientInfo, oPPSOrder), oClientInfo.oErrors.sErrText)
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT COUNT(DISTINCT EndDate) FROM tdPPSOrderWorkplans WHERE PPSOrderID=@p0 AND EndDate < @p1", lPPSOrderID, Date.Today.AddDays(30)))
        Assert.Equal(sFirstEnd, CStr(gvPPSValue(oClientInfo, "SELECT EndDate FROM tdPPSOrderWorkplans WHERE PPSOrderID=@p0 ORDER BY PPSOrderWorkplanID", lPPSOrderID)))
    End Sub

    ''' <summary>
    ''' A work process with a second time (10 minutes per piece) gives its position two workplan
    ''' positions on the one resource plan; deleting the scheduling removes both and the plan.
    ''' </summary>
    <Fact>
    Public Sub DeletesWorkplanOfPositionWithTwoTimes()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lResourceID As Integer
        Dim lPPSOrderID As Integer = mlNewOrderWithTwoTimes(oClientInfo, lResourceID)
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderWorkplanPositions p INNER JOIN tdPPSOrderWorkplans w ON w.PPSOrderWorkplanID = p.PPSOrderWorkplanID WHERE w.PPSOrderID=@p0", lPPSOrderID))
        Dim oPPSOrder As New PPSOrder
        Assert.True(oPPSOrder.bLoad(oClientInfo, lPPSOrderID), oClientInfo.oErrors.sErrText)

        Assert.True(PPSOrderScheduleFunctions.gbDeleteScheduling(oClientInfo, oPPSOrder), oClientInfo.oErrors.sErrText)

        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderWorkplans WHERE PPSOrderID=@p0", lPPSOrderID))
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourceAllocation WHERE ResourceID=@p0", lResourceID))
    End Sub

    ''' <summary>Reducing such a position (two workplan positions on one plan) frees its plan and keeps both positions as reduced.</summary>
    <Fact>
    Public Sub ReducesPositionWithTwoTimes()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lResourceID As Integer
        Dim lPPSOrderID As Integer = mlNewOrderWithTwoTimes(oClientInfo, lResourceID)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0", lPPSOrderID))
        Dim lPPSJournalPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT MAX(PPSJournalPosID) FROM tdPPSOrderWorkplanPositions WHERE PPSOrderPosID=@p0", lPPSOrderPosID))

        Assert.True(PPSOrderWorkPlanFunctions.gbReduceWorkplan(oClientInfo, lPPSOrderPosID, lPPSJournalPosID, False), oClientInfo.oErrors.sErrText)

        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdPPSOrderWorkplanPositions WHERE PPSOrderPosID=@p0 AND IsReduced=-1", lPPSOrderPosID))
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourceAllocation WHERE ResourceID=@p0", lResourceID))
    End Sub

    ''' <summary>A scheduled order of a work process with a second time (10 minutes per piece) on the resource lResourceID.</summary>
    Private Function mlNewOrderWithTwoTimes(ByVal oClientInfo As ClientInfo, ByRef lResourceID As Integer) As Integer
        Dim lWorkProcessID As Integer = mlNewWorkProcess(oClientInfo, lResourceID)
        Dim lTimeTypeID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdComponentTimeTypes")
        mExec(oClientInfo, "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsTimePerUnit) VALUES (@p0, 'Entgraten', -1)", lTimeTypeID)
        mExec(oClientInfo, "INSERT INTO tdWorkProcessTimes (WorkProcessTimeID, WorkProcessID, TimeTypeID, TimeValue, TimeUnit) VALUES (@p0, @p1, @p2, 10, 'min')", RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcessTimes"), lWorkProcessID, lTimeTypeID)
        Return mlNewScheduledOrder(oClientInfo, glNewBOM(oClientInfo, glNewProduct(oClientInfo, 8)), lWorkProcessID)
    End Function

    ''' <summary>An order with a part beside its work process is scheduled too.</summary>
    <Fact>
    Public Sub SchedulesOrderWithPartAndWorkProcess()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lResourceID As Integer
        Dim lWorkProcessID As Integer = mlNewWorkProcess(oClientInfo, lResourceID)
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)

        mlNewScheduledOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, glNewProduct(oClientInfo, 1), 3D), lWorkProcessID)

        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourceAllocation WHERE ResourceID=@p0", lResourceID))
    End Sub

    ''' <summary>A time model working 08:00-10:00 and 11:00-17:00 every day. Returns its ID.</summary>
    Private Function mlNewTimeModel(ByVal oClientInfo As ClientInfo) As Integer
        Dim lTimeModelID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdTimeModels")
        For lDay As Integer = 1 To 7
            mExec(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, FromTime, ToTime, Available) VALUES (@p0, @p1, @p2, '19000101 08:00', '19000101 10:00', -1)",
                  RecordID.glGetNextRecordID(oClientInfo, "tdTimeModelEntries"), lTimeModelID, lDay)
            mExec(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, FromTime, ToTime, Available) VALUES (@p0, @p1, @p2, '19000101 11:00', '19000101 17:00', -1)",
                  RecordID.glGetNextRecordID(oClientInfo, "tdTimeModelEntries"), lTimeModelID, lDay)
        Next
        Return lTimeModelID
    End Function

    ''' <summary>
    ''' A machine works 08:00-10:00 and 11:00-17:00 and is booked from 11:15. The gap from 09:30
    ''' holds only 45 working minutes, so 90 minutes of work start after the booking, at 12:00.
    ''' Scheduled back from 13:00, they would overlap the booking, so they end at its start, 11:15.
    ''' </summary>
    <Fact>
    Public Sub StartBlockCountsOnlyWorkingTimeOfGap()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lResourceID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdResources")
        Dim lTimeModelID As Integer = mlNewTimeModel(oClientInfo)
        Dim dtDay As Date = Date.Today.AddDays(20)
        mExec(oClientInfo, "INSERT INTO tdResourcePlanningAllocation (PlanningAllocationID, PlanningID, ResourceID, FromTime, ToTime, Allocated) VALUES (@p0, 0, @p1, @p2, @p3, 0)",
              RecordID.glGetNextRecordID(oClientInfo, "tdResourcePlanningAllocation"), lResourceID, dtDay.AddHours(11.25), dtDay.AddHours(12))
        PPSOrderFunctions.gbCachePPSProperty(oClientInfo, "UseResourcePlaningAllocation", "-1")
        Dim oResource As New PPSResource
        oResource.oMember.Prop("ResourceID") = lResourceID
        oResource.oMember.Prop("TimeModelID") = lTimeModelID

        Assert.Equal(dtDay.AddHours(12), oResource.gdtGetStartBlockDate(oClientInfo, dtDay.AddHours(9.5), 5400, New dorrador.Sys.Tools.DynamicObject))
        Assert.Equal(dtDay.AddHours(11.25), oResource.gdtGetEndBlockDate(oClientInfo, dtDay.AddHours(13), 5400, New dorrador.Sys.Tools.DynamicObject))
        ' 3 hours from 16:00 the next day run on until 10:00 the day after, so an absence there at 09:00-09:30 moves them to its end.
        mExec(oClientInfo, "INSERT INTO tdResourceAbsences (ResourceID, AllocFrom, AllocTo, Allocated) VALUES (@p0, @p1, @p2, -1)", lResourceID, dtDay.AddDays(2).AddHours(9), dtDay.AddDays(2).AddHours(9.5))
        Assert.Equal(dtDay.AddDays(2).AddHours(9.5), oResource.gdtGetStartBlockDate(oClientInfo, dtDay.AddDays(1).AddHours(16), 10800, New dorrador.Sys.Tools.DynamicObject))
    End Sub

    ''' <summary>
    ''' A machine works 08:00-10:00 and 11:00-17:00, two days before dtDay only 08:00-09:00.
    ''' Walking back, each day takes its own windows.
    ''' </summary>
    <Fact>
    Public Sub EndDatesWalkBackThroughEachDaysWindows()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lTimeModelID As Integer = mlNewTimeModel(oClientInfo)
        Dim dtDay As Date = Date.Today.AddDays(20)
        mExec(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, IsDate, FromTime, ToTime, Available) VALUES (@p0, @p1, -1, @p2, '19000101 08:00', '19000101 09:00', -1)",
              RecordID.glGetNextRecordID(oClientInfo, "tdTimeModelEntries"), lTimeModelID, dtDay.AddDays(-2))
        Dim oResource As New PPSResource
        oResource.oMember.Prop("TimeModelID") = lTimeModelID

        ' 3 hours ending at 10:00: 2 hours on the day, the last one 16:00-17:00 the day before.
        Assert.Equal(dtDay.AddDays(-1).AddHours(16), oResource.gdtGetEndStartDate(oClientInfo, dtDay.AddHours(10), 10800))
        ' 1 hour ending at midnight: 16:00-17:00 the day before.
        Assert.Equal(dtDay.AddDays(-1).AddHours(16), oResource.gdtGetEndStartDate(oClientInfo, dtDay, 3600))
        ' The last working moment before 06:00 is 17:00 the day before.
        Assert.Equal(dtDay.AddDays(-1).AddHours(17), oResource.gdtGetLastAvailable(oClientInfo, dtDay.AddHours(6)))
    End Sub

    ''' <summary>Each work-process position has its own resource plan: reducing the first one's keeps the second one's machine booked.</summary>
    <Fact>
    Public Sub ReducingOnePositionKeepsOtherBooking()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lResourceID1, lResourceID2 As Integer
        Dim lWorkProcessID1 As Integer = mlNewWorkProcess(oClientInfo, lResourceID1)
        Dim lWorkProcessID2 As Integer = mlNewWorkProcess(oClientInfo, lResourceID2)
        Dim lPPSOrderID As Integer = mlNewScheduledOrder(oClientInfo, glNewBOM(oClientInfo, glNewProduct(oClientInfo, 8)), lWorkProcessID1, lWorkProcessID2)
        Dim lPPSOrderPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=@p0 AND ReferenceKeyID=@p1", lPPSOrderID, lWorkProcessID1))
        Dim lPPSJournalPosID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT PPSJournalPosID FROM tdPPSOrderWorkplanPositions WHERE PPSOrderPosID=@p0", lPPSOrderPosID))

        Assert.True(PPSOrderWorkPlanFunctions.gbReduceWorkplan(oClientInfo, lPPSOrderPosID, lPPSJournalPosID, False), oClientInfo.oErrors.sErrText)

        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourceAllocation WHERE ResourceID=@p0", lResourceID1))
        Assert.Equal(1D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tdResourceAllocation WHERE ResourceID=@p0", lResourceID2))
    End Sub

End Class
