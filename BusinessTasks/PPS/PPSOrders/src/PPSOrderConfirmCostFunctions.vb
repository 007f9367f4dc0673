' Copies the current user's temporary confirmation cost rows for an order position into
' tdPPSJournalCosts, and deletes the journal cost rows of a position. gbSaveCosts reads the
' matching tsTempPPSConfirmCosts rows, loads each into a DynamicObject, stamps it with a new
' record ID and the given journal ID, and executes one INSERT per row. Both functions catch any
' exception, add a translated message to the client's error list and return False.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Converters
Imports dorrador.Sys.Tools

Public Class PPSOrderConfirmCostFunctions

    Public Shared Function gbSaveCosts(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lPPSJournalID As Integer) As Boolean
        Dim rs As Recordset
        Dim rstemp As Recordset
        Dim sFieldnames As String = ""
        Dim sValues As String = ""
        Dim lNewID As Integer
        Dim ods As DynamicObject
        Dim sSQL As String

        Try

            ' The condition 1=2 returns no rows, so this recordset is only passed as the target
            ' table reference to gbBuildInsertExpression.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSJournalCosts", "1=2")
            rstemp = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSConfirmCosts", "PPSOrderPosID=" & lPPSOrderPosID & " AND UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser))

            Do While rstemp.EOF = False

                ' Cleared for each row so one row's field list is not carried into the next
                ' INSERT.
                sFieldnames = ""
                sValues = ""

                lNewID = glGetNextRecordID(oclientinfo, "tdPPSJournalCosts")

                ods = New DynamicObject

                gbInit(ods, rstemp)

                ' Set after gbInit, so these values replace whatever the temp row supplied for the
                ' two columns.
                ods.set_Prop("PPSJournalCostPosID", lNewID)
                ods.set_Prop("PPSJournalID", lPPSJournalID)

                gbBuildInsertExpression(oclientinfo, ods, rs, "", sFieldnames, sValues)

                sSQL = "INSERT tdPPSJournalCosts(" & sFieldnames & ") VALUES(" & sValues & ")"

                glDBExecute(oclientinfo, sSQL)

                rstemp.MoveNext()
            Loop

            ' Also returned when no temp rows match, in which case nothing is inserted.
            Return True

        Catch ex As Exception

            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Erstellen der Journaleinträge (Kosten) ist ein unbekannter Fehler aufgeteten:") & ex.Message)

            Return False

        End Try

    End Function


    Public Shared Function gbDeleteCosts(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean

        Try

            ' Filters only on the position, so rows of every journal and user for that position
            ' are removed.
            glDBDelete(oclientinfo, "tdPPSJournalCosts", "PPSOrderPosID=" & lPPSOrderPosID)

            Return True

        Catch ex As Exception

            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der Journalneinträge (Kosten) ist ein unbekannter Fehler aufgeteten:") & ex.Message)

            Return False

        End Try

    End Function

End Class
