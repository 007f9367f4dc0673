' Schedules work on one resource against a time model of available windows, where amounts are
' seconds of available time. bLoad fills a lazily created property bag from the resource row;
' every scheduling method then reads ResourceID from that bag and gets a time model through
' glTimeModelID. gdtGetFirstAvailable and gdtGetLastAvailable snap a date onto a window edge.
' gdtGetStartEndDate and gdtGetEndStartDate consume an amount forward or backward through the
' windows, and mdGetAvailableAmount counts the available seconds between two dates.
' gdtGetStartBlockDate and gdtGetEndBlockDate combine these with planning allocations and absence
' rows to place a block of work.
Imports dorrador.Sys.Main.Dictionary

Public Class PPSResource
    ''' <summary>
    ''' Backing store for oMember; the property creates it on first access, so it is never read as
    ''' Nothing.
    ''' </summary>
    Private moMember As Sys.Tools.DynamicObject

    ''' <summary>
    ''' bLoad fills this same instance, and the scheduling methods read ResourceID, TimeModelID and
    ''' DefaultTimeModelID from it, so calling them before loading gives the 0 defaults.
    ''' </summary>
    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moMember Is Nothing Then
                moMember = New Sys.Tools.DynamicObject
            End If
            Return moMember
        End Get
    End Property

    ''' <summary>
    ''' Resolves the time model in order: the resource's TimeModelID, then its DefaultTimeModelID (0
    ''' counts as unset in both), then the PPS property DefaultTimeModelID. Every scheduling method
    ''' calls this first, so on a database without that property the first call inserts rows.
    ''' </summary>
    Public Function glTimeModelID(ByVal oclientinfo As Sys.Data.ClientInfo) As Integer
        Dim sSQL As String
        If oMember.lProp("TimeModelID", 0) <> 0 Then
            Return oMember.lProp("TimeModelID", 0)
        End If
        If oMember.lProp("DefaultTimeModelID", 0) <> 0 Then
            Return oMember.lProp("DefaultTimeModelID", 0)
        End If
        ' The "-1" default marks the PPS property as absent and triggers creation of a standard
        ' model below.
        Dim lTimeModelID As Integer = Sys.Tools.DataTypeFunctions.glCInt(PPSOrders.PPSOrderFunctions.gsGetPPSProperty(oclientinfo, "DefaultTimeModelID", "-1"))
        If lTimeModelID = -1 Then
            lTimeModelID = Sys.Data.RecordID.glGetNextRecordID(oclientinfo, "tdTimeModels")
            sSQL = "INSERT INTO tdTimeModels (TimeModelID,TimeModelDesc) VALUES (" & lTimeModelID & "," & Sys.Data.DataTools.gsStr2Sql("PPS Standard") & ")"
            Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSQL)
            ' Creates one entry per IsDay value 1 to 7, the same Monday=1 to Sunday=7 numbering
            ' the scheduling lookups use, each with its own ID from glGetNextRecordID.
            For i As Integer = 1 To 7
                sSQL = "INSERT INTO tdTimeModelEntries(TimeModelEntryID,TimeModelID,TimeModelEntryDesc,IsDay,IsDate, " &
                        "FromTime,ToTime,Available,ReasonID)  " &
                        "VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"
                ' Placeholders are filled by textual replacement, one value per token; a fresh
                ' entry ID is drawn on every pass of the loop.
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", Sys.Data.RecordID.glGetNextRecordID(oclientinfo, "tdTimeModelEntries"), True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$2$", lTimeModelID, True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$3$", Sys.Data.DataTools.gsStr2Sql(""), True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$4$", i, True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$5$", Sys.Data.DataTools.gsDateTime2Sql(Date.MinValue), True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$6$", Sys.Data.DataTools.gsTime2Sql(CDate("00:00:00")), True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$7$", Sys.Data.DataTools.gsTime2Sql(CDate("00:00:00")), True)
                ' Available gets -1, the true value that every window lookup filters on with
                ' Available=-1.
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$8$", -1, True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$9$", -1, True)
                Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSQL)
            Next i
            ' Storing the new ID as the PPS default makes later calls find it at the property read
            ' instead of creating another model.
            PPSOrders.PPSOrderFunctions.gbSetPPSProperty(oclientinfo, "DefaultTimeModelID", lTimeModelID)
        End If
        Return lTimeModelID
    End Function

    ''' <summary>
    ''' The left join adds the resource type's columns to the bag alongside the resource's own; the
    ''' work is done by the recordset overload.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal lResourceID As Integer) As Boolean
        Dim rs As Sys.Data.Recordset

        rs = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdResources left join tdResourceTypes on tdResources.ResourceTypeID = tdResourceTypes.ResourceTypeID", "ResourceID=" & lResourceID)
        Return bLoad(oclientinfo, rs)
    End Function
    ''' <summary>
    ''' Failures are reported through oclientinfo.oErrors and a False result rather than by
    ''' throwing.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal rs As Sys.Data.Recordset) As Boolean
        Try

            ' An empty recordset is not an error: the bag keeps whatever it held and True is
            ' returned.
            If Not rs.EOF Then
                If Not Sys.Data.DynamicObjectTools.gbInit(oMember, rs) Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen der Ressourceneigenschaften"))
                    bLoad = False
                    Exit Function
                End If

            End If


            bLoad = True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden der Ressourceneigenschaften:") & ex.Message)
            bLoad = False
        End Try

    End Function


    ''' <summary>
    ''' Finds the earliest start at or after dtStartDate where dAmount seconds fit. The candidate
    ''' starts at the first available time-model moment; if the allocation switch is on, it is
    ''' pushed past planning allocations that leave too little room; finally it is pushed past any
    ''' absence overlapping the work. Returns Date.MinValue after logging on an error.
    ''' </summary>
    Public Function gdtGetStartBlockDate(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal dtStartDate As Date, ByVal dAmount As Double, ByVal oSchedulingParams As Sys.Tools.DynamicObject) As Date
        Try
            Dim rsSchedulingItems As Sys.Data.Recordset
            Dim rsResourceAbsences As Sys.Data.Recordset
            Dim bCheckResourceAlocation As Boolean
            Dim bFound As Boolean
            Dim dblAchievedAmount As Double
            Dim dtProductionDate As Date
            Dim dtProductionStartDate As Date
            Dim dtProductionEndDate As Date
            Dim lTimeModelID As Integer
            Dim sFilterFree As String
            sFilterFree = ""
            lTimeModelID = glTimeModelID(oclientinfo)

            ' Restricts allocations to this resource and, when a start date is given, to those
            ' starting at or after it.
            sFilterFree = Sys.Data.DataTools.gsClauseAnd(sFilterFree, "ResourceID=" & oMember.lProp("ResourceID", 0))
            If dtStartDate <> Date.MinValue Then
                sFilterFree = Sys.Data.DataTools.gsClauseAnd(sFilterFree, "FromTime >= " & Sys.Data.DataTools.gsDateTime2Sql(dtStartDate))
            End If
            dtProductionStartDate = gdtGetFirstAvailable(oclientinfo, dtStartDate)
            ' Chief orders read their own switch; the 0 default leaves the allocation check off
            ' when the property is missing.
            If oSchedulingParams.bProp("IsChiefOrder", False) Then
                bCheckResourceAlocation = Sys.Tools.DataTypeFunctions.gbCBool(PPSOrders.PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseResourcePlaningAllocationChief", 0))
            Else
                bCheckResourceAlocation = Sys.Tools.DataTypeFunctions.gbCBool(PPSOrders.PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseResourcePlaningAllocation", 0))
            End If
            If bCheckResourceAlocation Then
                rsSchedulingItems = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdResourcePlanningAllocation", sFilterFree, , "FromTime")
                ' Allocations are taken in FromTime order, so the candidate start only moves
                ' forward across them.
                Do While Not rsSchedulingItems.EOF And Not bFound

                    ' Absences with Allocated=-1 that overlap, by strict comparison, the span from
                    ' the candidate start to this allocation's ToTime.
                    rsResourceAbsences = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdResourceAbsences", "ResourceID=" & oMember.lProp("ResourceID", 0) & " AND Allocated=-1 AND " & Sys.Data.DataTools.gsDateTime2Sql(dtProductionStartDate) & " < AllocTo  AND " & Sys.Data.DataTools.gsDateTime2Sql(rsSchedulingItems.Item("ToTime").dtValue) & " > AllocFrom ", , "AllocFrom")
                    If rsResourceAbsences.EOF Then
                        ' Quick wall-clock test first, then mdGetAvailableAmount counts only
                        ' time-model seconds. Example: candidate 08:00, dAmount 3600, allocation
                        ' at 10:00; 09:00 is before 10:00, so 08:00 to 10:00 is counted, and if
                        ' the model offers only 1800 seconds there the start jumps to the
                        ' allocation's ToTime.
                        If dtProductionStartDate.AddSeconds(dAmount) < rsSchedulingItems.Item("FromTime").dtValue Then
                            'ist ins Fenster
                            dblAchievedAmount = Me.mdGetAvailableAmount(oclientinfo, dtProductionStartDate, rsSchedulingItems.Item("FromTime").dtValue)
                            If dblAchievedAmount >= dAmount Then
                                bFound = True
                                Exit Do
                            Else
                                dtProductionStartDate = rsSchedulingItems.Item("ToTime").dtValue
                            End If
                        Else
                            ' The gap is too short on the wall clock; the start moves to the
                            ' allocation's end, but only if that lies later.
                            If rsSchedulingItems.Item("ToTime").dtValue > dtProductionStartDate Then
                                dtProductionStartDate = rsSchedulingItems.Item("ToTime").dtValue
                            End If
                        End If
                    Else
                        ' For each absence, the window runs from the earlier of the candidate
                        ' start and AllocFrom to the earlier of the allocation's ToTime and
                        ' AllocTo.
                        Do While Not rsResourceAbsences.EOF Or bFound
                            If dtProductionStartDate > rsResourceAbsences.Item("AllocFrom").dtValue Then
                                dtProductionDate = rsResourceAbsences.Item("AllocFrom").dtValue
                            Else
                                dtProductionDate = dtProductionStartDate
                            End If
                            If rsSchedulingItems.Item("ToTime").dtValue > rsResourceAbsences.Item("AllocTo").dtValue Then
                                dtProductionEndDate = rsResourceAbsences.Item("Allocto").dtValue
                            Else
                                dtProductionEndDate = rsSchedulingItems.Item("ToTime").dtValue
                            End If
                            dtProductionStartDate = dtProductionDate
                            ' Same fit test as in the absence-free case, applied to the window
                            ' built from the absence.
                            If dtProductionStartDate.AddSeconds(dAmount) < dtProductionEndDate Then
                                dblAchievedAmount = Me.mdGetAvailableAmount(oclientinfo, dtProductionStartDate, dtProductionEndDate)
                                If dblAchievedAmount >= dAmount Then
                                    bFound = True
                                    Exit Do
                                End If
                                ' Not enough available time in the window, so the search continues
                                ' from its end.
                                dtProductionStartDate = dtProductionEndDate
                            Else
                                If dtProductionEndDate > dtProductionStartDate Then
                                    dtProductionStartDate = dtProductionEndDate
                                End If
                            End If
                            rsResourceAbsences.MoveNext()
                        Loop
                    End If
                    rsSchedulingItems.MoveNext()
                Loop
            End If
            'ist nicht Fenster
            bFound = False
            ' bFound is reset, so this absence pass runs on every candidate, including one
            ' accepted in the allocation walk.
            Do While Not bFound

                ' Checks absences overlapping the span from the candidate to the end computed for
                ' dAmount; if none, the candidate is returned. Otherwise it moves to the AllocTo
                ' of the earliest overlapping absence and the query runs again. Example: candidate
                ' 08:00, end 10:00, absence 09:00 to 11:00 gives candidate 11:00.
                rsResourceAbsences = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdResourceAbsences", "ResourceID=" & oMember.lProp("ResourceID", 0) & " AND Allocated=-1 AND " & Sys.Data.DataTools.gsDateTime2Sql(dtProductionStartDate) & " < AllocTo  AND " & Sys.Data.DataTools.gsDateTime2Sql(gdtGetStartEndDate(oclientinfo, dtProductionStartDate, dAmount)) & " > AllocFrom ", , "AllocFrom")
                If rsResourceAbsences.EOF Then
                    bFound = True
                    Return dtProductionStartDate
                End If
                dtProductionStartDate = rsResourceAbsences.Item("AllocTo").dtValue

                rsResourceAbsences.MoveNext()
            Loop
            Return dtProductionStartDate
        Catch ex As Exception
            ' Date.MinValue is the failure result here, and the reason is in oclientinfo.oErrors.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Ermitteln der Ressource aus der Gruppe:") & ex.Message)
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Consumes dAmount seconds of available windows from dtCheckStartDate forward, day by day, and
    ''' returns the moment the amount runs out. Example: start Mon 07:00, windows 08:00 to 12:00 and
    ''' 13:00 to 17:00, dAmount 18000: the first window uses 14400, leaving 3600, so the result is
    ''' 13:00 + 3600 = Mon 14:00. An amount of 0 or less returns dtCheckStartDate unchanged.
    ''' </summary>
    Public Function gdtGetStartEndDate(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal dtCheckStartDate As Date, ByVal dAmount As Double) As Date
        Dim dtProductionDate As Date
        Dim dAmountNeeded As Double
        Dim rsStartDates As Sys.Data.Recordset
        Dim ua As DayOfWeek
        Dim iDayOfWeek As Integer
        Dim lTimeModelID As Integer
        Dim dtProductionStartDate As Date
        Dim dtProductionEndDate As Date
        Dim iDayCount As Integer
        Dim dtTempDate As Date
        Dim dtTmpDate As Date
        Dim tsDiff As TimeSpan


        ' Date.MinValue means no start, so it passes straight through.
        If dtCheckStartDate = Date.MinValue Then
            Return Date.MinValue
        End If
        lTimeModelID = glTimeModelID(oclientinfo)

        dAmountNeeded = dAmount
        dtProductionDate = dtCheckStartDate
        Do While dAmountNeeded > 0
            ' Maps .NET DayOfWeek (Sunday=0) to the model's IsDay numbering, where Sunday is 7.
            Select Case dtProductionDate.DayOfWeek
                Case DayOfWeek.Monday
                    iDayOfWeek = 1
                Case DayOfWeek.Tuesday
                    iDayOfWeek = 2
                Case DayOfWeek.Wednesday
                    iDayOfWeek = 3
                Case DayOfWeek.Thursday
                    iDayOfWeek = 4
                Case DayOfWeek.Friday
                    iDayOfWeek = 5
                Case DayOfWeek.Saturday
                    iDayOfWeek = 6
                Case DayOfWeek.Sunday
                    iDayOfWeek = 7
                Case Else
                    iDayOfWeek = 0
            End Select
            ' A result other than "0" means the date has its own entries; then only that date's
            ' available entries are used and the weekday pattern is ignored, so a date whose
            ' entries are all unavailable yields no windows.
            If Sys.Data.DataMethods.gsGetDBValueCache(oclientinfo, "TimeModelEntryID", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionDate)) <> "0" Then
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND Available=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionDate), , "FromTime")
            Else
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=" & iDayOfWeek & " AND Available=-1", , "FromTime")
            End If
            Do While Not rsStartDates.EOF
                ' Window dates are built from dtCheckStartDate plus iDayCount, with iDayCount
                ' counting the days scanned so far.
                dtTempDate = dtCheckStartDate.AddDays(iDayCount)
                dtProductionStartDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtTempDate.Date & " " & rsStartDates.Item("FromTime").dtTimeValue)
                dtProductionEndDate = rsStartDates.Item("ToTime").dtValue
                ' A ToTime equal to 1.1.1900 makes the window end on the following day at ToTime's
                ' time of day.
                If dtProductionEndDate = Sys.Tools.DataTypeFunctions.gdtCDate("1.1.1900") Then
                    dtTempDate = dtCheckStartDate.Date
                    dtTmpDate = dtTempDate.AddDays(iDayCount)
                    dtProductionEndDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtTmpDate.AddDays(1) & " " & rsStartDates.Item("ToTime").dtTimeValue)
                Else
                    dtTmpDate = dtCheckStartDate.Date
                    dtProductionEndDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtTmpDate.AddDays(iDayCount) & " " & rsStartDates.Item("ToTime").dtTimeValue)
                End If

                ' On the first day, a window that is already running is clipped to start at
                ' dtCheckStartDate.
                If iDayCount = 0 Then
                    If dtCheckStartDate.TimeOfDay > dtProductionStartDate.TimeOfDay Then
                        dtProductionStartDate = dtCheckStartDate
                    End If
                End If
                ' Windows ending at or before the check start are skipped.
                If dtCheckStartDate < dtProductionEndDate Then
                    tsDiff = (dtProductionEndDate - dtProductionStartDate)
                    ' A window shorter than the remaining amount is used up whole; otherwise the
                    ' result lies inside it at window start plus the remainder.
                    If tsDiff.TotalSeconds < dAmountNeeded Then
                        dtProductionDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionDate.Date & " " & dtProductionEndDate.TimeOfDay.ToString)
                        dAmountNeeded = dAmountNeeded - (dtProductionEndDate - dtProductionStartDate).TotalSeconds
                    Else
                        dtProductionDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionDate.Date & " " & dtProductionStartDate.TimeOfDay.ToString)
                        dtProductionDate = dtProductionDate.AddSeconds(dAmountNeeded)
                        dAmountNeeded = 0
                        Exit Do
                    End If
                End If
                rsStartDates.MoveNext()
            Loop
            ' Not finished today, so scanning continues from midnight of the next day.
            If dAmountNeeded > 0 Then
                dtTmpDate = dtProductionDate.AddDays(1)
                dtProductionDate = dtTmpDate.Date
            End If
            iDayCount = iDayCount + 1
        Loop
        Return dtProductionDate
    End Function

    ''' <summary>
    ''' Returns dtCheckStartDate if it lies inside an available window, else the start of the next
    ''' window, scanning forward day by day. Example: windows 08:00 to 12:00 and 13:00 to 17:00; a
    ''' check at 09:00 returns 09:00, and a check at 12:30 returns 13:00.
    ''' </summary>
    Public Function gdtGetFirstAvailable(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal dtCheckStartDate As Date) As Date
        Dim dtProductionStartDate As Date
        Dim bFound As Boolean
        Dim rsStartDates As Sys.Data.Recordset
        Dim ua As DayOfWeek
        Dim iDayOfWeek As Integer
        Dim lTimeModelID As Integer

        lTimeModelID = glTimeModelID(oclientinfo)

        dtProductionStartDate = dtCheckStartDate
        Do While Not bFound
            Select Case dtProductionStartDate.DayOfWeek
                Case DayOfWeek.Monday
                    iDayOfWeek = 1
                Case DayOfWeek.Tuesday
                    iDayOfWeek = 2
                Case DayOfWeek.Wednesday
                    iDayOfWeek = 3
                Case DayOfWeek.Thursday
                    iDayOfWeek = 4
                Case DayOfWeek.Friday
                    iDayOfWeek = 5
                Case DayOfWeek.Saturday
                    iDayOfWeek = 6
                Case DayOfWeek.Sunday
                    iDayOfWeek = 7
                Case Else
                    iDayOfWeek = 0
            End Select
            If Sys.Data.DataMethods.gsGetDBValueCache(oclientinfo, "TimeModelEntryID", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionStartDate)) <> "0" Then
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND Available=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionStartDate), , "FromTime")
            Else
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=" & iDayOfWeek & " AND Available=-1", , "FromTime")
            End If
            Dim dtProductionEndDate As Date
            Dim dtProductionStartDate1 As Date
            Do While Not rsStartDates.EOF And Not bFound
                ' A ToTime equal to 1.1.1900 makes the window run to the next midnight.
                If rsStartDates.Item("ToTime").dtValue = Sys.Tools.DataTypeFunctions.gdtCDate("1.1.1900") Then
                    dtProductionEndDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionStartDate.Date.AddDays(1))
                Else
                    dtProductionEndDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionStartDate.Date & " " & rsStartDates.Item("ToTime").dtValue.TimeOfDay.ToString)
                End If
                dtProductionStartDate1 = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionStartDate.Date & " " & rsStartDates.Item("FromTime").dtValue.TimeOfDay.ToString)
                ' A window starting after the check wins with its own start; otherwise a window
                ' still open at the check returns the check itself.
                If dtProductionStartDate1 > dtCheckStartDate Then
                    dtProductionStartDate = dtProductionStartDate1
                    bFound = True
                    Exit Do
                ElseIf dtProductionEndDate > dtCheckStartDate Then
                    dtProductionStartDate = dtCheckStartDate
                    bFound = True
                    Exit Do
                End If
                rsStartDates.MoveNext()
            Loop
            If Not bFound Then
                ' No usable window on this day; the scan moves to the next midnight, where any
                ' window starts after the check, so the first one found is taken.
                dtProductionStartDate = dtProductionStartDate.AddDays(1).Date
            End If
        Loop
        Return dtProductionStartDate
    End Function

    ''' <summary>
    ''' Backward mirror of gdtGetStartBlockDate: it finds the latest end at or before dtEndDate. It
    ''' snaps to the last available moment and, with the allocation switch on, walks allocations by
    ''' descending ToTime. The candidate is returned after that walk with no separate absence-only
    ''' pass.
    ''' </summary>
    Public Function gdtGetEndBlockDate(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal dtEndDate As Date, ByVal dAmount As Double, ByVal oSchedulingParams As Sys.Tools.DynamicObject) As Date
        Try
            Dim rsSchedulingItems As Sys.Data.Recordset
            Dim rsResourceAbsences As Sys.Data.Recordset
            Dim bCheckResourceAlocation As Boolean
            Dim bFound As Boolean
            Dim dblAchievedAmount As Double
            Dim dtProductionDate As Date
            Dim dtProductionStartDate As Date
            Dim dtProductionEndDate As Date
            Dim lTimeModelID As Integer
            Dim sFilterFree As String
            sFilterFree = ""
            lTimeModelID = glTimeModelID(oclientinfo)

            ' Restricts allocations to this resource and, when an end date is given, to those
            ' ending at or before it.
            sFilterFree = Sys.Data.DataTools.gsClauseAnd(sFilterFree, "ResourceID=" & oMember.lProp("ResourceID", 0))
            If dtEndDate <> Date.MinValue Then
                sFilterFree = Sys.Data.DataTools.gsClauseAnd(sFilterFree, "ToTime <= " & Sys.Data.DataTools.gsDateTime2Sql(dtEndDate))
            End If
            ' The candidate end starts at the latest available time-model moment at or before
            ' dtEndDate.
            dtProductionEndDate = gdtGetLastAvailable(oclientinfo, dtEndDate)
            If oSchedulingParams.bProp("IsChiefOrder", False) Then
                bCheckResourceAlocation = Sys.Tools.DataTypeFunctions.gbCBool(PPSOrders.PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseResourcePlaningAllocationChief", 0))
            Else
                bCheckResourceAlocation = Sys.Tools.DataTypeFunctions.gbCBool(PPSOrders.PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseResourcePlaningAllocation", 0))
            End If

            If bCheckResourceAlocation Then
                rsSchedulingItems = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdResourcePlanningAllocation", sFilterFree, , "ToTime desc")
                Do While Not rsSchedulingItems.EOF And Not bFound
                    ' Selects absences with Allocated=-1 lying strictly between this allocation's
                    ' FromTime and the candidate end, latest AllocFrom first.
                    rsResourceAbsences = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdResourceAbsences", "ResourceID=" & oMember.lProp("ResourceID", 0) & " AND Allocated=-1 AND " & Sys.Data.DataTools.gsDateTime2Sql(dtProductionEndDate) & " > AllocTo  AND " & Sys.Data.DataTools.gsDateTime2Sql(rsSchedulingItems.Item("FromTime").dtValue) & " < AllocFrom ", , "AllocFrom desc")
                    If rsResourceAbsences.EOF Then
                        ' Mirror of the forward fit test: the end minus dAmount must still
                        ' fall after the allocation end.
                        If dtProductionEndDate.AddSeconds(-1 * dAmount) > rsSchedulingItems.Item("ToTime").dtValue Then
                            'ist ins Fenster
                            dblAchievedAmount = Me.mdGetAvailableAmount(oclientinfo, rsSchedulingItems.Item("ToTime").dtValue, dtProductionEndDate)
                            ' The gap after this allocation holds enough model time, so the search
                            ' stops; otherwise the end moves back to the allocation's start.
                            If dblAchievedAmount >= dAmount Then
                                bFound = True
                                Exit Do
                            Else
                                dtProductionEndDate = rsSchedulingItems.Item("FromTime").dtValue
                            End If
                        Else
                            ' The gap is too short on the wall clock; the end moves back to the
                            ' allocation's start, but only if that lies earlier.
                            If rsSchedulingItems.Item("FromTime").dtValue < dtProductionEndDate Then
                                dtProductionEndDate = rsSchedulingItems.Item("FromTime").dtValue
                            End If
                        End If
                    Else
                        ' For each absence, the window runs from the later of the allocation's
                        ' FromTime and AllocFrom to the later of the candidate end and AllocTo.
                        Do While Not rsResourceAbsences.EOF Or bFound
                            If dtProductionEndDate < rsResourceAbsences.Item("Allocto").dtValue Then
                                dtProductionDate = rsResourceAbsences.Item("Allocto").dtValue
                            Else
                                dtProductionDate = dtProductionEndDate
                            End If
                            If rsSchedulingItems.Item("FromTime").dtValue < rsResourceAbsences.Item("AllocFrom").dtValue Then
                                dtProductionStartDate = rsResourceAbsences.Item("AllocFrom").dtValue
                            Else
                                dtProductionStartDate = rsSchedulingItems.Item("FromTime").dtValue
                            End If
                            dtProductionEndDate = dtProductionDate
                            ' Backward fit test: dAmount seconds before the end must still fall
                            ' after the window start before the available seconds are counted.
                            If dtProductionEndDate.AddSeconds(-1 * dAmount) > dtProductionStartDate Then
                                dblAchievedAmount = Me.mdGetAvailableAmount(oclientinfo, dtProductionStartDate, dtProductionEndDate)
                                If dblAchievedAmount >= dAmount Then
                                    bFound = True
                                    Exit Do
                                End If
                                dtProductionEndDate = dtProductionStartDate
                            Else
                                If dtProductionStartDate < dtProductionEndDate Then
                                    dtProductionEndDate = dtProductionStartDate
                                End If
                            End If
                            rsResourceAbsences.MoveNext()
                        Loop
                    End If
                    rsSchedulingItems.MoveNext()
                Loop
            End If
            Return dtProductionEndDate
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Ermitteln der Ressource aus der Gruppe:") & ex.Message)
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Consumes dAmount seconds of available windows backward from dtCheckEndDate and returns the
    ''' moment where the work must start. Example: end Mon 17:00, windows 08:00 to 12:00 and 13:00
    ''' to 17:00, dAmount 18000: the later window gives 14400, leaving 3600, so the result is 12:00
    ''' - 3600 = Mon 11:00.
    ''' </summary>
    Public Function gdtGetEndStartDate(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal dtCheckEndDate As Date, ByVal dAmount As Double) As Date
        Dim dtProductionDate As Date
        Dim iDayCount As Integer
        Dim dAmountNeeded As Double
        Dim rsStartDates As Sys.Data.Recordset
        Dim ua As DayOfWeek
        Dim iDayOfWeek As Integer
        Dim lTimeModelID As Integer
        Dim dtProductionStartDate As Date
        Dim dtProductionEndDate As Date
        Dim tsDiff As TimeSpan

        lTimeModelID = glTimeModelID(oclientinfo)
        dAmountNeeded = dAmount
        dtProductionDate = dtCheckEndDate
        Do While dAmountNeeded > 0
            ' Subtracting one second picks the day the end belongs to, so an end at exactly
            ' midnight counts toward the previous day.
            Select Case dtProductionDate.AddSeconds(-1).DayOfWeek
                Case DayOfWeek.Monday
                    iDayOfWeek = 1
                Case DayOfWeek.Tuesday
                    iDayOfWeek = 2
                Case DayOfWeek.Wednesday
                    iDayOfWeek = 3
                Case DayOfWeek.Thursday
                    iDayOfWeek = 4
                Case DayOfWeek.Friday
                    iDayOfWeek = 5
                Case DayOfWeek.Saturday
                    iDayOfWeek = 6
                Case DayOfWeek.Sunday
                    iDayOfWeek = 7
                Case Else
                    iDayOfWeek = 0
            End Select
            ' Date-specific entries override the weekday pattern, tested on the same shifted date
            ' as the weekday.
            If Sys.Data.DataMethods.gsGetDBValueCache(oclientinfo, "TimeModelEntryID", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionDate.AddSeconds(-1))) <> "0" Then
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND Available=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionDate.AddSeconds(-1)), , "FromTime")
            Else
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=" & iDayOfWeek & " AND Available=-1", , "FromTime")
            End If
            ' Starting from the last row and moving back takes the day's windows latest first.
            If Not rsStartDates.EOF Then
                rsStartDates.MoveLast()
            End If
            Do While Not rsStartDates.BOF
                ' Window dates come from the check end's day minus iDayCount, not from
                ' dtProductionDate.
                dtProductionStartDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtCheckEndDate.AddSeconds(-1).Date.AddDays(-1 * iDayCount) & " " & rsStartDates.Item("FromTime").dtTimeValue)
                If rsStartDates.Item("ToTime").dtValue = Sys.Tools.DataTypeFunctions.gdtCDate("1.1.1900") Then
                    dtProductionEndDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtCheckEndDate.AddSeconds(-1).Date.AddDays(-1 * iDayCount + 1))
                Else
                    dtProductionEndDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtCheckEndDate.AddSeconds(-1).Date.AddDays(-1 * iDayCount) & " " & rsStartDates.Item("ToTime").dtValue.TimeOfDay.ToString)
                End If
                ' On the first day, a window reaching past the check end is clipped to end there.
                If iDayCount = 0 Then
                    If dtCheckEndDate < dtProductionEndDate Then
                        dtProductionEndDate = dtCheckEndDate
                    End If
                End If
                ' Only windows starting before the check end contribute.
                If dtCheckEndDate > dtProductionStartDate Then
                    tsDiff = (dtProductionEndDate - dtProductionStartDate)
                    ' A window shorter than the remaining amount is used up whole; otherwise the
                    ' result lies inside it at window end minus the remainder.
                    If tsDiff.TotalSeconds < dAmountNeeded Then
                        dtProductionDate = dtProductionStartDate
                        dAmountNeeded = dAmountNeeded - (dtProductionEndDate - dtProductionStartDate).TotalSeconds
                    Else
                        dtProductionDate = dtProductionEndDate
                        dtProductionDate = dtProductionDate.AddSeconds(-1 * dAmountNeeded)
                        dAmountNeeded = 0
                        Exit Do
                    End If
                End If
                rsStartDates.MovePrevious()
            Loop
            ' Sets the date to the midnight that opens the day just scanned, so the next pass's
            ' one-second shift selects the day before.
            If dAmountNeeded > 0 Then
                dtProductionDate = dtCheckEndDate.AddSeconds(-1).Date.AddDays(-1 * iDayCount)
            End If
            iDayCount = iDayCount + 1
        Loop
        Return dtProductionDate
    End Function

    ''' <summary>
    ''' Returns dtCheckEndDate if it lies inside an available window, else the end of the closest
    ''' earlier window, scanning backward day by day. Example: windows 08:00 to 12:00 and 13:00 to
    ''' 17:00; a check at 12:30 returns 12:00, and a check at 15:00 returns 15:00.
    ''' </summary>
    Public Function gdtGetLastAvailable(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal dtCheckEndDate As Date) As Date
        Dim dtProductionEndDate As Date
        Dim bFound As Boolean
        Dim rsStartDates As Sys.Data.Recordset
        Dim ua As DayOfWeek
        Dim iDayOfWeek As Integer
        Dim lTimeModelID As Integer

        lTimeModelID = glTimeModelID(oclientinfo)

        dtProductionEndDate = dtCheckEndDate
        Do While Not bFound
            Select Case dtProductionEndDate.AddSeconds(-1).DayOfWeek
                Case DayOfWeek.Monday
                    iDayOfWeek = 1
                Case DayOfWeek.Tuesday
                    iDayOfWeek = 2
                Case DayOfWeek.Wednesday
                    iDayOfWeek = 3
                Case DayOfWeek.Thursday
                    iDayOfWeek = 4
                Case DayOfWeek.Friday
                    iDayOfWeek = 5
                Case DayOfWeek.Saturday
                    iDayOfWeek = 6
                Case DayOfWeek.Sunday
                    iDayOfWeek = 7
                Case Else
                    iDayOfWeek = 0
            End Select
            If Sys.Data.DataMethods.gsGetDBValueCache(oclientinfo, "TimeModelEntryID", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionEndDate.AddSeconds(-1))) <> "0" Then
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND Available=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtProductionEndDate.AddSeconds(-1)), , "FromTime")
            Else
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=" & iDayOfWeek & " AND Available=-1", , "FromTime")
            End If
            Dim dtProductionEndDate1 As Date
            Dim dtProductionStartDate As Date
            If Not rsStartDates.EOF Then
                rsStartDates.MoveLast()
            End If
            Do While Not rsStartDates.BOF And Not bFound
                ' A ToTime equal to 1.1.1900 makes the window run to the midnight after the day
                ' being scanned.
                If rsStartDates.Item("ToTime").dtValue = Sys.Tools.DataTypeFunctions.gdtCDate("1.1.1900") Then
                    dtProductionEndDate1 = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionEndDate.AddSeconds(-1).Date.AddDays(1))
                Else
                    dtProductionEndDate1 = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionEndDate.AddSeconds(-1).Date & " " & rsStartDates.Item("ToTime").dtValue.TimeOfDay.ToString)
                End If
                dtProductionStartDate = Sys.Tools.DataTypeFunctions.gdtCDate(dtProductionEndDate.AddSeconds(-1).Date & " " & rsStartDates.Item("FromTime").dtValue.TimeOfDay.ToString)
                ' A window ending before the check wins with its own end; otherwise a window
                ' already started returns the check itself.
                If dtProductionEndDate1 < dtCheckEndDate Then
                    dtProductionEndDate = dtProductionEndDate1
                    bFound = True
                    Exit Do
                ElseIf dtProductionStartDate < dtCheckEndDate Then
                    dtProductionEndDate = dtCheckEndDate
                    bFound = True
                    Exit Do
                End If
                rsStartDates.MovePrevious()
            Loop
            If Not bFound Then
                ' No usable window on this day; the date drops to that day's midnight, and the
                ' next one-second shift moves the scan to the previous day.
                dtProductionEndDate = dtProductionEndDate.AddSeconds(-1).Date
            End If
        Loop
        Return dtProductionEndDate
    End Function

    ''' <summary>
    ''' Sums the available seconds of time-model windows overlapping the span from dtStartDate to
    ''' dtEndDate. Example: Mon 10:00 to 15:00 with windows 08:00 to 12:00 and 13:00 to 17:00 gives
    ''' 7200 + 7200 = 14400.
    ''' </summary>
    Private Function mdGetAvailableAmount(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal dtStartDate As Date, ByVal dtEndDate As Date) As Double
        Dim dblReturnValue As Double
        Dim dtEndTime As Date
        Dim dtStartTime As Date
        Dim iDiff As Integer
        Dim iScanDay As Integer
        Dim rsStartDates As Sys.Data.Recordset
        Dim iDayOfWeek As Integer
        Dim lTimeModelID As Integer

        lTimeModelID = glTimeModelID(oclientinfo)

        ' Counts whole days from the start's midnight to the end; Mon 10:00 to Wed 09:00 gives 2,
        ' so days 0 to 2 are scanned.
        iDiff = dtEndDate.Subtract(dtStartDate.Date).Days
        For iScanDay = 0 To iDiff
            Dim ua As DayOfWeek
            Select Case dtStartDate.AddDays(iScanDay).DayOfWeek
                Case DayOfWeek.Monday
                    iDayOfWeek = 1
                Case DayOfWeek.Tuesday
                    iDayOfWeek = 2
                Case DayOfWeek.Wednesday
                    iDayOfWeek = 3
                Case DayOfWeek.Thursday
                    iDayOfWeek = 4
                Case DayOfWeek.Friday
                    iDayOfWeek = 5
                Case DayOfWeek.Saturday
                    iDayOfWeek = 6
                Case DayOfWeek.Sunday
                    iDayOfWeek = 7
                Case Else
                    iDayOfWeek = 0
            End Select
            ' Date-specific entries replace the weekday pattern for that calendar day, as in the
            ' other window lookups.
            If Sys.Data.DataMethods.gsGetDBValueCache(oclientinfo, "TimeModelEntryID", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtStartDate.AddDays(iScanDay).Date)) <> "0" Then
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=-1 AND Available=-1 AND IsDate=" & Sys.Data.DataTools.gsDate2Sql(dtStartDate.AddDays(iScanDay).Date), , "FromTime")
            Else
                rsStartDates = Sys.Data.DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID & " AND IsDay=" & iDayOfWeek & " AND Available=-1", , "FromTime")
            End If
            Do While Not rsStartDates.EOF
                dtStartTime = Sys.Tools.DataTypeFunctions.gdtCDate(dtStartDate.AddDays(iScanDay).Date & " " & rsStartDates.Item("FromTime").dtTimeValue)
                dtEndTime = rsStartDates.Item("ToTime").dtValue
                ' A ToTime equal to 1.1.1900 makes the window end on the following day at ToTime's
                ' time of day.
                If dtEndTime = Sys.Tools.DataTypeFunctions.gdtCDate("1.1.1900") Then
                    dtEndTime = Sys.Tools.DataTypeFunctions.gdtCDate(dtStartDate.Date.AddDays(iScanDay).AddDays(1) & " " & rsStartDates.Item("ToTime").dtTimeValue)
                Else
                    dtEndTime = Sys.Tools.DataTypeFunctions.gdtCDate(dtStartDate.Date.AddDays(iScanDay) & " " & rsStartDates.Item("ToTime").dtTimeValue)
                End If
                If iDiff = 0 Then
                    ' Within one day, a window counts only its overlap with the range.
                    If dtStartDate <= dtStartTime And dtEndDate >= dtEndTime Then
                        dblReturnValue = dblReturnValue + (dtEndTime - dtStartTime).TotalSeconds
                    End If
                    If dtStartDate > dtStartTime And dtStartDate < dtEndTime And dtEndDate >= dtEndTime Then
                        dblReturnValue = dblReturnValue + (dtEndTime - dtStartDate).TotalSeconds
                    End If
                    If dtStartDate <= dtStartTime And dtEndDate > dtStartTime And dtEndDate < dtEndTime Then
                        dblReturnValue = dblReturnValue + (dtEndDate - dtStartTime).TotalSeconds
                    End If
                    If dtStartDate > dtStartTime And dtEndDate < dtEndTime Then
                        dblReturnValue = dblReturnValue + (dtEndDate - dtStartDate).TotalSeconds
                    End If
                Else
                    ' The first day counts each window ending after the start, from the later of
                    ' its start and dtStartDate.
                    If iScanDay = 0 Then
                        If dtStartDate < dtEndTime Then
                            If dtStartDate < dtStartTime Then
                                dblReturnValue = dblReturnValue + (dtEndTime - dtStartTime).TotalSeconds
                            Else
                                dblReturnValue = dblReturnValue + (dtEndTime - dtStartDate).TotalSeconds
                            End If

                        End If
                    ElseIf iScanDay = iDiff Then
                        ' The last day counts each window starting before the end, up to the
                        ' earlier of its end and dtEndDate.
                        If dtEndDate > dtStartTime Then

                            If dtEndDate > dtEndTime Then
                                dblReturnValue = dblReturnValue + (dtEndTime - dtStartTime).TotalSeconds
                            Else
                                dblReturnValue = dblReturnValue + (dtEndDate - dtStartTime).TotalSeconds
                            End If
                        End If
                    Else
                        ' Days strictly between the first and last count every available window in
                        ' full.
                        dblReturnValue = dblReturnValue + (dtEndTime - dtStartTime).TotalSeconds
                    End If
                End If
                rsStartDates.MoveNext()
            Loop
        Next iScanDay
        Return dblReturnValue
    End Function

End Class
