' Loads, edits, saves and deletes one task row in tsTasks, together with its assigned users in
' tsTaskUsers, while the data lives in a property bag. Callers start with gbLoad, gbNew or
' gbInitFromXML. Each clears the state and stores the ClientInfo that gbDel and the agreement code
' use later. glSave runs the before-save event, may spawn the next occurrence of a recurring task,
' and then writes the task and its users in one transaction. Agreement requests go out as extra
' type-4 rows in tsTasks whose TaskCommand is "Tasks;<id>". gsGetTaskCommand turns a row into a
' JavaScript call that the client can run.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.Resources
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.PathFunctions

Public Class Task

    ''' <summary>
    ''' Property bag that holds every column of the task row; it is created on first use of oMember.
    ''' </summary>
    Dim moDynamic As DynamicObject
    ''' <summary>
    ''' Users attached to this task; mbClear sets it to Nothing so the next access yields a new
    ''' empty collection.
    ''' </summary>
    Dim moTaskUsers As TaskUsers
    ''' <summary>
    ''' Connection context saved by the load, new, init and save paths; gbDel,
    ''' gbSendTaskUserAgreements and mbCheckTaskDone rely on it being set first.
    ''' </summary>
    Dim moClientInfo As ClientInfo

    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moDynamic Is Nothing Then moDynamic = New DynamicObject()

            Return moDynamic
        End Get
    End Property
    Public ReadOnly Property lTaskID() As Integer
        Get

            ' Returns 0 for a task that is new or not yet loaded, and glSave treats 0 as the
            ' signal to insert.
            Return oMember.lProp("TaskID", 0)
        End Get
    End Property
    Public ReadOnly Property TaskUsers() As TaskUsers
        Get
            If moTaskUsers Is Nothing Then
                moTaskUsers = New TaskUsers

            End If
            Return moTaskUsers
        End Get
    End Property
    ''' <summary>
    ''' Resets the task before it is reused: it drops the user list and clears every property, so
    ''' values from a previous load cannot leak into the next one.
    ''' </summary>
    Private Function mbClear() As Boolean
        mbClear = True
        moTaskUsers = Nothing
        oMember.gbClear()

    End Function
    ''' <summary>
    ''' Marks the task done in memory only; -1 is Visual Basic's numeric True, and TaskState 2 is
    ''' the done state that mbCheckTaskDone also recognises.
    ''' </summary>
    Private Function mbSetDone() As Boolean
        oMember.Prop("TaskDone") = -1
        oMember.Prop("PercentComplete") = 100
        oMember.Prop("TaskState") = 2
        Return True
    End Function
    ''' <summary>
    ''' In-memory reverse of mbSetDone: it zeroes all three completion columns so that a later
    ''' glSave writes them back.
    ''' </summary>
    Private Function mbSetNotDone() As Boolean
        oMember.Prop("TaskDone") = 0
        oMember.Prop("PercentComplete") = 0
        oMember.Prop("TaskState") = 0
        Return True
    End Function

    ''' <summary>
    ''' Saves one user row: it is inserted when no row with this TaskID and UserInitials exists, and
    ''' otherwise updated. The key is the pair of TaskID and initials, so two users with the same
    ''' initials on one task share a single row.
    ''' </summary>
    Public Function mbSaveTaskUser(ByVal oClientInfo As ClientInfo, ByVal oTask As Task, ByVal oTaskUser As TaskUser) As Boolean
        Dim bExists As Boolean
        Dim lTaskID As Integer
        Dim sUserInitials As String
        Dim oRecordset As Recordset
        Dim sColumns As String
        Dim sSQL As String
        Dim sValues As String
        Try
            lTaskID = oTask.oMember.lProp("TaskID", 0)
            sUserInitials = oTaskUser.oMember.sProp("UserInitials", "")
            ' The TaskID comes from oTask rather than from the user's own properties, so a user
            ' being saved under a new task still matches correctly.
            bExists = gbDBExists(oClientInfo, "UserInitials", "tsTaskUsers", "TaskID=" & lTaskID & " AND Userinitials=" & gsStr2Sql(sUserInitials), PublicEnums.wfEnumDataSources.wfConstant)
            If (bExists = False) Then
                ' The column and value lists start with the parent task's ID, so the inserted row
                ' is tied to oTask.
                sColumns = "TaskID"
                sValues = gsCStr(oTask.lTaskID)
                ' The filter 1=2 returns no rows; the recordset only gives the builder the table's
                ' columns.
                oRecordset = grsGetDBRecordset(oClientInfo, "*", "tsTaskUsers", "1=2", "", "", PublicEnums.wfEnumDataSources.wfConstant)
                gbBuildInsertExpression(oClientInfo, oTaskUser.oMember, oRecordset, "TaskID", sColumns, sValues)
                oRecordset.Close()
                sSQL = "INSERT INTO tsTaskUsers(" & sColumns & ") VALUES(" & sValues & ")"
                glDBExecute(oClientInfo, sSQL)
            Else
                sValues = ""
                oRecordset = grsGetDBRecordset(oClientInfo, "*", "tsTaskUsers", "TaskID=" & lTaskID & " AND Userinitials=" & gsStr2Sql(sUserInitials), "", "", PublicEnums.wfEnumDataSources.wfConstant)
                gbBuildUpdateExpression(oClientInfo, oTaskUser.oMember, oRecordset, "TaskID", sValues)
                oRecordset.Close()
                ' When the builder produces no assignments, no UPDATE is sent.
                If (sValues <> "") Then
                    glDBUpdate(oClientInfo, "tsTaskUsers", sValues, "TaskID=" & lTaskID & " AND Userinitials=" & gsStr2Sql(sUserInitials))
                End If
            End If
            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in mbSaveTaskUser: " & ex.Message)
            ' The error is logged and then rethrown, so glSave's handler rolls back the
            ' surrounding transaction.
            Throw ex
        End Try
        
    End Function
    ''' <summary>
    ''' Writes the done state straight to the database by TaskID and leaves the in-memory properties
    ''' unchanged; use the overload without arguments to change memory instead.
    ''' </summary>
    Public Function gbSetTaskDone(ByVal oClientInfo As ClientInfo) As Boolean
        glDBUpdate(oClientInfo, "tsTasks", "TaskDone=-1,PercentComplete=100,TaskState=2", "TaskID=" & lTaskID)
        Return True
    End Function
    Public Function gbSetTaskDone() As Boolean
        Return mbSetDone()
    End Function
    Public Function gbSetTaskNotDone() As Boolean
        Return mbSetNotDone()
    End Function
    ''' <summary>
    ''' Database-only counterpart of gbSetTaskNotDone(); it also leaves the loaded properties
    ''' untouched.
    ''' </summary>
    Public Function gbSetTaskNotDone(ByVal oClientInfo As ClientInfo) As Boolean
        glDBUpdate(oClientInfo, "tsTasks", "TaskDone=0,TaskState=0,PercentComplete=0", "TaskID=" & lTaskID)
        Return True
    End Function

    ''' <summary>
    ''' Builds the task from an XML fragment: each child element of the root becomes a property
    ''' named after the element, with the element's text as its value. The method returns False when
    ''' parsing fails; the reason is logged and the task stays cleared.
    ''' </summary>
    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXml As String, Optional ByVal lTaskID As Integer = 0) As Boolean

        Dim oDocument As XmlDocument
        Dim oItem As XmlNode
        Dim oMainNode As XmlNode
        Dim sInputName As String
        moClientInfo = oClientInfo
        mbClear()

        oDocument = New XmlDocument()
        If (Not oDocument.loadXML(sXml)) Then
            oClientInfo.LogSysEvent(vbCrLf & "Task:gbInitFromXml " & oDocument.parseError.reason & vbCrLf)
            Exit Function
        End If

        oMainNode = oDocument.documentElement

        For Each oItem In oMainNode.childNodes()
            sInputName = oItem.nodeName()
            Me.oMember.Prop(sInputName) = oItem.text
        Next

        ' The TaskID is set after the loop, so it always wins over any TaskID element in the XML;
        ' the default 0 makes a later glSave insert a new row.
        oMember.Prop("TaskID") = lTaskID
        gbInitFromXML = True


    End Function

    ''' <summary>
    ''' Loads the task row and all its user rows. It returns False when the before or after event
    ''' vetoes the load, when no row has this ID, or when a row cannot be copied into a member. The
    ''' state is cleared first, so even a failed load leaves no older data behind.
    ''' </summary>
    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lTaskID As Integer) As Boolean
        Dim oTaskUser As TaskUser
        Dim oRecordset As Recordset
        Dim sErrorDescription As String = ""
        Dim sSQL As String = ""

        Try
            moClientInfo = oClientInfo
            mbClear()
            If (Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Task", "Load", lTaskID, Me, sErrorDescription)) Then
                oClientInfo.oErrors.bAdd(0, sErrorDescription, "", PublicEnums.wfEnumErrorTypes.ErrorInBefore, 0)
                Exit Function
            End If
            oRecordset = grsGetDBRecordset(oClientInfo, "*", "tsTasks", "TaskID=" & lTaskID, "", "", PublicEnums.wfEnumDataSources.wfConstant)
            ' An unknown ID is not an error here; the method just returns False with the task
            ' cleared.
            If (oRecordset.EOF) Then
                oRecordset.Close()
                Exit Function
            End If
            If (Not gbInit(Me.oMember, oRecordset)) Then
                oRecordset.Close()
                Exit Function
            End If
            oRecordset.Close()

            oRecordset = grsGetDBRecordset(oClientInfo, "*", "tsTaskUsers", "TaskID=" & lTaskID, "", "", PublicEnums.wfEnumDataSources.wfConstant)
            ' One TaskUser is created per tsTaskUsers row, in the order the recordset returns
            ' them.
            While Not oRecordset.EOF

                oTaskUser = New TaskUser

                If (Not gbInit(oTaskUser.oMember, oRecordset)) Then
                    oRecordset.Close()
                    Exit Function
                End If
                Me.TaskUsers.bAdd(oTaskUser, -1)
                oRecordset.MoveNext()
            End While
            oRecordset.Close()

            If (Not SysEvents.gbRaiseAfterEventObject(oClientInfo, "Task", "Load", lTaskID, Me, sErrorDescription)) Then
                oClientInfo.oErrors.bAdd(0, sErrorDescription, "", PublicEnums.wfEnumErrorTypes.ErrorInBefore, 0)
                Exit Function
            End If

            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Task.gbLoad: " & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Prepares an unsaved task: the creation date, the creating user and the creator name are
    ''' stamped, and TaskID 0 makes glSave insert it.
    ''' </summary>
    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        moClientInfo = oClientInfo
        mbClear()
        oMember.Prop("CreationDate") = Date.Today
        oMember.Prop("CreationUser") = oClientInfo.oClientProperties.sCurrentUser
        oMember.Prop("CreatorName") = oClientInfo.oClientProperties.sCurrentUser
        oMember.Prop("TaskID") = 0
        Return True
    End Function
    ''' <summary>
    ''' Deletes the task through ToolFunctions and then removes its users, the agreement-request
    ''' rows whose TaskCommand is "Tasks;&lt;id&gt;", and its log entries. It uses the stored
    ''' moClientInfo, so a load, new, init or save must come first.
    ''' </summary>
    Public Function gbDel() As Boolean
        ToolFunctions.gbDelTask(moClientInfo, gsCStr(lTaskID), True)
        glDBDelete(moClientInfo, "tsTaskUsers", "TaskID=" & lTaskID)
        glDBDelete(moClientInfo, "tsTasks", "TaskCommand=" & gsStr2Sql("Tasks;" & Me.lTaskID))
        glDBDelete(moClientInfo, "tsTaskLog", "TaskID=" & Me.lTaskID)
        Return True

    End Function
   
    ''' <summary>
    ''' Sends one type-4 request row to each assigned user with non-empty initials, then marks the
    ''' users as asked (CommitState 1) and the task as pending (TaskState 1). It returns False for
    ''' an unsaved task, because requests must point to an existing TaskID.
    ''' </summary>
    Public Function gbSendTaskUserAgreements() As Boolean
        Dim oTaskUser As TaskUser
        Dim sCommand As String
        Dim sTaskDesc As String
        Dim sTaskDate As String
        Dim sCreatorName As String
        Dim sDueDate As String
        Dim sUserInitials As String

        If Me.lTaskID = 0 Then Return False
        sTaskDesc = oMember.sProp("TaskDesc", "")
        sTaskDate = oMember.sProp("TaskDate", "")
        sCreatorName = oMember.sProp("CreatorName", "")
        sDueDate = oMember.sProp("TaskDueDate", "")

        For Each oTaskUser In Me.TaskUsers
            sUserInitials = oTaskUser.oMember.sProp("UserInitials", "")
            If Not sUserInitials = "" Then
                ' The request text is built from translated labels, the task description, the
                ' start and due dates and the creator's display name. Its TaskDate is the booking
                ' date combined with the current time of day.
                sCommand = "INSERT INTO tsTasks (TaskID,TaskType,TaskCycle,TaskDesc,TaskCommand,UserName,CreatorName,TaskDate,CreationDate) " & _
                            "VALUES (" & glGetNextRecordID(moClientInfo, "tsTasks") & ",4,0," & _
                            gsStr2Sql(gsTranslate(moClientInfo, "Aufgabenanfrage") & ":" & sTaskDesc & "," & gsTranslate(moClientInfo, "Start") & sTaskDate & "," & gsTranslate(moClientInfo, "Ende") & sDueDate & "" & gsTranslate(moClientInfo, "Auftraggeber") & ":" & gsGetUsersDesc(moClientInfo, sCreatorName)) & _
                            "," & gsStr2Sql("Tasks;" & Me.lTaskID) & _
                            "," & gsStr2Sql(sUserInitials) & _
                            "," & gsStr2Sql(moClientInfo.oClientProperties.sCurrentUser) & _
                            "," & gsDateTime2Sql(goMakeDate(moClientInfo.oClientProperties.dtBookingDate, gdtTime(Date.Now))) & _
                            "," & gsDateTime2Sql(Date.Now) & ")"
                glDBExecute(moClientInfo, sCommand)
                ' These two updates cover the whole task rather than one user, so running them for
                ' every user has the same effect as running them once.
                sCommand = " UPDATE tsTaskUsers Set CommitState=1 WHERE TaskID=" & Me.lTaskID
                glDBExecute(moClientInfo, sCommand)
                sCommand = " UPDATE tsTasks Set TaskState=1 WHERE TaskID=" & Me.lTaskID
                glDBExecute(moClientInfo, sCommand)


            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Saves the task and, unless bSaveOnlyBaseData is set, its users; on success it returns the
    ''' TaskID. It returns 0 when the before event vetoes, when the transaction cannot start, when a
    ''' user save fails or the after event vetoes (both roll back), or when the commit fails.
    ''' </summary>
    Public Function glSave(ByVal oClientInfo As ClientInfo, Optional ByVal bSaveOnlyBaseData As Boolean = False, Optional ByVal bCheckDone As Boolean = False) As Integer
        Dim oTaskUser As TaskUser
        Dim oRs As Recordset
        Dim sTaskCommand As String
        Dim sColumns As String = ""
        Dim sValues As String = ""
        Dim sSQL As String = ""
        Dim sErrorDescription As String = ""

        Try
            ' An existing context is kept; the parameter only fills it when nothing was stored
            ' yet.
            If (moClientInfo Is Nothing) Then moClientInfo = oClientInfo

            ' Event vor dem Speichern
            If (Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Task", "Save", "", Me, sErrorDescription)) Then
                oClientInfo.oErrors.bAdd(0, sErrorDescription, "", PublicEnums.wfEnumErrorTypes.ErrorInBefore, 0)
                Exit Function
            End If

            ' Runs before the transaction starts and before the row is written, so mbMakeTaskCycle
            ' still reads the previous TaskDone from the database.
            If bCheckDone Then
                mbCheckTaskDone()
            End If
            If (Not oClientInfo.oDataConn.gbBeginTrans(oClientInfo)) Then Exit Function

            sTaskCommand = oMember.sProp("TaskCommand", "")
            ' TaskType is derived from the number of semicolons in TaskCommand. For example,
            ' "Tasks;12" has one semicolon and gives type 2, a command without a semicolon gives
            ' type 1, and an empty command gives type 0. Two or more semicolons leave the existing
            ' type as it is.
            If (sTaskCommand <> "") Then
                Select Case mlCount(sTaskCommand, ";")
                    Case 2 ' Ist gesetzt, kann bleiben
                    Case 1 ' Ist nicht ganz korrekt, korrigieren in Methode
                        oMember.Prop("TaskType") = 2
                    Case 0
                        oMember.Prop("TaskType") = 1
                End Select
            Else
                oMember.Prop("TaskType") = 0
            End If

            If (lTaskID = 0) Then
                ' The new ID is stored in the member before the insert is built, so it becomes
                ' part of the inserted columns, and the return value and lTaskID both see it
                ' afterwards.
                oMember.Prop("TaskID") = glGetNextRecordID(oClientInfo, "tsTasks")
                oRs = grsGetDBRecordset(oClientInfo, "*", "tsTasks", "1=2", "", "", PublicEnums.wfEnumDataSources.wfConstant)
                gbBuildInsertExpression(oClientInfo, oMember, oRs, "", sColumns, sValues)
                oRs.Close()
                sSQL = "INSERT INTO tsTasks(" & sColumns & ") VALUES(" & sValues & ")"
                glDBExecute(oClientInfo, sSQL)
                ' CreationDate is overwritten with the full current date and time after the
                ' insert, replacing the date-only value set by gbNew.
                glDBUpdate(oClientInfo, "tsTasks", "CreationDate=" & gsDateTime2Sql(Date.Now), "TaskID=" & oMember.lProp("TaskID", 0))
            Else
                oRs = grsGetDBRecordset(oClientInfo, "*", "tsTasks", "TaskID=" & lTaskID, "", "", PublicEnums.wfEnumDataSources.wfConstant)
                gbBuildUpdateExpression(oClientInfo, oMember, oRs, "TaskID", sValues)
                oRs.Close()
                If (sValues <> "") Then
                    glDBUpdate(oClientInfo, "tsTasks", sValues, "TaskID=" & lTaskID)
                End If
            End If


            If (Not bSaveOnlyBaseData) Then
                ' Each user is saved inside the same transaction as the task, so a failure here
                ' rolls back the task row as well.
                For Each oTaskUser In Me.TaskUsers
                    If (Not mbSaveTaskUser(oClientInfo, Me, oTaskUser)) Then
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        Exit Function
                    End If
                Next

            End If

            sErrorDescription = ""
            If (Not SysEvents.gbRaiseAfterEventObject(oClientInfo, "Task", "Save", "", Me, sErrorDescription)) Then
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                oClientInfo.oErrors.bAdd(0, sErrorDescription, "", PublicEnums.wfEnumErrorTypes.ErrorInBefore, 0)
                Exit Function
            End If

            If (oClientInfo.oDataConn.gbCommitTrans(oClientInfo)) Then

                ' The ID is only returned once the commit succeeds; a failed commit leaves the
                ' result at 0.
                glSave = oMember.lProp("TaskID", 0)

            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Task.glSave: " & ex.Message)
            ' Any exception rolls the transaction back before it is rethrown to the caller.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        End Try

    End Function


    Public Function bMakeTaskUserAgreement(ByVal oClientInfo As ClientInfo, ByVal oTaskUser As TaskUser) As Boolean
        Return bMakeTaskUserAgreement(oClientInfo, oTaskUser.oMember.sProp("UserInitials", ""))
    End Function


    ''' <summary>
    ''' Records that a user agrees and may close the task. Empty initials mean the current user.
    ''' </summary>
    Public Function bMakeTaskUserAgreement(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String) As Boolean
        Dim oRs As Recordset
        Dim sSQL As String
        If (sUserInitials = "") Then sUserInitials = oClientInfo.oClientProperties.sCurrentUser

        Try
            ' CommitDate is the booking date with the current hour and minute added; a booking
            ' date of midnight becomes, for example, 14:05 on that day when the call runs at
            ' 14:05.
            sSQL = " UPDATE tsTaskUsers Set CommitState=2, CommitDate=" & gsDateTime2Sql(oClientInfo.oClientProperties.dtBookingDate.AddHours(Date.Now.Hour).AddMinutes(Date.Now.Minute)) & " WHERE TaskID=" & Me.lTaskID & " AND UserInitials=" & gsStr2Sql(sUserInitials)
            glDBExecute(oClientInfo, sSQL)
            ' The task is closed only when no priority-1 user is still below CommitState 2 and at
            ' least one priority-0 user has agreed. Closing sets TaskState 2 and removes the
            ' outstanding request rows.
            sSQL = "SELECT * from tsTaskUsers WHERE TaskID=" & Me.lTaskID & " AND Priority=1 AND CommitState<2"
            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If (oRs.EOF) Then
                oRs.Close()
                sSQL = "SELECT Count(*) as AlternativCount FROM tsTaskUsers WHERE TaskID=" & Me.lTaskID & " AND Priority=0 AND CommitState=2"
                oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
                If Not oRs.EOF Then
                    If Not oRs.Item("AlternativCount").lValue < 1 Then
                        sSQL = " UPDATE tsTasks  Set TaskState=2 WHERE TaskID=" & Me.lTaskID
                        glDBExecute(oClientInfo, sSQL)

                        glDBDelete(oClientInfo, "tsTasks", "TaskCommand=" & gsStr2Sql("Tasks;" & Me.lTaskID))

                    End If
                End If
                oRs.Close()
            Else
                oRs.Close()
            End If

            ' When an exception is caught it is only logged, and the function falls through and
            ' returns False.
            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Task.bMakeTaskUserAgreement: " & ex.Message)
        End Try


    End Function

    Public Function bMakeTaskUserDeny(ByVal oClientInfo As ClientInfo, ByVal oTaskUser As TaskUser) As Boolean
        Return bMakeTaskUserDeny(oClientInfo, oTaskUser.oMember.sProp("UserInitials", ""))
    End Function

    ''' <summary>
    ''' Records a refusal with CommitState -1 and the same booking-date timestamp as an agreement.
    ''' </summary>
    Public Function bMakeTaskUserDeny(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String) As Boolean
        Dim oRs As Recordset
        Dim sSQL As String

        If (sUserInitials = "") Then sUserInitials = oClientInfo.oClientProperties.sCurrentUser

        Try
            sSQL = " UPDATE tsTaskUsers Set CommitState=-1, CommitDate=" & gsDateTime2Sql(oClientInfo.oClientProperties.dtBookingDate.AddHours(Date.Now.Hour).AddMinutes(Date.Now.Minute)) & " WHERE TaskID=" & Me.lTaskID & " AND UserInitials=" & gsStr2Sql(sUserInitials)
            glDBExecute(oClientInfo, sSQL)
            ' Only a refusal from a priority-1 user marks the whole task as refused (TaskState
            ' -1); refusals from other users change only their own row.
            sSQL = "SELECT * from tsTaskUsers WHERE TaskID=" & Me.lTaskID & " AND Priority=1 AND CommitState=-1"
            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRs.EOF Then

                sSQL = " UPDATE tsTasks  Set TaskState=-1 WHERE TaskID=" & Me.lTaskID
                glDBExecute(oClientInfo, sSQL)
            End If
            oRs.Close()
            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Task.bMakeTaskUserDeny: " & ex.Message)
        End Try
      
    End Function

    ''' <summary>
    ''' Maps TaskType to client-side JavaScript: 0 shows an alert with the description and text, 1
    ''' opens the command as a favourite, 2 opens the entity method "Edit", 3 calls mMakeAgreement,
    ''' and 4 calls mMakeTaskUserAgreement. Any other type returns an empty string. Every inserted
    ''' value goes through msJsString.
    ''' </summary>
    Public Function gsGetTaskCommand() As String
        Dim sTaskText As String
        Dim sCommand As String = ""
        Dim sParts() As String
        Select Case oMember.lProp("TaskType", 0)
            Case 0

                sTaskText = oMember.sProp("TaskText", "") & ""
                sCommand = "alert(""" & msJsString(oMember.sProp("TaskDesc", "")) & "\n\n" & msJsString(sTaskText) & """);"
            Case 1
                sCommand = "mOpenFavorite(""" & msJsString(oMember.sProp("TaskCommand", "")) & """);"
            Case 2
                sParts = Split(oMember.sProp("TaskCommand", ""), ";")
                ' Type 2 needs at least one semicolon in TaskCommand, which matches how glSave
                ' assigns type 2; the part before it names the entity and the part after it is
                ' passed as the third argument.
                sCommand = "gOpenEntityMethod(""" & msJsString(sParts(0)) & """,""Edit"",""" & msJsString(sParts(1)) & """);"
            Case 3
                sParts = Split(oMember.sProp("TaskCommand", ""), ";")
                sCommand = "mMakeAgreement(""" & msJsString(sParts(1)) & """,""" & msJsString(sParts(2)) & """,""" & oMember.lProp("TaskID", 0) & """);"
            Case 4
                sParts = Split(oMember.sProp("TaskCommand", ""), ";")
                ' For a request row the command is "Tasks;<id>", so sParts(1) is the ID of the
                ' task being agreed to.
                sCommand = "mMakeTaskUserAgreement(""" & msJsString(sParts(1)) & """," & oMember.lProp("TaskID", 0) & ");"
        End Select

        Return sCommand

    End Function


    Private Function msJsString(ByVal sValue As String) As String
        Dim oBuilder As New System.Text.StringBuilder()
        If (sValue Is Nothing) Then Return ""
        For Each cCharacter As Char In sValue
            If AscW(cCharacter) < 32 OrElse "\""'<>&".IndexOf(cCharacter) >= 0 OrElse cCharacter = ChrW(&H2028) OrElse cCharacter = ChrW(&H2029) Then
                oBuilder.Append("\u").Append(AscW(cCharacter).ToString("x4"))
            Else
                oBuilder.Append(cCharacter)
            End If
        Next
        Return oBuilder.ToString()
    End Function

    ''' <summary>
    ''' Makes the three completion columns agree: TaskState 2 or PercentComplete 100 both mean done,
    ''' and anything else clears TaskDone. When the task is done, it also tries to create the next
    ''' occurrence of a recurring task.
    ''' </summary>
    Private Function mbCheckTaskDone() As Boolean
        If oMember.lProp("TaskState", 0) = 2 Then
            oMember.Prop("PercentComplete") = 100
            oMember.Prop("TaskDone") = -1
            mbMakeTaskCycle(moClientInfo, Me.lTaskID)
        ElseIf oMember.lProp("PercentComplete", 0) = 100 Then
            oMember.Prop("TaskState") = 2
            oMember.Prop("TaskDone") = -1
            mbMakeTaskCycle(moClientInfo, Me.lTaskID)

        Else
            oMember.Prop("TaskDone") = 0
        End If

        Return True

    End Function

    ''' <summary>
    ''' Inserts the next occurrence of a recurring task. This happens only when the stored row is
    ''' not yet done, so the copy is made once, when the task first becomes done. Cycle codes 1 to 6
    ''' move the task, due and reminder dates by 1 day, 7 days, 14 days, 1 month, 3 months or 1
    ''' year; another non-zero code copies the row with the dates unchanged.
    ''' </summary>
    Private Function mbMakeTaskCycle(ByVal oClientInfo As ClientInfo, ByVal lTask As Integer) As Boolean
        Try
            Dim bTaskDone As Boolean
            Dim dtNewTaskDate As Date
            Dim dtNewDueDate As Date
            Dim dtNewReminded As Date
            Dim lTaskCycle As Integer
            Dim sSql As String

            ' An unsaved task has no stored row to copy, so the method stops and returns False.
            If (lTask = 0) Then Return False
            bTaskDone = gbCBool(glGetDBValue(oClientInfo, "TaskDone", "tsTasks", "TaskID=" & lTask, 0, PublicEnums.wfEnumDataSources.wfConstant))

            If (Not bTaskDone) Then

                ' The copy runs in its own transaction, which is committed even when TaskCycle is
                ' 0 and nothing was inserted.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
                lTaskCycle = glGetDBValue(oClientInfo, "TaskCycle", "tsTasks", "TaskID=" & lTask, 0, PublicEnums.wfEnumDataSources.wfConstant)

                If (lTaskCycle <> 0) Then

                    dtNewTaskDate = gdtCDate(gvntGetDBValue(oClientInfo, "TaskDate", "tsTasks", "TaskID=" & lTask, Date.Today, PublicEnums.wfEnumDataSources.wfConstant))
                    Select Case lTaskCycle
                        Case 1
                            dtNewTaskDate = DateAdd("d", 1, dtNewTaskDate)
                        Case 2
                            dtNewTaskDate = DateAdd("d", 7, dtNewTaskDate)
                        Case 3
                            dtNewTaskDate = DateAdd("d", 14, dtNewTaskDate)
                        Case 4
                            ' DateAdd with "m" clamps to the end of the month, so 31 January plus
                            ' one month gives the last day of February.
                            dtNewTaskDate = DateAdd("m", 1, dtNewTaskDate)
                        Case 5
                            dtNewTaskDate = DateAdd("m", 3, dtNewTaskDate)
                        Case 6
                            dtNewTaskDate = DateAdd("yyyy", 1, dtNewTaskDate)
                    End Select

                    dtNewDueDate = gdtCDate(gvntGetDBValue(oClientInfo, "TaskDueDate", "tsTasks", "TaskID=" & lTask, Date.Today, PublicEnums.wfEnumDataSources.wfConstant))
                    Select Case lTaskCycle
                        Case 1
                            dtNewDueDate = DateAdd("d", 1, dtNewDueDate)
                        Case 2
                            dtNewDueDate = DateAdd("d", 7, dtNewDueDate)
                        Case 3
                            dtNewDueDate = DateAdd("d", 14, dtNewDueDate)
                        Case 4
                            dtNewDueDate = DateAdd("m", 1, dtNewDueDate)
                        Case 5
                            dtNewDueDate = DateAdd("m", 3, dtNewDueDate)
                        Case 6
                            dtNewDueDate = DateAdd("yyyy", 1, dtNewDueDate)
                    End Select

                    dtNewReminded = gdtCDate(gvntGetDBValue(oClientInfo, "ReminderDate", "tsTasks", "TaskID=" & lTask, Nothing, PublicEnums.wfEnumDataSources.wfConstant))
                    Select Case lTaskCycle
                        Case 1
                            dtNewReminded = DateAdd("d", 1, dtNewReminded)
                        Case 2
                            dtNewReminded = DateAdd("d", 7, dtNewReminded)
                        Case 3
                            dtNewReminded = DateAdd("d", 14, dtNewReminded)
                        Case 4
                            dtNewReminded = DateAdd("m", 1, dtNewReminded)
                        Case 5
                            dtNewReminded = DateAdd("m", 3, dtNewReminded)
                        Case 6
                            dtNewReminded = DateAdd("yyyy", 1, dtNewReminded)
                    End Select

                    ' The new row is copied from the current one with INSERT ... SELECT. TaskDone,
                    ' PercentComplete and TaskState are not listed, so the copy does not carry
                    ' over the done state.
                    sSql = "INSERT INTO tsTasks(TaskID,TaskDesc,UserName,CreatorName,TaskDate,TaskDueDate,TaskCycle,TaskText,TaskType,TaskCommand,ReminderDate,Importance,Remind,CreationDate) SELECT " & _
                                    glGetNextRecordID(oClientInfo, "tsTasks") & " AS TaskID, TaskDesc,UserName,CreatorName," & gsDateTime2Sql(dtNewTaskDate) & " AS TaskDate," & gsDateTime2Sql(dtNewDueDate) & " AS TaskDueDate,TaskCycle,TaskText, TaskType,TaskCommand," & gsDateTime2Sql(dtNewReminded) & " AS ReminderDate,Importance,Remind," & gsDateTime2Sql(Date.Now) & " AS CreationDate FROM tsTasks WHERE TaskID=" & lTask
                    glDBExecute(oClientInfo, sSql)


                End If
                oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

            End If
            Return True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in Task.mbMakeTaskCycle: " & ex.Message)
            ' An exception is logged and rolled back but not rethrown, so glSave continues and
            ' this method returns False.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
        End Try
    End Function
    ''' <summary>
    ''' Counts how often the delimiter's first character occurs; an empty delimiter falls back to
    ''' ';'. For example, "A;B;C" gives 2.
    ''' </summary>
    Private Function mlCount(ByVal sString As String, Optional ByVal sDelimiter As String = ";") As Integer
        Dim cDelimiter As Char = ";".Chars(0)
        Dim lCount As Integer = 0
        Dim lPos As Integer
        Dim cCharacter As Char
        If (Not sDelimiter = "") Then cDelimiter = sDelimiter.Chars(0)
        For lPos = 0 To sString.Length() - 1
            cCharacter = sString.Chars(lPos)
            If (cCharacter = cDelimiter) Then
                lCount += 1
            End If
        Next

        Return lCount


    End Function

End Class
