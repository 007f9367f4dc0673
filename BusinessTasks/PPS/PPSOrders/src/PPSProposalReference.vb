' Wraps rows of the tdPPSProposalReferences table and keeps an ordered, keyed list of them.
' PPSProposalReference holds one row's column values in a DynamicObject: bLoad fills it from a
' recordset, bInsert writes it as a new row under a newly fetched ID, and bDelete uses its ID to
' find the row to remove. PPSProposalReferences holds those objects in a 1-based Collection keyed
' by "ID" plus the reference ID. The Collection is created on first use and dropped by bClear.
' Failures add a translated message to the ClientInfo error list and return False instead of
' throwing.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports wfSales = dorrador.BusinessTasks.Sales
Imports wfStock = dorrador.BusinessTasks.STK
Imports wfStockData = dorrador.BusinessTasks.STK.Data

#Region "PPSOrder"

''' -----------------------------------------------------------------------------
''' Project	 : wfPPSOrders
''' Class	 : PPSProposalReference
''' -----------------------------------------------------------------------------
''' <summary>
''' Stammdatenklasse, repräsentiert einen Fertigungsdispo-Referenzen 
''' </summary>
''' -----------------------------------------------------------------------------
Public Class PPSProposalReference

#Region "Properties"

    ''' <summary>
    ''' Holds the column values of one reference row; created lazily so that load and insert always
    ''' find an object.
    ''' </summary>
    Private moMember As DynamicObject
    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moMember Is Nothing Then
                moMember = New DynamicObject
            End If
            Return moMember
        End Get
    End Property

#End Region

#Region "Methods"

