Namespace Global.dorrador.Sys.Data

    ''' <summary>Rearranging the rows of a recordset in memory (report data codes REGROUP and REORDER).</summary>
    Public Module RecordsetTools

        ''' <summary>
        ''' Brings rows with the same value in column lFieldIndex together, the groups in the order their
        ''' first row had, the rows of a group in their old order. The recordset is left on its first row.
        ''' sOption (the data code's third part) is accepted; the grouping itself needs none.
        ''' </summary>
        Public Function gbReGroupRs(ByVal rs As Recordset, ByVal lFieldIndex As Integer, Optional ByVal sOption As String = "") As Boolean
            If rs Is Nothing OrElse lFieldIndex < 0 OrElse lFieldIndex >= rs.masNames.Count Then Return False
            Dim colKeys As New List(Of String)
            Dim colGroups As New Dictionary(Of String, List(Of Object()))(StringComparer.OrdinalIgnoreCase)
            For Each avRow As Object() In rs.moRows
                Dim sKey As String = Tools.DataTypeFunctions.gsCStr(avRow(lFieldIndex))
                If Not colGroups.ContainsKey(sKey) Then
                    colGroups.Add(sKey, New List(Of Object()))
                    colKeys.Add(sKey)
                End If
                colGroups(sKey).Add(avRow)
            Next
            rs.moRows.Clear()
            For Each sKey As String In colKeys
                rs.moRows.AddRange(colGroups(sKey))
            Next
            rs.mlPos = 0
            Return True
        End Function

        ''' <summary>Sorts the rows ascending by column lFieldIndex (stable; NULL first). The recordset is left on its first row.</summary>
        Public Function gbReOrderRs(ByVal rs As Recordset, ByVal lFieldIndex As Integer) As Boolean
            If rs Is Nothing OrElse lFieldIndex < 0 OrElse lFieldIndex >= rs.masNames.Count Then Return False
            Dim colRows As List(Of Object()) = rs.moRows.OrderBy(Function(avRow) avRow(lFieldIndex), New ValueComparer).ToList()
            rs.moRows.Clear()
            rs.moRows.AddRange(colRows)
            rs.mlPos = 0
            Return True
        End Function

        Private Class ValueComparer
            Implements IComparer(Of Object)

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer(Of Object).Compare
                Dim bNullX As Boolean = x Is Nothing OrElse TypeOf x Is DBNull
                Dim bNullY As Boolean = y Is Nothing OrElse TypeOf y Is DBNull
                If bNullX OrElse bNullY Then Return If(bNullX, 0, 1) - If(bNullY, 0, 1)
                If TypeOf x Is String OrElse TypeOf y Is String Then Return String.Compare(CStr(x), CStr(y), StringComparison.CurrentCultureIgnoreCase)
                If TypeOf x Is Date AndAlso TypeOf y Is Date Then Return Date.Compare(CDate(x), CDate(y))
                Return Decimal.Compare(Convert.ToDecimal(x), Convert.ToDecimal(y))
            End Function
        End Class

    End Module

End Namespace
