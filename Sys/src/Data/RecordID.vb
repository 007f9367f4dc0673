Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' The primary keys of new rows (the tables use no IDENTITY). Each database keeps the last ID given per table
    ''' in tsRecordIDs (TableName, LastID). A table is looked for in the customer database first, then in the
    ''' system database; its first counter starts after the highest value of the table's first column, so rows
    ''' seeded with fixed IDs are never given again.
    ''' </summary>
    Public Module RecordID

        Private ReadOnly moTableSources As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The next ID for sTable (1, 2, 3, ...), inside the client's transaction when one is open.</summary>
        Public Function glGetNextRecordID(ByVal oClientInfo As ClientInfo, ByVal sTable As String) As Integer
            Dim lDataSource As Integer = mlGetTableSource(oClientInfo, sTable)
            If DataParams.glParamExecute(oClientInfo, "UPDATE tsRecordIDs SET LastID=LastID+1 WHERE TableName=@p0", lDataSource, sTable) = 0 Then
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tsRecordIDs (TableName, LastID) VALUES (@p0, @p1)", lDataSource, sTable, mlGetHighestID(oClientInfo, sTable, lDataSource) + 1)
            End If
            Return Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT LastID FROM tsRecordIDs WHERE TableName=@p0", lDataSource, 0, sTable))
        End Function

        ''' <summary>The database holding sTable: the customer database if it has it, else the system database.</summary>
        Private Function mlGetTableSource(ByVal oClientInfo As ClientInfo, ByVal sTable As String) As Integer
            Dim sKey As String = oClientInfo.oClientProperties.sCurrentDatabase(False) & "|" & sTable
            Dim lDataSource As Integer
            SyncLock moTableSources
                If moTableSources.TryGetValue(sKey, lDataSource) Then Return lDataSource
            End SyncLock
            lDataSource = PublicEnums.glDataSourceCustomer
            If Not mbTableExists(oClientInfo, sTable, lDataSource) AndAlso mbTableExists(oClientInfo, sTable, PublicEnums.glDataSourceSystem) Then
                lDataSource = PublicEnums.glDataSourceSystem
            End If
            SyncLock moTableSources
                moTableSources(sKey) = lDataSource
            End SyncLock
            Return lDataSource
        End Function

        Private Function mbTableExists(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal lDataSource As Integer) As Boolean
            Try
                DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM " & sTable & " WHERE 1=2", lDataSource)
                Return True
            Catch ex As DataException
                Return False
            End Try
        End Function

        ''' <summary>The highest integer in the first column of sTable (0 for none or no such table).</summary>
        Private Function mlGetHighestID(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal lDataSource As Integer) As Integer
            Try
                Dim rs As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM " & sTable & " WHERE 1=2", lDataSource)
                If rs.Fields.Count = 0 OrElse rs.Fields(0).Type <> 2 Then Return 0
                Return DataMethods.glGetDBValue(oClientInfo, "MAX(" & rs.Fields(0).Name & ")", sTable, "", 0, lDataSource)
            Catch ex As DataException
                Return 0
            End Try
        End Function

    End Module

End Namespace
