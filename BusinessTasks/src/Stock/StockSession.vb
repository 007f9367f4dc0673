Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Stock.StockMain

    ''' <summary>
    ''' A stock session (tdStockSessions): the header that groups stock movements booked
    ''' together. The properties live in oProperties; SessionID is set after bCreateSessionDirect.
    ''' </summary>
    Public Class StockSession

        Public oProperties As New DynamicObject

        ''' <summary>
        ''' Sets the defaults of a new session: now as edit and movement date, the current user
        ''' and division.
        ''' </summary>
        Public Function bInit(ByVal oClientInfo As ClientInfo) As Boolean
            oProperties = New DynamicObject
            oProperties.set_Prop("SessionID", 0)
            oProperties.set_Prop("EditDate", Date.Now)
            oProperties.set_Prop("MovementDate", Date.Now)
            oProperties.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser)
            oProperties.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr)
            oProperties.set_Prop("ReadOnly", 0)
            Return True
        End Function

        ''' <summary>
        ''' Writes the session row at once and puts its new ID into oProperties("SessionID").
        ''' </summary>
        Public Function bCreateSessionDirect(ByVal oClientInfo As ClientInfo) As Boolean
            Dim lSessionID As Integer

            Try
                lSessionID = RecordID.glGetNextRecordID(oClientInfo, "tdStockSessions")
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockSessions (SessionID, SessionDesc, EditDate, MovementDate, MovementType, Processmode, UserName, DivisionNr, ReadOnly) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                                       lSessionID, oProperties.sProp("SessionDesc", ""), oProperties.dtProp("EditDate", Date.Now), oProperties.dtProp("MovementDate", Date.Now),
                                       oProperties.lProp("MovementType", 0), oProperties.lProp("Processmode", 0), oProperties.sProp("UserName", oClientInfo.oClientProperties.sCurrentUser),
                                       oProperties.lProp("DivisionNr", oClientInfo.oClientProperties.lDivisionNr), oProperties.lProp("ReadOnly", 0))
                oProperties.set_Prop("SessionID", lSessionID)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagersitzung konnte nicht angelegt werden:") & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes a session row. Its positions must have been removed before.
        ''' </summary>
        Public Function bRemoveSessionDirect(ByVal oClientInfo As ClientInfo, ByVal lSessionID As Integer) As Boolean
            Try
                If BTDataAccess.glScalarInt(oClientInfo, "SELECT COUNT(*) FROM tdStockSessionPos WHERE SessionID=@p0", lSessionID) > 0 Then
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagersitzung enthält noch Positionen."))
                    Return False
                End If
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdStockSessions WHERE SessionID=@p0", lSessionID)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagersitzung konnte nicht gelöscht werden:") & ex.Message)
                Return False
            End Try
        End Function

    End Class

End Namespace
