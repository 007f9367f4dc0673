Imports System.Text.RegularExpressions

Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' The default data source (0) means the customer database. A statement on the default source that
    ''' names system tables the customer database does not have (tsUsers, tsUserDatabases, ...) runs on the
    ''' system database, where every table it names exists.
    ''' </summary>
    Friend Module DataSourceRouting

        ''' <summary>
        ''' Caches table probes under the key "database|table", compared without regard to case, so
        ''' "DB|tsUsers" and "db|TSUSERS" share one entry; access is under SyncLock because the
        ''' cache is shared across threads.
        ''' </summary>
        Private ReadOnly moExists As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Group 1 takes a ts-prefixed name after FROM, JOIN, INTO or UPDATE (dbo. allowed); group
        ''' 2 takes one after a comma, e.g. "FROM tsUsers u, tsUserDatabases d" yields tsUsers then
        ''' tsUserDatabases.
        ''' </summary>
        Private ReadOnly moTableNames As New Regex("\b(?:FROM|JOIN|INTO|UPDATE)\s+(?:dbo\.)?(ts[A-Za-z0-9_]*)|,\s*(ts[A-Za-z0-9_]*)\b", RegexOptions.IgnoreCase)

        Friend Function glResolve(ByVal oDataConn As DataConn, ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer) As Integer
            ' Only the default source with client info and text is considered for rerouting; any
            ' other call returns its source unchanged.
            If lDataSource <> PublicEnums.wfEnumDataSources.wfDataSourceDefault OrElse oClientInfo Is Nothing OrElse sSQL Is Nothing Then Return lDataSource
            Dim sCustomer As String = DataConn.gsGetDatabaseName(oClientInfo, PublicEnums.glDataSourceCustomer)
            Dim sSystem As String = DataConn.gsSystemDatabase
            Dim bMissing As Boolean = False
            ' A table in the customer database is skipped; one found in neither database keeps the
            ' statement where it is; bMissing marks at least one table that only the system
            ' database has.
            For Each oMatch As Match In moTableNames.Matches(sSQL)
                Dim sTable As String = If(oMatch.Groups(1).Success, oMatch.Groups(1).Value, oMatch.Groups(2).Value)
                If mbExists(oDataConn, sCustomer, sTable) Then Continue For
                If Not mbExists(oDataConn, sSystem, sTable) Then Return lDataSource
                bMissing = True
            Next
            If Not bMissing Then Return lDataSource
            ' Every table the statement names must be in the system database.
            For Each oMatch As Match In moTableNames.Matches(sSQL)
                Dim sTable As String = If(oMatch.Groups(1).Success, oMatch.Groups(1).Value, oMatch.Groups(2).Value)
                If Not mbExists(oDataConn, sSystem, sTable) Then Return lDataSource
            Next
            ' Any td-prefixed table after FROM, JOIN, INTO or UPDATE keeps the statement on the
            ' given source: the loop returns at its first match.
            For Each oMatch As Match In Regex.Matches(sSQL, "\b(?:FROM|JOIN|INTO|UPDATE)\s+(?:dbo\.)?(td[A-Za-z0-9_]*)", RegexOptions.IgnoreCase)
                Return lDataSource
            Next
            Return PublicEnums.glDataSourceSystem
        End Function

        ''' <summary>
        ''' Probes with "SELECT * FROM table WHERE 1=2", which returns no rows but raises
        ''' SqlException when the table does not exist; sTable is only ever a regex capture of
        ''' letters, digits and underscores.
        ''' </summary>
        Private Function mbExists(ByVal oDataConn As DataConn, ByVal sDatabase As String, ByVal sTable As String) As Boolean
            Dim sKey As String = sDatabase & "|" & sTable
            Dim bExists As Boolean
            SyncLock moExists
                If moExists.TryGetValue(sKey, bExists) Then Return bExists
            End SyncLock
            ' The lock covers only the lookup, so two threads may probe the same key at once; both
            ' then store the same True.
            Dim bOwns As Boolean
            Dim oCmd As Global.System.Data.SqlClient.SqlCommand = oDataConn.goGetCommandForDatabase(sDatabase, "SELECT * FROM " & sTable & " WHERE 1=2", bOwns)
            Try
                oCmd.ExecuteReader().Close()
                bExists = True
            Catch ex As Global.System.Data.SqlClient.SqlException
                bExists = False
            Finally
                ' A connection opened just for this command is closed here; otherwise the
                ' connection belongs to oDataConn.
                If bOwns Then oCmd.Connection.Dispose()
                oCmd.Dispose()
            End Try
            ' Only tables found are remembered: a table created later is seen then.
            If bExists Then
                SyncLock moExists
                    moExists(sKey) = True
                End SyncLock
            End If
            Return bExists
        End Function

    End Module

End Namespace
