Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Permissions.Permissions
Imports dorrador.BusinessTasks.Resources
Imports dorrador.BusinessTasks.Resources.Planning.wfEnumPlanningState
Imports dorrador.BusinessTasks.Resources.Planning
Imports dorrador.BusinessTasks.Resources.ToolFunctions
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions

''' <summary>
''' Represents one appointment. Its task fields live in a dynamic property bag keyed by column name,
''' its resource allocations in an AppointmentResources collection, and its planning in a Planning
''' record linked through ResourcePlanningID. Callers fill it through gbNew, gbLoad or one of the
''' XML initialisers, may adjust the resources, and then call glSave. glSave inserts or updates
''' tsTasks, tsTaskSeries and the planning allocations inside a transaction it opens itself.
''' </summary>
Public Class Appointment

    'holds the dynamicobject
    Private moDynamic As Sys.Tools.DynamicObject
    'Collection of Ressources
    Private moAppointmentResources As AppointmentResources
    'Private backreference:
    Private moClientInfo As ClientInfo

    'Entity-ID for this class
    Private Const lAppointmentEntityID As Integer = 9500

    ''' <summary>
    ''' Lazy creation means callers never receive Nothing, even before any init method has run.
    ''' </summary>
    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moDynamic Is Nothing Then
                moDynamic = New Sys.Tools.DynamicObject()
            End If
            Return moDynamic
        End Get
    End Property

    ''' <summary>
    ''' Reads TaskID. A value of 0 marks an appointment that is not yet stored, which sends glSave
    ''' down its insert branch.
    ''' </summary>
    Public ReadOnly Property lAppointmentID() As Integer
        Get
            lAppointmentID = oMember.lProp("TaskID")
        End Get
    End Property
    ''' <summary>
    ''' Backed by the ResourcePlanningID member, so the plan link is written together with the task
    ''' row by the insert and update expressions built in glSave.
    ''' </summary>
    Public Property lPlanID() As Integer
        Set(ByVal lPlanID As Integer)
            'Set PlanID
            oMember.Prop("ResourcePlanningID") = lPlanID
        End Set
        Get
            'Get PlanID
            lPlanID = oMember.lProp("ResourcePlanningID")
        End Get
    End Property

    ''' <summary>
    ''' True for generated occurrences of a series, which carry a series ID but no cycle of their
    ''' own. Example: TaskCycle 0 with TaskSeriesID 12 gives True; the top element, whose TaskCycle
    ''' is above 0, gives False.
    ''' </summary>
    Public ReadOnly Property bIsSeriesElement() As Boolean
        Get
            bIsSeriesElement = oMember.lProp("Taskcycle") = 0 And oMember.lProp("TaskSeriesID") > 0
        End Get
    End Property

    ''' <summary>
    ''' Compares this TaskID with the TaskID stored on the series row. Each read costs a database
    ''' query and depends on TaskSeriesID in oMember being current.
    ''' </summary>
    Public ReadOnly Property bIsSeriesTopElement() As Boolean
        Get
            bIsSeriesTopElement = oMember.lProp("TaskID") = lSeriesTopElementID
        End Get
    End Property

    ''' <summary>
    ''' Looks up tsTaskSeries by the member's TaskSeriesID, using the stored moClientInfo rather
    ''' than a parameter.
    ''' </summary>
    Public ReadOnly Property lSeriesTopElementID() As Integer
        Get
            lSeriesTopElementID = glGetDBValue(moClientInfo, "TaskID", "tsTaskSeries", "TaskSeriesID=" & oMember.lProp("TaskSeriesID"))
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern as oMember, so bAdd and For Each callers work right after mbClear.
    ''' </summary>
    Public ReadOnly Property AppointmentResources() As AppointmentResources
        Get

            If moAppointmentResources Is Nothing Then
                moAppointmentResources = New AppointmentResources()
            End If


            AppointmentResources = moAppointmentResources
        End Get
    End Property

    ''' <summary>
    ''' Always returns True. It drops the resources collection and clears every member value but
    ''' keeps moClientInfo, so methods that rely on it still work after a reload.
    ''' </summary>
    Private Function mbClear() As Boolean
        'Returnvalue:
        mbClear = True

        moAppointmentResources = Nothing

        'clear all member-variables and request class to clear embedded objects
        oMember.gbClear()

    End Function

    ''' <summary>
    ''' Writes back the editable parts of one existing allocation, using the plan from oMember's
    ''' ResourcePlanningID. The description update filters only by plan, so it touches every
    ''' allocation row of this plan. The state update also filters by ResourceID.
    ''' </summary>
    Private Function mbSaveAppointmentResource(ByVal oClientInfo As ClientInfo, ByVal oAppointment As Appointment, ByVal oAppointmentResource As AppointmentResource) As Boolean
        Try

            glDBUpdate(oClientInfo, "tdResourcePlanningAllocation", "PlanningAllocationDesc=" & gsStr2Sql(oAppointmentResource.sAllocationDesc), "PlanningID=" & oMember.lProp("ResourcePlanningID"))
            glDBUpdate(oClientInfo, "tdResourcePlanningAllocation", "State=" & oAppointmentResource.lState, "PlanningID=" & oMember.lProp("ResourcePlanningID") & " AND ResourceID=" & oAppointmentResource.lResourceID)

            Return True
        Catch ex As Exception
            ' Errors are logged and rethrown, so glSave's outer Catch rolls the transaction back.
            ' A normal return always yields True.
            oClientInfo.LogSysEvent("Error in mbSaveAppointmentResource: " & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Fills the appointment from a dialog's XML, whose field elements sit under a DlgParams node
    ''' and carry a txt, cbo or chk control prefix. Returns False and leaves the object cleared when
    ''' the XML does not parse; otherwise returns True.
    ''' </summary>
    Public Function gbInitFromDialogXML(ByVal oClientInfo As ClientInfo, ByVal sXml As String, Optional ByVal lAppointmentID As Integer = 0) As Boolean

        Dim oXmlDoc As New XmlDocument
        Dim oXMLChildDocNode As XmlNode
        Dim oXmlNode As XmlNode
        Dim sFieldname As String

        mbClear()

        ' loadXML returns False on malformed input. The reason is only logged; nothing is added to
        ' oClientInfo.oErrors.
        If Not oXmlDoc.loadXML(sXml) Then
            oClientInfo.LogSysEvent(vbCrLf & "Appointment:gbInitFromDialogXML " & oXmlDoc.parseError.reason & vbCrLf)
        Else
            'Insert ID from Parameter, to avoid duplicate from new-ID generator:
            If lAppointmentID > 0 Then
                ' Loading first lets the dialog overlay only the fields it carries on top of the
                ' stored values and allocations. gbLoad's result is ignored, so an unknown ID just
                ' leaves the cleared state. gbLoad also assigns moClientInfo.
                gbLoad(oClientInfo, lAppointmentID)
            End If

            'Only first ChildNode belongs to the dialog
            'Following Child-nodes belong to SubObjects
            oXMLChildDocNode = oXmlDoc.documentElement.selectSingleNode("//DlgParams")

            ' Each child becomes a member property named after the element with the prefixes
            ' removed, e.g. txtTaskDesc becomes TaskDesc. Replace removes every occurrence of a
            ' prefix, not only a leading one. Values are stored as node text, so later typed reads
            ' convert from strings.
            For Each oXmlNode In oXMLChildDocNode.childNodes
                sFieldname = Replace(oXmlNode.nodeName, "txt", "")
                sFieldname = Replace(sFieldname, "cbo", "")
                sFieldname = Replace(sFieldname, "chk", "")
                oMember.Prop(sFieldname) = oXmlNode.text
            Next

            ' Forcing TaskID from the parameter discards any TaskID sent in the XML. With the
            ' default 0, glSave inserts a new record.
            oMember.Prop("TaskID") = lAppointmentID
            ' Location is cut to 100 characters and description to 200. Shorter values pass
            ' unchanged, and a missing value becomes an empty string.
            oMember.Prop("TaskLocation") = Left(oMember.sProp("TaskLocation", ""), 100)
            oMember.Prop("TaskDesc") = Left(oMember.sProp("TaskDesc", ""), 200)

            gbInitFromDialogXML = True

        End If

    End Function

    ''' <summary>
    ''' Same flow as gbInitFromDialogXML, but every child of the root element is copied under its
    ''' own node name, with no prefix stripping and no length limits.
    ''' </summary>
    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXml As String, Optional ByVal lAppointmentID As Integer = 0) As Boolean

        Dim oXmlDoc As New XmlDocument
        Dim oXMLChildDocNode As XmlNode
        Dim oXmlNode As XmlNode
        Dim sFieldname As String

        mbClear()

        If Not oXmlDoc.loadXML(sXml) Then
            oClientInfo.LogSysEvent(vbCrLf & "Appointment:gbInitFromXml " & oXmlDoc.parseError.reason & vbCrLf)
        Else
            'Insert ID from Parameter, to avoid duplicate from new-ID generator:
            If lAppointmentID > 0 Then
                gbLoad(oClientInfo, lAppointmentID)
            End If

            'Only first ChildNode belongs to the dialog
            'Following Child-nodes belong to SubObjects
            oXMLChildDocNode = oXmlDoc.documentElement

            ' Node names must match the member property names used elsewhere, such as TaskDate or
            ' TaskCycle, because no mapping is applied.
            For Each oXmlNode In oXMLChildDocNode.childNodes
                sFieldname = oXmlNode.nodeName
                oMember.Prop(sFieldname) = oXmlNode.text
            Next

            'ID always from Paramter
            oMember.Prop("TaskID") = lAppointmentID

            gbInitFromXML = True

        End If

    End Function


    'it initialises an appointment with data from the database
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lAppointmentID As Integer) As Boolean

        Dim oRs As Recordset
        Dim sMsg As String = ""
        Dim sProc As String

        Dim oPlanningAllocation As AppointmentResource

        ' Loads the task row with its series columns, then builds one AppointmentResource per
        ' allocation row of its plan. Returns False when a before or after event vetoes or the
        ' task row is missing. Database exceptions are logged and rethrown.
        Try
            ' Kept for later calls that take no client parameter, such as gbDel.
            moClientInfo = oClientInfo
            'clear object
            mbClear()
            'Check before event
            sProc = "Appointment"

            ' A handler can veto the load. Its message is queued as an info error, and the object
            ' stays cleared.
            If Not gbRaiseBeforeEventObject(oClientInfo, sProc, "Load", lAppointmentID, Me, sMsg) Then
                oClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
                GoTo Function_Exit
            End If


            ' The LEFT JOIN keeps appointments that have no series; their series columns come back
            ' empty. Series top elements get their tsTaskSeries columns in the same row.
            oRs = grsGetDBRecordset(oClientInfo, "*",
                "tsTasks LEFT JOIN tsTaskSeries ON tsTasks.TaskID=tsTaskSeries.TaskID", "tsTasks.TaskID=" & lAppointmentID)

            ' EOF means no task has this ID, and the method returns False without raising.
            If oRs.EOF Then
                GoTo Function_Exit
            End If

            If Not gbInit(oMember, oRs) Then
                GoTo Function_Exit
            End If

            ' Assigns through lPlanID, which stores ResourcePlanningID in oMember.
            lPlanID = oRs("ResourcePlanningID").lValue

            'Set this appointment allocations
            oRs = grsGetDBRecordset(oClientInfo, "*", "tdResourcePlanningAllocation", "PlanningID=" & oRs("ResourcePlanningID").lValue)

            Do While Not oRs.EOF

                oPlanningAllocation = New AppointmentResource()
                oPlanningAllocation.lResourceID = oRs("ResourceID").lValue
                oPlanningAllocation.lPlanningAllocationID = oRs("PlanningAllocationID").lValue
                oPlanningAllocation.lPlanID = oRs("PlanningID").lValue
                oPlanningAllocation.sAllocationDesc = oRs("PlanningAllocationDesc").sValue
                ' Resource description and initials come from two separate lookups per allocation
                ' row. glSave later compares the initials against CreatorName.
                oPlanningAllocation.sResourceDesc = gsGetDBValue(oClientInfo, "ResourceDesc", "tdResources", "ResourceID= " & oPlanningAllocation.lResourceID)
                oPlanningAllocation.sUserInitials = gsGetDBValue(oClientInfo, "UserInitials", "tdResources", "ResourceID= " & oPlanningAllocation.lResourceID)
                ' The stored state drives glSave's later decisions. For example, existing
                ' allocations only transfer automatically when they are in etsAllocated.
                oPlanningAllocation.lState = oRs("State").lValue

                Me.AppointmentResources.bAdd(oPlanningAllocation)

                oRs.MoveNext()
            Loop

            ''Check after-event
            If Not gbRaiseAfterEventObject(oClientInfo, sProc, "Load", lAppointmentID, Me, sMsg) Then
                oClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
                GoTo Function_Exit
            End If


            gbLoad = True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Appointment.gbLoad: " & ex.Message)
            Throw ex
        End Try
