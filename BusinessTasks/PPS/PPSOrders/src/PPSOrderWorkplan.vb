' Stores production-order workplans and their positions, and builds them from the current user's
' rows in tsTempPPSScheduling. gbCreateWorkplan inserts the workplan row first.
' mbCreateWorkplanPositions then walks the order's position tree and gives each work-process
' position a resource plan, plus one workplan position per scheduling row with a nonzero Duration.
' bUpdateDates finally stamps the workplan with the overall start and end of the schedule.
' Deletion runs the other way: a workplan deletes its loaded positions, and each position removes
' its resource plan through glDeletePlan before its own row goes. Failures are reported as a
' translated message in oErrors plus a False result, not as exceptions.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks.Resources.PublicEnums
Imports dorrador.BusinessTasks.Resources
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSEnums


''' <summary>
''' One row of tdPPSOrderWorkplans held in a DynamicObject, with an in-memory position collection
''' that is filled by the ID-based bLoad or by mbCreateWorkplanPositions.
''' </summary>
Public Class PPSOrderWorkPlan
    ''' <summary>
    ''' Column values of the workplan row keyed by column name; created on first access, so oMember
    ''' is never Nothing.
    ''' </summary>
    Private moMember As DynamicObject
    Private moPositions As PPSOrderWorkPlanPositions

    ''' <summary>
    ''' Created on first access. A workplan loaded only through the recordset overload of bLoad
    ''' keeps this collection empty, so bDelete then removes no positions.
    ''' </summary>
    Public ReadOnly Property oPositions() As PPSOrderWorkPlanPositions
        Get
            If moPositions Is Nothing Then
                moPositions = New PPSOrderWorkPlanPositions
            End If

            Return moPositions
        End Get
    End Property

    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moMember Is Nothing Then
                moMember = New DynamicObject
            End If

            Return moMember
        End Get
    End Property

    ''' <summary>
    ''' Loads the header row, then every position row of the workplan. At the first position that
    ''' fails it returns False, and the positions read so far stay in oPositions.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderWorkplanID As Integer) As Boolean

        Try
            Dim rs As dorrador.Sys.Data.Recordset
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplans", "PPSOrderWorkplanID=" & _
                                   lPPSOrderWorkplanID, "", "", wfEnumDataSources.wfServerData)
            ' rs is a Recordset here, so this call resolves to the overload below, which reads the
            ' current record into oMember.
            If bLoad(oclientinfo, rs) = False Then
                Return False
            End If

            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanID=" & _
                                   lPPSOrderWorkplanID, "", "", wfEnumDataSources.wfServerData)

            Do Until rs.EOF = True
                Dim oPosition As New PPSOrderWorkPlanPosition

                If oPosition.bLoad(oclientinfo, rs) = False Then
                    Return False
                End If

                ' Positions are appended in the order the recordset returns them; the query asks
                ' for no sort.
                Me.oPositions.bAdd(oPosition, -1)
                rs.MoveNext()
            Loop

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Arbeitsplanes:") _
                   & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the current record of rs into oMember without moving the cursor; callers that loop
    ''' must call MoveNext themselves.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset) As Boolean

        Try
            If gbInit(Me.oMember, rs) = False Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen des Arbeitsplanes"))
                Return False
            End If
            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Arbeitsplanes:") _
                   & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs PPSOrderID set on oMember beforehand. It draws a new record ID, stamps creation date
    ''' and user, and writes every member that the column builder accepts as one INSERT.
    ''' </summary>
    Public Function bInsert(ByVal oclientinfo As ClientInfo) As Boolean

        Try
            Dim lPPSOrderID As Integer
            Dim lNewID As Integer

            Dim rs As dorrador.Sys.Data.Recordset

            Dim sSql, sSqlColumns, sSqlContent As String

            sSqlColumns = ""
            sSqlContent = ""
            lPPSOrderID = Me.oMember.lProp("PPSOrderID", 0)
            If lPPSOrderID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der Arbeitsplan kann nicht eingefügt werden, da kein Prouktionsauftrag zugeordnet ist."))
                Return False
            End If

            ' The new ID is stored in oMember before the insert, so it goes into the row. Later
            ' calls such as mbCreateWorkplanPositions and bUpdateDates read it back from oMember.
            lNewID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSOrderWorkplans")

            Me.oMember.Prop("PPSOrderWorkplanID") = lNewID
            Me.oMember.Prop("CreationDate") = Date.Now
            Me.oMember.Prop("CreateUser") = oclientinfo.oClientProperties.sCurrentUser

            ' The condition 1=2 returns no rows; the recordset is only there to supply the table's
            ' column layout to gbBuildInsertExpression.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplans", "1=2", "", "", wfEnumDataSources.wfServerData)

            ' Fills sSqlColumns and sSqlContent, which the next statement joins into the INSERT
            ' text.
            gbBuildInsertExpression(oclientinfo, oMember, rs, "", sSqlColumns, sSqlContent)

            sSql = "INSERT INTO tdPPSOrderWorkplans(" + sSqlColumns + ") VALUES(" + _
                   sSqlContent + ")"

            'datenbankzugriff
            If glDBExecute(oclientinfo, sSql) = 0 Then
                ' A result of 0 from glDBExecute is treated as no row written.
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Arbeitsplan konnte nicht eingefügt werden."))
                Return False
            End If
            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen des Arbeitsplanes:") _
                & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Both aggregates use the same filter, so start and end come from one set of rows. For
    ''' example, rows 08:00–12:00 and 10:00–16:00 give StartDate 08:00 and EndDate 16:00.
    ''' </summary>
    Public Function bUpdateDates(ByVal oClientInfo As ClientInfo) As Boolean

        Try
            Dim dtMin, dtMax As Date
            Dim rs As Recordset
            Dim sSelect, sUpdate As String
            ' The schedule is read from this user's rows of the order, and the dates are
            ' written to this workplan only. Older workplans of the order keep theirs.
            sSelect = "UserInitials=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & Me.oMember.lProp("PPSOrderID", 0)

            ' Min and max cover the current user's schedule rows of the order, as
            ' mbCreateWorkplanPositions reads them for the positions.
            rs = grsGetDBRecordset(oClientInfo, "min(Startdate) as Startdate", "tsTempPPSScheduling", sSelect, "", "", wfEnumDataSources.wfServerData)

            ' An aggregate query normally returns one row even when nothing matches, so this
            ' branch is a guard. When it is taken, dtMin is Nothing, which for Date is the type's
            ' default value.
            If rs.EOF = True Then
                dtMin = Nothing
            Else
                dtMin = rs("StartDate").dtValue
            End If

            rs = grsGetDBRecordset(oClientInfo, "max(EndDate) as EndDate", "tsTempPPSScheduling", sSelect, "", "", wfEnumDataSources.wfServerData)

            If rs.EOF = True Then
                dtMax = Nothing
            Else
                dtMax = rs("EndDate").dtValue
            End If

            ' Both dates are passed through gsDateTime2Sql, so the SET text carries SQL date
            ' literals rather than formatted strings.
            sUpdate = "StartDate=" & gsDateTime2Sql(dtMin) & ",EndDate=" & gsDateTime2Sql(dtMax)

            ' The row is addressed by the ID that bInsert put into oMember, so bInsert or bLoad
            ' must have run first.
            glDBUpdate(oClientInfo, "tdPPSOrderWorkplans", sUpdate, "PPSOrderWorkplanID=" & Me.oMember.lProp("PPSOrderWorkplanID", 0))
            Return True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Unerwarteter Fehler beim Aktualisieren des Arbeitsplanes (Start / Enddatum):") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes each loaded position, which also deletes its plan, and then the header row. If a
    ''' position fails, the method returns False and the header and the remaining positions stay.
    ''' </summary>
    Public Function bDelete(ByVal oclientinfo As ClientInfo) As Boolean

        Try
            For Each oWorkPlanPos As PPSOrderWorkPlanPosition In Me.oPositions
                If oWorkPlanPos.bDelete(oclientinfo) = False Then
                    Return False
                End If
            Next

            ' With an empty oMember the ID falls back to 0 and the condition matches
            ' PPSOrderWorkplanID=0.
            glDBDelete(oclientinfo, "tdPPSOrderWorkplans", "PPSOrderWorkplanID=" & _
                       Me.oMember.lProp("PPSOrderWorkplanID", 0))

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Arbeitsplanes:") _
                   & ex.Message)
            Return False
        End Try

    End Function
