Namespace Global.dorrador.Sys.Data

    Partial Public Module DataTools

        ''' <summary>The primary-key columns of table sTable, comma-separated ("" when it has none).</summary>
        Public Function gsGetPrimaryKeyFields(ByVal oClientInfo As ClientInfo, ByVal sTable As String, Optional ByVal lDataSource As Integer = 0) As String
            ' The table name travels as parameter @p0. The join matches both constraint and table
            ' name, so a same-named constraint of another table is not picked up. ORDINAL_POSITION
            ' keeps the columns of a composite key in their declared order.
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT k.COLUMN_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE k INNER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS c " &
                "ON k.CONSTRAINT_NAME=c.CONSTRAINT_NAME AND k.TABLE_NAME=c.TABLE_NAME " &
                "WHERE c.CONSTRAINT_TYPE='PRIMARY KEY' AND k.TABLE_NAME=@p0 ORDER BY k.ORDINAL_POSITION", lDataSource, sTable)
            Dim colNames As New List(Of String)

            Do While Not rs.EOF
                colNames.Add(rs(0).sValue)
                rs.MoveNext()
            Loop
            ' For example, a key on (OrderID, PosNo) gives "OrderID,PosNo", and a table without a
            ' primary key gives "".
            Return String.Join(",", colNames)
        End Function

    End Module

End Namespace
