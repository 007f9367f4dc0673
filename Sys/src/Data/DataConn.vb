Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' The database connections of one client, over System.Data.SqlClient. A data-source value picks the
    ''' database: PublicEnums.glDataSourceSystem (3) the system database, every other value the client's
    ''' customer database. Outside a transaction every command takes a pooled connection of its own; inside one
    ''' (gbBeginTrans) each database used keeps one connection and SqlTransaction until the outermost end.
    ''' Transactions nest: inner begin/commit only count; a rollback at any level dooms the whole transaction
    ''' (its work is rolled back at once, later work of the same transaction at its end, and the outermost
    ''' commit then reports False).
    ''' </summary>
    Public Class DataConn

        Private Shared msConnectionString As String
        Private Shared msSystemDatabase As String

        Private mlTransLevel As Integer
        Private mbDoomed As Boolean
        Private ReadOnly moConnections As New Dictionary(Of String, SqlConnection)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly moTransactions As New Dictionary(Of String, SqlTransaction)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Connection string of the SQL Server without a database: web.config's connectionStrings "SqlServer",
        ''' environment variables written %NAME% replaced (SQL_PORT from settings.env through start.sh). Tests set it.
        ''' </summary>
        Public Shared Property gsConnectionString As String
            Get
                If msConnectionString Is Nothing Then
                    Dim oSetting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("SqlServer")
                    If oSetting IsNot Nothing Then msConnectionString = Global.System.Environment.ExpandEnvironmentVariables(oSetting.ConnectionString)
                End If
                Return msConnectionString
            End Get
            Set(ByVal value As String)
                msConnectionString = value
            End Set
        End Property

        ''' <summary>Name of the system database (appSettings "SystemDatabase", default wfSystem).</summary>
        Public Shared Property gsSystemDatabase As String
            Get
                If msSystemDatabase Is Nothing Then msSystemDatabase = If(ConfigurationManager.AppSettings("SystemDatabase"), "wfSystem")
                Return msSystemDatabase
            End Get
            Set(ByVal value As String)
                msSystemDatabase = value
            End Set
        End Property

        ''' <summary>Connection string for one database.</summary>
        Public Shared Function gsGetConnectionString(ByVal sDatabase As String) As String
            Dim oBuilder As New SqlConnectionStringBuilder(gsConnectionString)
            oBuilder.InitialCatalog = sDatabase
            Return oBuilder.ConnectionString
        End Function

        ''' <summary>The database a data-source value stands for.</summary>
        Public Shared Function gsGetDatabaseName(ByVal oClientInfo As ClientInfo, ByVal lDataSource As Integer) As String
            If lDataSource = PublicEnums.glDataSourceSystem OrElse oClientInfo Is Nothing Then Return gsSystemDatabase
            Return oClientInfo.oClientProperties.sCurrentDatabase(False)
        End Function

        ''' <summary>Depth of the open transaction (0 = none).</summary>
        Public ReadOnly Property lTransLevel As Integer
            Get
                Return mlTransLevel
            End Get
        End Property

        Public Function gbBeginTrans(ByVal oClientInfo As ClientInfo) As Boolean
            If mlTransLevel = 0 Then mbDoomed = False
            mlTransLevel += 1
            Return True
        End Function

        ''' <summary>Ends one level; the outermost commits (False if an inner level rolled back or the commit failed).</summary>
        Public Function gbCommitTrans(ByVal oClientInfo As ClientInfo) As Boolean
            If mlTransLevel = 0 Then Return False
            mlTransLevel -= 1
            If mlTransLevel > 0 Then Return Not mbDoomed
            If mbDoomed Then
                mEndAll(False)
                Return False
            End If
            Return mEndAll(True)
        End Function

        ''' <summary>Rolls the whole transaction back; tolerated without an open transaction.</summary>
        Public Function gbRollbackTrans(ByVal oClientInfo As ClientInfo) As Boolean
            If mlTransLevel = 0 Then Return True
            mlTransLevel -= 1
            mbDoomed = True
            mEndAll(False)
            Return True
        End Function

        Private Function mEndAll(ByVal bCommit As Boolean) As Boolean
            Dim bOk As Boolean = True
            For Each oTrans As SqlTransaction In moTransactions.Values
                Try
                    If bCommit Then oTrans.Commit() Else oTrans.Rollback()
                Catch ex As Exception
                    bOk = False
                    Tools.BasicFunctions.LogSysEvent("Transaction end failed: " & ex.Message)
                End Try
            Next
            moTransactions.Clear()
            For Each oConn As SqlConnection In moConnections.Values
                oConn.Dispose()
            Next
            moConnections.Clear()
            Return bOk
        End Function

        ''' <summary>
        ''' A command on the database of lDataSource. Outside a transaction (bOwnsConnection = True) the caller
        ''' disposes the command's connection.
        ''' </summary>
        Friend Function goGetCommand(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer, ByRef bOwnsConnection As Boolean) As SqlCommand
            lDataSource = DataSourceRouting.glResolve(Me, oClientInfo, sSQL, lDataSource)
            Return goGetCommandForDatabase(gsGetDatabaseName(oClientInfo, lDataSource), sSQL, bOwnsConnection)
        End Function

        Friend Function goGetCommandForDatabase(ByVal sDatabase As String, ByVal sSQL As String, ByRef bOwnsConnection As Boolean) As SqlCommand
            Dim oConn As SqlConnection = Nothing
            Dim oCmd As SqlCommand
            If mlTransLevel > 0 Then
                If Not moConnections.TryGetValue(sDatabase, oConn) Then
                    oConn = New SqlConnection(gsGetConnectionString(sDatabase))
                    oConn.Open()
                    moConnections(sDatabase) = oConn
                    moTransactions(sDatabase) = oConn.BeginTransaction()
                End If
                oCmd = New SqlCommand(sSQL, oConn, moTransactions(sDatabase))
                bOwnsConnection = False
            Else
                oConn = New SqlConnection(gsGetConnectionString(sDatabase))
                oConn.Open()
                oCmd = New SqlCommand(sSQL, oConn)
                bOwnsConnection = True
            End If
            oCmd.CommandTimeout = 120
            Return oCmd
        End Function

    End Class

End Namespace
