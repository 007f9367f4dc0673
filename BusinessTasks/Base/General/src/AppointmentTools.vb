' Generates, checks and removes the stored occurrences of recurring appointments.
' gbCreateSerialElements walks forward from an appointment's TaskDate according to its TaskCycle
' and mode fields. For each candidate day it asks bCheckAppointmentSerialExists whether a matching
' entry already exists, and only if none does, glWriteAppointmentSeriesElement saves a copy at the
' new date and time. bCheckForSerialAppointments runs that generator for open-ended series whose
' newest element lies near a reference date, and gdtGetNextSerialStartDate computes one next date
' from the same fields without writing anything. gbDeleteSerialElements removes every other member
' of a series along with its planning, log and series rows, and the class keeps no fields, so
' state passes only through database rows and the Appointment objects handed between methods.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks.Resources
Imports dorrador.BusinessTasks.Resources.ToolFunctions

Public Class AppointmentTools


    ''' <summary>
    ''' Extends open-ended series so they keep reaching ahead of dtDate. It reads every series with
    ''' no SeriesEndDate and TaskCycleCount 0, so no end date and no count cap. For each, it loads
    ''' the newest element and, if that element lies within 180 days of dtDate either way, it
    ''' generates elements from that element's date to 180 days past it. sUserInitials falls back to
    ''' the current user, and the result is True whenever the loop finishes.
    ''' </summary>
    Public Shared Function bCheckForSerialAppointments(ByVal oClientInfo As ClientInfo, _
                                                Optional dtDate As DateTime = Nothing, _
                                                Optional ByVal sUserInitials As String = "", _
                                                Optional ByVal lCalendarID As Integer = 0) As Boolean

        Dim lMyCalendarID As Integer
        Dim recMyCalendar As Recordset
        Dim sFilter As String = ""
        Dim sWhere As String
        Dim sOrder As String
        Dim sSql As String
        Dim rec As Recordset
        Dim dtLastSeriesDate As DateTime
        Dim oApp As Appointment

        If sUserInitials = "" Then
            sUserInitials = oClientInfo.oClientProperties.sCurrentUser
        End If

        'read user calendar id
        lMyCalendarID = glCreateUserResource(oClientInfo, sUserInitials, 99, "", 0, 0)

        ' An invalid date in dtDate is replaced by today's date.
        If gbDate(dtDate) = False Then
            dtDate = Date.Now.Date
        End If

        ' This runs after the gbDate test, so it takes the booking date only when gbDate accepted
        ' the empty DateTime.
        If dtDate = Nothing Then
            dtDate = oClientInfo.oClientProperties.dtBookingDate
        End If

        'get all series
        sWhere = " SeriesEndDate IS NULL AND TaskCycleCount=0 "
        sOrder = " "
        ' The join yields one row per task attached to a qualifying series, so a series with
        ' several tasks is visited more than once; the duplicate check in gbCreateSerialElements
        ' keeps repeat visits from writing the same day twice.
        sSql = "SELECT * FROM tsTaskSeries " & _
               " JOIN tsTasks ON tsTaskSeries.TaskID=tsTasks.TaskID" & _
               " WHERE " & sWhere & " " & sOrder

        recMyCalendar = grsGetDBRecordsetDirect(oClientInfo, sSql)
        Do Until recMyCalendar.EOF
            ' The WHERE clause is rebuilt on each pass, and the series ID is concatenated as a
            ' number.
            sWhere = "tsTasks.TaskSeriesID=" & recMyCalendar.Item("TaskSeriesID").lValue

            'get the last appointment in that series,
            sOrder = " ORDER BY tsTasks.TASKID DESC "
            sSql = "SELECT * FROM tsTasks " & _
                " WHERE " & sWhere & " " & sOrder

            ' Because of the descending TaskID order, the first row is the element with the
            ' highest TaskID, which is taken as the series' last element regardless of its
            ' TaskDate.
            rec = grsGetDBRecordsetDirect(oClientInfo, sSql)
            If rec.EOF = False Then
                dtLastSeriesDate = rec.Item("TaskDate").dtValue
                oApp = New Appointment
                oApp.gbLoad(oClientInfo, rec.Item("TaskID").lValue)

                ' Abs makes the window symmetric. With a last element 100 days before or after
                ' dtDate the series is extended, but at 200 days it is left alone. Passing the
                ' last element's date as the start makes it the new TaskDate, so the daily and
                ' weekly modes begin one step after it.
                If Abs(DateDiff("d", dtLastSeriesDate, dtDate)) < 180 Then
                    'refresh serias with 180 days
                    gbCreateSerialElements(oClientInfo, oApp.lSeriesTopElementID, dtLastSeriesDate, dtLastSeriesDate.AddDays(180))
                End If
            End If
            ' The inner recordset is closed on every pass, whether or not it returned a row.
            rec.Close()

            recMyCalendar.MoveNext()

        Loop

        recMyCalendar.Close()

        Return True

    End Function

    ''' <summary>
    ''' Reports whether an entry already occupies dtNextDate for the same creator and description as
    ''' the given appointment. It returns False when the appointment cannot be loaded. The
    ''' CalendarID in the filter comes from lCalendarID, which is 0 unless passed, and
    ''' gbCreateSerialElements never passes it.
    ''' </summary>
    Public Shared Function bCheckAppointmentSerialExists(oClientInfo As ClientInfo, _
                                                         ByVal lAppointmentID As Integer, _
                                                         ByVal dtNextDate As Date, _
                                                         Optional lCalendarID As Integer = 0) As Boolean

        Dim sFilter As String = ""
        Dim oApp As Appointment

        oApp = New Appointment
        If oApp.gbLoad(oClientInfo, lAppointmentID) = False Then
            Return False
        End If

        ' The window covers the whole calendar day, from 00:00:00 to 23:59:59, so any allocation
        ' overlapping that day counts, not only one at the same time.
        Dim dtTo As DateTime = dtNextDate.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
        Dim dtFrom As DateTime = dtNextDate.Date

        ' The overlap test is AllocFrom <= end of day and AllocTo >= start of day. For example, an
        ' allocation from 22:00 the previous evening to 01:00 on the target day matches. The text
        ' values are quoted with gsStr2Sql.
        sFilter = " ( CalendarID=" + gsCStr(lCalendarID) + _
                    " AND AllocFrom <=" + gsDateTime2Sql(dtTo) + _
                    " AND AllocTo   >=" + gsDateTime2Sql(dtFrom) + _
                   " )  AND CreatorName = " + gsStr2Sql(oApp.oMember.sProp("CreatorName")) + _
                  " AND TaskDesc=" + gsStr2Sql(oApp.oMember.sProp("TaskDesc"))

        ' The existence test runs over tdResourceAllocation right-joined to tsTasks through
        ' ResourcePlanningID, and a single matching row is enough to return True.
        If gbDBExists(oClientInfo, "TaskID", _
                      "tdResourceAllocation  right JOIN tsTasks ON tdResourceAllocation.AllocationPlanID=tsTasks.ResourcePlanningID ", _
                      sFilter, wfEnumDataSources.wfData) = False Then
            oApp = Nothing
            Return False
        Else
            oApp = Nothing
            Return True

        End If

    End Function

    ''' <summary>
    ''' Delegates to the ID overload using the appointment's lAppointmentID, and the object passed
    ''' in is not changed.
    ''' </summary>
    Public Shared Function gbDeleteSerialElements(ByVal oClientInfo As ClientInfo, _
                                                 ByRef oApp As Appointment) As Boolean
        Return gbDeleteSerialElements(oClientInfo, oApp.lAppointmentID)
    End Function

    ''' <summary>
    ''' Deletes every other task in the appointment's series and keeps the appointment itself. For
    ''' each sibling it deletes the task, then its resource planning entry, then its tsTaskLog rows
    ''' and its tsTaskSeries rows. It returns False only when the appointment cannot be loaded and
    ''' True otherwise, even if nothing was deleted.
    ''' </summary>
    Public Shared Function gbDeleteSerialElements(ByVal oClientInfo As ClientInfo, _
                                                 ByVal lAppointmentID As Integer) As Boolean

        Dim oApp As Appointment
        Dim rec As Recordset
        Dim sFilter As String
        Dim oPlan As Resources.Planning


        oApp = New Appointment()
        If oApp.gbLoad(oClientInfo, lAppointmentID) = False Then
            Return False
        End If

        ' TaskID<> excludes the appointment passed in, so it stays as the surviving element of the
        ' series.
        sFilter = "TaskSeriesID=" & oApp.oMember.lProp("TaskSeriesID") & _
             " AND TaskID<>" & lAppointmentID
        rec = grsGetDBRecordset(oClientInfo, "*", "tsTasks", sFilter, , , wfEnumDataSources.wfData)
        Do Until rec.EOF
            'delete appointment
            gbDelTask(oClientInfo, gsCStr(rec.Item("TaskID").lValue), True)

            'delete planning entry
            oPlan = New Resources.Planning
            ' The planning entry is found through the sibling's ResourcePlanningID column and
            ' deleted through Resources.Planning.
            oPlan.bInit(oClientInfo, rec.Item("ResourcePlanningID").lValue)
            oPlan.bDelete()
            oPlan = Nothing

            'delete all tasklogs
            glDBDelete(oClientInfo, "tsTaskLog", "TaskID=" & rec.Item("TaskID").lValue)
            ' Series rows are removed by the sibling's TaskID, so series rows attached to the kept
            ' appointment remain.
            glDBDelete(oClientInfo, "tsTaskSeries", "TaskID=" & rec.Item("TaskID").lValue)

            rec.MoveNext()
        Loop
        rec.Close()
        Return True

    End Function

    ''' <summary>
    ''' Loads the appointment by ID and hands it to the object overload. It returns False if loading
    ''' fails and otherwise passes on the overload's result.
    ''' </summary>
    Public Shared Function gbCreateSerialElements(ByVal oClientInfo As ClientInfo, _
                                                  ByRef lAppointmentID As Integer, _
                                                  Optional ByVal dtStartDate As DateTime = Nothing, _
                                                  Optional ByVal dtEndDate As DateTime = Nothing, _
                                                  Optional ByVal sUserInitials As String = "", _
                                                  Optional ByVal lCalendarID As Integer = 0) As Boolean

        Dim oApp As Appointment
        oApp = New Appointment
        If oApp.gbLoad(oClientInfo, lAppointmentID) = False Then
            Return False
        End If

        Return gbCreateSerialElements(oClientInfo, oApp, dtStartDate, dtEndDate, sUserInitials, lCalendarID)

    End Function
    ''' <summary>
    ''' Writes the occurrences of oApp's series between its TaskDate and SeriesEndDate, and stops at
    ''' whichever comes first: that end date, TaskCycleCount written elements, lMaxDays loop passes,
    ''' or a candidate more than lMaxDays days past TaskDate. Every candidate is checked with
    ''' bCheckAppointmentSerialExists, so rerunning over a range writes nothing twice. The result is
    ''' True once the appointment is in hand.
    ''' </summary>
    Public Shared Function gbCreateSerialElements(ByVal oClientInfo As ClientInfo, _
                                                  ByRef oApp As Appointment, _
                                                  Optional ByVal dtStartDate As DateTime = Nothing, _
                                                  Optional ByVal dtEndDate As DateTime = Nothing, _
                                                  Optional ByVal sUserInitials As String = "", _
                                                  Optional ByVal lCalendarID As Integer = 0) As Boolean

        Dim sFilter As String = ""
        Dim lCount As Integer = 0
        Dim lTaskID As Integer
        Dim lMaxCount As Integer
        Dim lSeriesCount As Integer = 0
        Dim lNewID As Integer
        Dim dtNew As DateTime
        Dim bNextDate As Boolean


        ' The horizon in days, also the cap on loop iterations and on days past TaskDate. Each
        ' series starts from 730; the daily branch lowers it to 180 or 365 for that series.
        Dim lMaxDays As Integer = 730
        lTaskID = oApp.lAppointmentID
        ' A TaskCycleCount of 0 means no count cap. Every exit test also requires lSeriesCount >
        ' 0, so 0 written never equals a cap of 0, and once one element is written the count can
        ' never equal 0 again. With a cap of 5, the loop leaves right after the fifth write.
        lMaxCount = oApp.oMember.lProp("TaskCycleCount")
        lSeriesCount = 0

        ' The default end is taken from the stored TaskDate before dtStartDate replaces it, so a
        ' new start date does not move this default.
        If oApp.oMember.dtProp("SeriesEndDate") = Nothing Then
            oApp.oMember.Prop("SeriesEndDate") = oApp.oMember.dtProp("TaskDate").AddDays(lMaxDays)
        End If

        ' The overrides change only this in-memory object and steer the loops.
        ' glWriteAppointmentSeriesElement reloads lTaskID itself, so each element copies the
        ' stored record and only its date and time come from here.
        If dtEndDate <> Nothing Then
            oApp.oMember.Prop("SeriesEndDate") = dtEndDate.Date
        End If
        If dtStartDate <> Nothing Then
            oApp.oMember.Prop("TaskDate") = dtStartDate
        End If

        ' TaskCycle values not listed here write nothing, and so do cases 3 and 5.
        Select Case oApp.oMember.lProp("TaskCycle")
            Case 1 'Spezifische Tage
                ' The horizon shrinks for short intervals: an interval under 3 days gives 180, 3
                ' to 6 days gives 365, and 7 or more keeps 730.
                If oApp.oMember.lProp("SeriesDayCount") < 3 Then
                    lMaxDays = 180
                End If
                If oApp.oMember.lProp("SeriesDayCount") >= 3 And oApp.oMember.lProp("SeriesDayCount") < 7 Then
                    lMaxDays = 365
                End If

                Select Case oApp.oMember.lProp("SeriesDayMode")
                    Case 0

                        If oApp.oMember.lProp("SeriesDayCount") > 0 Then
                            Dim dtTime As DateTime = oApp.oMember.dtProp("TaskDate")
                            Dim dt As DateTime = oApp.oMember.dtProp("TaskDate").Date.AddDays(oApp.oMember.lProp("SeriesDayCount"))

                            ' Here SeriesDayCount is the step, and the first element is one step
                            ' after TaskDate. With a step of 2 at 09:30, elements fall on day 2,
                            ' 4, ... at 09:30. After day 180 is written, dt becomes day 182, which
                            ' is more than 180 days out, so the loop ends after 90 passes.
                            Do Until dt.Date > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Or lCount = lMaxDays
                                dtNew = mdtAddTimeToDate(dt, dtTime)
                                ' Only the date is tested, so an existing entry at any time that
                                ' day blocks the write.
                                If bCheckAppointmentSerialExists(oClientInfo, lTaskID, dtNew.Date) = False Then
                                    lNewID = glWriteAppointmentSeriesElement(oClientInfo, lTaskID, dtNew)
                                    lSeriesCount += 1
                                End If
                                lCount += 1
                                dt = dt.Date.AddDays(oApp.oMember.lProp("SeriesDayCount"))
                                If lSeriesCount = lMaxCount And lSeriesCount > 0 Then
                                    Exit Do
                                End If
                                ' This cap measures the next candidate dt against TaskDate, so the
                                ' loop stops before a candidate beyond the horizon is ever
                                ' written.
                                If lMaxDays < DateDiff("d", oApp.oMember.dtProp("TaskDate"), dt) Then
                                    Exit Do
                                End If
                            Loop
                        End If

                    Case 1 'weekdays

                        Dim dtTime As DateTime = oApp.oMember.dtProp("TaskDate")
                        ' This also steps by SeriesDayCount. At 0, it steps one day, as for
                        ' every weekday.
                        Dim dt As DateTime = oApp.oMember.dtProp("TaskDate").Date.AddDays(Math.Max(1, oApp.oMember.lProp("SeriesDayCount")))
                        Do Until dt.Date > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Or lCount = lMaxDays
                            dtNew = mdtAddTimeToDate(dt, dtTime)
                            ' DayOfWeek numbers Sunday as 0 and Saturday as 6, so 1 to 5 keeps
                            ' Monday to Friday. Weekend days still use up a pass and count toward
                            ' lCount.
                            If dtNew.DayOfWeek >= 1 And dtNew.DayOfWeek <= 5 Then
                                If bCheckAppointmentSerialExists(oClientInfo, lTaskID, dtNew.Date) = False Then
                                    lNewID = glWriteAppointmentSeriesElement(oClientInfo, lTaskID, dtNew)
                                    lSeriesCount += 1
                                End If
                            End If
                            lCount += 1
                            dt = dt.Date.AddDays(Math.Max(1, oApp.oMember.lProp("SeriesDayCount")))
                            If lSeriesCount = lMaxCount And lSeriesCount > 0 Then
                                Exit Do
                            End If
                            If lMaxDays < DateDiff("d", oApp.oMember.dtProp("TaskDate"), dt) Then
                                Exit Do
                            End If
                        Loop

                End Select

            Case 2 'weekdays

                Dim dtTime As DateTime = oApp.oMember.dtProp("TaskDate")
                ' The weekly cycle visits each day starting the day after TaskDate and writes
                ' those whose weekday flag is set, so TaskDate itself is never rewritten.
                Dim dt As DateTime = dtTime.Date.AddDays(1)
                Do Until dt.Date > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Or lCount = lMaxDays
                    dtNew = mdtAddTimeToDate(dt, dtTime)
                    bNextDate = False

                    ' Each day matches at most one branch. If its weekday's flag is not set,
                    ' bNextDate stays False and the day is skipped but still counted.
                    If dtNew.DayOfWeek = DayOfWeek.Monday And oApp.oMember.bProp("Monday") = True Then
                        bNextDate = True
                    ElseIf dtNew.DayOfWeek = DayOfWeek.Tuesday And oApp.oMember.bProp("TuesDay") = True Then
                        bNextDate = True
                    ElseIf dtNew.DayOfWeek = DayOfWeek.Wednesday And oApp.oMember.bProp("Wednesday") = True Then
                        bNextDate = True
                    ElseIf dtNew.DayOfWeek = DayOfWeek.Thursday And oApp.oMember.bProp("Thursday") = True Then
                        bNextDate = True
                    ElseIf dtNew.DayOfWeek = DayOfWeek.Friday And oApp.oMember.bProp("Friday") = True Then
                        bNextDate = True
                    ElseIf dtNew.DayOfWeek = DayOfWeek.Saturday And oApp.oMember.bProp("Saturday") = True Then
                        bNextDate = True
                    ElseIf dtNew.DayOfWeek = DayOfWeek.Sunday And oApp.oMember.bProp("Sunday") = True Then
                        bNextDate = True
                    End If

                    If bNextDate = True Then
                        If bCheckAppointmentSerialExists(oClientInfo, lTaskID, dtNew.Date) = False Then
                            lNewID = glWriteAppointmentSeriesElement(oClientInfo, lTaskID, dtNew)
                            lSeriesCount += 1
                        End If
                    End If
                    lCount += 1

                    ' Weeks run Monday to Sunday. With SeriesWeekCount 2, after a Sunday dt jumps
                    ' 7 days and then 1 more, so the next candidate is the Monday of the week
                    ' after next and every second week is skipped.
                    If oApp.oMember.lProp("SeriesWeekCount") > 1 Then
                        If dtNew.DayOfWeek = DayOfWeek.Sunday Then
                            dt = dt.Date.AddDays(7 * (oApp.oMember.lProp("SeriesWeekCount") - 1))
                            dt = dt.Date.AddDays(1)
                        Else
                            dt = dt.Date.AddDays(1)
                        End If
                    Else
                        dt = dt.Date.AddDays(1)
                    End If

                    If lSeriesCount = lMaxCount And lSeriesCount > 0 Then
                        Exit Do
                    End If
                    If lMaxDays < DateDiff("d", oApp.oMember.dtProp("TaskDate"), dt) Then
                        Exit Do
                    End If
                Loop

            ' Only dtNew is set, to 14 days after TaskDate at the same time, and nothing is
            ' written.
            Case 3
                dtNew = mdtAddTimeToDate(oApp.oMember.dtProp("TaskDate").Date.AddDays(14), oApp.oMember.dtProp("TaskDate"))

            Case 4  'monthly
                Select Case oApp.oMember.lProp("SeriesMonthMode")
                    Case 1 'by day X every month X  (1=1.Januar)

                        Dim dtTime As DateTime = oApp.oMember.dtProp("TaskDate")
                        Dim dt As DateTime = dtTime.Date
                        ' The first candidate is TaskDate's own date, so it is written only if the
                        ' existence check finds no matching entry that day.
                        Do Until dt.Date > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Or lCount = lMaxDays
                            dtNew = mdtAddTimeToDate(dt, dtTime)
                            If bCheckAppointmentSerialExists(oClientInfo, lTaskID, dtNew.Date) = False Then
                                lNewID = glWriteAppointmentSeriesElement(oClientInfo, lTaskID, dtNew)
                                lSeriesCount += 1
                            End If
                            lCount += 1
                            ' The day is recomputed from SeriesMonthDayCount on each step rather
                            ' than kept from dt, so after a clamp to the 30th, the next 31-day
                            ' month goes back to the 31st.
                            If oApp.oMember.lProp("SeriesMonthCount") >= 1 Then
                                dt = dt.Date.AddMonths(oApp.oMember.lProp("SeriesMonthCount"))
                                ' A day past the month's end gives its last day, so day 31
                                ' in a 30-day month gives the 30th. If SeriesMonthCount is
                                ' below 1, dt never moves and only the lCount cap ends the loop.
                                dt = DateSerial(dt.Year, dt.Month, Math.Min(oApp.oMember.lProp("SeriesMonthDayCount"), Date.DaysInMonth(dt.Year, dt.Month)))
                            End If
                            If lSeriesCount = lMaxCount And lSeriesCount > 0 Then
                                Exit Do
                            End If
                            If lMaxDays < DateDiff("d", oApp.oMember.dtProp("TaskDate"), dt) Then
                                Exit Do
                            End If
                        Loop

                    Case 2 'by day X every month X (every X 'Monday, Tuesday...) every month X

                        Dim dtTime As DateTime = oApp.oMember.dtProp("TaskDate")
                        Dim dt As DateTime = dtTime.Date
                        Dim lMonthWeek As Integer


                        ' Unlike mode 1, dt moves forward before the first write, so the first
                        ' element falls SeriesMonthCount months after TaskDate's month, not in
                        ' that month.
                        Do Until dt.Date > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Or lCount = lMaxDays
                            If oApp.oMember.lProp("SeriesMonthCount") >= 1 Then
                                dt = dt.Date.AddMonths(oApp.oMember.lProp("SeriesMonthCount"))
                                dt = DateSerial(dt.Year, dt.Month, 1)
                                Dim ii As Integer = 0
                                Dim lDay As Integer = oApp.oMember.lProp("SeriesMonthDayID")
                                lMonthWeek = oApp.oMember.lProp("SeriesMonthWeekID")
                                If lMonthWeek < 1 Then
                                    lMonthWeek = 1
                                End If

                                ' The scan starts on the 1st and counts matching weekdays until
                                ' the SeriesMonthWeekID-th is reached. For the second Tuesday
                                ' (lDay 2, week 2) in a month starting on Thursday, the 6th sets
                                ' ii to 1 and the 13th sets it to 2, so dt ends on the 13th.
                                If dt.DayOfWeek = lDay Then
                                    ii = 1 'das erste wochentag des monats beginnt mit Montag und zählt um 1 max. 31
                                End If
                                Do While ii < lMonthWeek
                                    dt = dt.AddDays(1)
                                    If dt.DayOfWeek = lDay Then
                                        ii = ii + 1
                                    End If
                                Loop
                            End If

                            dtNew = mdtAddTimeToDate(dt, dtTime)

                            ' The candidate was moved after the loop's own end test, so it is
                            ' checked against the end date again before writing.
                            If dtNew > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Then Exit Do
                            If bCheckAppointmentSerialExists(oClientInfo, lTaskID, dtNew.Date) = False Then
                                lNewID = glWriteAppointmentSeriesElement(oClientInfo, lTaskID, dtNew)
                                lSeriesCount += 1
                            End If
                            lCount += 1


                            If lSeriesCount = lMaxCount And lSeriesCount > 0 Then
                                Exit Do
                            End If
                            If lMaxDays < DateDiff("d", oApp.oMember.dtProp("TaskDate"), dt) Then
                                Exit Do
                            End If

                        Loop
                End Select
            ' Only dtNew is set, to three months after TaskDate, and nothing is written.
            Case 5
                dtNew = oApp.oMember.dtProp("TaskDate").AddMonths(3)
            Case 6 'yearly
                Select Case oApp.oMember.lProp("SeriesYearMode")
                    Case 1 'by day X every month X 

                        Dim dtTime As DateTime = oApp.oMember.dtProp("TaskDate")
                        Dim dt As DateTime = dtTime.Date
                        ' Yearly mode 1 uses month SeriesYearMonthID and day SeriesYearDayCount.
                        ' The first candidate is that day in TaskDate's year, even when it falls
                        ' before TaskDate, because this mode has no later-than-TaskDate test.
                        Do Until dt.Date > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Or lCount = lMaxDays
                            If oApp.oMember.lProp("SeriesYearDayCount") >= 1 Then
                                ' DateSerial moves an overflowing day into the next month, so day
                                ' 29 of month 2 in a non-leap year becomes the 1st of month 3.
                                dt = DateSerial(dt.Year, oApp.oMember.lProp("SeriesYearMonthID"), oApp.oMember.lProp("SeriesYearDayCount"))
                            End If
                            dtNew = mdtAddTimeToDate(dt, dtTime)
                            If bCheckAppointmentSerialExists(oClientInfo, lTaskID, dtNew.Date) = False Then
                                lNewID = glWriteAppointmentSeriesElement(oClientInfo, lTaskID, dtNew)
                                lSeriesCount += 1
                            End If
                            If oApp.oMember.lProp("SeriesYearDayCount") >= 1 Then
                                dt = dt.Date.AddYears(1)
                                dt = DateSerial(dt.Year, oApp.oMember.lProp("SeriesYearMonthID"), oApp.oMember.lProp("SeriesYearDayCount"))
                            End If
                            lCount += 1
                            If lSeriesCount = lMaxCount And lSeriesCount > 0 Then
                                Exit Do
                            End If
                            If lMaxDays < DateDiff("d", oApp.oMember.dtProp("TaskDate"), dt) Then
                                Exit Do
                            End If

                        Loop

                    Case 2 'by every X week of the month

                        Dim dtTime As DateTime = oApp.oMember.dtProp("TaskDate")
                        Dim dt As DateTime = dtTime.Date
                        Dim lMonthWeek As Integer

                        Do Until dt.Date > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Or lCount = lMaxDays
                            ' The weekday search runs only when SeriesYearDayCount is at least 1.
                            ' Otherwise dt stays at TaskDate's date.
                            If oApp.oMember.lProp("SeriesYearDayCount") >= 1 Then
                                Dim ii As Integer = 0
                                Dim lDay As Integer = oApp.oMember.lProp("SeriesMonthDayID")
                                dt = DateSerial(dt.Year, oApp.oMember.lProp("SeriesYearMonthID"), 1)
                                lMonthWeek = oApp.oMember.lProp("SeriesMonthWeekID")
                                If lMonthWeek < 1 Then
                                    lMonthWeek = 1
                                End If
                                If dt.DayOfWeek = lDay Then
                                    ii = 1 'erste wochentag im monat
                                End If
                                Do While ii < lMonthWeek
                                    dt = dt.AddDays(1)
                                    If dt.DayOfWeek = lDay Then
                                        ii = ii + 1
                                    End If
                                Loop
                            End If

                            dtNew = mdtAddTimeToDate(dt, dtTime)

                            If dtNew > oApp.oMember.dtProp("SeriesEndDate").Date.AddHours(23).AddMinutes(59).AddSeconds(59) Then Exit Do
                            ' Unlike mode 1, a candidate is written only when it is later than
                            ' TaskDate, so an nth weekday that falls before TaskDate in the first
                            ' year is skipped.
                            If bCheckAppointmentSerialExists(oClientInfo, lTaskID, dtNew.Date) = False And dtNew > oApp.oMember.dtProp("TaskDate") Then
                                lNewID = glWriteAppointmentSeriesElement(oClientInfo, lTaskID, dtNew)
                                lSeriesCount += 1
                            End If

                            ' The next candidate starts from the 1st of the same month one year
                            ' later, and the weekday search runs again there.
                            dt = DateSerial(dt.Year + 1, oApp.oMember.lProp("SeriesYearMonthID"), 1)

                            lCount += 1

                            If lSeriesCount = lMaxCount And lSeriesCount > 0 Then
                                Exit Do
                            End If
                            If lMaxDays < DateDiff("d", oApp.oMember.dtProp("TaskDate"), dt) Then
                                Exit Do
                            End If

                        Loop
                End Select

        End Select

        ' Comparing with Nothing compares with the empty DateTime, so this checks only that an end
        ' date is set. dtNew is not returned from this method.
        If oApp.oMember.dtProp("SeriesEndDate") > Nothing Then
            If dtNew.Date > oApp.oMember.dtProp("SeriesEndDate").Date Then
                dtNew = Nothing
            End If
        End If

        ' oApp is ByRef, so this also sets the caller's variable to Nothing.
        oApp = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Returns the next start date from the appointment's cycle fields without writing anything. It
    ''' returns the empty DateTime when loading fails, when the cycle or mode gives no date, or when
    ''' the date falls after SeriesEndDate.
    ''' </summary>
    Public Shared Function gdtGetNextSerialStartDate(ByVal oClientInfo As ClientInfo, _
                                                  ByVal lAppointmentID As Integer) As DateTime


        Dim dtNewStartDate As DateTime
        Dim oApp As Appointment
        oApp = New Appointment
        If oApp.gbLoad(oClientInfo, lAppointmentID) = False Then
            Return Nothing
        End If


        Select Case oApp.oMember.lProp("TaskCycle")
            Case 1 'Spezifische Tage

                Select Case oApp.oMember.lProp("SeriesDayMode")
                    Case 0

                        ' With SeriesDayCount 0 or less, no date is set and the empty DateTime is
                        ' returned.
                        If oApp.oMember.lProp("SeriesDayCount") > 0 Then
                            dtNewStartDate = mdtAddTimeToDate(oApp.oMember.dtProp("TaskDate").Date.AddDays(oApp.oMember.lProp("SeriesDayCount")), oApp.oMember.dtProp("TaskDate"))
                        End If

                    Case 1 'weekdays
                        ' The next day, or the following Monday for a Saturday or Sunday.
                        dtNewStartDate = mdtAddTimeToDate(oApp.oMember.dtProp("TaskDate").Date.AddDays(1), oApp.oMember.dtProp("TaskDate"))
                        If dtNewStartDate.DayOfWeek >= 1 And dtNewStartDate.DayOfWeek <= 5 Then
                            'ok
                        Else
                            dtNewStartDate = dtNewStartDate.AddDays(If(dtNewStartDate.DayOfWeek = DayOfWeek.Saturday, 2, 1))
                        End If

                End Select

            Case 2 'weekdays

                ' Adding whole weeks keeps TaskDate's weekday, so the result survives only if
                ' TaskDate's own weekday flag is set. For example, a Wednesday start with only
                ' Monday flagged returns the empty DateTime.
                If oApp.oMember.lProp("SeriesWeekCount") > 0 Then
                    dtNewStartDate = mdtAddTimeToDate(oApp.oMember.dtProp("TaskDate").Date.AddDays(7 * oApp.oMember.lProp("SeriesWeekCount")), oApp.oMember.dtProp("TaskDate"))

                    If dtNewStartDate.DayOfWeek = DayOfWeek.Monday And oApp.oMember.bProp("Monday") = True Then
                        'ok
                    ElseIf dtNewStartDate.DayOfWeek = DayOfWeek.Tuesday And oApp.oMember.bProp("TuesDay") = True Then
                    ElseIf dtNewStartDate.DayOfWeek = DayOfWeek.Wednesday And oApp.oMember.bProp("Wednesday") = True Then
                    ElseIf dtNewStartDate.DayOfWeek = DayOfWeek.Thursday And oApp.oMember.bProp("Thursday") = True Then
                    ElseIf dtNewStartDate.DayOfWeek = DayOfWeek.Friday And oApp.oMember.bProp("Friday") = True Then
                    ElseIf dtNewStartDate.DayOfWeek = DayOfWeek.Saturday And oApp.oMember.bProp("Saturday") = True Then
                    ElseIf dtNewStartDate.DayOfWeek = DayOfWeek.Sunday And oApp.oMember.bProp("Sunday") = True Then
                    Else
                        dtNewStartDate = Nothing
                    End If
                End If

            Case 3
                dtNewStartDate = mdtAddTimeToDate(oApp.oMember.dtProp("TaskDate").Date.AddDays(14), oApp.oMember.dtProp("TaskDate"))

            Case 4  'monthly
                ' AddMonths clamps to the month's end, so a TaskDate on the 31st followed by a
                ' 30-day month gives the 30th. The time of day is kept.
                dtNewStartDate = oApp.oMember.dtProp("TaskDate").AddMonths(1)

            Case 5
                dtNewStartDate = oApp.oMember.dtProp("TaskDate").AddMonths(3)

            Case 6
                dtNewStartDate = oApp.oMember.dtProp("TaskDate").AddYears(1)

        End Select

        ' A date past SeriesEndDate, compared by calendar day, is dropped to the empty DateTime.
        If oApp.oMember.dtProp("SeriesEndDate") > Nothing Then
            If dtNewStartDate.Date > oApp.oMember.dtProp("SeriesEndDate").Date Then
                dtNewStartDate = Nothing
            End If
        End If

        oApp = Nothing

        Return dtNewStartDate

    End Function

    ''' <summary>
    ''' Saves one series element as a copy of the given appointment at dtDestinationDate and keeps
    ''' the original duration. With a source from 09:00 to 10:30, lSeconds is 5400, so a destination
    ''' of 14:00 gives a due time of 15:30. It returns 0 if the source cannot be loaded and
    ''' otherwise the ID from glSave.
    ''' </summary>
    Public Shared Function glWriteAppointmentSeriesElement(ByVal oClientInfo As ClientInfo, _
                                                      ByVal lAppointmentID As Integer, _
                                                      ByVal dtDestinationDate As DateTime) As Integer

        Dim lOwnerID As Integer
        Dim lReminder As Integer
        Dim lSeconds As Integer
        Dim lMemoID As Integer
        Dim lTaskClassID As Integer = 0
        Dim lAliasID As Integer = 0
        Dim lResourcePlanningID As Integer
        Dim lFlagID As Integer = 0
        Dim lTaskID As Integer
        Dim oApp As Appointment

        oApp = New Appointment
        lOwnerID = 0
        lReminder = 0
        lSeconds = 0
        lMemoID = 0
        lResourcePlanningID = 0


        If oApp.gbLoad(oClientInfo, lAppointmentID) = False Then
            Return 0
        End If

        lSeconds = DateDiff("s", oApp.oMember.dtProp("TaskDate"), oApp.oMember.dtProp("TaskDueDate"))

        oApp.oMember.Prop("TaskDate") = dtDestinationDate
        ' The copy is stored with TaskCycle 0, so the element itself carries no repeat rule.
        oApp.oMember.Prop("TaskCycle") = 0
        ' The date is read back from the member after assignment, so the due time is computed from
        ' the value actually stored in the property.
        dtDestinationDate = oApp.oMember.dtProp("TaskDate")
        dtDestinationDate = dtDestinationDate.AddSeconds(lSeconds)
        oApp.oMember.Prop("TaskDueDate") = dtDestinationDate
        ' TaskID is cleared before glSave, and the ID glSave returns is handed back to the caller.
        oApp.oMember.Prop("TaskID") = 0

        lTaskID = oApp.glSave(oClientInfo, False)

        oApp = Nothing

        Return lTaskID



    End Function


    ''' <summary>
    ''' Works like glWriteAppointmentSeriesElement and keeps the duration the same way. The only
    ''' difference is that TaskCycle stays as loaded, so the copy keeps the source's repeat
    ''' settings.
    ''' </summary>
    Public Shared Function glCopyAppointment(ByVal oClientInfo As ClientInfo, _
                                                      ByVal lAppointmentID As Integer, _
                                                      ByVal dtDestinationDate As DateTime) As Integer

        Dim lOwnerID As Integer
        Dim lReminder As Integer
        Dim lSeconds As Integer
        Dim lMemoID As Integer
        Dim lTaskClassID As Integer = 0
        Dim lAliasID As Integer = 0
        Dim lResourcePlanningID As Integer
        Dim lFlagID As Integer = 0
        Dim lTaskID As Integer
        Dim oApp As Appointment

        oApp = New Appointment
        lOwnerID = 0
        lReminder = 0
        lSeconds = 0
        lMemoID = 0
        lResourcePlanningID = 0


        If oApp.gbLoad(oClientInfo, lAppointmentID) = False Then
            Return 0
        End If

        lSeconds = DateDiff("s", oApp.oMember.dtProp("TaskDate"), oApp.oMember.dtProp("TaskDueDate"))

        oApp.oMember.Prop("TaskDate") = dtDestinationDate
        dtDestinationDate = oApp.oMember.dtProp("TaskDate")
        dtDestinationDate = dtDestinationDate.AddSeconds(lSeconds)
        oApp.oMember.Prop("TaskDueDate") = dtDestinationDate
        oApp.oMember.Prop("TaskID") = 0

        lTaskID = oApp.glSave(oClientInfo, False)

        oApp = Nothing

        Return lTaskID



    End Function

    ''' <summary>
    ''' Adds dtTime's hour, minute and second to dtFrom and drops milliseconds. Callers pass a
    ''' midnight date, so midnight plus 09:30:15 gives 09:30:15 on that day. A dtFrom that already
    ''' has a time would be shifted by the full amount.
    ''' </summary>
    Private Shared Function mdtAddTimeToDate(ByVal dtFrom As DateTime, _
                                             ByVal dtTime As DateTime) As DateTime

        Dim dtNew As DateTime

        dtNew = dtFrom
        dtNew = dtNew.AddHours(dtTime.Hour)
        dtNew = dtNew.AddMinutes(dtTime.Minute)
        dtNew = dtNew.AddSeconds(dtTime.Second)

        mdtAddTimeToDate = dtNew


    End Function

    ''' <summary>
    ''' Normalises a time string: an empty value gives "00:00:00", a value with no colon gets
    ''' ":00:00" appended, and any other value is returned unchanged.
    ''' </summary>
    Private Function msGetTimeFormat(ByVal sValue As String) As String

        Dim sFormat As String

        Try

            sFormat = "hh:mm:ss"

            If sValue = "" Then
                msGetTimeFormat = "00:00:00"
                Exit Function
            End If

            ' A bare hour such as "9" becomes "9:00:00". The hour is not zero-padded.
            If InStr(1, sValue, ":", True) = 0 Then
                sValue = sValue + ":00:00"
            End If

            msGetTimeFormat = sValue

        Catch ex As Exception

            ' Any exception makes the result an empty string.
            msGetTimeFormat = ""

        End Try


    End Function

End Class
