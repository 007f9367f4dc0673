' Schedules production orders per user in tsTempPPSScheduling and in temporary resource plannings.
' gbCreatePPSOrderSchedulingEntries must run first. It clears the user's old rows and plannings
' for the order and inserts one row per product or component position and per time row of time
' positions, descending into kept-together sub-orders. gbSetPPSOrderSchedulingValues then loads
' the order, opens a temporary planning and has mbSetSchedulingValues walk the position tree
' forward or backward, placing time rows on resources through mbSetScheduling and mbGetDates. Rows
' keyed by user, order and position, plus dates on in-memory positions, carry state between steps;
' other functions trim or remove plannings, create work plans and convert time units.
Imports dorrador.BusinessTasks.Resources
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions


''' <summary>
''' Holds only Shared functions and no fields, so all state lives in the database tables and in the
''' PPSOrder objects passed in. Failures are reported by a False or 0 return, in most functions
''' together with a translated message added to oclientinfo.oErrors, and callers test the return
''' value to stop their own work.
''' </summary>
Public Class PPSOrderScheduleFunctions


#Region "Öffentliche Funktionen"

    '################################################################################################################################

    Public Shared Function gbCreatePPSOrderSchedulingEntries(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer, ByVal cQuantity As Decimal) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierung neu vornehmen
        '                über cQuantity wir die gewünschte Auftragsmenge übergeben (im Unterauftrag die benötigte Menge)
        '***************************************************************************************************
        Return gbCreatePPSOrderSchedulingEntries(oclientinfo, lPPSOrderID, cQuantity, 0)
    End Function

    ''' <summary>
    ''' Forwards with position id 0, which makes mbCreateSchedulingEntries take every position of
    ''' the order instead of the subtree of one position.
    ''' </summary>
    Public Shared Function gbCreatePPSOrderSchedulingEntries(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer, ByVal cQuantity As Decimal, ByVal lShowPPSOrderID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierung neu vornehmen
        '                über cQuantity wir die gewünschte Auftragsmenge übergeben (im Unterauftrag die benötigte Menge)
        '***************************************************************************************************
        Return gbCreatePPSOrderSchedulingEntries(oclientinfo, lPPSOrderID, cQuantity, lShowPPSOrderID, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the user's temporary scheduling rows for one order. The delete must come first:
    ''' mbCreateSchedulingEntries only inserts, so a second run without it would leave duplicate
    ''' rows for the same positions. cQuantity scales every position's base quantity.
    ''' lShowPPSOrderID (0 means the order itself) tags the rows so sub-order rows can be found
    ''' under the order being shown. A non-zero lPPSOrderPosID limits the rows to that position and
    ''' the positions numbered below it. No dates are computed here; gbSetPPSOrderSchedulingValues
    ''' does that afterwards.
    ''' </summary>
    Public Shared Function gbCreatePPSOrderSchedulingEntries(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer, ByVal cQuantity As Decimal, ByVal lShowPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierung neu vornehmen
        '                über cQuantity wir die gewünschte Auftragsmenge übergeben (im Unterauftrag die benötigte Menge)
        '***************************************************************************************************
        Try
            'erst die bisherigen Terminierungsinformationen löschen 
            If mbDeleteSchedulingEntries(oclientinfo, lPPSOrderID) = False Then Return False
            'neue Informationen erzeugen
            If mbCreateSchedulingEntries(oclientinfo, lPPSOrderID, cQuantity, lShowPPSOrderID, lPPSOrderPosID) = False Then Return False
            Return True
        Catch ex As Exception
            ' Any exception ends in False with the message in oErrors; rows or plannings already
            ' written before the exception stay in place until the next delete.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Erzeugen der Terminierungsinformationen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shortest overload: Nothing as date means the order's own NextStartdate or NextEnddate
    ''' becomes the anchor, and the planning direction comes from the order.
    ''' </summary>
    Public Shared Function gbSetPPSOrderSchedulingValues(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierungswerte im Temp - Plan setzen
        'Parameter: 	byval oclientinfo,ByVal lPPSOrderID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Return gbSetPPSOrderSchedulingValues(oclientinfo, lPPSOrderID, Nothing)
    End Function


    ''' <summary>
    ''' -1 is the marker for taking PlanningType from the order; any other value forces the
    ''' direction, 0 meaning forward and every other value backward.
    ''' </summary>
    Public Shared Function gbSetPPSOrderSchedulingValues(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
    ByVal lPPSOrderID As Integer, ByVal dtParamDate As Date) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierungswerte im Temp - Plan setzen
        'Parameter: 	byval oclientinfo,ByVal lPPSOrderID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Return gbSetPPSOrderSchedulingValues(oclientinfo, lPPSOrderID, dtParamDate, -1)
    End Function

    Public Shared Function gbSetPPSOrderSchedulingValues(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
        ByVal lPPSOrderID As Integer, ByVal dtParamDate As Date, ByVal lParamPlanningType As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierungswerte im Temp - Plan setzen
        'Parameter: 	byval oclientinfo,ByVal lPPSOrderID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Dim dtReturnDate As Date

        ' dtReturnDate is a throwaway local here; the computed order date is only visible to
        ' callers of the longer overloads.
        Return gbSetPPSOrderSchedulingValues(oclientinfo, lPPSOrderID, dtParamDate, lParamPlanningType, dtReturnDate)
    End Function


    Public Shared Function gbSetPPSOrderSchedulingValues(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
        ByVal lPPSOrderID As Integer, ByVal dtParamDate As Date, ByVal lParamPlanningType As Integer, ByRef dtReturnDate As Date) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierungswerte im Temp - Plan setzen
        'Parameter: 	byval oclientinfo,ByVal lPPSOrderID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Dim dtOrderStartDate, dtOrderEndDate As Date
        ' The order start and end bounds are fresh locals holding Nothing, which
        ' mbGetScheduledDates needs in order to compute the bounds from scratch; their values are
        ' then discarded.
        Return gbSetPPSOrderSchedulingValues(oclientinfo, lPPSOrderID, dtParamDate, lParamPlanningType, dtReturnDate, dtOrderStartDate, dtOrderEndDate)
    End Function

    ''' <summary>
    ''' Computes the dates of one order and all its positions from the rows made by
    ''' gbCreatePPSOrderSchedulingEntries. Forward planning starts at a start date and handles
    ''' children before their parent; backward planning starts at an end date and handles a parent
    ''' before its children. On success dtReturnDate is the order's computed EndDate (forward) or
    ''' StartDate (backward), and dtOrderStartDate and dtOrderEndDate are the earliest start and
    ''' latest end over the whole position tree. mbSetSchedulingValues calls this function again for
    ''' kept-together sub-orders, passing its own direction and anchor date.
    ''' </summary>
    Public Shared Function gbSetPPSOrderSchedulingValues(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
        ByVal lPPSOrderID As Integer, ByVal dtParamDate As Date, ByVal lParamPlanningType As Integer, ByRef dtReturnDate As Date, _
        ByRef dtOrderStartDate As Date, ByRef dtOrderEndDate As Date) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierungswerte im Temp - Plan setzen
        'Parameter: 	byval oclientinfo,ByVal lPPSOrderID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Dim lTempPlanningID As Integer
        Dim lPlanningType As Integer

        ' Never assigned from a parameter, so it starts at 0 and the check below always makes it
        ' equal to lPPSOrderID; mbSetSchedulingValues only hands it on to its own recursive calls.
        Dim lShowPPSOrderID As Integer

        '-First create PPSOrder-Obj
        Dim oPPSOrder As New PPSOrder

        Try
            ' A failed load returns False without a message from this function. The loaded
            ' object's member and position properties are what the scheduling pass reads and
            ' overwrites, and the temporary planning opened next, bound to the loaded order's id,
            ' receives every resource allocation booked for this order in this run.
            If oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True) = False Then Return False


            'wird die Terminierung über HauptAuftragsnr gestartet, so gibt es hier den Unterschied:
            'Eine Unterauftragsposition bezieht sich auf Eine Positionsnr im Unterauftrag
            'Eine Resourcenbelegung auf dem Unterauftrag bezieht sich auf die Zeitmodelle der HAuftragsnummer
            'also 
            If lShowPPSOrderID = 0 Then lShowPPSOrderID = lPPSOrderID

            'zuerst temporären Plan erzeugen 
            'erst jetzt, weil temporäre Einträge keine sperre mehr erzeugen
            lTempPlanningID = mlCreateTempPlanning(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID"))

            ' PlanningType 0 means forward planning from a start date; every other value, not only
            ' 1, means backward planning from an end date.
            If lParamPlanningType = -1 Then
                lPlanningType = oPPSOrder.oMember.lProp("PlanningType")
            Else
                lPlanningType = lParamPlanningType
            End If

            Dim dtStart, dtEnd As Date
            If lPlanningType = 0 Then
                ' In forward mode only dtStart is set and dtEnd stays Nothing, the Date default
                ' that the = Nothing tests compare against. If the order has no NextStartdate
                ' either, dtStart stays Nothing and mbSetSchedulingValues falls back on the
                ' order's Startdate when no child moves the start.
                If dtParamDate = Nothing Then
                    dtStart = oPPSOrder.oMember.dtProp("NextStartdate")
                Else
                    dtStart = dtParamDate
                End If
            Else
                'Rückwärtsterminierung
                If dtParamDate = Nothing Then
                    dtEnd = oPPSOrder.oMember.dtProp("NextEnddate")
                Else
                    dtEnd = dtParamDate
                End If
                ' A sub-order (non-zero MainPPSOrderID) without its own end date borrows the main
                ' order's NextEnddate. If the main order has none, dtEnd stays Nothing and the
                ' check below stops with a message. With a parameter date this branch is not
                ' reached.
                If dtEnd = Nothing And oPPSOrder.oMember.lProp("MainPPSOrderID") <> 0 Then
                    'Unterauftrag rückwärts Terminieren:
                    'bis zu welchem Datum genau Terminieren? Hier im Auftrag hinterlegtes DATUM holen
                    Dim oMainPPSOrder As New PPSOrder
                    oMainPPSOrder.bLoad(oclientinfo, oPPSOrder.oMember.lProp("MainPPSOrderID"), True)
                    dtEnd = oMainPPSOrder.oMember.dtProp("NextEnddate")
                End If


                If dtEnd = Nothing Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Für die Rückwärtsterminierung wurde kein Zieldatum hinterlegt."))
                    Return False
                End If

                ' The target is compared with today at midnight, so an end date of today passes
                ' and any earlier date aborts before any position is scheduled; the temporary
                ' planning opened above stays.
                If dtEnd < Date.Today Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Für die Rückwärtsterminierung wurde ein Datum in der Vergangenheit hinterlegt."))
                    Return False
                End If

                ' Only the order's own stored end date is shifted, to the following midnight: a
                ' NextEnddate of day 12 00:00 becomes day 13 00:00, which lets positions end
                ' anywhere within day 12. A date passed in by a caller, such as a parent order
                ' during recursion, is used unchanged.
                If dtParamDate = Nothing Then
                    dtEnd = dtEnd.AddDays(1)
                End If
            End If

            'erst die Temp - Terminierung aufsetzen (Main Order)
            If mbSetSchedulingValues(oclientinfo, oPPSOrder, Nothing, lTempPlanningID, dtStart, dtEnd, lPlanningType, lShowPPSOrderID) = False Then
                Return False
            End If

            'DateReturn für Aufräggeber ermittelen 
            If lPlanningType = 0 Then
                ' The result date is read from the order member that mbSetSchedulingValues wrote
                ' at the root level: EndDate after forward planning, StartDate after backward
                ' planning.
                dtReturnDate = oPPSOrder.oMember.dtProp("EndDate")
            Else
                dtReturnDate = oPPSOrder.oMember.dtProp("StartDate")
            End If

            'Terminierungs- Start- Endtermin ermittelen
            mbGetScheduledDates(oclientinfo, oPPSOrder.oPositions, dtOrderStartDate, dtOrderEndDate)

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der alten Terminierungseinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes only the temporary plannings the current user made for this order, found through
    ''' ShowPPSOrderID, so plannings of sub-orders scheduled under it are removed too; the rows in
    ''' tsTempPPSScheduling themselves are kept.
    ''' </summary>
    Public Shared Function gbPPSOrderDeletePlannung(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        '***************************************************************************************************
        'Parameter: 	ByVal lPPSOrderID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Try
            Return mbDeleteSchedulingPlanning(oclientinfo, lPPSOrderID)
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der alten Terminierungseinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cuts off at the current moment every resource planning of type 4 linked to the given order
    ''' position through EntityMasterID. Each planning is handled by mbTerminateAllocationPlan; the
    ''' first failure stops the loop, and plannings processed before it keep their trimmed state.
    ''' </summary>
    Public Shared Function gbTerminateAllocationPlan(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderPosID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierung rückgängig machen heißt auch, die Zeiten die wir mit Endetermin höher AuftragsEndtermin belegt haben
        '               wieder auf Ist Astand setzen
        '               Also mit AuftragsEnde abschließen 
        'Parameter: 	ByVal lPPSOrderPosID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Try
            'gibt es eine Ressourcen-Terminierung?
            Dim rs As Recordset
            rs = grsGetDBRecordset(oclientinfo, "PlanningID", "tdResourcePlannings", "PlanningTypeID=4  and EntityMasterID=" & lPPSOrderPosID)
            While rs.EOF = False
                If mbTerminateAllocationPlan(oclientinfo, rs.Item("PlanningID").lValue) = False Then Return False
                rs.MoveNext()
            End While
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Abbrechen der Resourcenbelegung:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes, for every planning of type 4 linked to the order position, first its allocation
    ''' rows and then the planning itself. Only an exception makes this return False; the results of
    ''' the two calls do not affect the outcome.
    ''' </summary>
    Public Shared Function gbDeleteAllocationPlan(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderPosID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  löscht die Resoucenbelegung mitsamt Resourcenplänen, wenn ja eigentlich überflüssig,
        '               braucht nur auf null gesetzt werden, es sei denn wir streichen die Resourcenplanung komplett
        'Parameter: 	ByVal lPPSOrderPosID As Long
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Try
            'gibt es eine Ressourcen-Terminierung?
            Dim rs As Recordset
            Dim oAllocation As Resources.Planning
            rs = grsGetDBRecordset(oclientinfo, "PlanningID", "tdResourcePlannings", "PlanningTypeID=4  and EntityMasterID=" & lPPSOrderPosID)
            ' Per planning the order matters: allocations are removed before the planning they
            ' belong to is deleted.
            While rs.EOF = False
                oAllocation = New Resources.Planning
                'Aus Allokationstabelle des Plans Allokationen löschen
                oAllocation.bRemoveFromAlloc(oclientinfo, rs.Item("PlanningID").lValue)
                'Plan selbst komplett löschen
                Resources.ToolFunctions.gbDeletePlanning(oclientinfo, rs.Item("PlanningID").lValue)
                rs.MoveNext()
            End While
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der Resourcenbelegung:") & ex.Message)
            Return False
        End Try
    End Function

    '############################## funktionen Schedulingplanung ###############################

    Public Shared Function glAddNewSchedulingEntry( _
    ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
    ByVal lPPSOrderID As Integer, _
    ByVal lPPSOrderPosID As Integer, _
    ByVal lResourceID As Integer, _
    ByVal lResourceGroupID As Integer, _
    ByVal lPPSOrderPosTimeID As Integer, _
    ByVal lProductID As Integer, _
    ByVal lWorkProcessID As Integer, _
    ByVal lTimeTypeID As Integer, _
    ByVal cBasePosQuantity As Decimal, _
    ByVal cBaseParentQuantity As Decimal, _
    ByVal cBaseOrderQuantity As Decimal, _
    ByVal lShowPPSOrderID As Integer) As Integer
        '***************************************************************************************************
        'Rückgabewert:  Long
        '***************************************************************************************************
        Dim lNewMaxID As Integer
        Dim sSQL As String

        ' Inserts one temporary scheduling row for the current user and returns its new
        ' TempPPSSchedulingID, or 0 on failure. Dates, Duration, ResourceID and planning ids are
        ' not set here; mbSetSchedulingValues and mbSetScheduling fill them later by updating this
        ' row. Product and component rows carry the product in ProductID, while time rows carry
        ' resource, group, time row and work process instead.
        Try
            ' Both ids are required because later lookups and updates find rows by PPSOrderID and
            ' PPSOrderPosID; a missing one yields 0 with a message.
            If lPPSOrderID = 0 Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Bei dem Einfügen einer Lagererfassungsposition wurde kein Produktionsauftrag übergeben."))
                Return 0
            End If
            If lPPSOrderPosID = 0 Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Bei dem Einfügen einer Lagererfassungsposition wurde keine Auftragsposition übergeben."))
                Return 0
            End If

            '-First create Recordset
            lNewMaxID = glGetNextRecordID(oClientInfo, "tsTempPPSScheduling")


            '-Now do SQL direct 
            sSQL = "INSERT tsTempPPSScheduling(UserInitials,TempPPSSchedulingID,PPSOrderID,PPSOrderPosID,ResourceID,ResourceGroupID,PPSOrderPosTimeID,ProductID,BasePosQuantity,BaseParentQuantity,BaseOrderQuantity,WorkProcessID,TimeTypeID,ShowPPSOrderID) " & _
            "VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$)"
            ' Placeholders are replaced one at a time; $1$ cannot match inside $10$ to $14$
            ' because its closing $ must follow the digit 1 directly. The user initials go through
            ' gsStr2Sql for quoting and make the row belong to the current user only.
            sSQL = Replace(sSQL, "$1$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            ' Integer values become text by implicit conversion, giving plain digits without group
            ' separators.
            sSQL = Replace(sSQL, "$2$", lNewMaxID)
            sSQL = Replace(sSQL, "$3$", lPPSOrderID)
            sSQL = Replace(sSQL, "$4$", lPPSOrderPosID)
            sSQL = Replace(sSQL, "$5$", lResourceID)
            sSQL = Replace(sSQL, "$6$", lResourceGroupID)
            sSQL = Replace(sSQL, "$7$", lPPSOrderPosTimeID)
            sSQL = Replace(sSQL, "$8$", lProductID)
            ' Str is used for the decimals because it always writes a period as decimal separator
            ' whatever the culture, with a leading space for values that are not negative:
            ' Str(2.5) gives " 2.5", which is valid inside the VALUES list.
            sSQL = Replace(sSQL, "$9$", Str(cBasePosQuantity))
            sSQL = Replace(sSQL, "$10$", Str(cBaseParentQuantity))
            sSQL = Replace(sSQL, "$11$", Str(cBaseOrderQuantity))
            sSQL = Replace(sSQL, "$12$", lWorkProcessID)
            sSQL = Replace(sSQL, "$13$", lTimeTypeID)
            sSQL = Replace(sSQL, "$14$", lShowPPSOrderID)

            ' The INSERT runs directly against the database; the id was reserved beforehand
            ' through glGetNextRecordID, so the value returned is known without reading the row
            ' back.
            glDBExecute(oClientInfo, sSQL)

            Return lNewMaxID
        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Bei dem Einfügen eines Terminierungseintrages ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try
    End Function

    '***********************Neue Funktionalität für Terminierung an PPS - übergeben ******************************

    Public Shared Function gbSubmitScheduling(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal oPPSOrder As PPSOrder) As Boolean
        '***************************************************************************************************
        'Beschreibung:  neue Funktion übernehmmt Terminierung für PPS
        'Parameter: 	ByVal oclientinfo,ByVal oPPSOrder As PPSOrder
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Try
            'erst die Belegungsplanung löschen
            If mbDeleteSchedulingPlanning(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID")) = False Then Return False

            'dann die Arbeitspläne anlegen 
            If PPSOrderWorkPlanFunctions.gbCreateWorkplan(oclientinfo, oPPSOrder) = False Then Return False

            ' Reached only when both steps succeed. The user's temporary plannings for the order
            ' are removed before gbCreateWorkplan runs, so their allocations are gone by the time
            ' the work plans are made; if work plan creation fails, the plannings are already
            ' deleted.
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler bei Bestätigen der Planzeiten:") & ex.Message)
            Return False
        End Try
    End Function


    Public Shared Function gbDeleteScheduling(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal oPPSOrder As PPSOrder) As Boolean
        '***************************************************************************************************
        'Beschreibung:  neue Funktion übernehmmt Terminierung für PPS
        'Parameter: 	ByVal oclientinfo,ByVal oPPSOrder As PPSOrder
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Try
            'erst die Belegungsplanung löschen
            If mbDeleteSchedulingPlanning(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID")) = False Then Return False

            ' Same first step as gbSubmitScheduling, but the order's work plans are deleted
            ' instead of created; if removing the plannings fails, the work plans are left as they
            ' are.
            If PPSOrderWorkPlanFunctions.gbDeleteWorkplans(oclientinfo, oPPSOrder) = False Then Return False

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler bei Bestätigen der Planzeiten:") & ex.Message)
            Return False
        End Try
    End Function


    '################################################################################################################################

    'Zeiten umrechnen
    'wird kaskadierenbauen , Teilenenden errechnet sich aus vorstufe , bei der Umrechnung gibts aber immer nur zwei Stufen
    Public Shared Function gcConvert2TargetTimeValue(ByVal oClientInfo As ClientInfo, ByVal cBaseTimeValue As Decimal, ByVal sTimeUnit As String) As Decimal
        '***************************************************************************************************
        'TimeUnit: d->T / m->M
        '***************************************************************************************************
        '-Soll von der Datenbank BaseTime(Sekunde) in TimeUnits(Tag) umgewandelt werden
        Dim ors As Recordset

        ' Converts a value in base time into the unit named by sTimeUnit using the cached
        ' tdTimeUnits row. A factor of 1 returns the value unchanged; with IsDivide it multiplies
        ' by UnitFactor, otherwise it divides. Example: factor 60 without IsDivide turns 120 into
        ' 2. An unknown unit name adds a message and returns 0. UnitFactor is read as an integer,
        ' and without a Try here database errors reach the caller.
        ors = grsGetDBRecordsetCache(oClientInfo, "*", "tdTimeUnits", "UnitName=" & gsStr2Sql(sTimeUnit))

        If ors.EOF = False Then
            If ors.Fields("UnitFactor").lValue = 1 Then
                Return cBaseTimeValue
            Else
                If ors.Fields("IsDivide").bValue Then
                    'den zeitwert in eine Zeiteinheit aus Basiszeit umrechnen 
                    Return cBaseTimeValue * ors.Fields("UnitFactor").lValue
                Else
                    'Basezeit zerteilen 
                    Return cBaseTimeValue / ors.Fields("UnitFactor").lValue
                End If
            End If
        Else
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Zeittyp für Umwandlung in Zielzeit ist nicht bekannt:") & sTimeUnit)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Inverse of gcConvert2TargetTimeValue: with IsDivide it divides by UnitFactor, otherwise it
    ''' multiplies. Example: factor 60 without IsDivide turns 2 into 120. mbSetSchedulingValues
    ''' calls it with unit "d" to turn a product's procurement days into the position's
    ''' SchedulingQuantity; an unknown unit gives 0 and a message, which makes that duration 0.
    ''' </summary>
    Public Shared Function gcConvert2BaseTimeValue(ByVal oClientInfo As ClientInfo, ByVal cTimeValue As Decimal, ByVal sTimeUnit As String) As Decimal
        '***************************************************************************************************
        'TimeUnit: d->T / m->M
        '***************************************************************************************************
        '-Soll von der Datenbank die TimeUnit(Tag) in BaseTime(Sekunde) umgewandelt werden
        Dim ors As Recordset

        ors = grsGetDBRecordsetCache(oClientInfo, "*", "tdTimeUnits", "UnitName=" & gsStr2Sql(sTimeUnit))

        If ors.EOF = False Then
            'keine Umrechnung durch 1
            If ors.Fields("UnitFactor").lValue = 1 Then
                Return cTimeValue
            Else
                If ors.Fields("IsDivide").bValue Then
                    'den zeitwert in eine Zeiteinheit aus Basiszeit umrechnen 
                    Return cTimeValue / ors.Fields("UnitFactor").lValue
                Else
                    'Basezeit zerteilen 
                    Return cTimeValue * ors.Fields("UnitFactor").lValue
                End If
            End If
        Else
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Zeittyp für Umwandlung in Basiszeit ist nicht bekannt:") & sTimeUnit)
            Return 0
        End If
    End Function

#End Region

#Region "private Funktionen"
    ''' <summary>
    ''' Clears one order's temporary data for the current user: its plannings through
    ''' mbDeleteSchedulingPlanning, then its rows. Rows are deleted by PPSOrderID while plannings
    ''' are found by ShowPPSOrderID, so a main order's call also removes plannings made for its
    ''' sub-orders but not the sub-orders' rows; those go when the sub-order itself is rebuilt or
    ''' cleared from mbCreateSchedulingEntries.
    ''' </summary>
    Private Shared Function mbDeleteSchedulingEntries(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  löscht den Terminierungsplan
        'Parameter: 	ByVal oclientinfo,ByVal lPPSOrderID As Long
        '***************************************************************************************************

        Try
            ' Plannings must go first: their ids are read from the TempPlanningID column of the
            ' very rows deleted on the next step, so the reverse order would leave the plannings
            ' and their allocations behind with nothing pointing to them.
            If mbDeleteSchedulingPlanning(oclientinfo, lPPSOrderID) = False Then Return False

            'gegebenenfalls alle Scheduling einträge löschen 
            glDBDelete(oclientinfo, "tsTempPPSScheduling", "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID)
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der alten Terminierungseinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the planning ids stored in the user's rows for the shown order and, for each, removes
    ''' its allocations and then the planning. The rows, including their TempPlanningID values, are
    ''' left untouched.
    ''' </summary>
    Private Shared Function mbDeleteSchedulingPlanning(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  die Belegungsplanung löschen
        'Parameter: 	ByVal oclientinfo,ByVal lPPSOrderID As Long
        '***************************************************************************************************

        Try
            'gibt es eine Ressourcen-Terminierung?
            Dim rs As Recordset
            Dim oAllocation As Planning

            ' Sorted by TempPlanningID. mbSetScheduling writes one run's planning id into every
            ' row it places, so many rows usually share one id and the same planning can be
            ' processed several times over.
            rs = grsGetDBRecordset(oclientinfo, "TempPlanningID", "tsTempPPSScheduling", _
                                                    "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and ShowPPSOrderID=" & lPPSOrderID, _
                                                    "TempPlanningID")
            While rs.EOF = False
                oAllocation = New Planning
                'Aus Allokationstabelle des Plans Allokationen löschen
                oAllocation.bRemoveFromAlloc(oclientinfo, rs.Item("TempPlanningID").lValue)
                'Plan selbst komplett löschen
                Resources.ToolFunctions.gbDeletePlanning(oclientinfo, rs.Item("TempPlanningID").lValue)
                rs.MoveNext()
            End While
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der alten Terminierungseinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the user's temporary rows for one order in OrderPosIndex order, computing
    ''' per-position quantities from cQuantity. Kept-together product positions with a sub-order
    ''' recurse through gbCreatePPSOrderSchedulingEntries for the extra sub-order quantity still
    ''' needed, or clear the sub-order's temporary data when none is needed. Document positions, and
    ''' types not listed, get no row. A failed time-row insert stops with False, leaving the rows
    ''' already inserted.
    ''' </summary>
    Private Shared Function mbCreateSchedulingEntries(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal cQuantity As Decimal, ByVal lShowPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  über cQuantity wir die gewünschte Auftragsmenge übergeben (im Unterauftrag die benötigte Menge)
        '***************************************************************************************************
        Dim rs, rsTimes As Recordset
        Dim sSQL, sJoin, sPrefix, sPosNumber As String

        Dim lTempSchedulingID As Integer

        Dim cBasePosQuantity, cBaseParentQuantity, cBaseOrderQuantity As Decimal


        Dim cOrderScrapFactor As Decimal
        Dim oPPSSubOrder As PPSOrder


        Try
            sSQL = ""
            ' Kept before cQuantity may be replaced below, so BaseOrderQuantity on every row holds
            ' the caller's value, 0 in the sub-order reassignment case, while the position
            ' quantities use the recomputed one.
            cBaseOrderQuantity = cQuantity
            ' 0 makes the order its own shown order, the normal case for a top-level call.
            If lShowPPSOrderID = 0 Then lShowPPSOrderID = lPPSOrderID

            sSQL = gsClauseAnd(sSQL, "PPSOrderID=" & lPPSOrderID)

            ' With a position id, only that position and those whose number starts with its number
            ' are read. Example: prefix A and PosNumber 3 give the pattern 'A.3%', matching A.3
            ' and A.3.1; with an empty prefix the pattern is '3%'.
            If lPPSOrderPosID <> 0 Then
                sPrefix = gsGetDBValue(oClientInfo, "OrderPosPrefix", "tdPPSOrders", "PPSOrderID=" & lPPSOrderID)
                If sPrefix <> "" Then sPrefix = sPrefix & "."
                sPosNumber = sPrefix & gsGetDBValue(oClientInfo, "PosNumber", "tdPPSOrderPositions", "tdPPSOrderPositions.PPSOrderPosID=" & lPPSOrderPosID)
                sSQL = gsClauseAnd(sSQL, "tdPPSOrderPositions.PosNumber like " & gsStr2Sql(sPosNumber & "%"))
                If cQuantity = 0 Then
                    'dann muss die Auftragsmenge ermittelt werden 
                    'dieses Betrifft die Fälle der Umhängung von Unteraufträgen 
                    cQuantity = gcGetDBValue(oClientInfo, "max(State2)", "tdPPSOrderPosStates", "PPSOrderID=" & lPPSOrderID)
                End If
            End If

            ' The LEFT JOIN keeps positions that have no state row; State2 of the joined state row
            ' is used later to size sub-orders.
            sJoin = "tdPPSOrderPositions LEFT JOIN tdPPSOrderPosStates ON tdPPSOrderPosStates.PPSOrderPosID = tdPPSOrderPositions.PPSOrderPosID"

            rs = grsGetDBRecordset(oClientInfo, "*", sJoin, sSQL, "", "OrderPosIndex")

            While rs.EOF = False

                ' Position quantity is BaseComponentQuantity times cQuantity, floored at 0, and
                ' parent quantity is position quantity divided by BaseComponentQuantity, so it
                ' equals cQuantity when the product is positive and 0 otherwise. Example:
                ' component 2 and order 5 give 10 and 5; component -2 gives 0 and 0; component 0
                ' gives 0 and 0 without dividing by zero.
                If rs.Item("BaseComponentQuantity").cValue * cQuantity > 0 Then
                    cBasePosQuantity = rs.Item("BaseComponentQuantity").cValue * cQuantity
                Else
                    cBasePosQuantity = 0
                End If
                If rs.Item("BaseComponentQuantity").cValue <> 0 Then
                    cBaseParentQuantity = cBasePosQuantity / rs.Item("BaseComponentQuantity").cValue
                Else
                    cBaseParentQuantity = 0
                End If

                ' The position type decides the rows: product and component positions get one row
                ' each with the referenced product, time positions one row per tdPPSOrderPosTimes
                ' row with resource data, and documents fall through without a row.
                Select Case rs.Item("ComponentPosTypeID").lValue
                    Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
                        lTempSchedulingID = glAddNewSchedulingEntry(oClientInfo, lPPSOrderID, rs.Item("PPSOrderPosID").lValue, 0, 0, 0, rs.Item("ReferenceKeyID").lValue, 0, 0, cBasePosQuantity, cBaseParentQuantity, cBaseOrderQuantity, lShowPPSOrderID)

                        'Ergänzung 26.09.06 , wenn es sich um einen FertiguangsAuftrag handelt ,
                        'dann hat dieser einen Terminierungseintrag mit ins Ergebnis zu bringen und Id zudem in der Position zu speichern
                        'Start- Endtermin 
                        'Quantity jsetzt am Unterauftrag nur Dauer
                        'bei Setzen des Terminierungseintrages muss korrekte Menge gesetzt sein 
                        If rs.Item("KeepTogether").lValue = dorrador.Sys.Data.PublicEnums.wfEnumBoolean.wfEnumBooleanYes And rs.Item("PPSSubOrderID").lValue <> 0 Then
                            ' Kept-together products with a sub-order compare the sub-order's
                            ' State2 with what this position needs: position quantity times
                            ' cOrderScrapFactor plus this position's own State2. Example: factor
                            ' 1.1, position quantity 10, position State2 0 and sub-order State2 3
                            ' give a need of 11, so the sub-order is scheduled for 8; with
                            ' sub-order State2 12 its temporary data is cleared instead. The
                            ' recursive call passes lShowPPSOrderID, so the sub-order's rows
                            ' belong to the order shown.
                            oPPSSubOrder = New PPSOrder
                            If oPPSSubOrder.bLoad(oClientInfo, rs.Item("PPSSubOrderID").lValue, True, True) = False Then Return False
                            cOrderScrapFactor = PPSOrderFunctions.gcGetOrderScrapFactor(oClientInfo, oPPSSubOrder)
                            'muss evrorget werden
                            If oPPSSubOrder.oStates.cProp("State2") < (cOrderScrapFactor * cBasePosQuantity) + rs.Item("State2").cValue Then
                                If gbCreatePPSOrderSchedulingEntries(oClientInfo, rs.Item("PPSSubOrderID").lValue, ((cOrderScrapFactor * cBasePosQuantity) + rs.Item("State2").cValue) - oPPSSubOrder.oStates.cProp("State2"), lShowPPSOrderID) = False Then Return False
                            Else
                                'hier evtl. Terminierung löschen 
                                If mbDeleteSchedulingEntries(oClientInfo, rs.Item("PPSSubOrderID").lValue) = False Then Return False
                            End If
                        End If
                    Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent
                        ' Component rows are built exactly like product rows but never descend
                        ' into sub-orders.
                        lTempSchedulingID = glAddNewSchedulingEntry(oClientInfo, lPPSOrderID, rs.Item("PPSOrderPosID").lValue, 0, 0, 0, rs.Item("ReferenceKeyID").lValue, 0, 0, cBasePosQuantity, cBaseParentQuantity, cBaseOrderQuantity, lShowPPSOrderID)

                    Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeTime
                        'jetzt die Zeiten ermitteln, zunächst die Zeitling der Position heraussuchen dann Einfügen
                        rsTimes = grsGetDBRecordset(oClientInfo, "*", "tdPPSOrderPosTimes", "PPSOrderPosID=" & rs.Item("PPSOrderPosID").lValue)

                        While rsTimes.EOF = False
                            ' Each time row of the position becomes one scheduling row: the
                            ' position's ReferenceKeyID goes into WorkProcessID rather than
                            ' ProductID, and resource, resource group, time row and time type come
                            ' from tdPPSOrderPosTimes.
                            lTempSchedulingID = glAddNewSchedulingEntry(oClientInfo, lPPSOrderID, rs.Item("PPSOrderPosID").lValue, rsTimes.Item("ResourceID").lValue, rsTimes.Item("ResourceGroupID").lValue, rsTimes.Item("PPSOrderPosTimeID").lValue, 0, rs.Item("ReferenceKeyID").lValue, rsTimes.Item("TimeTypeID").lValue, cBasePosQuantity, cBaseParentQuantity, cBaseOrderQuantity, lShowPPSOrderID)
                            ' A 0 id means the insert failed; the run stops, and rows already
                            ' inserted remain until the next delete for this order.
                            If lTempSchedulingID = 0 Then Return False
                            rsTimes.MoveNext()
                        End While
                End Select
                rs.MoveNext()
            End While

            Return True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Bei dem Erzeugen der Terminierungseinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Schedules one level of the position tree: oPPSOrderPos Nothing means the order root,
    ''' otherwise one position whose children are its oPositions. Forward planning first recurses
    ''' into the children one after another, then sets procurement windows for component and product
    ''' children, then places this position from dtStartDate. Backward planning places this position
    ''' from dtEnddate first and then recurses into the children. Start and end arrive by value, so
    ''' every level keeps its own cursor; results end up in the positions' StartDate and EndDate and
    ''' in the temporary rows.
    ''' </summary>
    Private Shared Function mbSetSchedulingValues(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
    ByVal oPPSOrder As PPSOrder, _
    ByVal oPPSOrderPos As PPSOrderPos, _
    ByVal lTempPlanningID As Integer, _
    ByVal dtStartDate As Date, _
    ByVal dtEnddate As Date, _
    ByVal lPlanningType As Integer, _
    ByVal lShowPPSOrderID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  steuerfunktion für die Positionen
        'Rückgabewert:  Boolean
        '***************************************************************************************************

        Dim dtCurrentPosStartDate, dtCurrentPosEndDate, dtCurrentPosStartDate2, dtCurrentPosEndDate2, dtCurrentStartDate, dtCurrentEndDate As Date
        Dim dtSubOrderParamDate, dtSubOrderStartDate, dtSubOrderEndDate, dtIntegratedStartDate, dtIntegratedEndDate As Date
        Dim lDuration, lBaseDuration As Integer
        Dim bForwardPlanning, bUseProcurementTime As Boolean
        Dim oPrimaryPPSOrderPos As PPSOrderPos
        Dim oPrimaries As PPSOrderPositions
        Dim oSchedulingParams As New dorrador.Sys.Tools.DynamicObject

        Dim rs As Recordset
        Dim bIsUpdated, bDatesCalculated, bPosEndDateSet As Boolean

        Try
            ' Any planning type other than 0 is treated as backward.
            bForwardPlanning = lPlanningType = 0

            ' 0 means the order being scheduled; the value is only passed on to the recursive
            ' calls below.
            If lShowPPSOrderID = 0 Then lShowPPSOrderID = oPPSOrder.oMember.lProp("PPSOrderID")

            ' The chief-order flag, derived from the order's priority, travels in
            ' oSchedulingParams down to the resource functions that pick free resources and slots.
            oSchedulingParams.Prop("IsChiefOrder") = PPSOrderFunctions.gbIsChiefOrder(oclientinfo, oPPSOrder.oMember.lProp("PriorityID"))

            If oPPSOrderPos Is Nothing Then
                oPrimaries = oPPSOrder.oPositions
            Else
                oPrimaries = oPPSOrderPos.oPositions
            End If

            'Vorwärtsterminierung --> Vorerst ernsthafte Änderung 07.2008, das Produktionsvorbereitungssignal muss entsprechend umgesetzt werden
            If bForwardPlanning Then
                ' Children are scheduled one after another: each receives the current dtStartDate,
                ' and afterwards dtStartDate moves to that child's EndDate if later. Example:
                ' start on day 1, first child ending day 3, so the second child is passed day 3;
                ' if it ends day 5, dtStartDate is day 5 for this position.
                For Each oPrimaryPPSOrderPos In oPrimaries
                    'zuerst die unwichtigen Komponenten
                    If mbSetSchedulingValues(oclientinfo, oPPSOrder, oPrimaryPPSOrderPos, lTempPlanningID, dtStartDate, dtEnddate, lPlanningType, lShowPPSOrderID) = False Then Return False
                    'muss auf die letzte endzeit der Position gesetzt werden, wenn dieses Datum größer als StartDate ist solte
                    dtEnddate = oPrimaryPPSOrderPos.oMember.dtProp("EndDate")
                    If dtStartDate = Nothing Then
                        dtStartDate = dtEnddate
                    Else
                        If dtStartDate < dtEnddate Then dtStartDate = dtEnddate
                    End If
                Next

                'jetzt die zeit berechnung für das Signal set_ProcProcureTime --> procurementTime(T) auf den Kopf stellen 
                'und von der errechneten dtStartdate abziehen, denn die Produktionsvorbereitung fällt zeitlich an
                'hier wir am Ende sind , initialisieren dtstartdate mit dem Auftragstartdatum
                For Each oPrimaryPPSOrderPos In oPrimaries


                    ' Second pass, run only after all children are scheduled because it reads the
                    ' ProcurementTime the recursive calls may have set on component and product
                    ' positions. Each component child, and each non-integrated product child with
                    ' non-zero procurement time, is moved to end at the latest child end held in
                    ' dtStartDate and start that many days earlier. Example: latest end day 12 and
                    ' 3 days give day 9 to day 12. Documents are skipped.
                    Select Case oPrimaryPPSOrderPos.lComponentPosTypeID
                        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument
                            'keine Produktionsvorbereitung verplanung notwendig
                        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent
                            lDuration = oPrimaryPPSOrderPos.oMember.lProp("ProcurementTime")
                            'jetzt enddate auf StartDate setzen und die Produktionsvorbereitung vom Startdatum an setzen am Ende
                            oPrimaryPPSOrderPos.oMember.Prop("EndDate") = dtStartDate
                            oPrimaryPPSOrderPos.oMember.Prop("StartDate") = dtStartDate.AddDays(-1 * lDuration)
                            'jetzt noch die Zeiten setzen 
                            glDBUpdate(oclientinfo, "tsTempPPSScheduling", "StartDate=" & gsDate2Sql(oPrimaryPPSOrderPos.oMember.dtProp("StartDate")) & ",EndDate=" _
                                & gsDate2Sql(oPrimaryPPSOrderPos.oMember.dtProp("EndDate")), "PPSOrderID=" & oPrimaryPPSOrderPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPrimaryPPSOrderPos.oMember.lProp("PPSOrderPosID"))
                        Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
                            lDuration = oPrimaryPPSOrderPos.oMember.lProp("ProcurementTime")
                            'erst wenn nicht IntegratedComponentProductServiceType
                            If oPrimaryPPSOrderPos.lReferenceIsFixed <> PPSEnums.wfEnumPPSOrderReferenceIsFixed.wfEnumPPSOrderReferenceIsFixedIntegrated And lDuration <> 0 Then

                                'jetzt enddate auf StartDate setzen und die Produktionsvorbereitung vom Startdatum an setzen am Ende
                                oPrimaryPPSOrderPos.oMember.Prop("EndDate") = dtStartDate
                                oPrimaryPPSOrderPos.oMember.Prop("StartDate") = dtStartDate.AddDays(-1 * lDuration)
                                'jetzt noch die Zeiten setzen 
                                glDBUpdate(oclientinfo, "tsTempPPSScheduling", "StartDate=" & gsDate2Sql(oPrimaryPPSOrderPos.oMember.dtProp("StartDate")) & ",EndDate=" _
                                    & gsDate2Sql(oPrimaryPPSOrderPos.oMember.dtProp("EndDate")), "PPSOrderID=" & oPrimaryPPSOrderPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPrimaryPPSOrderPos.oMember.lProp("PPSOrderPosID"))
                            End If
                    End Select
                    ' A non-document child that now starts before today aborts forward planning
                    ' with a message; rows and allocations written so far remain until the next
                    ' delete.
                    If oPrimaryPPSOrderPos.oMember.dtProp("StartDate") < Date.Today And _
                    oPrimaryPPSOrderPos.lComponentPosTypeID <> PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument Then
                        oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Das Startdatum einer Position liegt in der Vergangenheit. Damit wird die Terminierung abgebrochen."))
                        Return False
                    End If
                Next
                ' If neither the caller nor any child supplied a start, the order's Startdate is
                ' used, with PPSOrderFunctions.gdtGetPPSOrderNextStartdate as fallback argument.
                ' From here both cursors hold this position's start.
                If dtStartDate = Nothing Then
                    dtCurrentPosEndDate = oPPSOrder.oMember.dtProp("Startdate", PPSOrderFunctions.gdtGetPPSOrderNextStartdate(oclientinfo))
                Else
                    dtCurrentPosEndDate = dtStartDate
                End If
                dtCurrentPosStartDate = dtCurrentPosEndDate
            Else
                ' Backward planning starts both cursors at the end date received from the caller.
                dtCurrentPosStartDate = dtEnddate
                dtCurrentPosEndDate = dtCurrentPosStartDate
            End If


            If oPPSOrderPos Is Nothing = False Then


                ' For product and component positions the branches below use dtCurrentPosEndDate
                ' as the position's start and dtCurrentPosStartDate as its end, as the writes to
                ' StartDate and EndDate show; the time branch keeps the two cursors equal between
                ' its passes.
                Select Case oPPSOrderPos.lComponentPosTypeID
                    Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument
                        'von dokumenten Terminierung nicht betroffen oder geändert
                        Exit Select

                    Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct

                        Dim lCaseSchedulingDurationSetting As Integer

                        ' The PPS property ProductUseProcurementTimeType decides whether a product
                        ' position may use procurement time at all: the default,
                        ' negative-when-blocking and blocking settings allow it, none or an
                        ' unknown value forbid it. For products no stock check is made here.
                        lCaseSchedulingDurationSetting = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ProductUseProcurementTimeType")
                        Select Case lCaseSchedulingDurationSetting
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimePPSDefault
                                bUseProcurementTime = True
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimeNegWhenBlocking
                                bUseProcurementTime = True
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimeBlocking
                                bUseProcurementTime = True
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimeNone
                                bUseProcurementTime = False
                            Case Else
                                bUseProcurementTime = False
                        End Select

                        ' Fixed or unknown references: a kept-together product with a sub-order
                        ' and with a temporary row for this position takes its span from the
                        ' recursively scheduled sub-order. All other cases set bIsUpdated so the
                        ' procurement-time path below places the position.
                        Select Case oPPSOrderPos.lReferenceIsFixed
                            Case PPSEnums.wfEnumPPSOrderReferenceIsFixed.wfEnumPPSOrderReferenceIsFixedFixed, _
                             PPSEnums.wfEnumPPSOrderReferenceIsFixed.wfEnumPPSOrderReferenceIsFixedUnknown

                                'Start- Endtermin 
                                'Quantity jsetzt am Unterauftrag nur Dauer
                                'bei Setzen des Terminierungseintrages muss korrekte Menge gesetzt sein 
                                If oPPSOrderPos.oMember.lProp("KeepTogether") = dorrador.Sys.Data.PublicEnums.wfEnumBoolean.wfEnumBooleanYes Then
                                    If oPPSOrderPos.oMember.lProp("PPSSubOrderID") <> 0 Then
                                        'hier behandlung für Unteraufträge 
                                        '20080324 --> hier kann terminierung nur übernommen werden, wenn der Unterauftrag frei ist
                                        Dim rsTMP As Recordset
                                        ' The row lookup decides whether the sub-order is
                                        ' scheduled at all; with no row for this order, position
                                        ' and user, the position is handled like an ordinary
                                        ' product.
                                        rsTMP = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSScheduling", "tsTempPPSScheduling.PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & _
                                                                        " AND tsTempPPSScheduling.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & _
                                                                        " and UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), "")
                                        If rsTMP.EOF = False Then
                                            ' The sub-order gets this level's direction and the
                                            ' matching anchor: forward the position's start
                                            ' cursor, backward its end cursor.
                                            If lPlanningType = 0 Then
                                                dtSubOrderParamDate = dtCurrentPosEndDate
                                            Else
                                                dtSubOrderParamDate = dtCurrentPosStartDate
                                            End If
                                            ' Nested call: the sub-order opens its own temporary
                                            ' planning and reports its earliest start and latest
                                            ' end over its tree, which become this position's
                                            ' start and end. dtCurrentStartDate receives the
                                            ' sub-order's return date, but it is not read again on
                                            ' this path because NoScheduling is set.
                                            If gbSetPPSOrderSchedulingValues(oclientinfo, oPPSOrderPos.oMember.lProp("PPSSubOrderID"), dtSubOrderParamDate, lPlanningType, dtCurrentStartDate, dtSubOrderStartDate, dtSubOrderEndDate) = False Then Return False
                                            dtCurrentPosStartDate = dtSubOrderEndDate
                                            dtCurrentPosEndDate = dtSubOrderStartDate
                                            ' SchedulingQuantity becomes the sub-order's span in
                                            ' seconds: day 1 08:00 to day 3 08:00 gives 172800.
                                            ' NoScheduling keeps the later branch from moving
                                            ' these dates again.
                                            oPPSOrderPos.oMember.Prop("SchedulingQuantity") = (dtCurrentPosStartDate - dtCurrentPosEndDate).TotalSeconds
                                            oPPSOrderPos.oMember.Prop("NoScheduling") = True
                                            bIsUpdated = False
                                        Else
                                            bIsUpdated = True
                                        End If
                                    Else
                                        'keep together aber keine Unteraufträge somit unbehandelt lassen 
                                        bIsUpdated = True
                                    End If
                                Else
                                    bIsUpdated = True
                                End If

                            ' Integrated products take the earliest start and latest end of their
                            ' child positions as they stand in memory. Forward, the children were
                            ' scheduled earlier in this call; backward, they are scheduled only
                            ' afterwards, and the parent level then recomputes these dates and the
                            ' row from the finished children.
                            Case PPSEnums.wfEnumPPSOrderReferenceIsFixed.wfEnumPPSOrderReferenceIsFixedIntegrated

                                '20080609 für integrierte Artikel haben wir keine komponenten Terminierung
                                dtCurrentStartDate = Nothing
                                If mbGetScheduledDates(oclientinfo, oPPSOrderPos.oPositions, dtCurrentPosStartDate2, dtCurrentPosEndDate2) = False Then Return False
                                dtCurrentPosStartDate = dtCurrentPosEndDate2
                                dtCurrentPosEndDate = dtCurrentPosStartDate2
                                oPPSOrderPos.oMember.Prop("SchedulingQuantity") = (dtCurrentPosEndDate2 - dtCurrentPosStartDate2).TotalSeconds
                                oPPSOrderPos.oMember.Prop("NoScheduling") = True
                                bUseProcurementTime = False
                                bIsUpdated = False

                            Case Else
                                bIsUpdated = True
                        End Select

                        ' Procurement time applies only when the setting allows it and no branch
                        ' above has already fixed the dates.
                        If bUseProcurementTime = False And bIsUpdated Then bIsUpdated = False

                        If bIsUpdated Then
                            ' ProcurementTime is read in days from the product master, stored on
                            ' the position, where the parent's forward pass reads it back, and
                            ' converted to base time for the row's Duration.
                            lDuration = glGetDBValue(oclientinfo, "ProcurementTime", "tdProducts", "ProductID=" & oPPSOrderPos.oMember.lProp("ReferenceKeyID"))
                            'bereitstellungszeit ins Basisformat umrechnen               'Tage in Stunden umrechnen
                            lBaseDuration = glCInt(gcConvert2BaseTimeValue(oclientinfo, lDuration, "d"))

                            'jetzt setzen 
                            oPPSOrderPos.oMember.Prop("SchedulingQuantity") = lBaseDuration
                            oPPSOrderPos.oMember.Prop("ProcurementTime") = lDuration

                            ' Forward: the window opens at the order's Startdate (today if empty)
                            ' and lasts lDuration days. If it would end before the order start
                            ' taken with the next-start fallback, it is moved to end there.
                            ' Example: empty Startdate, today day 10, 2 days and a fallback of day
                            ' 15: first day 10 to day 12, which ends too early, so it becomes day
                            ' 13 to day 15.
                            If bForwardPlanning Then
                                'Startdatum auf PO- Startdatum setzen
                                dtCurrentPosEndDate = oPPSOrder.oMember.dtProp("Startdate", Date.Today)
                                dtCurrentPosStartDate = dtCurrentPosEndDate.AddDays(lDuration)
                                If dtCurrentPosStartDate < oPPSOrder.oMember.dtProp("Startdate", PPSOrderFunctions.gdtGetPPSOrderNextStartdate(oclientinfo)) Then
                                    dtCurrentPosStartDate = oPPSOrder.oMember.dtProp("Startdate", PPSOrderFunctions.gdtGetPPSOrderNextStartdate(oclientinfo))
                                    dtCurrentPosEndDate = dtCurrentPosStartDate.AddDays(-1 * lDuration)
                                End If
                            Else
                                'Startdatum auf PO- Enddatum setzen
                                dtCurrentPosStartDate = oPPSOrder.oMember.dtProp("Enddate", dtCurrentPosStartDate)

                                'hier würde sich jetzt noch anbieten, dass wir die Stunden um 23; 59 Setzen (damit die negative Belegung kürzer ist)
                                Dim dtTestDate As Date
                                ' Backward: the window ends at the order's Enddate, or at the
                                ' incoming cursor if that is empty. An end at exactly midnight is
                                ' pulled back one day because one second earlier lies on another
                                ' date: day 12 00:00 becomes day 11 00:00, and with 3 days the
                                ' window is day 8 to day 11. An end of day 12 14:00 stays.
                                dtTestDate = dtCurrentPosStartDate.AddSeconds(-1)

                                If dtTestDate.Date <> dtCurrentPosStartDate.Date Then
                                    dtCurrentPosStartDate = dtCurrentPosStartDate.AddDays(-1)
                                End If

                                dtCurrentPosEndDate = dtCurrentPosStartDate.AddDays(-1 * lDuration)
                            End If
                        Else
                            ' Without procurement time and without NoScheduling,
                            ' dtCurrentStartDate still holds its default on this path, so in
                            ' forward mode it lies before the order start and the position becomes
                            ' a zero-length span at the order's Startdate with the next-start
                            ' fallback.
                            If oPPSOrderPos.oMember.bProp("NoScheduling", False) = False Then
                                'hier nur Warten ermitteln
                                If bForwardPlanning Then
                                    dtCurrentPosStartDate = dtCurrentStartDate
                                    If dtCurrentPosStartDate < oPPSOrder.oMember.dtProp("Startdate", PPSOrderFunctions.gdtGetPPSOrderNextStartdate(oclientinfo)) Then
                                        dtCurrentPosStartDate = oPPSOrder.oMember.dtProp("Startdate", PPSOrderFunctions.gdtGetPPSOrderNextStartdate(oclientinfo))
                                        dtCurrentPosEndDate = dtCurrentPosStartDate
                                    End If
                                Else
                                    dtCurrentPosEndDate = dtCurrentStartDate
                                End If
                            End If
                        End If

                        ' Start is taken from dtCurrentPosEndDate and end from
                        ' dtCurrentPosStartDate; the two variables carry the opposite meaning in
                        ' this branch.
                        oPPSOrderPos.oMember.Prop("StartDate") = dtCurrentPosEndDate
                        oPPSOrderPos.oMember.Prop("EndDate") = dtCurrentPosStartDate

                        '21.04.06
                        'Änderung sch.Dauer nur, wenn Dauer 
                        glDBUpdate(oclientinfo, "tsTempPPSScheduling", "Duration=" & Str(oPPSOrderPos.oMember.cProp("SchedulingQuantity", 0)) & _
                        ",StartDate=" & gsDateTime2Sql(dtCurrentPosEndDate) & _
                        ",EndDate=" & gsDateTime2Sql(dtCurrentPosStartDate), _
                        "PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"))

                    ' Components share the product date logic, but whether procurement time
                    ' applies can depend on stock.
                    Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent

                        'hier wird die Materialbewegung erst nach Verfügbarkeit geplant 
                        'hier für Sankeyausgangs- Komponenten Terminierung solange nach Startdatum planen, bis Lagerbestand verfügbar ist

                        Dim lCaseSchedulingDurationSetting As Integer

                        ' The default setting always uses the procurement time.
                        ' Negative-when-blocking and blocking use it only when stock is short of
                        ' the row's BasePosQuantity, the first checking warehouse stock in
                        ' WarehouseOut for the removal movement type, the second the available
                        ' stock in the position unit. Example: need 10 and stock 4 take the
                        ' product's days; stock 12 gives 0 days. None or an unknown value gives 0.
                        lCaseSchedulingDurationSetting = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "ProductUseProcurementTimeType")
                        Select Case lCaseSchedulingDurationSetting
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimePPSDefault
                                bDatesCalculated = True
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimeNegWhenBlocking
                                Dim cCalcQuantity, cWarehouseStock As Decimal
                                'anderenfalls die benötigte Menge prüfen und ob zum PO Startdatum verfügbar ist, wenn ja wird ProcTime genommen , wenn nein 0 genommen
                                'hier wird der Lagerbestand zum Starttermin des Auftrag geprüft, dabei alle zukünftigen bestandsbewegungen, die früher starten als der alte Auftrag berücksichtigt werden 
                                cCalcQuantity = gcGetDBValue(oclientinfo, "BasePosQuantity", "tsTempPPSScheduling", "PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"))
                                ' BasePosQuantity is read from this position's temporary row, so
                                ' the rows made by mbCreateSchedulingEntries must already exist
                                ' when this runs.
                                cWarehouseStock = Stock.StockMain.StockProductInfo.gcGetWarehouseStock(oclientinfo, oPPSOrderPos.oMember.lProp("ReferenceKeyID"), oPPSOrderPos.oMember.lProp("ReferenceKeyVariantID"), oPPSOrderPos.oMember.lProp("WarehouseOut"), PPSOrderFunctions.glGetStockMovementTypeRemove(oclientinfo))
                                If cWarehouseStock < cCalcQuantity Then
                                    bDatesCalculated = True
                                Else
                                    bDatesCalculated = False
                                End If
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimeBlocking
                                Dim cCalcQuantity, cWarehouseStock As Decimal
                                'anderenfalls die benötigte Menge prüfen und ob zum PO Startdatum verfügbar ist, wenn ja wird ProcTime genommen , wenn nein 0 genommen
                                'hier wird der Lagerbestand zum Starttermin des Auftrag geprüft, dabei alle zukünftigen bestandsbewegungen, die früher starten als der alte Auftrag berücksichtigt werden 
                                cCalcQuantity = gcGetDBValue(oclientinfo, "BasePosQuantity", "tsTempPPSScheduling", "PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"))
                                cWarehouseStock = Stock.StockMain.StockProductInfo.gcGetProductAvailableStock(oclientinfo, oPPSOrderPos.oMember.lProp("ReferenceKeyID"), oPPSOrderPos.oMember.lProp("ReferenceKeyVariantID"), oPPSOrderPos.oMember.sProp("PosUnit"))
                                If cWarehouseStock < cCalcQuantity Then
                                    bDatesCalculated = True
                                Else
                                    bDatesCalculated = False
                                End If
                            Case XMLEnums.wfEnumProductUseProcurementTimeType.wfProductUseProcurementTimeNone
                                bDatesCalculated = False
                            Case Else
                                bDatesCalculated = False
                        End Select

                        ' With 0 days the component gets a zero-length window at the anchor and
                        ' Duration 0 in its row.
                        If bDatesCalculated Then
                            lDuration = glGetDBValue(oclientinfo, "ProcurementTime", "tdProducts", "ProductID=" & oPPSOrderPos.oMember.lProp("ReferenceKeyID"))
                        Else
                            lDuration = 0
                        End If

                        'Komponenten, die In Temp benötigt werden
                        'bereitstellungszeit ins Basisformat umrechnen               'Tage in Stunden umrechnen
                        lBaseDuration = glCInt(gcConvert2BaseTimeValue(oclientinfo, lDuration, "d"))

                        'jetzt setzen 
                        oPPSOrderPos.oMember.Prop("SchedulingQuantity") = lBaseDuration
                        oPPSOrderPos.oMember.Prop("ProcurementTime") = lDuration

                        ' Same forward window as for products; with 0 days start and end both fall
                        ' on the order start or its fallback.
                        If bForwardPlanning Then
                            'Startdatum auf PO- Startdatum setzen
                            dtCurrentPosEndDate = oPPSOrder.oMember.dtProp("Startdate", Date.Today)
                            dtCurrentPosStartDate = dtCurrentPosEndDate.AddDays(lDuration)
                            If dtCurrentPosStartDate < oPPSOrder.oMember.dtProp("Startdate", PPSOrderFunctions.gdtGetPPSOrderNextStartdate(oclientinfo)) Then
                                dtCurrentPosStartDate = oPPSOrder.oMember.dtProp("Startdate", PPSOrderFunctions.gdtGetPPSOrderNextStartdate(oclientinfo))
                                dtCurrentPosEndDate = dtCurrentPosStartDate.AddDays(-1 * lDuration)
                            End If
                        Else
                            'Startdatum auf PO- Enddatum setzen
                            dtCurrentPosStartDate = oPPSOrder.oMember.dtProp("Enddate", dtCurrentPosStartDate)

                            'hier würde sich jetzt noch anbieten, dass wir die Stunden um 23; 59 Setzen (damit die negative Belegung kürzer ist)
                            Dim dtTestDate As Date
                            dtTestDate = dtCurrentPosStartDate.AddSeconds(-1)

                            If dtTestDate.Date <> dtCurrentPosStartDate.Date Then
                                dtCurrentPosStartDate = dtCurrentPosStartDate.AddDays(-1)
                            End If

                            dtCurrentPosEndDate = dtCurrentPosStartDate.AddDays(-1 * lDuration)
                        End If

                        oPPSOrderPos.oMember.Prop("StartDate") = dtCurrentPosEndDate
                        oPPSOrderPos.oMember.Prop("EndDate") = dtCurrentPosStartDate

                        '21.04.06
                        'Änderung sch.Dauer nur, wenn Dauer 
                        glDBUpdate(oclientinfo, "tsTempPPSScheduling", "Duration=" & Str(oPPSOrderPos.oMember.cProp("SchedulingQuantity", 0)) & _
                        ",StartDate=" & gsDateTime2Sql(dtCurrentPosEndDate) & _
                        ",EndDate=" & gsDateTime2Sql(dtCurrentPosStartDate), _
                        "PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID"))

                    ' Time positions are placed in three passes over their rows: forward, rows
                    ' flagged AtBegin, then rows with neither flag, then rows flagged AtEnd;
                    ' backward, AtEnd first, then unflagged, then AtBegin. Within one pass every
                    ' row starts from the same cursor, so the rows run side by side; between
                    ' passes the cursor moves to the latest end (forward) or earliest start
                    ' (backward). Example forward: cursor 08:00 and rows of 1 and 2 hours ending
                    ' 09:00 and 10:00 let the next pass start at 10:00.
                    Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeTime
                        'bei Bereitstellungszeiten ermittlung der Position und Setzung der Eckzeiten 

                        If bForwardPlanning Then
                            'front scheduling hier werden zuerst die !!!PPSProcurementTimes!!!(Bereitstellungszeit) gesetzt, 
                            oPPSOrderPos.oMember.Prop("StartDate") = dtCurrentPosStartDate
                            'von den Childzeiten setzen
                            rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSScheduling inner JOIN tdComponentTimeTypes " & _
                            "on tdComponentTimeTypes.ComponentTimeTypeID = tsTempPPSScheduling.TimeTypeID inner join " & _
                            "tdPPSOrderPosTimes on tdPPSOrderPosTimes.PPSOrderPosTimeID = tsTempPPSScheduling.PPSOrderPosTimeID", _
                                                "tsTempPPSScheduling.PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND tsTempPPSScheduling.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & " and AtBegin=-1 and UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), "")
                        Else
                            'back scheduling hier wird zuerst die !!!ArbeitsZeit!!!(Bearbeitungszeit) gesetzt, hier würde ich erst die MinBezeiten setzen 
                            oPPSOrderPos.oMember.Prop("EndDate") = dtCurrentPosEndDate
                            'von den Childzeiten setzen
                            rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSScheduling inner JOIN tdComponentTimeTypes " & _
                            "on tdComponentTimeTypes.ComponentTimeTypeID = tsTempPPSScheduling.TimeTypeID inner join " & _
                            "tdPPSOrderPosTimes on tdPPSOrderPosTimes.PPSOrderPosTimeID = tsTempPPSScheduling.PPSOrderPosTimeID", _
                                                "tsTempPPSScheduling.PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND tsTempPPSScheduling.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & " and AtEnd=-1 and UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), "")
                        End If


                        While rs.EOF = False

                            ' Each row gets a fresh copy of the pass's cursor; mbSetScheduling
                            ' moves the copies to the slot it finds.
                            dtCurrentStartDate = dtCurrentPosStartDate
                            dtCurrentEndDate = dtCurrentPosEndDate

                            If mbSetScheduling(oclientinfo, bForwardPlanning, rs, dtCurrentStartDate, dtCurrentEndDate, lTempPlanningID, oSchedulingParams) = False Then Return False

                            ' Forward keeps the latest end reached in dtStartDate. Backward keeps
                            ' the earliest start in dtEnddate, and the end of the first row placed
                            ' in any pass becomes the position's EndDate once.
                            If bForwardPlanning Then
                                dtEnddate = dtCurrentEndDate
                                If dtStartDate < dtEnddate Then
                                    dtStartDate = dtEnddate
                                End If
                            Else
                                dtStartDate = dtCurrentStartDate
                                If dtEnddate > dtStartDate Then
                                    dtEnddate = dtStartDate
                                End If

                                If bPosEndDateSet = False Then
                                    bPosEndDateSet = True
                                    oPPSOrderPos.oMember.Prop("EndDate") = dtCurrentEndDate
                                End If
                            End If
                            rs.MoveNext()
                        End While

                        ' The next pass starts where this one ended, with both cursors on the same
                        ' point.
                        If bForwardPlanning Then
                            dtCurrentPosEndDate = dtStartDate
                            dtCurrentPosStartDate = dtStartDate
                        Else
                            dtCurrentPosEndDate = dtEnddate
                            dtCurrentPosStartDate = dtEnddate
                        End If

                        'auf pPos- MaxEndtime setzen und Auftragstartzeit, diese Zeiten werden gesetzt
                        rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSScheduling inner JOIN tdComponentTimeTypes " &
                                "on tdComponentTimeTypes.ComponentTimeTypeID = tsTempPPSScheduling.TimeTypeID inner join " &
                                "tdPPSOrderPosTimes on tdPPSOrderPosTimes.PPSOrderPosTimeID = tsTempPPSScheduling.PPSOrderPosTimeID",
                                                "tsTempPPSScheduling.PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND tsTempPPSScheduling.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & " AND UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and AtBegin=0 and AtEnd=0 and UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser))
                        While rs.EOF = False
                            dtCurrentStartDate = dtCurrentPosStartDate
                            dtCurrentEndDate = dtCurrentPosEndDate
                            If mbSetScheduling(oclientinfo, bForwardPlanning, rs, dtCurrentStartDate, dtCurrentEndDate, lTempPlanningID, oSchedulingParams) = False Then Return False

                            If bForwardPlanning Then
                                dtEnddate = dtCurrentEndDate
                                If dtStartDate < dtEnddate Then
                                    dtStartDate = dtEnddate
                                End If
                            Else
                                dtStartDate = dtCurrentStartDate
                                If dtEnddate > dtStartDate Then
                                    dtEnddate = dtStartDate
                                End If
                                If bPosEndDateSet = False Then
                                    bPosEndDateSet = True
                                    oPPSOrderPos.oMember.Prop("EndDate") = dtCurrentEndDate
                                End If
                            End If
                            rs.MoveNext()
                        End While


                        If bForwardPlanning Then
                            dtCurrentPosEndDate = dtStartDate
                            dtCurrentPosStartDate = dtStartDate
                        Else
                            dtCurrentPosEndDate = dtEnddate
                            dtCurrentPosStartDate = dtEnddate
                        End If

                        'hier muss in Abhängigkeit von vorwärts- oder rückwärtsterminierung ein Ende oder start eintrag eingefügt werden 
                        'Eckdaten im Positionsarray rein rechnen und in die Tabelle eintragen
                        If bForwardPlanning Then
                            'front scheduling 
                            'von den Childzeiten setzen
                            rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSScheduling inner JOIN tdComponentTimeTypes " &
                            "on tdComponentTimeTypes.ComponentTimeTypeID = tsTempPPSScheduling.TimeTypeID inner join " &
                            "tdPPSOrderPosTimes on tdPPSOrderPosTimes.PPSOrderPosTimeID = tsTempPPSScheduling.PPSOrderPosTimeID",
                                                "tsTempPPSScheduling.PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND tsTempPPSScheduling.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & " and AtEnd=-1 and UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), "")
                        Else
                            'back scheduling 
                            'von den Childzeiten setzen
                            rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSScheduling inner JOIN tdComponentTimeTypes " &
                            "on tdComponentTimeTypes.ComponentTimeTypeID = tsTempPPSScheduling.TimeTypeID inner join " &
                            "tdPPSOrderPosTimes on tdPPSOrderPosTimes.PPSOrderPosTimeID = tsTempPPSScheduling.PPSOrderPosTimeID",
                                                "tsTempPPSScheduling.PPSOrderID=" & oPPSOrderPos.oMember.lProp("PPSOrderID") & " AND tsTempPPSScheduling.PPSOrderPosID=" & oPPSOrderPos.oMember.lProp("PPSOrderPosID") & " and AtBegin=-1 and UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), "")
                        End If


                        While rs.EOF = False

                            dtCurrentStartDate = dtCurrentPosStartDate
                            dtCurrentEndDate = dtCurrentPosEndDate

                            If mbSetScheduling(oclientinfo, bForwardPlanning, rs, dtCurrentStartDate, dtCurrentEndDate, lTempPlanningID, oSchedulingParams) = False Then Return False
                            If bForwardPlanning Then
                                dtEnddate = dtCurrentEndDate
                                If dtStartDate < dtEnddate Then
                                    dtStartDate = dtEnddate
                                End If
                            Else
                                dtStartDate = dtCurrentStartDate
                                If dtEnddate > dtStartDate Then
                                    dtEnddate = dtStartDate
                                End If
                                If bPosEndDateSet = False Then
                                    bPosEndDateSet = True
                                    oPPSOrderPos.oMember.Prop("EndDate") = dtCurrentEndDate
                                End If
                            End If
                            rs.MoveNext()
                        End While

                        ' The last pass completes the position: forward writes its EndDate,
                        ' backward its StartDate; the other end was set before the first pass or
                        ' by the first placed row.
                        If bForwardPlanning Then
                            dtCurrentPosEndDate = dtStartDate
                            dtCurrentPosStartDate = dtStartDate
                            'Position lEndTermin beschreiben 
                            oPPSOrderPos.oMember.Prop("EndDate") = dtCurrentPosStartDate
                        Else
                            dtCurrentPosEndDate = dtEnddate
                            dtCurrentPosStartDate = dtEnddate
                            'Position lStatTermin beschreiben 
                            oPPSOrderPos.oMember.Prop("StartDate") = dtCurrentPosEndDate
                        End If

                End Select
                ' Documents and integrated components and products are exempt from this check. Every other
                ' position starting before today aborts planning.
                If oPPSOrderPos.oMember.dtProp("StartDate") < Date.Today And _
                    oPPSOrderPos.lComponentPosTypeID <> PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument And _
                    Not ((oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct) _
                    And oPPSOrderPos.lReferenceIsFixed = PPSEnums.wfEnumPPSOrderReferenceIsFixed.wfEnumPPSOrderReferenceIsFixedIntegrated) Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Das Startdatum einer Position liegt in der Vergangenheit. Damit wird die Terminierung abgebrochen."))
                    Return False
                End If
            End If

            ' Backward recursion happens after this position is placed. Every child receives the
            ' same dtStartDate and dtEnddate, which only the time branch moves, so children are
            ' planned back from a common point instead of one after another.
            If bForwardPlanning = False Then
                For Each oPrimaryPPSOrderPos In oPrimaries
                    If mbSetSchedulingValues(oclientinfo, oPPSOrder, oPrimaryPPSOrderPos, lTempPlanningID, dtStartDate, dtEnddate, lPlanningType, lShowPPSOrderID) = False Then Return False
                    'hier bugfix #97
                    If ((oPrimaryPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or oPrimaryPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct) And _
                     oPrimaryPPSOrderPos.lReferenceIsFixed = PPSEnums.wfEnumPPSOrderReferenceIsFixed.wfEnumPPSOrderReferenceIsFixedIntegrated) Then

                        ' Integrated components and products take their dates from their own children once
                        ' those are scheduled. The duration is the span in seconds. Example:
                        ' children from 01.06. 08:00 to 01.06. 12:00 give 14400.
                        If mbGetScheduledDates(oclientinfo, oPrimaryPPSOrderPos.oPositions, dtIntegratedStartDate, dtIntegratedEndDate) = False Then Return False
                        ' These values replace the dates the integrated position got before its
                        ' children were scheduled.
                        oPrimaryPPSOrderPos.oMember.Prop("SchedulingQuantity") = (dtIntegratedEndDate - dtIntegratedStartDate).TotalSeconds
                        oPrimaryPPSOrderPos.oMember.Prop("StartDate") = dtIntegratedStartDate
                        oPrimaryPPSOrderPos.oMember.Prop("EndDate") = dtIntegratedEndDate

                        glDBUpdate(oclientinfo, "tsTempPPSScheduling", "Duration=" & Str(oPrimaryPPSOrderPos.oMember.cProp("SchedulingQuantity", 0)) & _
                                ",StartDate=" & gsDateTime2Sql(dtIntegratedStartDate) & _
                                ",EndDate=" & gsDateTime2Sql(dtIntegratedEndDate), _
                                "PPSOrderID=" & oPrimaryPPSOrderPos.oMember.lProp("PPSOrderID") & " AND PPSOrderPosID=" & oPrimaryPPSOrderPos.oMember.lProp("PPSOrderPosID"))
                    End If
                    ' Each non-document child starting before today aborts backward planning,
                    ' integrated ones included, judged by the dates just recomputed from their
                    ' children.
                    If oPrimaryPPSOrderPos.oMember.dtProp("StartDate") < Date.Today And _
                        oPrimaryPPSOrderPos.lComponentPosTypeID <> PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument Then
                        oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Das Startdatum einer Position liegt in der Vergangenheit. Damit wird die Terminierung abgebrochen."))
                        Return False
                    End If
                Next
            End If

            ' Only at the root: forward planning writes the order's EndDate from the cursor, which
            ' after the children loop holds the latest child end; backward planning writes the
            ' order's StartDate as the earliest start across the whole position tree, or the
            ' cursor when no position has a start.
            If oPPSOrderPos Is Nothing Then
                'Passiert über das Check Public Property lPropose
                'Hier ist aber die Startdate nach StartTermin zu setzen
                If bForwardPlanning Then
                    'frontscheduling 
                    oPPSOrder.oMember.Prop("EndDate") = dtCurrentPosEndDate
                Else
                    'back scheduling 
                    Dim dtOrderStart, dtOrderEnd As Date
                    If mbGetScheduledDates(oclientinfo, oPrimaries, dtOrderStart, dtOrderEnd) = False Then Return False
                    If dtOrderStart = Nothing Then dtOrderStart = dtCurrentPosStartDate
                    oPPSOrder.oMember.Prop("StartDate") = dtOrderStart
                End If
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Setzen der Terminierungseinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Finds the actual slot for one time row. With only a group given, PPSResourceFunctions picks
    ''' a free resource of that group and the choice flows back through the ByRef lResourceID. With
    ''' a non-zero duration the resource's slot search replaces both dates; with 0 the window passed
    ''' in is returned unchanged. The duration is turned into an integer through glCInt before the
    ''' search.
    ''' </summary>
    Private Shared Function mbGetDates(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, _
            ByRef dtCurrentPosStartDate As Date, ByRef dtCurrentPosEndDate As Date, ByRef lResourceID As Integer, ByVal lResourceGroupID As Integer, _
            ByVal bForwardPlanning As Boolean, ByVal cDurationScheduling As Decimal, ByVal oSchedulingParams As dorrador.Sys.Tools.DynamicObject) As Boolean
        '***************************************************************************************************
        'Parameter: 	byval oclientinfo,ByVal dtCurrentPosStartDate As Date,ByVal dtCurrentPosEndDate As Date,ByVal lResourceID As Integer
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Dim lTimeModelID As Integer
        Dim oResource As New PPSResource
        Dim dtVirtualPosStartDate, dtVirtualPosEndDate As Date

        'Ressource durch gruppe anfordern
        If lResourceGroupID <> 0 And lResourceID = 0 Then
            'Allokation durchführen
            'es wird immer eine Ressource freigegeben
            lResourceID = PPSResourceFunctions.glGetFreeResourceFromGroup(oclientinfo, lResourceGroupID, bForwardPlanning, dtCurrentPosStartDate, dtCurrentPosEndDate, glCInt(cDurationScheduling), oSchedulingParams)
        End If

        lTimeModelID = oResource.glTimeModelID(oclientinfo)

        If cDurationScheduling <> 0 Then
            'Slots ermitteln

            If PPSResourceFunctions.gbGetPlannungDates(oclientinfo, lResourceID, bForwardPlanning, _
                                dtCurrentPosStartDate, dtCurrentPosEndDate, glCInt(cDurationScheduling), dtVirtualPosStartDate, dtVirtualPosEndDate, oSchedulingParams) = False Then Return False

            dtCurrentPosStartDate = dtVirtualPosStartDate
            dtCurrentPosEndDate = dtVirtualPosEndDate
        End If 'DurationScheduling

        Return True
    End Function

    ''' <summary>
    ''' Computes one time row's duration, finds its slot, books it on the resource in the temporary
    ''' planning and writes duration, dates, resource and planning ids back to that row, found by
    ''' TempPPSSchedulingID and user. The flags of the row's time type are checked in order, later
    ''' ones overriding: IsFixedAll gives BaseTimeValue (or 0 when a non-reduced work plan position
    ''' exists), IsFixedPerProcess time times parent quantity, IsTimePerUnit time times position
    ''' quantity. Example: time 30, parent 5, position 10 with both latter flags gives 300. No flag
    ''' gives 0.
    ''' </summary>
    Private Shared Function mbSetScheduling(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal bForwardPlanning As Boolean, ByVal rs As Recordset, ByRef dtCurrentPosStartDate As Date, ByRef dtCurrentPosEndDate As Date, ByVal lTempPlanningID As Integer, ByVal oSchedulingParams As dorrador.Sys.Tools.DynamicObject) As Boolean
        '***************************************************************************************************
        'Beschreibung:  Terminierungswerte aufsetzen
        '***************************************************************************************************

        Dim nMengeMust As Decimal
        Dim nBasisMengeMust As Decimal
        Dim nMengeOrder As Decimal
        Dim nTime As Decimal
        Dim nDurationScheduling As Decimal
        Dim lDuration As Integer
        Dim lResourceID As Integer
        Dim lResourceGroupID As Integer

        nMengeMust = rs.Item("BasePosQuantity").cValue
        nBasisMengeMust = rs.Item("BaseParentQuantity").cValue
        nMengeOrder = rs.Item("BaseOrderQuantity").cValue
        nTime = rs.Item("BaseTimeValue").cValue

        If rs.Item("IsFixedAll").bValue Then
            If glGetDBValue(oclientinfo, "PPSOrderWorkplanPosID", "tdPPSOrderWorkplanPositions", "PPSOrderPosID=" & rs.Item("PPSOrderPosID").lValue & " and PPSOrderPosTimeID=" & rs.Item("PPSOrderPosTimeID").lValue & " and IsReduced=0") > 0 Then
                'ist bereits gebucht
                'so resultiert der gleiche Wert , der bereits vom PPSOrder abgezogen wurde
                nDurationScheduling = 0
            Else
                nDurationScheduling = nTime
            End If
        End If


        'hier werden die Basiszeiten gesetzt
        If rs.Item("IsFixedPerProcess").bValue Then
            'Rüstzeitfakto, der die Menge MAT reflektiert , ist also diesen mit KES multiplizieren
            nDurationScheduling = nTime * nBasisMengeMust
        End If

        If rs.Item("IsTimePerUnit").bValue Then
            'macht es hier Sinn an der Stelle die Mengenkomponente zu nehmen, um auf der RC den Arbeitsplan nicht aufblähen zu lassen 
            'wäre es von Vorteil, wenn nur Infos gesetzt werden , anhand der Ressource nen Timewert haben, der bei Ressourcenbelegung verwendet wird
            'oder man wartet, bis Lagerzugang 2 bis 3 stkück hinaus gegangen sind, um dann an der Ressource die Bearbeitungszeit zu setzen 
            nDurationScheduling = nTime * nMengeMust
        End If

        ' IsCalculated has no effect on the duration.
        If rs.Item("IsCalculated").bValue Then
            'nicht von DB , generiert
            'Variante wartet, bis Lagerzugang 2 bis 3 stkück hinaus gegangen sind, um dann an der Ressource die Bearbeitungszeit zu setzen 
        End If

        'übergeordnete Eckzeiten sind global gesetzt , nun sollte eine Suche nach einem Freien Slot starten 
        'First schaun wir nach, ob schon resourcenbelegung eine Rolle spielt 
        lResourceID = rs.Item("ResourceID").lValue
        ' With neither resource nor group the row is only dated; no allocation is booked and
        ' TempPlanningPosID is written as 0.
        lResourceGroupID = rs.Item("ResourceGroupID").lValue

        If mbGetDates(oclientinfo, dtCurrentPosStartDate, dtCurrentPosEndDate, lResourceID, lResourceGroupID, bForwardPlanning, nDurationScheduling, oSchedulingParams) = False Then Return False

        'jetzt wird der richtige Slot gefunden 
        'generierung und Ressourcenbelegung schreiben --> erst am ENDE

        '22.03.2007 setzen TempSchedulingPosID alllokation schreiben  ---> erst am Ende an die Prozedur
        If lResourceID <> 0 Then
            ' The allocation is booked in seconds on the chosen resource; its returned value is
            ' stored as TempPlanningPosID below, and 0 counts as failure. bTransferDirectToAlloc
            ' is then called with the temporary planning and that value.
            lDuration = Resources.ToolFunctions.glAddPlanningAllocationSeconds(oclientinfo, lTempPlanningID, lResourceID, dtCurrentPosStartDate, dtCurrentPosEndDate, rs.Item("TimeDesc").sValue, gsCStr(nDurationScheduling), "100")
            'hier müsste ein Fehler folgen
            If lDuration = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der Terminierungseintrag konnte nicht erzeugt werden."))
                Return False
            End If

            'hier muss der Temp Eintrag so geändert werden, dass Flag
            Dim oAllocation As New Resources.Planning
            'mit bremove und TabelleID direkt Eintragen
            oAllocation.bTransferDirectToAlloc(oclientinfo, lTempPlanningID, lDuration)
        End If

        ' The row is addressed by its own id and the user, so only the row just scheduled changes;
        ' Str keeps the decimal separator a period.
        glDBUpdate(oclientinfo, "tsTempPPSScheduling", "Duration=" & Str(nDurationScheduling) & _
                                                ",StartDate=" & gsDateTime2Sql(dtCurrentPosStartDate) & _
                                                ",EndDate=" & gsDateTime2Sql(dtCurrentPosEndDate) & _
                                                ",ResourceID=" & lResourceID & _
                                                ",TempPlanningPosID=" & lDuration & _
                                                ",TempPlanningID=" & lTempPlanningID, _
                                                "TempPPSSchedulingID=" & rs.Item("TempPPSSchedulingID").lValue & " AND UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser))
        Return True
    End Function

    ''' <summary>
    ''' Creates a planning of type 5 with a translated name, bound to the order, starting and ending
    ''' now and owned by the current user; its id is written into every row this order's run places.
    ''' </summary>
    Private Shared Function mlCreateTempPlanning(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPPSOrderID As Integer) As Integer
        Dim lPlanningID As Integer

        lPlanningID = Resources.ToolFunctions.glCreatePlanning(oclientinfo, gsTranslate(oclientinfo, "Temporärplan"), 5, lPPSOrderID, Date.Now, Date.Now, oclientinfo.oClientProperties.sCurrentUser)


        Return lPlanningID
    End Function

    ''' <summary>
    ''' Cuts a planning off at the current moment: allocations starting after now are deleted, ones
    ''' reaching past now are ended now, finished ones stay as booked. This is applied to
    ''' tdResourcePlanningAllocation and tdResourceAllocation of the planning; if neither table has
    ''' rows left, the planning row is deleted, otherwise its EndTime is trimmed the same way.
    ''' </summary>
    Private Shared Function mbTerminateAllocationPlan(ByVal oclientinfo As dorrador.Sys.Data.ClientInfo, ByVal lPlanningID As Integer) As Boolean
        '***************************************************************************************************
        'Beschreibung:  alle Belegungen mit Terminierungsinformationen löschen
        'Parameter: 	byval oclientinfo,ByVal lPlanningID As Integer
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        'Sollt im Plan  ein zeitraum existieren , der größer als heutiges Datum ist , so hört der jetzt auf
        'gibt es Allokationen, die nach diesem datum enden, werden die Zeiten auf Datum höchstlänge geändert
        'ist der Zeitraum der ist kleiner als das heutige Datum, bleibt der Eintrag so wie er als Ist gebucht worden ist

        Dim dtStartDiff, dtDiff, dtCheck As Date
        Dim lCount, lCount1 As Integer
        Dim rs As Recordset
        Dim sUpdate As String

        Try
            ' One timestamp for the whole run, so every cut uses the same moment.
            dtDiff = Date.Now

            '-Align allocation information
            '-Search for allcoation infos based on Adjustment time and current Planning Number
            rs = grsGetDBRecordset(oclientinfo, "*", "tdResourcePlanningAllocation", "Planningid=" & lPlanningID)

            While rs.EOF = False
                If rs.Item("FromTime").dtValue > dtDiff Then
                    glDBDelete(oclientinfo, "tdResourcePlanningAllocation", "Planningid=" & lPlanningID & " and PlanningAllocationID=" & rs.Item("PlanningAllocationID").lValue)
                Else
                    dtCheck = rs.Item("ToTime").dtValue
                    ' An end at exactly midnight is compared as the following midnight: with now
                    ' at day 12 10:00, an allocation ending day 12 00:00 counts as ending day 13
                    ' 00:00 and gets ToTime day 12 10:00, while one ending day 11 18:00 stays.
                    If dtCheck.AddSeconds(-1).Day <> dtCheck.Day Then dtCheck = dtCheck.AddDays(1)
                    If dtCheck > dtDiff Then
                        sUpdate = "ToTime=" & gsDateTime2Sql(dtDiff)
                        glDBUpdate(oclientinfo, "tdResourcePlanningAllocation", sUpdate, "Planningid=" & lPlanningID & " and PlanningAllocationID=" & rs.Item("PlanningAllocationID").lValue)
                    Else
                        'wird im Ist fakturiert
                    End If
                End If
                rs.MoveNext()
            End While

            '-Endzeiten für die Ressourcenbelegung aufsetzen
            rs = grsGetDBRecordset(oclientinfo, "*", "tdResourceAllocation", "AllocationPlanID=" & lPlanningID)

            While rs.EOF = False
                ' Same rules for the resource allocation rows, which are addressed by AllocationID
                ' and CalendarID.
                If rs.Item("AllocFrom").dtValue > dtDiff Then
                    glDBDelete(oclientinfo, "tdResourceAllocation", "AllocationID=" & rs.Item("AllocationID").lValue & " and CalendarID=" & rs.Item("CalendarID").lValue)
                Else
                    dtCheck = rs.Item("AllocTo").dtValue
                    If dtCheck.AddSeconds(-1).Day <> dtCheck.Day Then dtCheck = dtCheck.AddDays(1)
                    If dtCheck > dtDiff Then
                        sUpdate = "AllocTo=" & gsDateTime2Sql(dtDiff)
                        glDBUpdate(oclientinfo, "tdResourceAllocation", sUpdate, "AllocationID=" & rs.Item("AllocationID").lValue & " and CalendarID=" & rs.Item("CalendarID").lValue)
                    Else
                        'wird im Ist fakturiert
                    End If
                End If
                rs.MoveNext()
            End While

            'Planungsinfomationen löschen 
            lCount = glGetDBCount(oclientinfo, "tdResourcePlanningAllocation", "Planningid=" & lPlanningID)
            lCount1 = glGetDBCount(oclientinfo, "tdResourceAllocation", "AllocationPlanID=" & lPlanningID)

            ' The counts are taken after the deletions above, so a planning whose allocations all
            ' lay in the future disappears completely.
            If lCount = 0 And lCount1 = 0 Then
                'kein belegung mehr , also planung löschen
                glDBDelete(oclientinfo, "tdResourcePlannings", "Planningid=" & lPlanningID)
            Else
                'hier prüfen, ob Enddatum modifiziert werden muss 
                rs = grsGetDBRecordset(oclientinfo, "*", "tdResourcePlannings", "PlanningID=" & lPlanningID)
                If rs.EOF = False Then
                    ' The planning's EndTime follows the same midnight rule before it is compared
                    ' with now.
                    dtStartDiff = rs.Item("EndTime").dtValue
                    dtCheck = dtStartDiff
                    If dtCheck.AddSeconds(-1).Day <> dtCheck.Day Then dtCheck = dtCheck.AddDays(1)
                    'Im Plan die Terminierung updaten
                    If dtCheck > dtDiff Then
                        glDBUpdate(oclientinfo, "tdResourcePlannings", "EndTime=" & gsDateTime2Sql(dtDiff), "PlanningID=" & lPlanningID)
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Setzen des Ende - Datums der Ressourenbelegung ist ein unbekannter Fehler aufgetreten:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accumulates the earliest StartDate and latest EndDate over the positions and all their
    ''' descendants into the ByRef arguments, which act as running bounds: callers pass Nothing to
    ''' start fresh, otherwise the dates passed in take part. Positions without a StartDate are
    ''' ignored for the start. There is no failure path of its own, so it returns True unless an
    ''' exception is thrown.
    ''' </summary>
    Private Shared Function mbGetScheduledDates(ByVal oClientinfo As dorrador.Sys.Data.ClientInfo, ByVal oPositions As PPSOrderPositions, ByRef dtStart As Date, ByRef dtEnd As Date) As Boolean
        '***************************************************************************************************
        'Parameter: 	border As ClientInfo,ByVal oPositions As PPSOrderPositions,ByRef dtStart As Date,ByRef dtEnd As Date
        'Rückgabewert:  Boolean
        '***************************************************************************************************
        Dim oItem As PPSOrderPos

        ' A position's end replaces dtEnd when later or when dtEnd is still empty; its start
        ' replaces dtStart when earlier or when dtStart is empty, but only if the position has
        ' one. Example: children spanning day 1 to day 3 and day 2 to day 5 give day 1 and day 5.
        For Each oItem In oPositions
            'startTermin für die Position setzen , da schauen beim TempPlanning 
            If dtEnd < oItem.oMember.dtProp("EndDate") Or dtEnd = Nothing Then dtEnd = oItem.oMember.dtProp("EndDate")
            If (dtStart > oItem.oMember.dtProp("StartDate") Or dtStart = Nothing) And oItem.oMember.dtProp("StartDate") <> Nothing Then dtStart = oItem.oMember.dtProp("StartDate")
            ' Descendants are visited depth-first right after their parent, so nested levels weigh
            ' in just like direct children.
            If mbGetScheduledDates(oClientinfo, oItem.oPositions, dtStart, dtEnd) = False Then Return False
        Next

        Return True
    End Function

#End Region
End Class
