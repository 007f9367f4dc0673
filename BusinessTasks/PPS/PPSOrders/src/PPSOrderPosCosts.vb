' Keeps PPSOrderPosCost objects in a Sys.Tools.Collection keyed by "ID" plus each cost's
' PPSOrderPosCostID, and exposes them by index, by key and through For Each. The accessors and
' bAdd create the collection on demand, while lCount returns 0 without creating it. bClear drops
' the collection, so the next access starts empty.
Imports dorrador.Sys.Common
Imports dorrador.Sys.Data
Public Class PPSOrderPosCosts
    Implements IEnumerable
    Private mcolCosts As Sys.Tools.Collection


    Public Function lCount() As Integer
        If mcolCosts Is Nothing Then Return 0
        Return mcolCosts.Count
    End Function
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolCosts Is Nothing Then
            mcolCosts = New Sys.Tools.Collection
        End If
        Return mcolCosts.GetEnumerator
    End Function
    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As PPSOrderPosCost
        Get
            If mcolCosts Is Nothing Then
                mcolCosts = New Sys.Tools.Collection
            End If
            Return CType(mcolCosts.Item(lIndex), PPSOrderPosCost)
        End Get
    End Property

    Default Public ReadOnly Property oItem(ByVal sKey As String) As PPSOrderPosCost
        Get
            If mcolCosts Is Nothing Then
                mcolCosts = New Sys.Tools.Collection
            End If
            If mcolCosts.bItemExists(sKey) = True Then
                Return CType(mcolCosts.Item(sKey), PPSOrderPosCost)
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Function bAdd(ByVal oCost As PPSOrderPosCost, Optional ByVal lPos As Integer = -1) As Boolean
        Dim sKey As String
        If mcolCosts Is Nothing Then
            mcolCosts = New Sys.Tools.Collection
        End If
        sKey = "ID" & oCost.oMember.sProp("PPSOrderPosCostID")
        ' A duplicate key is skipped, but bAdd still returns True, and the earlier object is kept.
        If Me.oItem(sKey) Is Nothing Then
            ' With 3 items, an lPos of 5 or the default -1 appends, while an lPos of 2 is passed
            ' on as the position.
            If lPos < 0 Or lPos > mcolCosts.Count Then
                mcolCosts.Add(oCost, sKey)
            Else
                mcolCosts.Add(oCost, sKey, lPos)
            End If
        End If
        Return True
    End Function
    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolCosts Is Nothing Then
            Exit Function
        End If
        ' Exit Function returns the default False here.
        If lIndex > mcolCosts.Count Then
            Exit Function
        End If
        mcolCosts.Remove(lIndex)
        Return True
    End Function
    Public Function bClear() As Boolean
        mcolCosts = Nothing
        Return True
    End Function

End Class
