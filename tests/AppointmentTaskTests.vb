Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Base.General
Imports Xunit

' Part 008: appointments with their resources, agreements and series, and tasks with their users.
<Collection("Core")>
Public Class AppointmentTaskTests
    ''' <summary>
    ''' Shared fixture that supplies the logged-in client for every query.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    Private Function mvValue(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return BaseGeneralEventTests.gvValue(moCore.oClientInfo, sSQL, avValues)
    End Function

    ''' <summary>
    ''' The dates are given as text, as entered. AppointmentSavedAgainKeepsItsCalendarEntries shows
    ''' they must also be read correctly under a German culture.
    ''' </summary>
    Private Function moNewAppointment(ByVal sDesc As String, ByVal sFrom As String, ByVal sTo As String) As Appointment
        Dim oApp As New Appointment
        oApp.gbNew(moCore.oClientInfo)
        oApp.oMember.Prop("TaskDesc") = sDesc
        oApp.oMember.Prop("TaskDate") = sFrom
        oApp.oMember.Prop("TaskDueDate") = sTo
        oApp.oMember.Prop("TaskType") = 1
        Return oApp
    End Function

    <Fact>
    Public Sub AppointmentSavedWithResourceAgreementLoadedAndDeleted()
        Dim oCI As ClientInfo = moCore.oClientInfo
        Dim oApp As Appointment = moNewAppointment("Besprechung 008", "2026-03-02 10:00:00", "2026-03-02 11:30:00")
        ' The returned resource ID is nonzero. The resource is stored together with the
        ' appointment when it is saved.
        Assert.NotEqual(0, oApp.glAddAppointmentResource(oCI, "KB"))
        Dim lID As Integer = oApp.glSave(oCI, False, True)
        Assert.NotEqual(0, lID)
        Dim lPlanID As Integer = CInt(mvValue("SELECT ResourcePlanningID FROM tsTasks WHERE TaskID=@p0 AND TaskDesc='Besprechung 008'", lID))
        Dim lAllocID As Integer = CInt(mvValue("SELECT PlanningAllocationID FROM tdResourcePlanningAllocation WHERE PlanningID=@p0", lPlanID))
        ' The agreement task for the resource is a TaskType 3 row whose TaskCommand is
        ' "plannings;<plan>;<allocation>". For example, plan 7 with allocation 12 gives
        ' "plannings;7;12".
        Assert.Equal("KB", mvValue("SELECT UserName FROM tsTasks WHERE TaskType=3 AND TaskCommand=@p0", "plannings;" & lPlanID & ";" & lAllocID))

        Dim oLoaded As New Appointment
        Assert.True(oLoaded.gbLoad(oCI, lID))
        Assert.Equal(1, oLoaded.AppointmentResources.lCount)
        Assert.Equal("KB", oLoaded.AppointmentResources(0).sUserInitials)
        ' Loading brings back the end time exactly, 11:30 on the same day.
        Assert.Equal(New Date(2026, 3, 2, 11, 30, 0), oLoaded.oMember.dtProp("TaskDueDate"))

        Assert.True(oLoaded.gbDel())
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tsTasks WHERE TaskID=@p0", lID)))
        ' Deleting the appointment also removes its resource planning.
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tdResourcePlannings WHERE PlanningID=@p0", lPlanID)))
    End Sub

    ' Saved in the program's German culture, and saved again with only its location changed.
    <Fact>
    Public Sub AppointmentSavedAgainKeepsItsCalendarEntries()
        Dim oCI As ClientInfo = moCore.oClientInfo
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Switching to de-DE changes how dates are turned into and read from text. The old culture
        ' is restored in Finally, so later tests on this thread are not affected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim lID As Integer = moNewAppointment("Wieder 008", "2026-03-05 10:00:00", "2026-03-05 11:30:00").glSave(oCI)
            Dim oLoaded As New Appointment
            oLoaded.gbLoad(oCI, lID)
            oLoaded.oMember.Prop("TaskLocation") = "Raum 2"
            ' Saving an appointment that was loaded updates it and returns the same ID instead of
            ' creating a new one.
            Assert.Equal(lID, oLoaded.glSave(oCI))
            ' 10:00 to 11:30 is 1.5 hours, and 1.5 × 3600 = 5400 seconds. The duration survives
            ' the second save.
            Assert.Equal(5400D, CDec(mvValue("SELECT Seconds FROM tdResourcePlanningAllocation WHERE PlanningID=@p0", oLoaded.lPlanID)))
            ' Exactly one calendar row ending at 11:30 shows the second save did not add a
            ' duplicate or move the end time.
            Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdResourceAllocation WHERE AllocationPlanID=@p0 AND AllocTo=@p1", oLoaded.lPlanID, New Date(2026, 3, 5, 11, 30, 0))))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

    <Fact>
    Public Sub AppointmentWithoutResourceIsTakenIntoTheCalendar()
        Dim oCI As ClientInfo = moCore.oClientInfo
        Dim oApp As Appointment = moNewAppointment("Kalender 008", "2026-03-03 08:00:00", "2026-03-03 09:00:00")
        Dim lID As Integer = oApp.glSave(oCI)
        Dim lPlanID As Integer = CInt(mvValue("SELECT ResourcePlanningID FROM tsTasks WHERE TaskID=@p0", lID))
        ' Even with no resource added, the planning gets a calendar row starting at 08:00.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdResourceAllocation WHERE AllocationPlanID=@p0 AND AllocFrom=@p1", lPlanID, New Date(2026, 3, 3, 8, 0, 0))))
    End Sub

    ' Daily, weekly, monthly and yearly series: the first appointment and its further elements.
    <Theory>
    <InlineData(1, "SeriesDayMode=0;SeriesDayCount=2", "2026-04-10", "04-02;04-04;04-06;04-08;04-10")>
    <InlineData(1, "SeriesDayMode=1;SeriesDayCount=0", "2026-04-08", "04-02;04-03;04-06;04-07;04-08")>
    <InlineData(2, "SeriesWeekCount=1;Monday=-1;Thursday=-1", "2026-04-16", "04-02;04-06;04-09;04-13;04-16")>
    <InlineData(4, "SeriesMonthMode=1;SeriesMonthCount=1;SeriesMonthDayCount=2;TaskCycleCount=3", "2026-12-02", "04-02;05-02;06-02;07-02")>
    <InlineData(4, "SeriesMonthMode=1;SeriesMonthCount=1;SeriesMonthDayCount=31", "2026-09-30", "04-02;05-31;06-30;07-31;08-31;09-30")>
    <InlineData(6, "SeriesYearMode=1;SeriesYearMonthID=4;SeriesYearDayCount=2", "2028-04-02", "04-02;04-02;04-02")>
    Public Sub AppointmentSeriesElementsAreCreated(ByVal lCycle As Integer, ByVal sSettings As String, ByVal sEnd As String, ByVal sDays As String)
        Dim oCI As ClientInfo = moCore.oClientInfo
        Dim oApp As Appointment = moNewAppointment("Serie " & lCycle, "2026-04-02 09:00:00", "2026-04-02 10:00:00")
        oApp.oMember.Prop("TaskCycle") = lCycle
        oApp.oMember.Prop("SeriesEndDate") = Date.Parse(sEnd, Globalization.CultureInfo.InvariantCulture)
        ' Each "Name=value" pair becomes an integer property, so every value in InlineData must be
        ' a whole number.
        For Each sSetting As String In sSettings.Split(";"c)
            oApp.oMember.Prop(sSetting.Split("="c)(0)) = CInt(sSetting.Split("="c)(1))
        Next
        Dim lID As Integer = oApp.glSave(oCI, True)
        ' The first appointment and all its elements share one TaskSeriesID.
        Dim lSeriesID As Integer = CInt(mvValue("SELECT TaskSeriesID FROM tsTasks WHERE TaskID=@p0", lID))
        ' The dates are read from the customer data source and include the first appointment.
        Dim rs As Recordset = DataParams.grsGetParamRecordset(oCI, "SELECT TaskDate FROM tsTasks WHERE TaskSeriesID=@p0 ORDER BY TaskDate", PublicEnums.glDataSourceCustomer, lSeriesID)
        Dim colDates As New List(Of String)
        Do While Not rs.EOF
            ' Each element keeps the time of day; the first appointment's date is not repeated.
            Assert.Equal(9, rs("TaskDate").dtValue.Hour)
            ' The explicit format keeps the text independent of the thread culture.
            colDates.Add(rs("TaskDate").dtValue.ToString("yyyy-MM-dd"))
            rs.MoveNext()
        Loop
        ' Substring(5) drops the year, turning "2026-04-02" into "04-02". For example, 2026-04-02
        ' is a Thursday, so the weekday row gives 04-03, skips the weekend, and goes on with 04-06
        ' to 04-08. Month day 31 falls back to the month's last day (06-30, 09-30). The yearly row
        ' repeats 04-02 for 2026, 2027 and 2028.
        Assert.Equal(sDays, String.Join(";", colDates.ConvertAll(Function(s) s.Substring(5))))
        Assert.True(AppointmentTools.gbDeleteSerialElements(oCI, lID))
        ' Deleting the series elements leaves only the first appointment, so the count is 1.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tsTasks WHERE TaskSeriesID=@p0", lSeriesID)))
    End Sub

    ' A weekday series: the next start after a Friday is the Monday.
    <Fact>
    Public Sub WeekdaySeriesGoesOnAfterTheWeekend()
        ' 2026-04-03 is a Friday.
        Dim oApp As Appointment = moNewAppointment("Werktage 008", "2026-04-03 09:00:00", "2026-04-03 10:00:00")
        oApp.oMember.Prop("TaskCycle") = 1
        oApp.oMember.Prop("SeriesDayMode") = 1
        Dim lID As Integer = oApp.glSave(moCore.oClientInfo)
        ' With SeriesDayMode 1, Saturday and Sunday are skipped and the time of day stays 09:00,
        ' which gives Monday 2026-04-06 09:00.
        Assert.Equal(New Date(2026, 4, 6, 9, 0, 0), AppointmentTools.gdtGetNextSerialStartDate(moCore.oClientInfo, lID))
    End Sub

    <Fact>
    Public Sub TaskSavedWithUsersRequestedLoadedDoneAndDeleted()
        Dim oCI As ClientInfo = moCore.oClientInfo
        Dim oTask As New Task
        oTask.gbNew(oCI)
        oTask.oMember.Prop("TaskDesc") = "Angebot prüfen"
        oTask.oMember.Prop("TaskDate") = New Date(2026, 5, 4, 9, 0, 0)
        oTask.oMember.Prop("TaskDueDate") = New Date(2026, 5, 6, 17, 0, 0)
        oTask.oMember.Prop("TaskType") = 2
        oTask.oMember.Prop("UserName") = "ADMIN"
        Dim oUser As New TaskUser
        oUser.oMember.Prop("UserInitials") = "KB"
        ' The user is added before the first save, so the save writes it to tsTaskUsers.
        oTask.TaskUsers.bAdd(oUser)
        Dim lID As Integer = oTask.glSave(oCI)
        Assert.NotEqual(0, lID)
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tsTaskUsers WHERE TaskID=@p0 AND UserInitials='KB'", lID)))
        Assert.True(oTask.gbSendTaskUserAgreements())
        ' Each agreement is a TaskType 4 row for the task user, with TaskCommand "Tasks;<TaskID>".
        Assert.Equal("KB", mvValue("SELECT UserName FROM tsTasks WHERE TaskType=4 AND TaskCommand=@p0", "Tasks;" & lID))

        Dim oLoaded As New Task
        Assert.True(oLoaded.gbLoad(oCI, lID))
        Assert.Equal(1, oLoaded.TaskUsers.lCount)
        Assert.True(oLoaded.gbSetTaskDone(oCI))
        ' Marking the task done sets TaskDone to -1 (True as an integer) and TaskState to 2.
        Assert.Equal(-1, CInt(mvValue("SELECT TaskDone FROM tsTasks WHERE TaskID=@p0 AND TaskState=2", lID)))
        Assert.True(oLoaded.gbDel())
        ' Deleting the task also removes the agreement rows that point to it.
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tsTasks WHERE TaskID=@p0 OR TaskCommand=@p1", lID, "Tasks;" & lID)))
    End Sub

    ' A weekly task done: its next occurrence is a new open task of its user, who logged in before.
    <Fact>
    Public Sub WeeklyTaskDoneRepeatsAsNewTask()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' The password is stored encrypted, in the same form goLoginUser checks against "wolf".
        DataParams.glParamExecute(oCI, "INSERT INTO tsUsers (UserName, UserPWD, UserDesc, UserInitials, InActive) VALUES ('Wolf', @p0, 'Wolf', 'W25', 0)",
                                  PublicEnums.glDataSourceSystem, dorrador.Sys.Tools.StringFunctions.gsEncryptString("wolf"))
        DataParams.glParamExecute(oCI, "INSERT INTO tsUserDatabases (UserID, DatabaseName) VALUES ('W25', 'wfUser_Demo')", PublicEnums.glDataSourceSystem)
        ' The login happens while the user and the database link exist. Both rows are deleted
        ' right after, and the returned client is used again only at the end of the test.
        Dim oUser As ClientInfo = dorrador.Sys.Main.Tools.goLoginUser("Wolf", "wolf", CoreFixture.gsCustomerDatabase, "dorrador", 0, Date.MinValue, 0)
        DataParams.glParamExecute(oCI, "DELETE FROM tsUserDatabases WHERE UserID='W25'", PublicEnums.glDataSourceSystem)
        DataParams.glParamExecute(oCI, "DELETE FROM tsUsers WHERE UserInitials='W25'", PublicEnums.glDataSourceSystem)
        Dim oTask As New Task
        oTask.gbNew(oCI)
        oTask.oMember.Prop("TaskDesc") = "Wochenbericht 008"
        oTask.oMember.Prop("TaskDate") = New Date(2026, 5, 11, 9, 0, 0)
        oTask.oMember.Prop("TaskDueDate") = New Date(2026, 5, 11, 12, 0, 0)
        oTask.oMember.Prop("TaskCycle") = 2
        oTask.oMember.Prop("UserName") = "W25"
        Dim lID As Integer = oTask.glSave(oCI)
        ' TaskState 2 is the done state also seen in
        ' TaskSavedWithUsersRequestedLoadedDoneAndDeleted. Saving in this state makes the weekly
        ' task repeat.
        oTask.oMember.Prop("TaskState") = 2
        Assert.Equal(lID, oTask.glSave(oCI, True, True))
        ' The next occurrence is one week later, 2026-05-11 + 7 days = 2026-05-18 09:00, and it is
        ' still open (TaskDone 0).
        Assert.Equal(0, CInt(mvValue("SELECT TaskDone FROM tsTasks WHERE TaskDesc='Wochenbericht 008' AND TaskDate=@p0", New Date(2026, 5, 18, 9, 0, 0))))
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tsTasks WHERE TaskDesc='Wochenbericht 008'")))
        Assert.Equal(lID, oTask.glSave(oCI, True, True))
        ' Saving the done task a second time keeps the same ID and creates no third occurrence.
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tsTasks WHERE TaskDesc='Wochenbericht 008'")))
        ' The user logged in earlier now sees one new task.
        Assert.Equal(1, TaskTools.glNewTasksAvail(oUser))
    End Sub

    <Fact>
    Public Sub AppointmentResourceRemovedWithItsAgreementTask()
        Dim oCI As ClientInfo = moCore.oClientInfo
        Dim oApp As Appointment = moNewAppointment("Entfernen 008", "2026-03-04 14:00:00", "2026-03-04 15:00:00")
        ' The resource ID is kept so this resource can be removed later.
        Dim lResourceID As Integer = oApp.glAddAppointmentResource(oCI, "RM")
        ' The second resource has no initials. It counts as a resource but gets no agreement task,
        ' so only the row for RM is expected below.
        oApp.glAddAppointmentResource(oCI, "")
        Dim lID As Integer = oApp.glSave(oCI, False, True)
        Dim oLoaded As New Appointment
        oLoaded.gbLoad(oCI, lID)
        Assert.Equal(2, oLoaded.AppointmentResources.lCount)
        Dim lPlanID As Integer = oLoaded.lPlanID
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tsTasks WHERE TaskType=3 AND UserName='RM' AND TaskCommand LIKE @p0", "plannings;" & lPlanID & ";%")))
        ' Removing the resource through the client takes effect in the database immediately. It
        ' deletes RM's agreement task and its allocation, and only the allocation of the remaining
        ' resource is left.
        Assert.True(oLoaded.AppointmentResources.bRemove(oCI, lResourceID))
        Assert.Equal(1, oLoaded.AppointmentResources.lCount)
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tsTasks WHERE TaskType=3 AND UserName='RM' AND TaskCommand LIKE @p0", "plannings;" & lPlanID & ";%")))
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdResourcePlanningAllocation WHERE PlanningID=@p0", lPlanID)))
        ' taken out of the list and saved, a resource is not loaded again
        Dim oLeft As AppointmentResource = oLoaded.AppointmentResources(0)
        ' bClear only empties the list in memory. The next save drops the cleared resource, so
        ' after the reload only KB is left.
        oLoaded.AppointmentResources.bClear()
        Assert.False(oLoaded.AppointmentResources.bExists(oLeft))
        oLoaded.glAddAppointmentResource(oCI, "KB")
        Assert.Equal(lID, oLoaded.glSave(oCI))
        oLoaded.gbLoad(oCI, lID)
        Assert.Equal(1, oLoaded.AppointmentResources.lCount)
        Assert.Equal("KB", oLoaded.AppointmentResources(0).sUserInitials)
    End Sub

End Class
