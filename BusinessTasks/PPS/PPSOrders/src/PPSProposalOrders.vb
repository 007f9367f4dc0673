' Keeps PPSProposalOrder links in a Sys.Tools.Collection keyed by "ID" plus PPSProposalOrderID.
' The collection is created on first use and can be walked with For Each.
Imports dorrador.Sys.Tools

Public Class PPSProposalOrders
    Implements System.Collections.IEnumerable

    Private mcolProposalReference As Sys.Tools.Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As PPSProposalOrder
        Get
            If mcolProposalReference Is Nothing Then mcolProposalReference = New Sys.Tools.Collection
            Return mcolProposalReference.Item(lIndex)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing instead of failing for an unknown key; bAdd relies on this for its duplicate
    ''' check.
    ''' </summary>
    Default Public ReadOnly Property oItem(ByVal sKey As String) As PPSProposalOrder
        Get
            If mcolProposalReference Is Nothing Then mcolProposalReference = New Sys.Tools.Collection
            If mcolProposalReference.bItemExists(sKey) Then
                Return mcolProposalReference.Item(sKey)
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' A collection that was never created counts as empty.
    ''' </summary>
    Public Function lCount() As Integer
        If mcolProposalReference Is Nothing Then Return 0
        Return mcolProposalReference.Count
    End Function

    Public Function bAdd(ByVal oProposalReference As PPSProposalOrder, Optional ByVal lPos As Integer = -1) As Boolean
        Dim sKey As String

        If mcolProposalReference Is Nothing Then mcolProposalReference = New Sys.Tools.Collection
        ' A link whose key is already present is silently ignored, and True is still returned.
        sKey = "ID" & oProposalReference.oMember.sProp("PPSProposalOrderID", "")
        If Me(sKey) Is Nothing Then
            ' A position below 0 or beyond Count appends the link at the end.
            If lPos < 0 Or lPos > mcolProposalReference.Count Then
                mcolProposalReference.Add(oProposalReference, sKey, -1, -1)
            Else
                mcolProposalReference.Add(oProposalReference, sKey, lPos, -1)
            End If
        End If
        Return True

    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        ' Both early exits return the default False, so an index above Count is refused before
        ' Remove is called.
        If mcolProposalReference Is Nothing Then Exit Function
        If lIndex > mcolProposalReference.Count Then Exit Function
        mcolProposalReference.Remove(lIndex)
        Return True

    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolProposalReference Is Nothing Then mcolProposalReference = New Sys.Tools.Collection
        Return mcolProposalReference.GetEnumerator()
    End Function


    Public Function bClear() As Boolean

        ' Dropping the collection empties the list; the next access creates a new, empty one.
        mcolProposalReference = Nothing
        Return True
    End Function

End Class
