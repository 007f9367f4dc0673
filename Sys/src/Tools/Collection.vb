Imports System.Collections.Generic

Namespace Global.dorrador.Sys.Tools

    ''' <summary>
    ''' A list of items with optional keys, indexed from 0. Add places an item before lBefore or
    ''' after lAfter (-1 = not given, then at the end). Enumerating walks a copy, so items may be
    ''' removed while a For Each runs over the collection.
    ''' </summary>
    Public Class Collection
        Implements IEnumerable

        Private maItems As New List(Of Object)
        Private masKeys As New List(Of String)

        Public Function Add(ByVal oItem As Object, Optional ByVal sKey As String = "", Optional ByVal lBefore As Integer = -1, Optional ByVal lAfter As Integer = -1) As Boolean
            If sKey Is Nothing Then sKey = ""
            Dim lPos As Integer = maItems.Count
            If lBefore >= 0 AndAlso lBefore <= maItems.Count Then
                lPos = lBefore
            ElseIf lAfter >= 0 AndAlso lAfter < maItems.Count Then
                lPos = lAfter + 1
            End If
            maItems.Insert(lPos, oItem)
            masKeys.Insert(lPos, sKey)
            Return True
        End Function

        Default Public ReadOnly Property Item(ByVal lIndex As Integer) As Object
            Get
                Return maItems(lIndex)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sKey As String) As Object
            Get
                Dim lIndex As Integer = mlIndexOf(sKey)
                ' as VB's Collection: a missing key is an error (callers catch it to fill their caches)
                If lIndex < 0 Then Throw New ArgumentException("No item with the key " & sKey)
                Return maItems(lIndex)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return maItems.Count
            End Get
        End Property

        Public Function Exists(ByVal sKey As String) As Boolean
            Return mlIndexOf(sKey) >= 0
        End Function

        Public Function bItemExists(ByVal sKey As String) As Boolean
            Return Exists(sKey)
        End Function

        Public Sub Remove(ByVal lIndex As Integer)
            maItems.RemoveAt(lIndex)
            masKeys.RemoveAt(lIndex)
        End Sub

        Public Sub Remove(ByVal sKey As String)
            Dim lIndex As Integer = mlIndexOf(sKey)
            If lIndex >= 0 Then Remove(lIndex)
        End Sub

        Public Sub Clear()
            maItems.Clear()
            masKeys.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of Object)(maItems).GetEnumerator()
        End Function

        Private Function mlIndexOf(ByVal sKey As String) As Integer
            If sKey Is Nothing OrElse sKey = "" Then Return -1
            For lIndex As Integer = 0 To masKeys.Count - 1
                If String.Equals(masKeys(lIndex), sKey, StringComparison.OrdinalIgnoreCase) Then Return lIndex
            Next
            Return -1
        End Function
    End Class

End Namespace
