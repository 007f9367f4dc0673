' Keeps an ordered set of PPSOrderWorkPlanPosition objects in one Collection, keyed by "ID" plus
' each position's PPSOrderWorkplanPosID, so a position can be found by index or by key and each
' key is held only once. The Collection is created lazily by whichever member touches it first,
' and bClear drops it, so the next access starts over with an empty one. bAdd relies on the key
' lookup returning Nothing for unknown keys to skip duplicates, and the class can be walked with
' For Each through GetEnumerator.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
'Hilfsklasse, um Fertigungen in einem WorlPlan einzusortieren
Public Class PPSOrderWorkPlanPositions
    Implements IEnumerable
    ''' <summary>
    ''' Nothing stands for an empty set: lCount reports 0 without creating it, while the indexers,
    ''' bAdd and GetEnumerator create it on demand.
    ''' </summary>
    Private mcolWorkPlanPosition As Collection
    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As PPSOrderWorkPlanPosition
        Get
            Dim oPosition As PPSOrderWorkPlanPosition
            If mcolWorkPlanPosition Is Nothing Then
                mcolWorkPlanPosition = New Collection
            End If
            ' The index is handed straight to the Collection, so its range rules and errors for a
            ' missing index apply here unchanged.
            oPosition = mcolWorkPlanPosition.Item(lIndex)
            Return oPosition
        End Get
    End Property
    Default Public ReadOnly Property oItem(ByVal sKey As String) As PPSOrderWorkPlanPosition
        Get
            If mcolWorkPlanPosition Is Nothing Then
                mcolWorkPlanPosition = New Collection
            End If

            ' An unknown key gives Nothing instead of an error; bAdd depends on this to detect
            ' keys already present.
            If mcolWorkPlanPosition.bItemExists(sKey) Then
                Return mcolWorkPlanPosition.Item(sKey)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Function lCount() As Integer
        If mcolWorkPlanPosition Is Nothing Then Return 0 Else Return mcolWorkPlanPosition.Count()
    End Function
    Public Function bAdd(ByVal oWorkplanPosition As PPSOrderWorkPlanPosition, Optional ByVal lPos As Integer = -1) As Boolean
        Dim sKey As String
        If mcolWorkPlanPosition Is Nothing Then
            mcolWorkPlanPosition = New Collection
        End If
        ' A position with PPSOrderWorkplanPosID 17 gets the key "ID17"; without that property the
        ' key is just "ID", so a second such position counts as a duplicate.
        sKey = "ID" & oWorkplanPosition.oMember.sProp("PPSOrderWorkplanPosID", "")
        ' A duplicate key is skipped silently, and the function still returns True, so callers
        ' cannot tell an add from a skip.
        If Me.oItem(sKey) Is Nothing Then
            ' A negative lPos or one beyond the current count sends the item down the append
            ' branch; with 3 items, lPos 5 or the default -1 both append.
            If lPos < 0 Or lPos > mcolWorkPlanPosition.Count Then
                mcolWorkPlanPosition.Add(oWorkplanPosition, sKey, -1, -1)
            Else
                mcolWorkPlanPosition.Add(oWorkplanPosition, sKey, lPos)
            End If
        End If
        Return True
    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolWorkPlanPosition Is Nothing Then Return False
        ' An index above Count is refused with False before Remove is called.
        If lIndex > mcolWorkPlanPosition.Count Then Return False
        mcolWorkPlanPosition.Remove(lIndex)
        Return True
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If mcolWorkPlanPosition Is Nothing Then
            mcolWorkPlanPosition = New Collection
        End If
        Return mcolWorkPlanPosition.GetEnumerator()
    End Function
    Public Function bClear() As Boolean
        ' The Collection is dropped rather than emptied, so lCount returns 0 afterwards and the
        ' next add or lookup builds a fresh one.
        mcolWorkPlanPosition = Nothing
        Return True
    End Function
End Class