' Paths that jump here leave the return value at its default False.
Function_Exit:

    End Function

    'it initialises a new appointment
    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean

        ' Starts a fresh appointment: previous values and resources are dropped, and TaskID 0
        ' makes glSave insert. CreationDate gets today's date without a time part.
        mbClear()

        oMember.Prop("CreationDate") = Date.Today
        oMember.Prop("CreationUser") = oClientInfo.oClientProperties.sCurrentUser
        oMember.Prop("TaskID") = 0

        gbNew = True

    End Function

    ''' <summary>
    ''' Deletes the series elements (when this is the series top element), the tasks, the planning
    ''' with its allocations, the task log and the series row. Requires moClientInfo from an earlier
    ''' gbLoad or glSave. Opens no transaction of its own.
    ''' </summary>
    Public Function gbDel() As Boolean

        Dim sMsg As String = ""

        Dim oPlanner As Planning
        'Check before event
        If Not gbRaiseBeforeEventObject(moClientInfo, "Appointment", "Delete", gsCStr(lAppointmentID), Me, sMsg) Then
            moClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
            GoTo Function_Exit
        End If

        If bIsSeriesTopElement Then
            'First delete all subtasks and tasklog belonging to the series
            AppointmentTools.gbDeleteSerialElements(moClientInfo, lAppointmentID)
        End If

        'Delete all tasks and tasklog for appointment
        ToolFunctions.gbDelTask(moClientInfo, gsCStr(lAppointmentID))

        'Delete the planning and allocations
        oPlanner = New Planning
        ' The Planning instance is initialised on this appointment's plan ID so that bDelete
        ' targets it.
        oPlanner.bInit(moClientInfo, lPlanID)
        oPlanner.bDelete()
        oPlanner = Nothing

        glDBDelete(moClientInfo, "tsTaskLog", "TaskID=" & lAppointmentID)
        ' Re-queries tsTaskSeries, so this check must run before the series row itself is deleted.
        If bIsSeriesTopElement Then
            glDBDelete(moClientInfo, "tsTaskSeries", "TaskID=" & lAppointmentID)
        End If

        'Check After event
        If Not gbRaiseAfterEventObject(moClientInfo, "Appointment", "Delete", gsCStr(lAppointmentID), Me, sMsg) Then
            moClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
            GoTo Function_Exit
        End If

        gbDel = True

Function_Exit:

    End Function

    ''' <summary>
    ''' Creates agreement tasks through Planning for allocations in the open state. The default -1
    ''' is passed on unchanged when no single allocation is given. Uses moClientInfo and lPlanID, so
    ''' the appointment must be loaded or saved first.
    ''' </summary>
    Public Function gbSendAppointmentUserAgreements(Optional ByVal lPlanningAllocationID As Integer = -1, Optional sFromUserInitials As String = "") As Boolean

        Dim oPlanner As New Planning

        oPlanner.bInit(moClientInfo, lPlanID)

        'Send Messages and Tasks for open Planningallocations
        oPlanner.bCreateUserAgreementTasks(lPlanningAllocationID, , wfEnumPlanningState.etsOpen, sFromUserInitials)

        oPlanner = Nothing

    End Function

    ''' <summary>
    ''' Adds the creator, as the resource glCreateUserResource returns for CreatorName, to the
    ''' in-memory allocations without checking for an existing entry. Nothing reaches the allocation
    ''' tables until glSave. Returns the resource ID, or 0 if anything throws.
    ''' </summary>
    Public Function glCreatorToAppointmentResource(ByVal oClientInfo As ClientInfo) As Integer
        Try
            Dim lCreatorID As Integer = 0


            'Make Creator to ressource of appointment, if not already existing
            lCreatorID = glCreateUserResource(oClientInfo, oMember.sProp("CreatorName"), 99)

            'Set ressource as an allocation of the appointment
            Dim oAppointmentResource As AppointmentResource

            oAppointmentResource = New AppointmentResource()
            oAppointmentResource.lResourceID = lCreatorID
            oAppointmentResource.sAllocationDesc = oMember.sProp("TaskDesc")
            oAppointmentResource.sUserInitials = oMember.sProp("CreatorName")


            Me.AppointmentResources.bAdd(oAppointmentResource)

            'Set Creators ID 
            glCreatorToAppointmentResource = lCreatorID


        Catch ex As Exception

            glCreatorToAppointmentResource = 0

        End Try
    End Function
    ''' <summary>
    ''' Checks by resource ID whether the creator's resource is already among the allocations; an
    ''' empty collection gives False. Calling this before glCreatorToAppointmentResource avoids
    ''' adding the creator twice.
    ''' </summary>
    Public Function gbCreatorInAppointmentResources(ByVal oClientInfo As ClientInfo) As Boolean

        Dim lCreatorID As Integer = 0
        'Make Creator to ressource of appointment, if not already existing
        lCreatorID = glCreateUserResource(oClientInfo, oMember.sProp("CreatorName"), 99)

        Dim oAppointmentResource As AppointmentResource
        For Each oAppointmentResource In Me.AppointmentResources

            If lCreatorID = oAppointmentResource.lResourceID Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Same as glCreatorToAppointmentResource for any user's initials. The allocation copies the
    ''' task description and is only persisted by glSave; exceptions yield 0.
    ''' </summary>
    Public Function glAddAppointmentResource(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String) As Integer

        Try
            Dim lResourceID As Integer = 0

            'Make user to ressource of appointment, if not already existing
            lResourceID = glCreateUserResource(oClientInfo, sUserInitials, 99)

            'Set ressource as an allocation of the appointment
            Dim oAppointmentResource As AppointmentResource

            oAppointmentResource = New AppointmentResource()
            oAppointmentResource.lResourceID = lResourceID
            oAppointmentResource.sAllocationDesc = oMember.sProp("TaskDesc")
            oAppointmentResource.sUserInitials = sUserInitials


            Me.AppointmentResources.bAdd(oAppointmentResource)

            'Set resource ID 
            glAddAppointmentResource = lResourceID


        Catch ex As Exception

            glAddAppointmentResource = 0

        End Try
    End Function

    'Save the appointment
    Public Function glSave(ByVal oClientInfo As ClientInfo, Optional bSaveOnlyBaseData As Boolean = False, Optional bSendAgreementTasks As Boolean = False) As Integer

        ' Saves inside one database transaction and returns the TaskID, or 0 on a veto, an
        ' allocation failure or a failed commit. New appointments get a plan, a task row, an
        ' optional series and allocations. Existing ones are updated, and their allocations are
        ' reconciled with AppointmentResources and rescheduled. bSaveOnlyBaseData skips all
        ' planning and allocation work. bSendAgreementTasks decides whether resources are asked to
        ' agree instead of being transferred directly.
        Dim sSQL As String
        Dim sPDBFields As String = ""
        Dim sPDBValues As String = ""
        Dim oRs As Recordset
        Dim sMsg As String = ""

        Dim dtReminderDate As Date

        Dim sStartDate As String
        Dim sEndDate As String
        Dim sReminderDate As String
        Dim sPlanSQL As String

        Dim oPlanner As Planning
        Dim oPlanningAllocation As AppointmentResource
        Dim dAvailableHours As Decimal
        Dim lResult As Integer

        Dim dtDueDate As Date
        Dim dtStartDate As Date

        Dim bChangeSerialData As Boolean

        Dim oAppointmentRecordset As Recordset
        Dim bDeletResource As Boolean
        Dim dNewAvailableHours As Decimal
        Dim lReturn As Integer
        Dim bIsNewStartDate As Boolean

        Dim bIsSendResourceAgreementTask As Boolean
        Dim lResourceTypeID As Integer

        Dim bIsEnablePersonalAllocation As Boolean
        Dim bIsEnablePersonalAgreement As Boolean
        Dim bIsResponsiblePermission As Boolean

        Try

            ' The first client info is kept for helpers that read moClientInfo, such as
            ' gbSendAppointmentUserAgreements.
            If moClientInfo Is Nothing Then moClientInfo = oClientInfo
            'Before event
            If Not gbRaiseBeforeEventObject(oClientInfo, "Appointment", "Save", gsCStr(lAppointmentID), Me, sMsg) Then
                oClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
                GoTo Function_Exit
            End If

            ' From here on, every path that leaves early rolls back; only the successful end
            ' commits.
            If Not oClientInfo.oDataConn.gbBeginTrans(oClientInfo) Then GoTo Function_Exit

            ' TaskID 0 comes from gbNew or from an XML init called without an ID.
            If lAppointmentID = 0 Then 'NEW Appointment:

                'Default user and creator to the current user
                If oMember.sProp("UserName") = "" Then
                    oMember.Prop("UserName") = oClientInfo.oClientProperties.sCurrentUser
                End If

                If oMember.sProp("CreatorName") = "" Then
                    oMember.Prop("CreatorName") = oClientInfo.oClientProperties.sCurrentUser
                End If

                oPlanner = New Planning

                ' The plan is created first so its ID can be stored in ResourcePlanningID before
                ' the task row is built.
                lPlanID = oPlanner.lCreate(moClientInfo,
                    oMember.sProp("TaskDesc"), 0, oMember.dtProp("TaskDate"),
                    oMember.dtProp("TaskDueDate"), "")

                oMember.Prop("ResourcePlanningID") = lPlanID

                'Store initial date values:

                sStartDate = ""
                sStartDate = oMember.sProp("TaskDate")


                ' A value containing a colon is taken as a full date and time, and its time is
                ' copied into TaskTimeFrom without zero padding, so 9:05:00 becomes 9:5:0. A plain
                ' date is combined with TaskTimeFrom through msGetTimeFormat, so TaskTimeFrom 14
                ' gives 14:00:00 on that date. An empty TaskDate means now.
                If sStartDate <> "" Then
                    If InStr(1, sStartDate, ":") > 0 Then
                        dtStartDate = gdtCDate(sStartDate)
                        ' Errors while writing the time part are swallowed, so the start date
                        ' itself still counts.
                        Try
                            oMember.Prop("TaskTimeFrom") = dtStartDate.Hour & ":" & dtStartDate.Minute & ":" & dtStartDate.Second
                        Catch ex As Exception
                        End Try
                    Else
                        dtStartDate = gdtCDate(sStartDate & " " & msGetTimeFormat(oMember.sProp("TaskTimeFrom")))
                    End If
                Else
                    dtStartDate = Date.Now
                End If

                oMember.Prop("TaskDate") = dtStartDate

                sEndDate = ""
                sEndDate = oMember.sProp("TaskDueDate")

                ' The due date follows the same rules, using TaskTimeTo. When empty it becomes one
                ' hour after the start, e.g. a start of 10:00 gives a due time of 11:00.
                If sEndDate <> "" Then
                    If InStr(1, sEndDate, ":") > 0 Then
                        dtDueDate = gdtCDate(sEndDate)
                        Try
                            oMember.Prop("TaskTimeTo") = dtDueDate.Hour & ":" & dtDueDate.Minute & ":" & dtDueDate.Second
                        Catch ex As Exception
                        End Try
                    Else
                        dtDueDate = gdtCDate(sEndDate & " " & msGetTimeFormat(oMember.sProp("TaskTimeTo")))
                    End If
                Else
                    dtDueDate = dtStartDate.AddHours(1)
                End If

                oMember.Prop("TaskDueDate") = dtDueDate

                ' Without a reminder date, dtReminderDate keeps the default Date value. That value
                ' is then stored in ReminderDate and in every allocation's reminder.
                sReminderDate = oMember.sProp("ReminderDate")
                If sReminderDate <> "" Then
                    dtReminderDate = gdtCDate(sReminderDate & " " & msGetTimeFormat(oMember.sProp("ReminderTime")))
                End If

                oMember.Prop("ReminderDate") = dtReminderDate

                'Create ID
                oMember.Prop("TaskID") = glGetNextRecordID(oClientInfo, "tsTasks")

                'Save the appointment
                If oMember.lProp("TaskCycle") > 0 Then

                    ' A cycle above 0 marks the series top element. Its series ID and tsTaskSeries
                    ' row are written before the task row.
                    oMember.Prop("TaskSeriesID") = glGetNextRecordID(oClientInfo, "tsTaskSeries")
                    ' The 1=2 filter returns no rows, so the recordset only supplies the table's
                    ' columns for gbBuildInsertExpression.
                    oRs = grsGetDBRecordset(oClientInfo, "*", "tsTaskSeries", "1=2")
                    'Create SQL for Recordset-SAVE
                    sPDBFields = ""
                    sPDBValues = ""
                    gbBuildInsertExpression(oClientInfo, oMember, oRs, "", sPDBFields, sPDBValues)
                    oRs.Close()
                    'Save element to db
                    glDBDelete(oClientInfo, "tsTaskSeries", "TaskID=" & oMember.lProp("TaskID"))
                    ' Any series row already keyed to this TaskID was removed just before, so the
                    ' insert cannot leave two rows for one task.
                    sSQL = "INSERT INTO tsTaskSeries(" & sPDBFields & ") VALUES(" & sPDBValues & ")"
                    glDBExecute(oClientInfo, sSQL)

                End If

                'Create SQL for Recordset-SAVE
                oRs = grsGetDBRecordset(oClientInfo, "*", "tsTasks", "1=2")
                sPDBFields = ""
                sPDBValues = ""
                gbBuildInsertExpression(oClientInfo, oMember, oRs, "", sPDBFields, sPDBValues)
                oRs.Close()

                'Save element to db
                sSQL = "INSERT INTO tsTasks(" & sPDBFields & ") VALUES(" & sPDBValues & ")"
                glDBExecute(oClientInfo, sSQL)

                'Created serial elements if subtasks
                If oMember.lProp("TaskCycle") > 0 Then
                    ' Serial elements are generated only after the top task row exists.
                    AppointmentTools.gbCreateSerialElements(oClientInfo, Me)
                End If

                ' Saves of base data only stop here, but they still fire the after event and
                ' commit.
                If Not bSaveOnlyBaseData Then

                    'If no ressource is chosen the ressource "Creator to be defined" will be inserted in allocations

                    If Me.AppointmentResources.lCount = 0 Then

                        ' Every saved appointment gets at least one allocation. This placeholder
                        ' resource comes from glCreateUserResource with empty initials and has no
                        ' sUserInitials set.
                        Dim lResourceID As Integer = 0

                        'Make Creator to ressource of appointment, if not already existing
                        lResourceID = glCreateUserResource(oClientInfo, "")

                        'Set ressource as an allocation of the appointment
                        Dim oAppointmentResource As AppointmentResource

                        oAppointmentResource = New AppointmentResource()
                        oAppointmentResource.lResourceID = lResourceID
                        oAppointmentResource.sAllocationDesc = oMember.sProp("TaskDesc")

                        Me.AppointmentResources.bAdd(oAppointmentResource)

                    End If

                    'Save every resource as allocation of the appointment
                    For Each oPlanningAllocation In Me.AppointmentResources

                        'Calculate available ressource:
                        dAvailableHours = gdGetAvailableAmountInIntervall(oClientInfo, oPlanningAllocation.lResourceID,
                                                            oMember.dtProp("TaskDate"), oMember.dtProp("TaskDueDate"), "100")

                        ' Each allocation is given the resource's available hours in the task
                        ' interval. A result of 0 or less means the allocation failed, which rolls
                        ' back the whole save and returns 0. The returned ID is kept on the
                        ' in-memory resource so the transfer calls below can address it.
                        lResult = oPlanner.glAddResource(moClientInfo, oPlanningAllocation.lResourceID,
                                                                oMember.dtProp("TaskDate"), oMember.dtProp("TaskDueDate"),
                                                                oMember.sProp("TaskDesc"), gsCStr(dAvailableHours))

                        If lResult <= 0 Then
                            ''Cancel transaction
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                            GoTo Function_Exit
                        Else
                            oPlanningAllocation.lPlanningAllocationID = lResult
                        End If

                    Next

                    ' Without agreement tasks, all allocations (-1) are transferred at once. A
                    ' span whose due date falls on a later day uses bTransferToAlloc; a same-day
                    ' span uses bTransferDirectToAlloc. Example: 09:00 to 17:00 on one day is
                    ' direct, while 22:00 to 01:00 next day is not.
                    If Not bSendAgreementTasks Then

                        If Not dtDueDate.Date = dtStartDate.Date Then
                            oPlanner.bTransferToAlloc(oClientInfo, 0, -1)
                        Else
                            'Transfer without task agreement for all allocations
                            oPlanner.bTransferDirectToAlloc(oClientInfo, 0, -1)
                        End If

                    Else

                        ' With agreement tasks, each allocation is decided separately. An
                        ' agreement task is sent only when the resource is not the creator
                        ' (checked by initials and by resource ID) and its resource type is not
                        ' marked AutoAgree. Otherwise it is transferred by the same day-span rule.
                        For Each oPlanningAllocation In Me.AppointmentResources


                            'Check if the allocation has the same type as Persoanl type and Agreements is completely disalble
                            lResourceTypeID = 0

                            bIsSendResourceAgreementTask = False

                            lResourceTypeID = glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", "ResourceID=" & oPlanningAllocation.lResourceID)
                            ' AutoAgree on the resource type skips the agreement request.
                            bIsSendResourceAgreementTask = gbGetDBValue(oClientInfo, "AutoAgree", "tdResourceTypes", "ResourceTypeID=" & lResourceTypeID)


                            'Do not automaticly send agreement task to creator of the appointment
                            If Not oPlanningAllocation.sUserInitials = oMember.sProp("CreatorName") _
                                   And Not oPlanningAllocation.lResourceID = ToolFunctions.glCreateUserResource(oClientInfo, oMember.sProp("CreatorName"), 99) And Not bIsSendResourceAgreementTask Then

                                ' The creator is passed as the sender of the agreement.
                                gbSendAppointmentUserAgreements(oPlanningAllocation.lPlanningAllocationID, oMember.sProp("CreatorName"))


                            Else


                                ' Same day-span rule as above, limited to this one allocation.
                                If Not dtDueDate.Date = dtStartDate.Date Then
                                    oPlanner.bTransferToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                Else

                                    'Transfer without task agreement for the creator
                                    oPlanner.bTransferDirectToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                End If

                            End If

                        Next
                    End If
                    ' The reminder date goes to all resource allocations of this plan. Because the
                    ' value is built into the SQL, the default Date is written when no reminder
                    ' was set.
                    sPlanSQL = " UPDATE tdResourceAllocation " & " SET AllocationReminderDate= " & gsDateTime2Sql(dtReminderDate) & " WHERE AllocationPlanID=" & lPlanID

                    glDBExecute(oClientInfo, sPlanSQL)

                End If

            Else    'UPDATE Appointment:

                ' Becomes True when either the start or the due date differs from the stored row.
                ' That switches existing allocations to rescheduling below.
                bIsNewStartDate = False

                'Store initial date values:

                sStartDate = ""
                sStartDate = oMember.sProp("TaskDate")

                If sStartDate <> "" Then
                    If InStr(1, sStartDate, ":") > 0 Then
                        dtStartDate = gdtCDate(sStartDate)
                        Try
                            oMember.Prop("TaskTimeFrom") = dtStartDate.Hour & ":" & dtStartDate.Minute & ":" & dtStartDate.Second
                        Catch ex As Exception
                        End Try
                    Else
                        dtStartDate = gdtCDate(sStartDate & " " & msGetTimeFormat(oMember.sProp("TaskTimeFrom")))
                    End If
                Else
                    dtStartDate = Date.Now
                End If

                oMember.Prop("TaskDate") = dtStartDate

                'Date changed?
                If Not dtStartDate = gdtGetDBValue(oClientInfo, "TaskDate", "tsTasks", "TaskID=" & lAppointmentID) Then
                    bIsNewStartDate = True
                End If

                sEndDate = ""
                sEndDate = oMember.sProp("TaskDueDate")

                If sEndDate <> "" Then
                    If InStr(1, sEndDate, ":") > 0 Then
                        dtDueDate = gdtCDate(sEndDate)
                        Try
                            oMember.Prop("TaskTimeTo") = dtDueDate.Hour & ":" & dtDueDate.Minute & ":" & dtDueDate.Second
                        Catch ex As Exception
                        End Try
                    Else
                        dtDueDate = gdtCDate(sEndDate & " " & msGetTimeFormat(oMember.sProp("TaskTimeTo")))
                    End If
                Else
                    dtDueDate = dtStartDate.AddHours(1)
                End If

                oMember.Prop("TaskDueDate") = dtDueDate

                If Not dtDueDate = gdtGetDBValue(oClientInfo, "TaskDueDate", "tsTasks", "TaskID=" & lAppointmentID) Then
                    bIsNewStartDate = True
                End If

                sReminderDate = oMember.sProp("ReminderDate")
                If sReminderDate <> "" Then
                    dtReminderDate = gdtCDate(sReminderDate & " " & msGetTimeFormat(oMember.sProp("ReminderTime")))
                End If

                oMember.Prop("ReminderDate") = dtReminderDate

                'Create SQL for Recordset-SAVE

                bChangeSerialData = False
                ' A cycle above 0 updates the existing series row, or creates one when the
                ' appointment has just become a series. Either way the serial elements are
                ' rebuilt.
                If oMember.lProp("TaskCycle") > 0 Then
                    If gbDBExists(oClientInfo, "TaskID", "tsTaskSeries", "TaskID=" & lAppointmentID) Then
                        oRs = grsGetDBRecordset(oClientInfo, "*", "tsTaskSeries", "TaskID=" & lAppointmentID)
                        sPDBFields = ""
                        sPDBValues = ""
                        ' An empty result skips the series update.
                        gbBuildUpdateExpression(oClientInfo, oMember, oRs, "TaskID", sPDBValues)
                        oRs.Close()

                        'Save element to db

                        If Not sPDBValues = "" Then
                            glDBUpdate(oClientInfo, "tsTaskSeries", sPDBValues, "TaskID=" & lAppointmentID)
                        End If
                    Else
                        'Create new series record
                        oMember.Prop("TaskSeriesID") = glGetNextRecordID(oClientInfo, "tsTaskSeries")
                        oRs = grsGetDBRecordset(oClientInfo, "*", "tsTaskSeries", "1=2")
                        sPDBFields = ""
                        sPDBValues = ""
                        gbBuildInsertExpression(oClientInfo, oMember, oRs, "", sPDBFields, sPDBValues)
                        oRs.Close()
                        'If SeriesID is allready existing, we will get an error
                        glDBDelete(oClientInfo, "tsTaskSeries", "TaskID=" & lAppointmentID)
                        ' Any row with this TaskID was deleted just before, which keeps one series
                        ' row per task.
                        sSQL = "INSERT INTO tsTaskSeries(" & sPDBFields & ") VALUES(" & sPDBValues & ")"
                        glDBExecute(oClientInfo, sSQL)
                    End If

                    'Delete Serial Tasks and TaskLogs
                    If oMember.lProp("TaskCycle") > 0 Then
                        ' Old occurrences are removed here and recreated after the task row
                        ' update, flagged by bChangeSerialData.
                        AppointmentTools.gbDeleteSerialElements(oClientInfo, Me)
                    End If
                    bChangeSerialData = True
                Else
                    ' The top-element check reads tsTaskSeries through the current TaskSeriesID,
                    ' so it must run before TaskSeriesID is zeroed. Dropping the cycle detaches
                    ' the task and removes its occurrences; the tsTaskSeries row is not deleted
                    ' here.
                    If bIsSeriesTopElement Then
                        oMember.Prop("TaskSeriesID") = 0
                        AppointmentTools.gbDeleteSerialElements(oClientInfo, Me)
                    End If
                End If

                ' An empty update expression skips writing the task row.
                oRs = grsGetDBRecordset(oClientInfo, "*", "tsTasks", "TaskID=" & lAppointmentID)
                sPDBFields = ""
                sPDBValues = ""
                gbBuildUpdateExpression(oClientInfo, oMember, oRs, "TaskID", sPDBValues)
                oRs.Close()
                'Save element to db
                If Not sPDBValues = "" Then
                    glDBUpdate(oClientInfo, "tsTasks", sPDBValues, "TaskID=" & lAppointmentID)
                End If

                If bChangeSerialData = True Then
                    'Create Serial Tasks and TaskLogs
                    If oMember.lProp("TaskCycle") > 0 Then
                        AppointmentTools.gbCreateSerialElements(oClientInfo, Me)
                    End If
                End If

                If Not bSaveOnlyBaseData Then

                    ''''''''''''''''''''''''''''''''''''Update of ressources and plannings'''''''''''''''''''''''''''''''''''''''''''

                    oPlanner = New Planning
                    ' Planning is initialised on the plan ID held in oMember.
                    oPlanner.bInit(moClientInfo, oMember.lProp("ResourcePlanningID"))

                    'Reschedule tasks for existing and for new allocations for  this planning
                    If Not oPlanner.bUpdateTaskPlanning(oClientInfo, lAppointmentID) Then
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        oClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
                        GoTo Function_Exit
                    End If

                    'Reschedule Tasks of Subscribers
                    If Not oPlanner.bUpdateTaskPlanningAllocation(oClientInfo, lAppointmentID) Then
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        oClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
                        GoTo Function_Exit
                    End If
                    oPlanner.bRemoveFromAlloc(moClientInfo, 0, -1, 0)

                    'Delete allocations from planning
                    oAppointmentRecordset = grsGetDBRecordset(oClientInfo, "ResourceID, PlanningAllocationID",
                                                "tdResourcePlanningAllocation", "PlanningID=" & lPlanID)


                    bDeletResource = False

                    ' Reconciles stored allocations with AppointmentResources. bDeletResource
                    ' turns True when a stored row's resource is still present, and only rows left
                    ' False are removed. Example: stored resources 5 and 7, in memory 5 and 9: 7
                    ' is removed, 9 is added below and 5 is updated.
                    Do While Not oAppointmentRecordset.EOF
                        bDeletResource = False

                        For Each oPlanningAllocation In Me.AppointmentResources

                            If oPlanningAllocation.lResourceID = oAppointmentRecordset("ResourceID").lValue Then
                                bDeletResource = True
                            End If

                        Next

                        If Not bDeletResource Then

                            ' Removes the TaskType 3 tasks whose command names this plan and
                            ' allocation, in the form plannings;planID;allocationID.
                            glDBDelete(oClientInfo, "tsTasks", "TaskType=3  AND TaskCommand = 'plannings;" & lPlanID & ";" & oAppointmentRecordset("PlanningAllocationID").lValue & "'")
                            oPlanner.bDelResource(oClientInfo, oAppointmentRecordset("PlanningAllocationID").lValue)

                        End If

                        oAppointmentRecordset.MoveNext
                    Loop

                    oAppointmentRecordset.Close()

                    ' bResourceExists checks the database after the removals, so a resource counts
                    ' as new when its plan has no allocation row for it.
                    For Each oPlanningAllocation In Me.AppointmentResources

                        'Create new allocation:
                        If Not bResourceExists(oClientInfo, oPlanningAllocation.lResourceID) Then

                            'Calculate available ressource:
                            dNewAvailableHours = gdGetAvailableAmountInIntervall(oClientInfo, oPlanningAllocation.lResourceID,
                                                                oMember.dtProp("TaskDate"), oMember.dtProp("TaskDueDate"), "100")

                            ' As on insert, a failed allocation rolls back and returns 0.
                            lReturn = oPlanner.glAddResource(moClientInfo, oPlanningAllocation.lResourceID,
                                     oMember.dtProp("TaskDate"), oMember.dtProp("TaskDueDate"), oMember.sProp("TaskDesc"),
                                     gsCStr(dNewAvailableHours))

                            If lReturn <= 0 Then
                                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                                GoTo Function_Exit
                            Else
                                oPlanningAllocation.lPlanningAllocationID = lReturn
                            End If

                            ' Check if the allocation has the same type as Persoanl type and Agreements is completely disalble
                            lResourceTypeID = 0
                            bIsSendResourceAgreementTask = False

                            lResourceTypeID = glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", "ResourceID=" & oPlanningAllocation.lResourceID)
                            bIsSendResourceAgreementTask = gbGetDBValue(oClientInfo, "AutoAgree", "tdResourceTypes", "ResourceTypeID=" & lResourceTypeID)

                            'Send agreement task, if already existing
                            If Not bSendAgreementTasks Or bIsSendResourceAgreementTask Then

                                If Not dtDueDate.Date = dtStartDate.Date Then
                                    oPlanner.bTransferToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                Else
                                    'Transfer without task agreement for all allocations
                                    oPlanner.bTransferDirectToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                End If
                            Else


                                'Send agreement to creator:
                                gbSendAppointmentUserAgreements(oPlanningAllocation.lPlanningAllocationID, oMember.sProp("CreatorName"))

                            End If

                        Else    'If resource already exists , just update

                            'Save Name of resource
                            If Not mbSaveAppointmentResource(moClientInfo, Me, oPlanningAllocation) Then
                                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                                GoTo Function_Exit
                            End If

                            'If start date was not changed, auto transfer without sending agreement tasks
                            If Not bIsNewStartDate Then

                                'Check if the allocation has the same type as Persoanl type and Agreements is completely disalble
                                lResourceTypeID = 0
                                bIsSendResourceAgreementTask = False

                                lResourceTypeID = glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", "ResourceID=" & oPlanningAllocation.lResourceID)
                                bIsSendResourceAgreementTask = gbGetDBValue(oClientInfo, "AutoAgree", "tdResourceTypes", "ResourceTypeID=" & lResourceTypeID)

                                'Transfer directly without userfeedback if only duedate changed
                                If Not dtDueDate.Date = dtStartDate.Date Then
                                    'Transfer directly without userfeedback if only duedate changed
                                    If oPlanningAllocation.lState = wfEnumPlanningState.etsAllocated Then
                                        oPlanner.bTransferToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                    End If

                                Else
                                    If oPlanningAllocation.lState = wfEnumPlanningState.etsAllocated Or bIsSendResourceAgreementTask Then
                                        oPlanner.bTransferDirectToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                    End If

                                End If
                            End If

                            'Transfer via Usertask if startdate changed
                            If bIsNewStartDate Then

                                ' Check if the allocation has the same type as Persoanl type and Agreements is completely disalble
                                lResourceTypeID = 0
                                bIsEnablePersonalAllocation = False
                                bIsEnablePersonalAgreement = False
                                bIsResponsiblePermission = True
                                lResourceTypeID = glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", "ResourceID=" & oPlanningAllocation.lResourceID)
                                bIsEnablePersonalAllocation = gbGetDBValue(oClientInfo, "AutoAgree", "tdResourceTypes", "ResourceTypeID=" & lResourceTypeID)

                                'Get Permissions
                                If ItemApprovals.gbCheckItemPermission(oClientInfo, lAppointmentEntityID, oPlanningAllocation.lResourceID, wfEnumPermissions.etsResponsible) Then
                                    bIsEnablePersonalAgreement = True
                                    bIsResponsiblePermission = False

                                End If

                                If ItemApprovals.gbCheckItemPermission(oClientInfo, lAppointmentEntityID, oPlanningAllocation.lResourceID, wfEnumPermissions.etsExecutor) And
                                    Not ItemApprovals.gbCheckItemPermission(oClientInfo, lAppointmentEntityID, oPlanningAllocation.lResourceID, wfEnumPermissions.etsResponsible) Then

                                    bIsResponsiblePermission = True

                                End If

                                ' if user is the Creator or User has Personal Allocations, do not send agreement task and automaticly transfer to planning

                                If oPlanningAllocation.sUserInitials = oMember.sProp("CreatorName") Or bIsEnablePersonalAllocation Or Not bIsResponsiblePermission Then

                                    'If duedate is not changed, it will just transfer
                                    If Not dtDueDate.Date = dtStartDate.Date Then
                                        ' Send agreement tasks after edit dates again, to create a new correct ics file
                                        oPlanner.bTransferToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                    Else
                                        'Transfer without task agreement for all allocations
                                        oPlanner.bTransferDirectToAlloc(oClientInfo, 0, oPlanningAllocation.lPlanningAllocationID)
                                    End If

                                Else

                                    'Delete all reschedule Tasks of open allocations
                                    glDBDelete(oClientInfo, "tsTasks", "TaskType=3  AND TaskCommand = 'plannings;" & oMember.lProp("ResourcePlanningID") & ";" _
                                          & oPlanningAllocation.lPlanningAllocationID & "'")

                                    'Create new Reschedule-Msg after edit dates again, to create a new correct ics file
                                    If oPlanningAllocation.lState = wfEnumPlanningState.etsAllocated Then
                                        oPlanner.bCreateUserAgreementTasks(oPlanningAllocation.lPlanningAllocationID, gsTranslate(oClientInfo, "Verschoben"), wfEnumPlanningState.etsOpen)
                                    Else 'If Agreement was not confirmed, resend agreement
                                        oPlanner.bCreateUserAgreementTasks(oPlanningAllocation.lPlanningAllocationID, gsTranslate(oClientInfo, "Kalendereintrag"), wfEnumPlanningState.etsOpen)
                                    End If

                                End If

                            End If

                        End If
                    Next

                    ' Same reminder update as on insert, run once after all allocations.
                    sPlanSQL = " UPDATE tdResourceAllocation " & " SET AllocationReminderDate= " & gsDateTime2Sql(dtReminderDate) & " WHERE AllocationPlanID=" & lPlanID

                    glDBExecute(oClientInfo, sPlanSQL)

                End If

            End If

            'After event
            sMsg = ""
            ' The after event can still cancel the whole save, including all allocation changes.
            If Not gbRaiseAfterEventObject(oClientInfo, "Appointment", "Save", gsCStr(lAppointmentID), Me, sMsg) Then
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                oClientInfo.oErrors.bAdd(0, sMsg, "", wfErrorInfo)
                GoTo Function_Exit
            End If

            ' A failed commit leaves the result at 0.
            If oClientInfo.oDataConn.gbCommitTrans(oClientInfo) Then glSave = oMember.lProp("TaskID", 0)


        Catch ex As Exception
            ' Any exception is logged, the transaction rolled back, and the exception rethrown to
            ' the caller.
            oClientInfo.LogSysEvent("Error in Appointment.glSave: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        End Try
' Paths that jump here leave the result at 0.
Function_Exit:

    End Function

    ''' <summary>
    ''' Finds the first allocation for the resource and completes its agreement. Returns False when
    ''' the resource is not allocated.
    ''' </summary>
    Public Function bMakeAgreement(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer) As Boolean

        Dim oPlanningAllocation As AppointmentResource

        For Each oPlanningAllocation In Me.AppointmentResources

            If oPlanningAllocation.lResourceID = lResourceID Then

                'Update everything and Delete Usertask/Agreementtask
                bMakeAgreement = bMakeAgreement(oClientInfo, oPlanningAllocation)
                Exit For

            End If

        Next
    End Function

    ''' <summary>
    ''' Transfers the allocation directly on this appointment's plan, passing a trailing 0.
    ''' Exceptions are only logged and give False.
    ''' </summary>
    Public Function bMakeAgreement(ByVal oClientInfo As ClientInfo, ByVal oAppointmentResource As AppointmentResource) As Boolean

        Dim oPlanner As Planning

        Try
            'Just update all datas
            oPlanner = New Planning
            oPlanner.bInit(oClientInfo, lPlanID)
            oPlanner.bTransferDirectToAlloc(oClientInfo, 0, oAppointmentResource.lPlanningAllocationID, 0)
            oPlanner = Nothing

            bMakeAgreement = True

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Appointment.bMakeAgreement: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as bMakeAgreement. The first matching allocation is marked denied with the given
    ''' reason; the result is False when none matches.
    ''' </summary>
    Public Function bSetAllocationDenied(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, ByVal sReason As String) As Boolean

        Dim oPlanningAllocation As AppointmentResource

        For Each oPlanningAllocation In Me.AppointmentResources

            If oPlanningAllocation.lResourceID = lResourceID Then

                bSetAllocationDenied = bSetAllocationDenied(oClientInfo, oPlanningAllocation, sReason)
                Exit For

            End If
        Next

    End Function

    ''' <summary>
    ''' Uses the plan ID stored on the allocation itself, which gbLoad fills from the allocation
    ''' row. The state change and the reason log entry both address that plan and allocation.
    ''' Exceptions are logged and give False.
    ''' </summary>
    Public Function bSetAllocationDenied(ByVal oClientInfo As ClientInfo, ByRef oAppointmentResource As AppointmentResource, ByVal sReason As String) As Boolean
        Dim oPlanner As Planning


        Try
            'Just update all datas
            oPlanner = New Planning
            oPlanner.bInit(oClientInfo, oAppointmentResource.lPlanID)
            oPlanner.bSetState(oClientInfo, wfEnumPlanningState.etsDenied, oAppointmentResource.lPlanID, oAppointmentResource.lPlanningAllocationID)
            oPlanner.bAddLog(oClientInfo, sReason, oAppointmentResource.lPlanID, oAppointmentResource.lPlanningAllocationID)


            oPlanner = Nothing

            bSetAllocationDenied = True

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Appointment.bSetAllocationDenied: " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Mirrors bSetAllocationDenied, using the under-reservation state.
    ''' </summary>
    Public Function bSetAllocationUnderReservation(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer, ByVal sReason As String) As Boolean
        Dim oPlanningAllocation As AppointmentResource

        For Each oPlanningAllocation In Me.AppointmentResources

            If oPlanningAllocation.lResourceID = lResourceID Then

                bSetAllocationUnderReservation = bSetAllocationUnderReservation(oClientInfo, oPlanningAllocation, sReason)
                Exit For

            End If
        Next

    End Function

    ''' <summary>
    ''' Same steps as the denied overload, writing etsUnderReservation instead.
    ''' </summary>
    Public Function bSetAllocationUnderReservation(ByVal oClientInfo As ClientInfo, ByRef oAppointmentResource As AppointmentResource, ByVal sReason As String) As Boolean

        Dim oPlanner As Planning

        Try
            'Just update all datas
            oPlanner = New Planning
            oPlanner.bInit(oClientInfo, oAppointmentResource.lPlanID)
            oPlanner.bSetState(oClientInfo, wfEnumPlanningState.etsUnderReservation, oAppointmentResource.lPlanID, oAppointmentResource.lPlanningAllocationID)
            oPlanner.bAddLog(oClientInfo, sReason, oAppointmentResource.lPlanID, oAppointmentResource.lPlanningAllocationID)


            oPlanner = Nothing

            bSetAllocationUnderReservation = True

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Appointment.bSetAllocationUnderReservation: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Queries tdResourcePlanningAllocation for this plan via lPlanID rather than the in-memory
    ''' collection.
    ''' </summary>
    Private Function bResourceExists(ByVal oClientInfo As ClientInfo, ByVal lResourceID As Integer) As Boolean

        bResourceExists = gbDBExists(oClientInfo, "ResourceID", "tdResourcePlanningAllocation", "ResourceID=" & lResourceID & " AND PlanningID=" & lPlanID)

    End Function

    ''' <summary>
    ''' Completes a time value for combining with a date. An empty value gives 00:00:00, a bare hour
    ''' like 9 gives 9:00:00, and a value with a colon such as 9:30 is returned unchanged. An
    ''' exception yields an empty string.
    ''' </summary>
    Private Function msGetTimeFormat(ByVal sValue As String) As String
        Dim sTimeFixPattern As String

        Try
            sTimeFixPattern = "hh:mm:ss"

            If sValue = "" Then
                msGetTimeFormat = "00:00:00"
                Exit Function
            End If

            'Set Time fix
            If InStr(1, sValue, ":") = 0 Then
                sValue = sValue & ":00:00"
            End If
            msGetTimeFormat = sValue
        Catch ex As Exception
            msGetTimeFormat = ""
        End Try
    End Function

End Class
