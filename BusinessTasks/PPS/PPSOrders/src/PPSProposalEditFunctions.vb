' Maintains per-user scratch rows in tsTempPPSProposalEdit, keyed by the current user's initials
' and a proposal ID. gbClearEntries deletes that user's row for one proposal, and gbSetQuantity
' writes a quantity by updating the row if it exists or inserting it otherwise. Both trap
' exceptions into oclientinfo.oErrors and return False.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Public Class PPSProposalEditFunctions
    Public Shared Function gbClearEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSProposalID As Integer) As Boolean
        Try
            ' Only the current user's row for this proposal is removed; rows of other users for
            ' the same proposal stay.
            glDBDelete(oclientinfo, "tsTempPPSProposalEdit", "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSProposalID=" & lPPSProposalID)
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Löschen der Erfassungseinträge:") & ex.Message)
            Return False
        End Try
    End Function
    Public Shared Function gbSetQuantity(ByVal oclientinfo As ClientInfo, ByVal lPPSProposalID As Integer, ByVal cQuantity As Decimal) As Boolean
        Dim sSQL As String
        Try
            ' Update-or-insert: an existing row for user and proposal gets its Quantity replaced,
            ' otherwise a new row is created.
            If gbDBExists(oclientinfo, "PPSProposalID", "tsTempPPSProposalEdit", "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSProposalID=" & lPPSProposalID) Then
                ' Str always writes a period as decimal separator, whatever the culture, and puts
                ' a leading space before non-negative numbers: 12.5 becomes " 12.5".
                glDBUpdate(oclientinfo, "tsTempPPSProposalEdit", "Quantity=" & Str(cQuantity), "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSProposalID=" & lPPSProposalID)
            Else
                ' The placeholders $1$ to $3$ are filled in turn with the quoted user initials,
                ' the ID and the formatted quantity.
                sSQL = "INSERT tsTempPPSProposalEdit(UserInitials,PPSProposalID,Quantity) VALUES($1$,$2$,$3$)"
                sSQL = Replace(sSQL, "$1$", gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser))
                sSQL = Replace(sSQL, "$2$", lPPSProposalID)
                sSQL = Replace(sSQL, "$3$", Str(cQuantity))
                glDBExecute(oclientinfo, sSQL)
            End If
            ' The row counts of the update or insert are not checked, so True means only that no
            ' exception occurred.
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Setzen der Erfassungsmengen:") & ex.Message)
            Return False
        End Try
    End Function



End Class
