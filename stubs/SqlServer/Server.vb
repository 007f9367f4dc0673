' Stand-in replacing SQL Server for this program: accepts TDS connections on 127.0.0.1 and serves
' each socket on its own thread; every database is a SQLite file <name>.db in the data folder.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class Server

    Private msDataFolder As String
    Private moListener As TcpListener
    Private moThread As Thread
    Private mbStopping As Boolean
    Private mcSessions As New List(Of Session)
    Private mlNextSpid As Integer = 51
    ' bumped per database when its file is replaced (RESTORE/DROP) so open sessions reopen it
    Private mcGenerations As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Shared mbFunctionsRegistered As Boolean

    Public Sub New(ByVal sDataFolder As String)
        msDataFolder = Path.GetFullPath(sDataFolder)
    End Sub

    Public ReadOnly Property DataFolder As String
        Get
            Return msDataFolder
        End Get
    End Property

    Public Function Start(Optional ByVal lPort As Integer = 0) As Integer
        Directory.CreateDirectory(msDataFolder)
        SyncLock GetType(Server)
            If Not mbFunctionsRegistered Then
                SqlFunctions.RegisterAll()
                mbFunctionsRegistered = True
            End If
        End SyncLock
        ' master is an empty SQLite file here, without SQL Server's system tables; Session builds
        ' sysdatabases in a temporary table when a statement asks for it.
        If gsFindDatabaseFile("master") = "" Then gbCreateDatabaseFile("master")
        moListener = New TcpListener(IPAddress.Loopback, lPort)
        moListener.Start(64)
        moThread = New Thread(AddressOf AcceptLoop)
        moThread.IsBackground = True
        moThread.Name = "SqlServer accept"
        moThread.Start()
        Return CType(moListener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub [Stop]()
        mbStopping = True
        Try
            moListener.Stop()
        Catch
        End Try
        Dim cSessions As List(Of Session)
        SyncLock mcSessions
            cSessions = New List(Of Session)(mcSessions)
        End SyncLock
        For Each oSession In cSessions
            oSession.Close()
        Next
    End Sub

    Private Sub AcceptLoop()
        While Not mbStopping
            Dim oClient As TcpClient
            Try
                oClient = moListener.AcceptTcpClient()
            Catch
                If mbStopping Then Exit While
                Continue While
            End Try
            oClient.NoDelay = True
            Dim oSession As New Session(Me, oClient, Interlocked.Increment(mlNextSpid))
            SyncLock mcSessions
                mcSessions.Add(oSession)
            End SyncLock
            Dim oThread As New Thread(AddressOf oSession.Run)
            oThread.IsBackground = True
            oThread.Start()
        End While
    End Sub

    Friend Sub RemoveSession(ByVal oSession As Session)
        SyncLock mcSessions
            mcSessions.Remove(oSession)
        End SyncLock
    End Sub

    ' --- database files -------------------------------------------------------------------------

    ' Full path of the file of a database (case-insensitive name), "" when there is none.
    Friend Function gsFindDatabaseFile(ByVal sName As String) As String
        If sName = "" OrElse sName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return ""
        Dim sExact As String = Path.Combine(msDataFolder, sName & ".db")
        If File.Exists(sExact) Then Return sExact
        For Each sFile In Directory.GetFiles(msDataFolder, "*.db")
            If String.Equals(Path.GetFileNameWithoutExtension(sFile), sName, StringComparison.OrdinalIgnoreCase) Then Return sFile
        Next
        Return ""
    End Function

    Friend Function gsDatabaseFilePath(ByVal sName As String) As String
        Dim sFile As String = gsFindDatabaseFile(sName)
        If sFile <> "" Then Return sFile
        Return Path.Combine(msDataFolder, sName & ".db")
    End Function

    Friend Function gcDatabaseNames() As List(Of String)
        Dim cNames As New List(Of String)
        For Each sFile In Directory.GetFiles(msDataFolder, "*.db")
            cNames.Add(Path.GetFileNameWithoutExtension(sFile))
        Next
        cNames.Sort(StringComparer.OrdinalIgnoreCase)
        Return cNames
    End Function

    Friend Function gbCreateDatabaseFile(ByVal sName As String) As Boolean
        If gsFindDatabaseFile(sName) <> "" Then Return False
        ' A new database is an empty SQLite file, whereas SQL Server copies the model database and
        ' creates data and log files.
        Using oConn As New SqliteConnection("Data Source=" & Path.Combine(msDataFolder, sName & ".db"))
            oConn.Open()
            Using oCmd = oConn.CreateCommand()
                oCmd.CommandText = "PRAGMA journal_mode=WAL"
                oCmd.ExecuteNonQuery()
            End Using
        End Using
        BumpGeneration(sName)
        Return True
    End Function

    Friend Sub BumpGeneration(ByVal sName As String)
        SyncLock mcGenerations
            Dim l As Integer
            mcGenerations.TryGetValue(sName, l)
            mcGenerations(sName) = l + 1
        End SyncLock
    End Sub

    Friend Function glGeneration(ByVal sName As String) As Integer
        SyncLock mcGenerations
            Dim l As Integer
            mcGenerations.TryGetValue(sName, l)
            Return l
        End SyncLock
    End Function

End Class
