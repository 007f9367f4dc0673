''' <summary>
''' Holds a production order's positions in a collection keyed by "ID" plus each position's
''' PPSOrderPosID, and exposes them by index, by key and through enumeration. The backing collection
''' is created lazily by the indexers, bAdd and GetEnumerator. bClear discards it, so the next
''' access starts from an empty collection.
''' </summary>
Public Class PPSOrderPositions
    Implements IEnumerable

    Private mcolPositions As dorrador.Sys.Tools.Collection


    ''' <summary>
    ''' Passes the index straight to the collection without range checking.
    ''' </summary>
    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As PPSOrders.PPSOrderPos
        Get

            If mcolPositions Is Nothing Then mcolPositions = New dorrador.Sys.Tools.Collection

            Return mcolPositions.Item(lIndex)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an unknown key instead of raising an error, which bAdd relies on to
    ''' detect duplicates.
    ''' </summary>
    Default Public ReadOnly Property oItem(ByVal sKey As String) As PPSOrders.PPSOrderPos
        Get
            If mcolPositions Is Nothing Then mcolPositions = New dorrador.Sys.Tools.Collection

            If mcolPositions.bItemExists(sKey) Then
                Return mcolPositions.Item(sKey)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public Function lCount() As Integer
        ' When no collection exists yet, the function falls through and returns 0.
        If mcolPositions Is Nothing Then
        Else
            Return mcolPositions.Count()
        End If
    End Function
    ''' <summary>
    ''' Always returns True. A position whose key already exists is silently skipped, so adding the
    ''' same PPSOrderPosID twice keeps the first instance.
    ''' </summary>
    Public Function bAdd(ByVal oPos As PPSOrders.PPSOrderPos, Optional ByVal lPos As Integer = -1) As Boolean
        Dim sKey As String
        If mcolPositions Is Nothing Then mcolPositions = New dorrador.Sys.Tools.Collection
        sKey = "ID" & oPos.oMember.get_sProp("PPSOrderPosID", "")
        If Me.oItem(sKey) Is Nothing Then
            ' A negative or past-the-end lPos appends: with 3 items, lPos 5 appends and lPos 2
            ' inserts at 2.
            If lPos < 0 Or lPos > mcolPositions.Count() Then
                mcolPositions.Add(oPos, sKey)
            Else
                mcolPositions.Add(oPos, sKey, lPos)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns False without removing anything when no collection exists or lIndex exceeds the
    ''' count.
    ''' </summary>
    Public Function bRemove(ByVal lIndex As Integer) As Boolean

        If mcolPositions Is Nothing Then
        Else
            If lIndex > mcolPositions.Count() Then Exit Function
            mcolPositions.Remove(lIndex)
            Return True
        End If

    End Function


    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolPositions Is Nothing Then mcolPositions = New dorrador.Sys.Tools.Collection
        Return mcolPositions.GetEnumerator()
    End Function

    Public Function bClear() As Boolean
        ' The collection is dropped rather than emptied, so lCount reports 0 and the lazy creators
        ' start fresh.
        mcolPositions = Nothing
        Return (True)
    End Function


End Class
