Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Resources

    ''' <summary>
    ''' The resource planning of appointments: a plan per appointment, a planned allocation per
    ''' resource (with its agreement state and log), taken over into the resources' calendars
    ''' (tdResourceAllocation) directly or day by day.
    ''' </summary>
    Partial Public Class Planning

        ''' <summary>Agreement state of a planned allocation (tdResourcePlanningAllocation.State).</summary>
        Public Enum wfEnumPlanningState
            etsOpen = 0
            etsAllocated = 1
            etsDenied = 2
            etsUnderReservation = 3
        End Enum

        ''' <summary>Loads plan lPlanningID.</summary>
        Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer) As Boolean
            Return bInit(oClientInfo, lPlanningID, "", 0)
        End Function

        ''' <summary>
        ''' Creates a plan of the category for the period, loads it and books the period in the calendar
        ''' (an entry of the plan without resource, until glAddResource plans one): an appointment makes
        ''' its series elements before its resources are booked, and they are checked against it. Its ID
        ''' (0 on failure).
        ''' </summary>
        Public Function lCreate(ByVal oClientInfo As ClientInfo, ByVal sDesc As String, ByVal lCategory As Integer, ByVal dtFrom As Date, ByVal dtTo As Date, ByVal sUser As String) As Integer
            If sUser = "" Then sUser = oClientInfo.oClientProperties.sCurrentUser
            Dim lPlanningID As Integer = ToolFunctions.glCreatePlanning(oClientInfo, sDesc, lCategory, 0, dtFrom, dtTo, sUser)
            If lPlanningID <> 0 Then
                bInit(oClientInfo, lPlanningID)
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdResourceAllocation (AllocationID, CalendarID, AllocationPlanID, PlanningAllocationID, ResourceID, AllocFrom, AllocTo, AllocDesc) VALUES (@p0, 0, @p1, 0, 0, @p2, @p3, @p4)",
                                       RecordID.glGetNextRecordID(oClientInfo, "tdResourceAllocation"), lPlanningID, BTDataAccess.gvDate(dtFrom), BTDataAccess.gvDate(dtTo), sDesc)
            End If
            Return lPlanningID
        End Function

        ''' <summary>
        ''' Plans the resource from dtFrom to dtTo in the loaded plan (sAmount: the hours it is
        ''' available then), open for agreement; the allocation's ID, 0 on failure.
        ''' </summary>
        Public Function glAddResource(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, ByVal dtFrom As Date, ByVal dtTo As Date, ByVal sDesc As String, ByVal sAmount As String) As Integer
            Dim lPlanningID As Integer = oMember.lProp("PlanningID", 0)
            If lPlanningID = 0 Then Return 0
            BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourceAllocation WHERE AllocationPlanID=@p0 AND PlanningAllocationID=0", lPlanningID)
            Dim cSeconds As Decimal = DataTypeFunctions.gcCCur(sAmount) * 3600
            Dim lAllocationID As Integer = ToolFunctions.glAddPlanningAllocationSeconds(oClientInfo, lPlanningID, lResourceID, dtFrom, dtTo, sDesc, DataTypeFunctions.gsCStr(cSeconds), "100")
            If lAllocationID <> 0 Then
                BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET PlanningAllocationDesc=@p0, State=@p1 WHERE PlanningAllocationID=@p2",
                                       sDesc, CInt(wfEnumPlanningState.etsOpen), lAllocationID)
            End If
            Return lAllocationID
        End Function

        ''' <summary>
        ''' Takes planned allocations (lPlanningAllocationID; -1 or 0 = all of the plan, lPlanningID
        ''' 0 = the loaded plan) into the calendar one day at a time, and marks them allocated.
        ''' </summary>
        Public Function bTransferToAlloc(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer) As Boolean
            If lPlanningID = 0 Then lPlanningID = oMember.lProp("PlanningID", 0)
            If lPlanningAllocationID < 0 Then lPlanningAllocationID = 0
            Dim rs As Recordset = BTDataAccess.grsQuery(oClientInfo, "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=@p0 AND (@p1 = 0 OR PlanningAllocationID=@p1)", lPlanningID, lPlanningAllocationID)
            Do While Not rs.EOF
                Dim dtFrom As Date = rs("FromTime").dtValue
                Dim dtTo As Date = rs("ToTime").dtValue
                Do While dtFrom < dtTo
                    Dim dtDayEnd As Date = dtFrom.Date.AddDays(1)
                    If dtDayEnd > dtTo Then dtDayEnd = dtTo
                    BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdResourceAllocation (AllocationID, CalendarID, AllocationPlanID, PlanningAllocationID, ResourceID, AllocFrom, AllocTo, AllocDesc) VALUES (@p0, 0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                           RecordID.glGetNextRecordID(oClientInfo, "tdResourceAllocation"), lPlanningID, rs("PlanningAllocationID").lValue, rs("ResourceID").lValue, dtFrom, dtDayEnd, rs("TimeDesc").sValue)
                    dtFrom = dtDayEnd
                Loop
                BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET Allocated=-1, State=@p1 WHERE PlanningAllocationID=@p0", rs("PlanningAllocationID").lValue, CInt(wfEnumPlanningState.etsAllocated))
                rs.MoveNext()
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Asks the users of the planned resources (lPlanningAllocationID; -1 = all of the loaded
        ''' plan) for their agreement: a request task (type 3) per user with the command
        ''' plannings;&lt;plan&gt;;&lt;allocation&gt;, and the allocation gets the state given.
        ''' </summary>
        Public Function bCreateUserAgreementTasks(ByVal lPlanningAllocationID As Integer, Optional ByVal sText As String = "",
                                                  Optional ByVal eState As wfEnumPlanningState = wfEnumPlanningState.etsOpen,
                                                  Optional ByVal sFromUserInitials As String = "") As Boolean
            Dim lPlanningID As Integer = oMember.lProp("PlanningID", 0)
            If moClientInfo Is Nothing OrElse lPlanningID = 0 Then Return False
            If sFromUserInitials = "" Then sFromUserInitials = moClientInfo.oClientProperties.sCurrentUser
            If lPlanningAllocationID < 0 Then lPlanningAllocationID = 0
            Dim rs As Recordset = BTDataAccess.grsQuery(moClientInfo,
                "SELECT a.PlanningAllocationID, a.FromTime, a.ToTime, a.PlanningAllocationDesc, r.UserInitials FROM tdResourcePlanningAllocation a INNER JOIN tdResources r ON r.ResourceID=a.ResourceID WHERE a.PlanningID=@p0 AND (@p1 = 0 OR a.PlanningAllocationID=@p1)",
                lPlanningID, lPlanningAllocationID)
            Do While Not rs.EOF
                If rs("UserInitials").sValue <> "" Then
                    Dim sDesc As String = If(sText <> "", sText, Sys.Main.Dictionary.gsTranslate(moClientInfo, "Terminanfrage") & ": " & rs("PlanningAllocationDesc").sValue)
                    BTDataAccess.glExecute(moClientInfo, "INSERT INTO tsTasks (TaskID, TaskType, TaskCycle, TaskDesc, TaskCommand, UserName, CreatorName, TaskDate, TaskDueDate, CreationDate, TaskDone) VALUES (@p0, 3, 0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 0)",
                        RecordID.glGetNextRecordID(moClientInfo, "tsTasks"), sDesc, "plannings;" & lPlanningID & ";" & rs("PlanningAllocationID").lValue,
                        rs("UserInitials").sValue, sFromUserInitials, rs("FromTime").dtValue, rs("ToTime").dtValue, Date.Now)
                End If
                bSetState(moClientInfo, eState, lPlanningID, rs("PlanningAllocationID").lValue)
                rs.MoveNext()
            Loop
            Return True
        End Function

        ''' <summary>Moves the plan and its planned allocations to the task's (appointment's) times and text.</summary>
        Public Function bUpdateTaskPlanning(ByVal oClientInfo As ClientInfo, ByVal lTaskID As Integer) As Boolean
            Dim rs As Recordset = BTDataAccess.grsQuery(oClientInfo, "SELECT ResourcePlanningID, TaskDesc, TaskDate, TaskDueDate FROM tsTasks WHERE TaskID=@p0", lTaskID)
            If rs.EOF Then Return False
            BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlannings SET PlanningDesc=@p1, StartTime=@p2, EndTime=@p3 WHERE PlanningID=@p0",
                                   rs("ResourcePlanningID").lValue, rs("TaskDesc").sValue, rs("TaskDate").dtValue, rs("TaskDueDate").dtValue)
            BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET FromTime=@p1, ToTime=@p2, TimeDesc=@p3 WHERE PlanningID=@p0",
                                   rs("ResourcePlanningID").lValue, rs("TaskDate").dtValue, rs("TaskDueDate").dtValue, rs("TaskDesc").sValue)
            Return True
        End Function

        ''' <summary>Moves the calendar allocations of the task's plan to the task's times.</summary>
        Public Function bUpdateTaskPlanningAllocation(ByVal oClientInfo As ClientInfo, ByVal lTaskID As Integer) As Boolean
            Dim rs As Recordset = BTDataAccess.grsQuery(oClientInfo, "SELECT ResourcePlanningID, TaskDesc, TaskDate, TaskDueDate FROM tsTasks WHERE TaskID=@p0", lTaskID)
            If rs.EOF Then Return False
            BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourceAllocation SET AllocFrom=@p1, AllocTo=@p2, AllocDesc=@p3 WHERE AllocationPlanID=@p0",
                                   rs("ResourcePlanningID").lValue, rs("TaskDate").dtValue, rs("TaskDueDate").dtValue, rs("TaskDesc").sValue)
            Return True
        End Function

        ''' <summary>Removes calendar allocations (lPlanningAllocationID; -1 or 0 = all of the plan, lPlanningID 0 = the loaded plan).</summary>
        Public Function bRemoveFromAlloc(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer, ByVal lCalendarID As Integer) As Boolean
            If lPlanningID = 0 Then lPlanningID = oMember.lProp("PlanningID", 0)
            If lPlanningAllocationID <= 0 Then Return bRemoveFromAlloc(oClientInfo, lPlanningID)
            BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourceAllocation WHERE AllocationPlanID=@p0 AND PlanningAllocationID=@p1", lPlanningID, lPlanningAllocationID)
            BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET Allocated=0 WHERE PlanningAllocationID=@p0", lPlanningAllocationID)
            Return True
        End Function

        Public Function bSetState(ByVal oClientInfo As ClientInfo, ByVal eState As wfEnumPlanningState, ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer) As Boolean
            Return BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET State=@p0 WHERE PlanningID=@p1 AND PlanningAllocationID=@p2",
                                          CInt(eState), lPlanningID, lPlanningAllocationID) > 0
        End Function

        ''' <summary>Writes a line to the log of a planned allocation (tdResourcePlanningLog).</summary>
        Public Function bAddLog(ByVal oClientInfo As ClientInfo, ByVal sText As String, ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer) As Boolean
            Return BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdResourcePlanningLog (LogID, PlanningID, PlanningAllocationID, LogDate, UserName, LogText) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                RecordID.glGetNextRecordID(oClientInfo, "tdResourcePlanningLog"), lPlanningID, lPlanningAllocationID, Date.Now, oClientInfo.oClientProperties.sCurrentUser, sText) = 1
        End Function

        ''' <summary>Removes a resource from its plan: the planned and the calendar allocation.</summary>
        Public Function bDelResource(ByVal oClientInfo As ClientInfo, ByVal lPlanningAllocationID As Integer) As Boolean
            BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourceAllocation WHERE PlanningAllocationID=@p0", lPlanningAllocationID)
            Return BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourcePlanningAllocation WHERE PlanningAllocationID=@p0", lPlanningAllocationID) > 0
        End Function

    End Class

    Partial Public Class ToolFunctions

        ''' <summary>Deletes a task (tsTasks); with bWithUsers also the users it was given to.</summary>
        Public Shared Function gbDelTask(ByVal oClientInfo As ClientInfo, ByVal sTaskID As String, Optional ByVal bWithUsers As Boolean = False) As Boolean
            Dim lTaskID As Integer = DataTypeFunctions.glCInt(sTaskID)
            If lTaskID = 0 Then Return False
            BTDataAccess.glExecute(oClientInfo, "DELETE FROM tsTasks WHERE TaskID=@p0", lTaskID)
            If bWithUsers Then BTDataAccess.glExecute(oClientInfo, "DELETE FROM tsTaskUsers WHERE TaskID=@p0", lTaskID)
            Return True
        End Function

        ''' <summary>
        ''' The resource (tdResources) of a user, of type lResourceType; made when missing. An empty
        ''' user means the resource "to be defined".
        ''' </summary>
        Public Shared Function glCreateUserResource(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String, Optional ByVal lResourceType As Integer = 99,
                                                    Optional ByVal sResourceDesc As String = "", Optional ByVal lResourceGroupID As Integer = 0, Optional ByVal lInActive As Integer = 0) As Integer
            Dim lResourceID As Integer = BTDataAccess.glScalarInt(oClientInfo, "SELECT ResourceID FROM tdResources WHERE ISNULL(UserInitials,'')=@p0 AND ResourceTypeID=@p1", If(sUserInitials, ""), lResourceType)
            If lResourceID <> 0 Then Return lResourceID
            If sResourceDesc = "" Then
                sResourceDesc = If(sUserInitials = "", Sys.Main.Dictionary.gsTranslate(oClientInfo, "Noch zu definieren"), Sys.Main.User.gsGetUserDesc(oClientInfo, sUserInitials))
            End If
            lResourceID = RecordID.glGetNextRecordID(oClientInfo, "tdResources")
            BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, ResourceTypeID, ResourceDesc, UserInitials, ResourceGroupID, InActive) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                                   lResourceID, lResourceType, sResourceDesc, If(sUserInitials, ""), lResourceGroupID, lInActive)
            Return lResourceID
        End Function

        ''' <summary>
        ''' The hours the resource is free between dtFrom and dtTo (the interval less its calendar
        ''' allocations there), at sPercent of its capacity.
        ''' </summary>
        Public Shared Function gdGetAvailableAmountInIntervall(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, ByVal dtFrom As Date, ByVal dtTo As Date, ByVal sPercent As String) As Decimal
            If dtTo <= dtFrom Then Return 0
            Dim dSeconds As Double = (dtTo - dtFrom).TotalSeconds
            Dim rs As Recordset = BTDataAccess.grsQuery(oClientInfo, "SELECT AllocFrom, AllocTo FROM tdResourceAllocation WHERE ResourceID=@p0 AND AllocFrom<@p2 AND AllocTo>@p1", lResourceID, dtFrom, dtTo)
            Do While Not rs.EOF
                Dim dtStart As Date = If(rs("AllocFrom").dtValue > dtFrom, rs("AllocFrom").dtValue, dtFrom)
                Dim dtEnd As Date = If(rs("AllocTo").dtValue < dtTo, rs("AllocTo").dtValue, dtTo)
                If dtEnd > dtStart Then dSeconds -= (dtEnd - dtStart).TotalSeconds
                rs.MoveNext()
            Loop
            If dSeconds < 0 Then dSeconds = 0
            Return Math.Round(CDec(dSeconds / 3600) * DataTypeFunctions.gcCCur(sPercent) / 100, 2)
        End Function

    End Class

End Namespace