End Class


''' <summary>
''' Shared operations that create, delete and reduce workplans across the workplan, position,
''' journal and resource-planning tables.
''' </summary>
Public Class PPSOrderWorkPlanFunctions

    ''' <summary>
    ''' The order of steps matters: bInsert supplies the workplan ID that every position is linked
    ''' to, and bUpdateDates needs that same ID. A False from a later step returns at once; rows
    ''' already inserted stay.
    ''' </summary>
    Public Shared Function gbCreateWorkplan(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder) As Boolean
        Try

            Dim lPPSJournalID As Integer
            Dim lPlanID As Integer
            Dim oWorkPlan As PPSOrderWorkPlan

            ' The journal comes from the session cache under PPS / CurrentJournal / JournalID and
            ' is 0 when nothing is cached.
            lPPSJournalID = oclientinfo.oSessionCache.glGetValue("PPS", "CurrentJournal", "JournalID", 0)
            oWorkPlan = New PPSOrderWorkPlan

            ' bInsert refuses the workplan when this PPSOrderID is 0.
            oWorkPlan.oMember.Prop("PPSOrderID") = oPPSOrder.oMember.lProp("PPSOrderID", 0)
            oWorkPlan.oMember.Prop("PPSJournalID") = lPPSJournalID

            If oWorkPlan.bInsert(oclientinfo) = False Then
                Return False
            End If

            If mbCreateWorkplanPositions(oclientinfo, oWorkPlan, oPPSOrder.oPositions, lPPSJournalID) = False Then
                Return False
            End If

            If oWorkPlan.bUpdateDates(oclientinfo) = False Then
                Return False
            End If

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler bei Erzeugen des Arbeitsplanes:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every workplan of the order, each together with its positions and their plans. It
    ''' stops at the first workplan that fails, so later workplans stay.
    ''' </summary>
    Public Shared Function gbDeleteWorkplans(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder) As Boolean
        Try
            Dim rs As Recordset
            Dim oWorkplan As PPSOrderWorkPlan

            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplans", "PPSOrderID=" & oPPSOrder.oMember.lProp("PPSOrderID", 0), "", "", wfEnumDataSources.wfServerData)

            Do Until rs.EOF = True
                oWorkplan = New PPSOrderWorkPlan

                oWorkplan = New PPSOrderWorkPlan
                ' Loading by ID, not from rs, is what fills oPositions. With the recordset
                ' overload, bDelete would find no positions and remove only the header row.
                If oWorkplan.bLoad(oclientinfo, rs("PPSOrderWorkplanID").lValue) = False Then
                    Return False
                End If
                If oWorkplan.bDelete(oclientinfo) = False Then
                    Return False
                End If

                rs.MoveNext()
            Loop

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler bei Löschen des Arbeitsplanes:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Handles all workplan positions of one journal position, newest ID first. With
    ''' bReduceComplete the position rows are deleted. Otherwise each row is kept, flagged IsReduced
    ''' and stripped of its plan. After each position the owning workplan is deleted once no
    ''' position row refers to it any more.
    ''' </summary>
    Public Shared Function gbReduceWorkplan(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderPosID As Integer, ByVal lPPSJournalPosID As Integer, ByVal bReduceComplete As Boolean) As Boolean
        Try
            Dim lPlanID As Integer
            Dim rs As Recordset
            Dim oWorkPlanPos As PPSOrderWorkPlanPosition

            Dim oWorkPlan As PPSOrderWorkPlan
            Dim lWorkPlanID As Integer

            rs = grsGetDBRecordset(oClientInfo, "*", "tdPPSOrderWorkplanPositions", _
                                   "PPSJournalPosID=" & lPPSJournalPosID, "", "PPSOrderWorkplanPosID desc", wfEnumDataSources.wfServerData)

            Do Until rs.EOF = True
                oWorkPlanPos = New PPSOrderWorkPlanPosition
                oWorkPlanPos.bLoad(oClientInfo, rs)
                ' The workplan ID is taken before any delete, because the member is still needed
                ' for the emptiness check below.
                lWorkPlanID = oWorkPlanPos.oMember.lProp("PPSOrderWorkplanID", 0)

                If bReduceComplete = True Then
                    If oWorkPlanPos.bDelete(oClientInfo) = False Then
                        Return False
                    End If
                Else
                    ' -1 is the integer form of True in VB. The row keeps its PlanningID, and
                    ' because it is not deleted, its workplan stays.
                    oWorkPlanPos.oMember.Prop("IsReduced") = -1
                    oWorkPlanPos.bUpdate(oClientInfo)
                    lPlanID = oWorkPlanPos.oMember.lProp("PlanningID", 0)
                    If lPlanID <> 0 Then
                        ' When two positions of the same order position carry one PlanningID, the
                        ' first call removes the plan and the second finds nothing and returns
                        ' True.
                        If glDeletePlan(oClientInfo, lPlanID) = False Then
                            Return False
                        End If
                    End If
                End If

                'Wenn keine Arbeitsplanposition mehr drinnen, dann kann auch der Arbeitsplan gleich mitgelöscht werden.
                If gbDBExists(oClientInfo, "PPSOrderWorkplanID", "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanID=" & lWorkPlanID, wfEnumDataSources.wfServerData) = False Then
                    oWorkPlan = New PPSOrderWorkPlan
                    ' The workplan is reloaded by ID so that bDelete works from the database
                    ' state; its position list is empty at this point.
                    oWorkPlan.bLoad(oClientInfo, lWorkPlanID)
                    oWorkPlan.bDelete(oClientInfo)
                End If

                rs.MoveNext()
            Loop

            Return True
        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Unerwarteter Fehler bei reduzieren der Arbeitsplanposition:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recursive walk over the order's position tree. For each work-process position it builds a
    ''' time range, a plan and a journal link from the user's scheduling rows for that position. It
    ''' then turns each row with a nonzero Duration into a workplan position. Child positions are
    ''' visited for every position, work process or not.
    ''' </summary>
    Private Shared Function mbCreateWorkplanPositions(ByVal oClientinfo As ClientInfo, ByVal oWorkPlan As PPSOrderWorkPlan, ByVal oPositions As PPSOrderPositions, ByVal lPPSJournalID As Integer) As Boolean
        Try
            Dim dtStart, dtEnd As Date
            Dim lPlanID As Integer
            Dim oOrderPos As PPSOrderPos
            Dim oWorkPlanPos As PPSOrderWorkPlanPosition
            Dim rs As Recordset
            Dim lRet As Integer
            Dim lPPSJournalPosID As Integer
            Dim sTimeTypeNr As String
            Dim oPlanning As Planning

            For Each oOrderPos In oPositions

                If oOrderPos.lComponentPosTypeID = wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then

                    ' The range is reset here so that dates of the previous work-process position
                    ' do not carry over.
                    dtStart = Nothing
                    dtEnd = Nothing
                    lPlanID = 0

                    rs = grsGetDBRecordset(oClientinfo, "*", "tsTempPPSScheduling", _
                        "UserInitials=" & gsStr2Sql(oClientinfo.oClientProperties.sCurrentUser) & _
                        " and PPSOrderPosID=" & oOrderPos.oMember.lProp("PPSOrderPosID", 0), _
                        "", "", wfEnumDataSources.wfServerData)

                    Do Until rs.EOF = True

                        ' A Date equal to Nothing marks the bound as still unset. For example,
                        ' start dates 09:00, 07:30 and 11:00 leave dtStart at 07:30. With no rows,
                        ' both bounds stay Nothing.
                        If dtStart > rs("Startdate").dtValue Or dtStart = Nothing Then
                            dtStart = rs("Startdate").dtValue
                        End If

                        If dtEnd < rs("EndDate").dtValue Or dtEnd = Nothing Then
                            dtEnd = rs("EndDate").dtValue
                        End If

                        rs.MoveNext()
                    Loop


                    ' lPlanID is reset for each work-process position, so each creates its own
                    ' resource plan.
                    If lPlanID = 0 Then
                        ' A plan is created even when no scheduling row exists; it then gets the
                        ' default Date values as its range.
                        lPlanID = mlCreatePlanning(oClientinfo, oOrderPos.oMember.lProp("PPSOrderPosID", 0), _
                                                   oOrderPos.oMember.sProp("DescriptionText", ""), _
                                                   dtStart, dtEnd)
                    End If

                    ' The journal position links this order position to the journal from the
                    ' session cache; it is 0 when tdPPSJournalOrderPosStates has no matching row.
                    lPPSJournalPosID = glGetDBValue(oClientinfo, "PPSJournalPosID", "tdPPSJournalOrderPosStates", _
                                                    "PPSJournalID=" & lPPSJournalID & _
                                                    " and PPSOrderPosID=" & oOrderPos.oMember.lProp("PPSOrderPosID", 0), 0, wfEnumDataSources.wfServerData)

                    ' The same rows are walked a second time, now to build the positions, after
                    ' the first pass has fixed the range.
                    rs.MoveFirst()

                    Do Until rs.EOF = True

                        oWorkPlanPos = New PPSOrderWorkPlanPosition

                        ' The scheduling row's columns go into the new member first, and the link
                        ' IDs below overwrite them. Duration, ResourceID, TimeTypeID and the dates
                        ' read further down come from the scheduling row.
                        If gbInit(oWorkPlanPos.oMember, rs) = False Then
                            oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Fehler beim Einlesen der Einträge der Zeiteinplanung"))
                            Return False
                        End If

                        oWorkPlanPos.oMember.Prop("PPSOrderWorkplanID") = oWorkPlan.oMember.lProp("PPSOrderWorkplanID", 0)
                        oWorkPlanPos.oMember.Prop("PlanningID") = lPlanID
                        oWorkPlanPos.oMember.Prop("PPSOrderPosID") = oOrderPos.oMember.lProp("PPSOrderPosID", 0)
                        oWorkPlanPos.oMember.Prop("PPSJournalPosID") = lPPSJournalPosID

                        ' The TimeDesc text of the row's time type is the time-type argument for
                        ' the allocation; it is empty when no type matches.
                        sTimeTypeNr = gsGetDBValueCache(oClientinfo, "TimeDesc", "tdComponentTimeTypes", "ComponentTimeTypeID=" & oWorkPlanPos.oMember.lProp("TimeTypeID", 0), "", wfEnumDataSources.wfServerData)

                        ' A row with a Duration of 0 produces neither an allocation nor a workplan
                        ' position.
                        If oWorkPlanPos.oMember.lProp("Duration", 0) <> 0 Then
                            ' Without a ResourceID the position is still inserted, but it gets no
                            ' PlanningPosID.
                            If oWorkPlanPos.oMember.lProp("ResourceID", 0) <> 0 Then
                                ' A nonzero return is the new allocation's ID and becomes the
                                ' position's PlanningPosID; 0 aborts the whole walk.
                                lRet = ToolFunctions.glAddPlanningAllocationSeconds(oClientinfo, oWorkPlanPos.oMember.lProp("PlanningID", 0), oWorkPlanPos.oMember.lProp("ResourceID", 0), _
                                                                        oWorkPlanPos.oMember.dtProp("Startdate", Date.MinValue), oWorkPlanPos.oMember.dtProp("Enddate", Date.MinValue), _
                                                                        sTimeTypeNr, gsCStr(oWorkPlanPos.oMember.lProp("Duration", 0)), "100", _
                                                                        False, 0, 0, False)

                                If lRet = 0 Then
                                    oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der Terminierungseintrag konnte nicht erzeugt werden."))
                                    Return False
                                End If

                                oPlanning = New Planning
                                ' Passes the plan and the new allocation ID to
                                ' bTransferDirectToAlloc.
                                oPlanning.bTransferDirectToAlloc(oClientinfo, oWorkPlanPos.oMember.lProp("PlanningID", 0), lRet, 0)

                                oWorkPlanPos.oMember.Prop("PlanningPosID") = lRet
                            End If


                            ' The insert happens after the allocation so that PlanningPosID is
                            ' part of the stored row.
                            If oWorkPlanPos.bInsert(oClientinfo) = False Then
                                Return False
                            End If

                            If oWorkPlan.oPositions.bAdd(oWorkPlanPos, -1) = False Then
                                Return False
                            End If

                        End If
                        rs.MoveNext()
                    Loop

                End If

                ' The recursion also covers work processes nested at any depth below
                ' non-work-process positions.
                If mbCreateWorkplanPositions(oClientinfo, oWorkPlan, oOrderPos.oPositions, lPPSJournalID) = False Then
                    Return False
                End If

            Next


            Return True
        Catch ex As Exception
            oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Unerwarteter Fehler bei Erzeugen der Arbeitsplanposition:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when the plan exists but bInit fails. A missing plan returns True, and
    ''' the outcome of bDelete does not change the result.
    ''' </summary>
    Public Shared Function glDeletePlan(ByVal oclientinfo As ClientInfo, ByVal lPlanID As Integer) As Boolean
        Dim oPlanning As Planning

        ' The workplan positions of one order position share its plan, so a plan that one of them
        ' removed already counts as deleted.
        If Not gbDBExists(oclientinfo, "PlanningID", "tdResourcePlannings", "PlanningID=" & lPlanID, wfEnumDataSources.wfServerData) Then Return True
        oPlanning = New Planning
        If oPlanning.bInit(oclientinfo, lPlanID, "", 0) = False Then
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen des Ressourcenplanes."))

            Return False
        End If

        If oPlanning.bDelete() = False Then
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates a plan in the task-scheduling category that references the order position and the
    ''' current user, and returns the plan ID that glCreatePlanning gives back.
    ''' </summary>
    Private Shared Function mlCreatePlanning(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderPosID As Integer, ByVal sPlannungDesc As String, ByVal dtStart As Date, ByVal dtEnd As Date) As Integer
        Dim lPlanID As Integer

        lPlanID = ToolFunctions.glCreatePlanning(oclientinfo, sPlannungDesc, wfEnumResourcePlanningCategories.ResourcePlanningCategoryTaskScheduling, lPPSOrderPosID, dtStart, dtEnd, oclientinfo.oClientProperties.sCurrentUser)
        Return lPlanID
    End Function
End Class

''' <summary>
''' One row of tdPPSOrderWorkplanPositions. Its PlanningID and PlanningPosID link it to a resource
''' plan and an allocation.
''' </summary>
Public Class PPSOrderWorkPlanPosition
    ''' <summary>
    ''' Column values of the position row keyed by column name; created on first access.
    ''' </summary>
    Private moMember As DynamicObject

    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moMember Is Nothing Then
                moMember = New DynamicObject
            End If

            Return moMember
        End Get
    End Property

    ''' <summary>
    ''' The argument is matched against PPSOrderWorkplanPosID, so it must be a position ID.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderWorkplanID As Integer) As Boolean
        Dim rs As dorrador.Sys.Data.Recordset

        rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanPosID=" & lPPSOrderWorkplanID, "", "", wfEnumDataSources.wfServerData)
        Return bLoad(oclientinfo, rs)

    End Function

    ''' <summary>
    ''' Copies the current record into oMember without moving the cursor.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset) As Boolean

        Try
            If gbInit(Me.oMember, rs) = False Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen des Arbeitsplanes"))
                Return False
            End If
            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Arbeitsplanes:") _
                   & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs PPSOrderWorkplanID on oMember. It draws a new position ID and inserts every member
    ''' that the column builder accepts. No creation date or user is set here.
    ''' </summary>
    Public Function bInsert(ByVal oclientinfo As ClientInfo) As Boolean

        Try
            Dim lPPSOrderWorkplanID As Integer
            Dim lNewID As Integer

            Dim rs As dorrador.Sys.Data.Recordset

            Dim sSql, sSqlColumns, sSqlContent As String

            sSqlColumns = ""
            sSqlContent = ""
            lPPSOrderWorkplanID = Me.oMember.lProp("PPSOrderWorkplanID", 0)
            If lPPSOrderWorkplanID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Arbeitsplanposition kann nicht eingefügt werden, da kein Arbeitsplan zugeordnet ist."))
                Return False
            End If

            lNewID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSOrderWorkplanPositions")

            Me.oMember.Prop("PPSOrderWorkplanPosID") = lNewID


            ' The condition 1=2 returns no rows and only supplies the table's columns to the
            ' expression builder.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "1=2", "", "", wfEnumDataSources.wfServerData)

            gbBuildInsertExpression(oclientinfo, oMember, rs, "", sSqlColumns, sSqlContent)

            sSql = "INSERT INTO tdPPSOrderWorkplanPositions(" + sSqlColumns + ") VALUES(" + _
                   sSqlContent + ")"

            'datenbankzugriff
            If glDBExecute(oclientinfo, sSql) = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Arbeitsplanposition konnte nicht eingefügt werden."))
                Return False
            End If
            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen der Arbeitsplanposition:") _
                & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Needs both the workplan ID and the position ID. It rewrites the row from the columns of
    ''' oMember that the builder accepts, addressed by the position ID.
    ''' </summary>
    Public Function bUpdate(ByVal oclientinfo As ClientInfo) As Boolean

        Try
            Dim lPPSOrderWorkplanID, lPPSOrderWorkplanPosID As Integer
            Dim rs As dorrador.Sys.Data.Recordset

            Dim sSql As String

            sSql = ""
            lPPSOrderWorkplanID = Me.oMember.lProp("PPSOrderWorkplanID", 0)
            lPPSOrderWorkplanPosID = Me.oMember.lProp("PPSOrderWorkplanPosID", 0)

            If lPPSOrderWorkplanID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Arbeitsplanposition kann nicht aktualiesiert werden, da kein Arbeitsplan zugeordnet ist."))
                Return False
            End If

            If lPPSOrderWorkplanPosID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Arbeitsplanposition kann nicht aktualisiert werden, da die Position nicht existiert."))
                Return False
            End If

            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderWorkplanPositions", "1=2", "", "", wfEnumDataSources.wfServerData)

            ' If the builder leaves sSql empty, no statement is sent and the method still returns
            ' True.
            gbBuildUpdateExpression(oclientinfo, oMember, rs, "", sSql)

            'datenbankzugriff
            If sSql <> "" Then
                If glDBUpdate(oclientinfo, "tdPPSOrderWorkplanPositions", sSql, "PPSOrderWorkplanPosID=" & lPPSOrderWorkplanPosID) = 0 Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Arbeitsplanposition konnte nicht aktualisiert werden."))
                    Return False
                End If

            End If
            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Aktualisieren der Arbeitsplanposition:") _
                & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The plan goes first. If glDeletePlan returns False, the position row is kept; otherwise the
    ''' row is deleted by its position ID.
    ''' </summary>
    Public Function bDelete(ByVal oclientinfo As ClientInfo) As Boolean
        Try
            Dim lPlanID As Integer

            lPlanID = Me.oMember.lProp("PlanningID", 0)
            If lPlanID <> 0 Then
                If PPSOrderWorkPlanFunctions.glDeletePlan(oclientinfo, lPlanID) = False Then
                    Return False
                End If
            End If
            glDBDelete(oclientinfo, "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanPosID=" & _
                       Me.oMember.lProp("PPSOrderWorkplanPosID", 0))

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Arbeitsplanposition:") _
                   & ex.Message)
            Return False
        End Try

    End Function

End Class