#Region "CRUD-Methoden"

    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal lPPSProposalReferenceID As Integer) As Boolean
        Dim rs As Recordset
        ' The filter is built by concatenating the ID, so an ID of 17 selects rows where
        ' PPSProposalReferenceID =17; the recordset overload does the actual filling and error
        ' reporting.
        rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalReferences", _
            "PPSProposalReferenceID =" & lPPSProposalReferenceID, "", "", wfEnumDataSources.wfDB)
        'Initialisieren des Objektmember mit den Daten:
        Return bLoad(oclientinfo, rs)

    End Function

    ''' <summary>
    ''' gbInit copies the recordset's data into oMember; a False result and any exception both end
    ''' in an error entry and False.
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset) As Boolean
        Try
            'Initialisieren des Objektmember mit den Daten:
            If gbInit(oMember, rs) = False Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen der Fertigungsdispo-Referenzen"))
                Return False
            End If
            Return True
        Catch Exception As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden der Fertigungsdispo-Referenzen:") & Exception.Message)
            Return False
        End Try
    End Function

    Public Function bInsert(ByVal oclientinfo As ClientInfo) As Boolean
        Dim lPPSProposalID As Integer
        Dim lRecID As Integer
        Dim rs As Recordset
        Dim sSQLFields As String = ""
        Dim sSQLValues As String = ""
        Dim sSQL As String

        Try
            'Die ID des Fertigungsauftrags darf nicht 0 sein:
            lPPSProposalID = oMember.lProp("PPSProposalID", 0)
            ' A missing PPSProposalID reads as 0 through the default of lProp, so it is rejected
            ' the same way as an explicit 0.
            If lPPSProposalID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Referenz kann nicht eingefügt werden, da kein Fertigungsdispoauftrag zugeordnet ist."))
                Return False
            End If

            ' Neue ID ermitteln:
            lRecID = glGetNextRecordID(oclientinfo, "tdPPSProposalReferences")

            ' The new ID is set before the insert expression is built, so it becomes part of the
            ' inserted field list.
            oMember.Prop("PPSProposalReferenceID") = lRecID

            'Die SQL-Parts aufbauen:
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSProposalReferences", "1=2", "", "", wfEnumDataSources.wfDB)
            ' The filter 1=2 matches no row, so this recordset is an empty view of the table that
            ' is handed to gbBuildInsertExpression together with oMember.
            gbBuildInsertExpression(oclientinfo, oMember, rs, "", sSQLFields, sSQLValues)

            'Insert-Anweisung senden ...
            sSQL = "INSERT INTO tdPPSProposalReferences(" & sSQLFields & ") VALUES(" & sSQLValues & ")"
            ' A result of 0 from the execute call is treated as a failed insert.
            If glDBExecute(oclientinfo, sSQL) = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Referenz konnte nicht eingefügt werden."))
                Return False
            End If
            Return True
        Catch Exception As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen der Referenz:") & Exception.Message)
            Return False
        End Try
    End Function

    Public Function bDelete(ByVal oclientinfo As ClientInfo) As Boolean

        Try
            'Die Referenz-Daten löschen:
            glDBDelete(oclientinfo, "tdPPSProposalReferences", "PPSProposalReferenceID=" & oMember.lProp("PPSProposalReferenceID", 0))
            ' The result of glDBDelete is not checked, so True only means that no exception was
            ' raised.
            Return True
        Catch Exception As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Referenz:") & Exception.Message)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class

#End Region

#Region "PPSProposalReferences"

''' -----------------------------------------------------------------------------
''' Project	 : wfPPSOrders
''' Class	 : PPSProposalReferences
''' -----------------------------------------------------------------------------
''' <summary>
''' Collection der Fertigungsdispo-Referenzen
''' </summary>
''' -----------------------------------------------------------------------------
Public Class PPSProposalReferences
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' Microsoft.VisualBasic Collection, so numeric positions start at 1.
    ''' </summary>
    Private mcolProposalReference As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As PPSProposalReference
        Get
            If mcolProposalReference Is Nothing Then
                mcolProposalReference = New Collection
            End If
            Return mcolProposalReference.Item(lIndex)
        End Get
    End Property
    Default Public ReadOnly Property oItem(ByVal sKey As String) As PPSProposalReference
        Get
            If mcolProposalReference Is Nothing Then
                mcolProposalReference = New Collection
            End If
            ' A missing key returns Nothing instead of raising an error, which bAdd relies on to
            ' detect duplicates.
            If mcolProposalReference.bItemExists(sKey) Then
                Return mcolProposalReference.Item(sKey)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' While the Collection has never been created, the function ends without Return and yields the
    ''' Integer default 0.
    ''' </summary>
    Public Function lCount() As Integer
        If mcolProposalReference Is Nothing Then
        Else
            Return mcolProposalReference.Count
        End If
    End Function

    Public Function bAdd(ByVal oProposalReference As PPSProposalReference, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolProposalReference Is Nothing Then
            mcolProposalReference = New Collection
        End If
        Dim sKey As String
        ' An ID of 17 gives the key "ID17"; references without an ID all get the key "ID", so only
        ' the first of them is kept.
        sKey = "ID" & oProposalReference.oMember.sProp("PPSProposalReferenceID", "")

        ' An item whose key already exists is skipped silently, and the method still returns True.
        If Me.oItem(sKey) Is Nothing Then
            ' With 3 items, lPos 5 or the default -1 appends at the end, while lPos 2 inserts the
            ' new item before the current item 2.
            If lPos < 0 Or lPos > mcolProposalReference.Count Then
                mcolProposalReference.Add(oProposalReference, sKey)
            Else
                mcolProposalReference.Add(oProposalReference, sKey, lPos)
            End If
        End If
        Return True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean

        If mcolProposalReference Is Nothing Then
            ' Exit Function leaves the Boolean default, so both early exits return False.
            Exit Function
        End If
        If lIndex > mcolProposalReference.Count Then
            Exit Function
        End If
        'Aus der Collection entfernen:
        mcolProposalReference.Remove(lIndex)
        Return True
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Creating the Collection here makes enumeration of a never-filled list yield no items
        ' instead of failing.
        If mcolProposalReference Is Nothing Then
            mcolProposalReference = New Collection
        End If
        Return mcolProposalReference.GetEnumerator
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Löscht alle PPSProposalReference-Items aus der Collection
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function bClear() As Boolean
        ' Dropping the reference empties the list; the next access creates a new Collection.
        mcolProposalReference = Nothing
        Return True
    End Function

End Class

#End Region
