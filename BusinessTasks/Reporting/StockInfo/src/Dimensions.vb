''' <summary>A serial-number dimension of a product: ID and name.</summary>
Public Class DimensionItem
    Public sKey As String
    Public lDimID As Integer
    Public sDimName As String
    Public bVisible As Boolean
    Public bSorted As Boolean
    Public sIndex As String
End Class

''' <summary>The serial-number dimensions of a product in the order they were added (0-based).</summary>
Public Class Dimensions
    Implements IEnumerable

    ''' <summary>
    ''' Items stay in the order Add was called. The list is never sorted or checked for duplicates,
    ''' so adding an existing sKey again creates a second entry.
    ''' </summary>
    Private mcolItems As New List(Of DimensionItem)

    Public Sub Add(ByVal sKey As String, ByVal lDimID As Integer, ByVal sDimName As String, ByVal bVisible As Boolean, ByVal bSorted As Boolean, ByVal sIndex As String)
        Dim oItem As New DimensionItem
        oItem.sKey = sKey
        oItem.lDimID = lDimID
        oItem.sDimName = sDimName
        oItem.bVisible = bVisible
        oItem.bSorted = bSorted
        oItem.sIndex = sIndex
        mcolItems.Add(oItem)
    End Sub

    ''' <summary>
    ''' The index is the 0-based position in insertion order. An index outside 0 to Count-1 throws
    ''' ArgumentOutOfRangeException from List.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal lIndex As Integer) As DimensionItem
        Get
            Return mcolItems(lIndex)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumeration yields the DimensionItem objects in insertion order, typed as Object because the
    ''' non-generic IEnumerable is implemented.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mcolItems.GetEnumerator()
    End Function
End Class
