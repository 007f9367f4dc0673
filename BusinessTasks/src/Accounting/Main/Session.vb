Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Namespace Accounting.Main

    ''' <summary>A booking session (tdBookingSessions); its positions are SessionPos rows.</summary>
    Public Class Session

        ''' <summary>
        ''' Holds the session's columns by name; bLoad replaces the object rather than clearing it,
        ''' so a reference taken earlier through oMember keeps the old values.
        ''' </summary>
        Private moMember As New DynamicObject

        Public ReadOnly Property oMember() As DynamicObject
            Get
                ' Returns the live object, not a copy; goCreateNewSession and glCreateNewSession
                ' set the session's properties through it before bInsert.
                Return moMember
            End Get
        End Property

        ''' <summary>Writes the session as a new row; SessionID is drawn here.</summary>
        Public Function bInsert(ByVal oClientInfo As ClientInfo) As Boolean
            ' The ID is drawn before the insert and stored in the member, which is how
            ' glCreateNewSession reads the new SessionID afterwards.
            Dim lSessionID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdBookingSessions")

            moMember.Prop("SessionID") = lSessionID
            ' Unset numeric properties go as 0 and unset text as ""; CreationDate is always the
            ' current time and is never taken from the member.
            AccData.glExec(oClientInfo, "INSERT INTO tdBookingSessions(SessionID, SessionCaption, SessionMode, SessionType, DivisionNr, " & _
                "BookingJournalID, BookingPeriod, BookingDate, ReferenceID, ProcessType, UserName, CreationDate) " & _
                "VALUES(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)", _
                lSessionID, moMember.sProp("SessionCaption", ""), moMember.lProp("SessionMode", 0), moMember.lProp("SessionType", 0), _
                moMember.lProp("DivisionNr", 0), moMember.lProp("BookingJournalID", 0), moMember.lProp("BookingPeriod", 0), _
                AccData.gvDate(moMember.dtProp("BookingDate")), moMember.lProp("ReferenceID", 0), moMember.lProp("ProcessType", 0), _
                moMember.sProp("UserName", ""), Date.Now)
            ' Success is judged by reading the new row back, not by the count glExec returns.
            Return AccData.gbExists(oClientInfo, "SELECT SessionID FROM tdBookingSessions WHERE SessionID=@p0", lSessionID)
        End Function

        ''' <summary>Reads the session row into oMember; False when there is none.</summary>
        Public Function bLoad(ByVal oClientInfo As ClientInfo, ByVal lSessionID As Integer) As Boolean
            Dim rs As Recordset = AccData.grsQuery(oClientInfo, "SELECT * FROM tdBookingSessions WHERE SessionID=@p0", lSessionID)

            ' The member is reset before the EOF check, so a missing session leaves oMember empty
            ' instead of holding the session loaded before.
            moMember = New DynamicObject
            If rs.EOF Then Return False
            DynamicObjectTools.gbInit(moMember, rs)
            Return True
        End Function

    End Class

    ''' <summary>Creating booking sessions.</summary>
    Public Class SessionMethods

        ''' <summary>
        ''' A new session in memory for the client's division, booking date and its period; the caller
        ''' fills the rest and calls bInsert.
        ''' </summary>
        Public Shared Function goCreateNewSession(ByVal oClientInfo As ClientInfo, ByVal sCaption As String, ByVal nMode As wfEnumSessionModes) As Session
            Dim oSession As New Session
            ' The booking date comes from the client properties, and the period is derived from
            ' that same date, so the two agree in a session created here.
            Dim dtBookingDate As Date = oClientInfo.oClientProperties.dtBookingDate

            With oSession.oMember
                .Prop("SessionCaption") = sCaption
                ' Stored as Integer, the same form bInsert reads back with lProp.
                .Prop("SessionMode") = CInt(nMode)
                .Prop("DivisionNr") = oClientInfo.oClientProperties.lDivisionNr
                .Prop("BookingDate") = dtBookingDate
                .Prop("BookingPeriod") = Period.glDate2Period(oClientInfo, dtBookingDate)
                .Prop("UserName") = oClientInfo.oClientProperties.sCurrentUser
            End With
            Return oSession
        End Function

        ''' <summary>
        ''' Creates and stores a session; returns its SessionID, or 0 with bCancel set when the
        ''' period takes no postings or the insert fails.
        ''' </summary>
        Public Shared Function glCreateNewSession(ByVal oClientInfo As ClientInfo, ByVal sCaption As String, ByVal lSessionType As Integer, _
                ByVal lDivisionNr As Integer, ByVal lBookingJournalID As Integer, ByVal dtBookingDate As Date, ByVal lBookingPeriod As Integer, _
                ByVal sParams As String, ByRef bCancel As Boolean) As Integer
            Dim oSession As Session

            ' Or evaluates both checks; either a locked or a closed period refuses the session
            ' before anything is written.
            If Period.gbPeriodLocked(oClientInfo, lBookingPeriod) Or Period.gbPeriodClosed(oClientInfo, lBookingPeriod) Then
                ' The reason goes to the client's error list, while bCancel and the 0 result tell
                ' the caller that no session exists.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist gesperrt oder abgeschlossen."))
                bCancel = True
                Return 0
            End If

            ' The client defaults are set first and then division, date and period are overwritten
            ' with the arguments, so the given period is stored as passed and is not derived from
            ' dtBookingDate.
            oSession = goCreateNewSession(oClientInfo, sCaption, wfEnumSessionModes.wfAccountingTransferSession)
            With oSession.oMember
                .Prop("SessionType") = lSessionType
                .Prop("DivisionNr") = lDivisionNr
                .Prop("BookingJournalID") = lBookingJournalID
                .Prop("BookingDate") = dtBookingDate
                .Prop("BookingPeriod") = lBookingPeriod
            End With
            ' On a failed insert bCancel is set, but no message is added here.
            If Not oSession.bInsert(oClientInfo) Then
                bCancel = True
                Return 0
            End If
            ' bInsert put the drawn SessionID into the member, so this reads the stored ID.
            Return oSession.oMember.lProp("SessionID")
        End Function

    End Class

End Namespace
