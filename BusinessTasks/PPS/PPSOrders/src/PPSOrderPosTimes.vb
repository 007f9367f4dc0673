' Keeps an ordered, keyed list of PPSOrderPosTime objects. The indexers, bAdd and enumeration
' create the backing collection lazily, and bClear discards it. Keys are "ID" plus the time's
' PPSOrderPosTimeID, so that ID must be set before an item is added or looked up by key.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums

Imports dorrador.Sys.Main.Dictionary

Public Class PPSOrderPosTimes
  Implements IEnumerable

  Private mcolTimes As dorrador.Sys.Tools.Collection

  Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As PPSOrderPosTime
    Get
      If mcolTimes Is Nothing Then
        mcolTimes = New dorrador.Sys.Tools.Collection

      End If
      Return mcolTimes(lIndex)
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing instead of failing when the key is absent; bAdd relies on this as its
  ''' duplicate test.
  ''' </summary>
  Default Public ReadOnly Property oItem(ByVal sKey As String) As PPSOrderPosTime
    Get
      If mcolTimes Is Nothing Then
        mcolTimes = New dorrador.Sys.Tools.Collection

      End If
      If mcolTimes.bItemExists(sKey) Then
        Return mcolTimes(sKey)
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Returns 0 when the collection has never been created, because the function then ends without
  ''' an explicit value.
  ''' </summary>
  Public Function lCount() As Integer

    If Not mcolTimes Is Nothing Then
      Return mcolTimes.Count
    End If

  End Function

  Public Function bAdd(ByVal oTime As PPSOrderPosTime, _
                       Optional ByVal lPos As Integer = -1) As Boolean


    Dim sKey As String

    If mcolTimes Is Nothing Then
      mcolTimes = New dorrador.Sys.Tools.Collection
    End If

    sKey = "ID" & oTime.oMember.sProp("PPSOrderPosTimeID")

    ' An item whose key already exists is skipped silently, yet the call still returns True; an
    ' lPos below 0 or past Count appends the item at the end.
    If Me.oItem(sKey) Is Nothing Then
      If lPos < 0 Or lPos > mcolTimes.Count Then
        mcolTimes.Add(oTime, sKey)
      Else
        mcolTimes.Add(oTime, sKey, lPos)
      End If

    End If

    Return True

  End Function


  ''' <summary>
  ''' Returns False without removing anything when the list was never created or the index exceeds
  ''' Count.
  ''' </summary>
  Public Function bRemove(ByVal lIndex As Integer) As Boolean


    If mcolTimes Is Nothing Then
      Exit Function
    End If

    If lIndex > mcolTimes.Count Then
      Exit Function
    End If

    mcolTimes.Remove(lIndex)

    Return True

  End Function

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

    If mcolTimes Is Nothing Then
      ' create empty dummy collection
      mcolTimes = New dorrador.Sys.Tools.Collection
    End If


    Return mcolTimes.GetEnumerator

  End Function

  Public Function bClear() As Boolean

    ' Dropping the reference is enough, since the next indexer, bAdd or enumeration call recreates
    ' an empty collection.
    mcolTimes = Nothing
    Return True

  End Function


End Class
