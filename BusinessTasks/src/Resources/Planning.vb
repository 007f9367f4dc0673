Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Resources

    ' A namespace, not a Module: files that import both this namespace and dorrador.Sys.Data write
    ' PublicEnums.X for the data enums, which a second type named PublicEnums would make ambiguous.
    Namespace PublicEnums

        ''' <summary>
        ''' Kinds of resource plans (tdResourcePlannings.PlanningTypeID).
        ''' </summary>
        Public Enum wfEnumResourcePlanningCategories
            ResourcePlanningCategoryTaskScheduling = 4
            ResourcePlanningCategoryTemporary = 5
        End Enum

    End Namespace

    ''' <summary>
    ''' A resource plan (tdResourcePlannings) with its planned allocations
    ''' (tdResourcePlanningAllocation). Allocations transferred into the resources' calendars live
    ''' in tdResourceAllocation (AllocationPlanID = the plan).
    ''' </summary>
    Partial Public Class Planning

        Public oMember As New DynamicObject
        Private moClientInfo As ClientInfo

        ''' <summary>
        ''' Loads plan lPlanningID. False when it does not exist.
        ''' </summary>
        Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer, ByVal sDesc As String, ByVal lEntityMasterID As Integer) As Boolean
            Dim rs As Recordset

            moClientInfo = oClientInfo
            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT * FROM tdResourcePlannings WHERE PlanningID=@p0", lPlanningID)
            If rs.EOF Then Return False
            oMember = New DynamicObject
            DynamicObjectTools.gbInit(oMember, rs)
            Return True
        End Function

        ''' <summary>
        ''' Deletes the loaded plan with all its allocations.
        ''' </summary>
        Public Function bDelete() As Boolean
            Dim lPlanningID As Integer = oMember.lProp("PlanningID", 0)

            If moClientInfo Is Nothing Or lPlanningID = 0 Then Return False
            If Not bRemoveFromAlloc(moClientInfo, lPlanningID) Then Return False
            Return ToolFunctions.gbDeletePlanning(moClientInfo, lPlanningID)
        End Function

        ''' <summary>
        ''' Books a planned allocation of the plan (all of them when lPlanningAllocationID is 0)
        ''' into the resource calendar, tdResourceAllocation, and marks it allocated.
        ''' </summary>
        Public Function bTransferDirectToAlloc(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer, Optional ByVal lCalendarID As Integer = 0) As Boolean
            Dim rs As Recordset

            ' Plan 0 is the loaded plan; allocation -1 (as 0) takes all of the plan.
            If lPlanningID = 0 Then lPlanningID = oMember.lProp("PlanningID", 0)
            If lPlanningAllocationID < 0 Then lPlanningAllocationID = 0

            Try
                rs = BTDataAccess.grsQuery(oClientInfo, "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=@p0 AND (@p1 = 0 OR PlanningAllocationID=@p1)", lPlanningID, lPlanningAllocationID)
                Do While Not rs.EOF
                    BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdResourceAllocation (AllocationID, CalendarID, AllocationPlanID, PlanningAllocationID, ResourceID, AllocFrom, AllocTo, AllocDesc) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                           RecordID.glGetNextRecordID(oClientInfo, "tdResourceAllocation"), lCalendarID, lPlanningID, rs("PlanningAllocationID").lValue, rs("ResourceID").lValue,
                                           rs("FromTime").dtValue, rs("ToTime").dtValue, rs("TimeDesc").sValue)
                    BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET Allocated=-1, State=@p1 WHERE PlanningAllocationID=@p0", rs("PlanningAllocationID").lValue, CInt(wfEnumPlanningState.etsAllocated))
                    rs.MoveNext()
                Loop
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Ressourcenbelegung konnte nicht übernommen werden:") & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes the calendar allocations of the plan; the planned ones stay.
        ''' </summary>
        Public Function bRemoveFromAlloc(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer) As Boolean
            Try
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourceAllocation WHERE AllocationPlanID=@p0", lPlanningID)
                BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET Allocated=0 WHERE PlanningID=@p0", lPlanningID)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Ressourcenbelegung konnte nicht gelöscht werden:") & ex.Message)
                Return False
            End Try
        End Function

    End Class

    Public Class ToolFunctions

        ''' <summary>
        ''' Creates a resource plan of the category for the record lEntityMasterID and returns its
        ''' ID (0 on failure).
        ''' </summary>
        Public Shared Function glCreatePlanning(ByVal oClientInfo As ClientInfo, ByVal sPlanningDesc As String, ByVal lCategory As Integer, ByVal lEntityMasterID As Integer, ByVal dtStart As Date, ByVal dtEnd As Date, ByVal sUser As String) As Integer
            Dim lPlanningID As Integer

            Try
                lPlanningID = RecordID.glGetNextRecordID(oClientInfo, "tdResourcePlannings")
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdResourcePlannings (PlanningID, PlanningDesc, PlanningTypeID, EntityMasterID, StartTime, EndTime, CreationUser, CreationDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                       lPlanningID, sPlanningDesc, lCategory, lEntityMasterID, BTDataAccess.gvDate(dtStart), BTDataAccess.gvDate(dtEnd), sUser, Date.Now)
                Return lPlanningID
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Ressourcenplan konnte nicht angelegt werden:") & ex.Message)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Adds a planned allocation of a resource from dtFrom to dtTo (sSeconds of work at
        ''' sPercent load) to the plan, widens the plan's time span to cover it and returns the
        ''' new allocation ID (0 on failure).
        ''' </summary>
        Public Shared Function glAddPlanningAllocationSeconds(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer, ByVal lResourceID As Integer, ByVal dtFrom As Date, ByVal dtTo As Date,
                                                              ByVal sTimeDesc As String, ByVal sSeconds As String, ByVal sPercent As String,
                                                              Optional ByVal bAllocated As Boolean = False, Optional ByVal lAllocationTypeID As Integer = 0, Optional ByVal lCalendarID As Integer = 0, Optional ByVal bFixed As Boolean = False) As Integer
            Dim lAllocationID As Integer
            Dim rs As Recordset

            Try
                rs = BTDataAccess.grsQuery(oClientInfo, "SELECT StartTime, EndTime FROM tdResourcePlannings WHERE PlanningID=@p0", lPlanningID)
                If rs.EOF Then
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Ressourcenplan wurde nicht gefunden."))
                    Return 0
                End If
                lAllocationID = RecordID.glGetNextRecordID(oClientInfo, "tdResourcePlanningAllocation")
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdResourcePlanningAllocation (PlanningAllocationID, PlanningID, ResourceID, FromTime, ToTime, TimeDesc, Seconds, Percentage, Allocated, AllocationTypeID, CalendarID, IsFixed) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                                       lAllocationID, lPlanningID, lResourceID, dtFrom, dtTo, sTimeDesc, DataTypeFunctions.gcCCur(sSeconds), DataTypeFunctions.gcCCur(sPercent),
                                       If(bAllocated, -1, 0), lAllocationTypeID, lCalendarID, If(bFixed, -1, 0))
                If rs("StartTime").dtValue = Nothing OrElse dtFrom < rs("StartTime").dtValue Then
                    BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlannings SET StartTime=@p0 WHERE PlanningID=@p1", dtFrom, lPlanningID)
                End If
                If rs("EndTime").dtValue = Nothing OrElse dtTo > rs("EndTime").dtValue Then
                    BTDataAccess.glExecute(oClientInfo, "UPDATE tdResourcePlannings SET EndTime=@p0 WHERE PlanningID=@p1", dtTo, lPlanningID)
                End If
                Return lAllocationID
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Ressourcenbelegung konnte nicht angelegt werden:") & ex.Message)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Deletes a plan with its planned and calendar allocations.
        ''' </summary>
        Public Shared Function gbDeletePlanning(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer) As Boolean
            Try
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourceAllocation WHERE AllocationPlanID=@p0", lPlanningID)
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourcePlanningAllocation WHERE PlanningID=@p0", lPlanningID)
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdResourcePlannings WHERE PlanningID=@p0", lPlanningID)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Ressourcenplan konnte nicht gelöscht werden:") & ex.Message)
                Return False
            End Try
        End Function

    End Class

End Namespace
