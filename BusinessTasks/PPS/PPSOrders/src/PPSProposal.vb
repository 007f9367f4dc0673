' Represents one production proposal: its tdPPSProposals row is held in a DynamicObject, and its
' rows from tdPPSProposalOrders and tdPPSProposalReferences are held in two child collections.
' bLoad by ID reads the header and then both child tables; bInsert gives the header a new ID,
' stamps creation data and writes an INSERT; bSave writes an UPDATE for an already identified
' header; bDelete removes the children before the header. Every operation reports problems by
' adding translated text to oclientinfo.oErrors and returning False instead of throwing, so
' callers must check the result and read the error list.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Public Class PPSProposal
    ''' <summary>
    ''' Field values of the tdPPSProposals row; PPSProposalID in here decides whether bSave and
    ''' bDelete address an existing row.
    ''' </summary>
    Private moMember As DynamicObject
    ''' <summary>
    ''' Child collections created lazily by their properties; bLoad fills them and bDelete walks
    ''' them to delete each child.
    ''' </summary>
    Private moReferences As PPSProposalReferences
    Private moOrders As PPSProposalOrders

    Public ReadOnly Property oReferences() As PPSProposalReferences
        Get
            If moReferences Is Nothing Then
                moReferences = New PPSProposalReferences
            End If
            Return moReferences
        End Get
    End Property
    Public ReadOnly Property oOrders() As PPSProposalOrders
        Get
            If moOrders Is Nothing Then moOrders = New PPSProposalOrders
            Return moOrders
        End Get
    End Property

