' Holds the people and resources allocated to a planned appointment and keeps three stores in
' step: the in-memory list, the resource planning, and the user rows in tsTasks.
' AppointmentResource is a plain record with a plan ID, an allocation ID inside that plan, a
' resource ID and the user's initials. AppointmentResources wraps a Collection of these records
' and creates it only when something first needs it. Its two bRemove overloads find the matching
' records and delete the planning allocation through Planning. They take the record out of the
' list and delete the user's task row inside a transaction.
Option Explicit On
Option Strict On
Imports dorrador.Sys.Tools
Public Class AppointmentResource
#Region "Klassenvariablen"
    Private moDynamic As DynamicObject
    ''' <summary>
    ''' Matched against the UserName column of tsTasks when a removal deletes that user's task
    ''' entry.
    ''' </summary>
    Private msUserInitials As String
    Private msResourceDesc As String
    ''' <summary>
    ''' Identifies the person or resource; the overloads bRemove(lResourceID) and bExists match on
    ''' this value alone.
    ''' </summary>
    Private mlResourceID As Integer
    Private mlResourceStateID As BusinessTasks.Resources.Planning.wfEnumPlanningState
    Private msAllocationDesc As String
    ''' <summary>
    ''' Identifies one allocation inside a plan; bDelResource removes it, and the first bRemove uses
    ''' it to find every matching list entry.
    ''' </summary>
    Private mlPlanningAllocationID As Integer
    ''' <summary>
    ''' Passed to Planning.bInit and used as ResourcePlanningID to look up the TaskID in tsTasks.
    ''' </summary>
    Private mlPlanID As Integer
#End Region

#Region "Properties"
    Public Property lState() As BusinessTasks.Resources.Planning.wfEnumPlanningState
        Get
            Return mlResourceStateID
        End Get
        Set(ByVal Value As BusinessTasks.Resources.Planning.wfEnumPlanningState)
            mlResourceStateID = Value
        End Set
    End Property
    Public Property lPlanningAllocationID() As Integer
        Get
            Return mlPlanningAllocationID
        End Get
        Set(ByVal Value As Integer)
            mlPlanningAllocationID = Value
        End Set
    End Property
    Public Property lPlanID() As Integer
        Get
            Return mlPlanID
        End Get
        Set(ByVal Value As Integer)
            mlPlanID = Value
        End Set
    End Property
    Public Property lResourceID() As Integer
        Get
            Return mlResourceID
        End Get
        Set(ByVal Value As Integer)
            mlResourceID = Value
        End Set
    End Property
    Public Property sUserInitials() As String
        Get
            Return msUserInitials
        End Get
        Set(ByVal Value As String)
            msUserInitials = Value
        End Set
    End Property
    Public Property sResourceDesc() As String
        Get
            Return msResourceDesc
        End Get
        Set(ByVal Value As String)
            msResourceDesc = Value
        End Set
    End Property
    Public Property sAllocationDesc() As String
        Get
            Return msAllocationDesc
        End Get
        Set(ByVal Value As String)
            msAllocationDesc = Value
        End Set
    End Property

#End Region

End Class
'************************************************************************************************
Public Class AppointmentResources
    Implements IEnumerable

#Region "Member Variables"
    ''' <summary>
    ''' Stays Nothing until bAdd or GetEnumerator creates it, and goes back to Nothing after bClear,
    ''' so callers should use lCount rather than read it directly.
    ''' </summary>
    Private mcolPositions As Collection
#End Region

    ''************************************************************************************************
    ''' <summary>
    ''' Zugriff auf Mitglieder über Index
    ''' </summary>
    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As AppointmentResource
        Get
            ' The DirectCast throws if the stored item is not an AppointmentResource; only bAdd
            ' puts items in, and it accepts nothing else.
            Return DirectCast(mcolPositions(lIndex), AppointmentResource)
        End Get
    End Property
    '************************************************************************************************
    ''' <summary>
    ''' Gibt die Anzahl der enthaltenen Elemente zurück.
    ''' </summary>
    ''' <returns>Integer mit Anzahl der Elemente</returns>
    Public Function lCount() As Integer
        ' Covers the state before the first bAdd and the state after bClear, so a new or cleared
        ' list reports 0.
        If mcolPositions Is Nothing Then
            lCount = 0
        Else
            lCount = mcolPositions.Count
        End If
    End Function
    '************************************************************************************************
    ''' <summary>
    ''' Hinzufügen eines Elements 
    ''' </summary>
    ''' <returns>True, falls Element erfolgreich hinzugefügt</returns>
    Public Function bAdd(ByVal oAppointmentResource As AppointmentResource, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolPositions Is Nothing Then
            mcolPositions = New Collection
        End If
        ' Any lPos that does not fit the current list takes the first branch: with 3 items, lPos =
        ' -1 or 5 do, while 0 through 3 go to the positional Add.
        If lPos < 0 Or lPos > mcolPositions.Count Then
            mcolPositions.Add(oAppointmentResource, "", -1, -1)
        Else
            mcolPositions.Add(oAppointmentResource, "", lPos, -1)
        End If
        ' Returns True on every path that finishes; a failure in Collection.Add comes back to the
        ' caller as an exception.
        Return True
    End Function

    '************************************************************************************************
    ''' <summary>
    ''' Remove a Resource
    ''' </summary>
    ''' <returns>True ,wenn erfolgreich; sonst False</returns>
    Public Function bRemove(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo,
                            ByVal oAppointmentResource As AppointmentResource) As Boolean
        ' A failure in any step below is logged, and the function then returns False. Changes
        ' already made to the planning or the list stay in place.
        Try
            ' create connection to the resource planning
            Dim oPlanning As New BusinessTasks.Resources.Planning
            ' The Planning object is set up for this record's plan before bDelResource, since the
            ' allocation ID refers to an allocation within that plan.
            oPlanning.bInit(oClientinfo, oAppointmentResource.lPlanID, "", 0)


            ' remove resource from the resource planning
            oPlanning.bDelResource(oClientinfo,
                                   oAppointmentResource.lPlanningAllocationID)


            ' create the sql filter to identify the entry to remove in the tsTasks
            Dim lCount As Integer = 0
            Dim lDeletedRows As Integer
            Dim lTaskID As Integer = 0
            For Each oResource As AppointmentResource In mcolPositions
                ' Every list entry with the same allocation ID is handled, not only the instance
                ' passed in, so duplicates are removed together.
                If (oResource.lPlanningAllocationID = oAppointmentResource.lPlanningAllocationID) Then
                    ' remove resource from list of users in collection
                    mcolPositions.Remove(lCount)
                    lCount -= 1

                    ' remove resource from the conversation list in tsTasks
                    lTaskID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientinfo, "TaskID",
                                                            "tsTasks",
                                                            "ResourcePlanningID=" & oResource.lPlanID, 0,
                                                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDBConnection)

                    ' If no transaction can be opened, the function ends with its default False.
                    ' The planning allocation and the list entry are already gone at that point.
                    If Not oClientinfo.oDataConn.gbBeginTrans(oClientinfo) Then Exit Function

                    ' The filter keeps the passed record's user and task commands that begin with
                    ' "Tasks;" plus the looked-up TaskID. With TaskID 42 the LIKE pattern is
                    ' 'Tasks;42%'.
                    lDeletedRows = dorrador.Sys.Data.DataMethods2.glDBDelete(oClientinfo,
                                                "tsTasks",
                                                " UserName=" & dorrador.Sys.Data.DataTools.gsStr2Sql(oAppointmentResource.sUserInitials) &
                                                " AND TaskCommand LIKE " &
                                                dorrador.Sys.Data.DataTools.gsStr2Sql("Tasks;" &
                                                                    lTaskID & "%"))

                    ' One or zero deleted rows is accepted and committed. If the filter hit two or
                    ' more rows, the delete is rolled back and tsTasks is left as it was.
                    If lDeletedRows <= 1 Then
                        oClientinfo.oDataConn.gbCommitTrans(oClientinfo)
                    Else
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                    End If
                End If
                lCount += 1
            Next
            bRemove = True

            oPlanning = Nothing
        Catch ex As Exception
            ' Logs the message to the system event log instead of throwing, so the caller only
            ' sees the False result.
            oClientinfo.LogSysEvent("Error in AppointmentResources.bRemove: " & ex.Message)
        End Try
    End Function
    '************************************************************************************************
    ''' <summary>
    ''' Remove all Resources of one specific person
    ''' </summary>
    ''' <returns>True ,wenn erfolgreich; sonst False</returns>
    Public Function bRemove(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo,
                            ByVal lResourceID As Integer) As Boolean
        Dim lTaskID As Integer = 0
        Try
            ' create a connection to the Planning class
            Dim oPlanning As New BusinessTasks.Resources.Planning

            ' remove the resource from the resource planning and the conversation list
            Dim lCount As Integer = 0
            Dim lDeletedRows As Integer
            ' Unlike the allocation overload, every allocation of this resource is removed, and
            ' these can belong to different plans.
            For Each oResource As AppointmentResource In mcolPositions

                ' For each match, bInit is called again with that record's own plan ID, so the one
                ' Planning object is pointed at the right plan before each bDelResource.
                If (oResource.lResourceID = lResourceID) Then
                    ' create the connection to the planning
                    oPlanning.bInit(oClientinfo, oResource.lPlanID, "", 0)

                    ' remove resource from the resource planning
                    oPlanning.bDelResource(oClientinfo,
                                           oResource.lPlanningAllocationID)

                    ' remove resource from collection of users
                    mcolPositions.Remove(lCount)
                    lCount -= 1

                    ' remove resource from the conversation list in tsTasks
                    lTaskID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientinfo, "TaskID",
                               "tsTasks",
                               "ResourcePlanningID=" & oResource.lPlanID, 0,
                               dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDBConnection)

                    ' If BeginTrans fails, the loop stops and the function returns False; any
                    ' matches not reached yet stay in place.
                    If Not oClientinfo.oDataConn.gbBeginTrans(oClientinfo) Then Exit Function

                    ' This overload targets planning commands, not task commands. For plan 7 and
                    ' allocation 3 the LIKE pattern is 'Plannings;7;3%', with the record's own
                    ' initials as UserName.
                    lDeletedRows = dorrador.Sys.Data.DataMethods2.glDBDelete(oClientinfo,
                                               "tsTasks",
                                               " UserName=" & dorrador.Sys.Data.DataTools.gsStr2Sql(oResource.sUserInitials) &
                                               " AND TaskCommand LIKE " & dorrador.Sys.Data.DataTools.gsStr2Sql("Plannings;" & oResource.lPlanID & ";" & oResource.lPlanningAllocationID & "%"))

                    ' Same rule as in the first overload: more than one affected row rolls the
                    ' delete back, and zero or one is committed.
                    If lDeletedRows <= 1 Then
                        oClientinfo.oDataConn.gbCommitTrans(oClientinfo)
                    Else
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                    End If
                End If
                lCount += 1
            Next
            ' True means the loop finished, even when no entry matched lResourceID.
            bRemove = True
            oPlanning = Nothing

        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in AppointmentResources.bRemove(lResourceID): " & ex.Message)
        End Try
    End Function
    '************************************************************************************************
    Public Function GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        ' Creates the empty Collection so For Each works on a list that was never filled or was
        ' cleared; bExists depends on this because it loops over Me.
        If mcolPositions Is Nothing Then
            mcolPositions = New Collection
        End If
        GetEnumerator = mcolPositions.GetEnumerator()
    End Function
    '************************************************************************************************
    ''' <summary>
    ''' Collection löschen.
    ''' </summary>
    ''' <returns>True, falls erfolgreich</returns>
    Public Function bClear() As Boolean
        ' Drops the whole Collection rather than emptying it; the next bAdd or GetEnumerator call
        ' creates a new one.
        mcolPositions = Nothing
        bClear = True
    End Function
    '************************************************************************************************
    ''' <summary>
    ''' Prüfung, ob die Ressource bereits vorhanden ist.
    ''' </summary>
    ''' <param name="oAppointmentResource">zu übergebender Typ</param>
    ''' <returns>True=vorhanden</returns>
    Public Function bExists(ByVal oAppointmentResource As AppointmentResource) As Boolean
        Try
            For Each oU As AppointmentResource In Me
                ' Only lResourceID is compared, so a resource counts as present even when it has a
                ' different plan or allocation. If nothing matches, the default False is returned.
                If oU.lResourceID = oAppointmentResource.lResourceID Then
                    bExists = True
                    Exit Function
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