#Region "Properties"
    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moMember Is Nothing Then
                moMember = New DynamicObject
            End If
            Return moMember
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Lädt die Daten von Fertigungsdispoeintrag
    ''' </summary>
    ''' <param name="oclientinfo">the client info</param>
    ''' <param name="lPPSProposalID">ID of the Fertigungsdispoeintrag</param>
    ''' <returns>success of operation</returns>
    ''' <remarks>
    ''' explicitly load orders since grsGetDBRecordset no longer loads more records than specified in the config file
    ''' </remarks>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal lPPSProposalID As Integer) As Boolean
        Dim rs As Recordset
        Dim oPPSProposalOrder As PPSProposalOrder
        Dim oPPSProposalReference As PPSProposalReference
        Try
            ' The header is read first; if it cannot be loaded, no child rows are read at all.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposals", "PPSProposalID=" & lPPSProposalID)
            If Not bLoad(oclientinfo, rs) Then
                Return False
            End If
            ' Each order row becomes its own PPSProposalOrder; a row that fails to load ends the
            ' method with False, keeping the orders already added.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalOrders", "PPSProposalID=" & lPPSProposalID)
            While Not rs.EOF
                oPPSProposalOrder = New PPSProposalOrder
                If Not oPPSProposalOrder.bLoad(oclientinfo, rs) Then
                    Return False
                End If
                oOrders.bAdd(oPPSProposalOrder)
                rs.MoveNext()
            End While
            ' References are read the same way as orders, after all orders have loaded.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalReferences", "PPSProposalID=" & lPPSProposalID)
            While Not rs.EOF
                oPPSProposalReference = New PPSProposalReference
                If Not oPPSProposalReference.bLoad(oclientinfo, rs) Then
                    Return False
                End If
                oReferences.bAdd(oPPSProposalReference)
                rs.MoveNext()
            End While
            Return True
        Catch ex As Exception
            ' Any exception, including one from a child load, ends up as a translated message plus
            ' the exception text in the error list.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Fertigungsdispoeintrag:") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lädt die Daten des Fertigungsdispoeintrags
    ''' </summary>
    ''' <param name="oclientinfo">the client info</param>
    ''' <param name="rs">recordset with the Fertigungsdispoeintrag data</param>
    ''' <returns>success of operation</returns>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset) As Boolean
        Try
            ' gbInit copies the recordset's current row into oMember; a False result is reported
            ' as a read error.
            If Not gbInit(Me.oMember, rs) Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen des Fertigungsdispo"))
                Return False
            End If
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Fertigungsdispoeintrag:") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fügt den Fertigungsdispoeintrag neueen Fertigungsdispoeintrag in die Datenbank ein
    ''' </summary>
    ''' <returns>Erfolg der Operation</returns>
    Public Function bInsert(ByVal oclientinfo As ClientInfo) As Boolean
        Dim lProposalID As Integer
        Dim lProductID As Integer
        Dim rs As Recordset
        Dim sInsert As String
        Dim sUpdate As String
        Dim sSQL As String
        Try
            sInsert = ""
            sUpdate = ""

            ' A proposal without a ProductID is refused before any ID is reserved.
            lProductID = oMember.lProp("ProductID", 0)
            If lProductID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der Fertigungsdispoeintrag kann nicht eingefügt werden, da kein Artikel zugeordnet ist."))
                Return False
            End If
            ' The new ID is reserved and written into oMember before the INSERT, so it appears in
            ' the generated column list.
            lProposalID = glGetNextRecordID(oclientinfo, "tdPPSProposals")
            Me.oMember.set_Prop("PPSProposalID", lProposalID)
            Me.oMember.set_Prop("CreationDate", Date.Now)
            Me.oMember.set_Prop("CreationUser", oclientinfo.oClientProperties.sCurrentUser)
            ' DivisionNr is only defaulted to the client's division when it is missing or 0; a
            ' value already set is kept.
            If Me.oMember.lProp("DivisionNr", 0) = 0 Then Me.oMember.set_Prop("DivisionNr", oclientinfo.oClientProperties.lDivisionNr)


            'pp2com Recordset
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposals", "1=2")

            'Ausdrücke zusammenbauen
            gbBuildInsertExpression(oclientinfo, Me.oMember, rs, , sInsert, sUpdate)
            ' sInsert receives the column list and sUpdate the matching value list, joined here
            ' into one INSERT statement.
            sSQL = "INSERT INTO tdPPSProposals(" & sInsert & ") VALUES(" & sUpdate & ")"

            ' A result of 0 is taken as nothing inserted; the ID is reset to 0 so a later bSave
            ' refuses this object instead of updating a missing row.
            If glDBExecute(oclientinfo, sSQL) = 0 Then
                Me.oMember.set_Prop("PPSProposalID", 0)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Fertigungsdispoeintrag konnte nicht eingefügt werden."))
                Return False
            End If
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen des Fertigungsdispoeintrag:") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Speichert den geladenen Fertigungsdispoeintrag 
    ''' </summary>
    ''' <returns>Erfolg der Operation</returns>
    Public Function bSave(ByVal oclientinfo As ClientInfo) As Boolean
        Dim lProposalID As Integer
        Dim rs As Recordset
        Dim sUpdate As String
        Try
            sUpdate = ""
            ' Only a proposal that got its ID through bLoad or bInsert can be saved; an ID of 0
            ' stops here.
            lProposalID = oMember.lProp("PPSProposalID", 0)
            If lProposalID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der Fertigungsdispoeintrag kann nicht gespeichert werden, da er nicht initialisiert wurde."))
                Return False
            End If

            'pp2com Recordset
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposals", "PPSProposalID=" & lProposalID)
            ' gbBuildUpdateExpression compares oMember with the current row in rs; an empty result
            ' means nothing to write, and the save still succeeds.
            gbBuildUpdateExpression(oclientinfo, Me.oMember, rs, , sUpdate)
            If sUpdate <> "" Then
                ' A 0 from glDBUpdate is treated as no row updated and reported as a failed save.
                If glDBUpdate(oclientinfo, "tdPPSProposals", sUpdate, "PPSProposalID=" & lProposalID) = 0 Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der Fertigungsdispoeintrag konnte nicht gespeichert werden."))
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Speichern des Fertigungsdispoeintrags:") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Löscht den aktuellen Fertigungsdispoeintrag
    ''' </summary>
    ''' <returns>Erfolg der Operation</returns>
    Public Function bDelete(ByVal oclientinfo As ClientInfo) As Boolean
        Try
            Dim lProposalID As Integer
            Dim oPPSProposalOrder As PPSProposalOrder
            Dim oPPSProposalReference As PPSProposalReference

            ' The ID is read once and used for all three table deletes below.
            lProposalID = oMember.lProp("PPSProposalID", 0)

            ' The ID is not checked against 0 here, and the result of the header delete is not checked.
            ' The children are removed before the header row, so a failing child delete returns
            ' False and leaves the header in place. The references and orders held in memory are
            ' deleted first, then any remaining child rows with this PPSProposalID.

            For Each oPPSProposalReference In oReferences
                If Not oPPSProposalReference.bDelete(oclientinfo) Then
                    Return False
                End If
            Next oPPSProposalReference
            For Each oPPSProposalOrder In oOrders
                If Not oPPSProposalOrder.bDelete(oclientinfo) Then
                    Return False
                End If
            Next oPPSProposalOrder
            glDBDelete(oclientinfo, "tdPPSProposalReferences", "PPSProposalID=" & lProposalID)
            glDBDelete(oclientinfo, "tdPPSProposalOrders", "PPSProposalID=" & lProposalID)
            glDBDelete(oclientinfo, "tdPPSProposals", "PPSProposalID=" & lProposalID)
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Arbeitsplanes:") & ex.Message)
            Return False
        End Try
    End Function
End Class
