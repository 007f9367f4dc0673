' The shared database fixture of all tests that need the program's databases.
'
' Use it like this (one collection for all database tests, so the stand-in starts once):
'
'     <Collection("Core")>
'     Public Class MyPartTests
'         Private ReadOnly moCore As CoreFixture
'         Public Sub New(ByVal oCore As CoreFixture)
'             moCore = oCore
'         End Sub
'         <Fact> Public Sub SomeJob()
'             Dim oClientInfo As dorrador.Sys.Data.ClientInfo = moCore.oClientInfo   ' the administrator, logged in
'             ...
'         End Sub
'     End Class
'
' It starts the SQL Server stand-in (SqlServer.Server) in-process on a free loopback port with a fresh temp
' data folder, points the framework at it (DataConn.gsConnectionString), creates the system and customer
' databases from the shipped scripts (Sys/sql: system.sql, customer.sql and every part's system.NNN.sql /
' customer.NNN.sql, copied to bin/sql) with the program's own DatabaseSetup, and logs in the seeded
' administrator (Admin / admin, database wfUser_Demo) through Sys.Main.Tools.goLoginUser.
' goNewClientInfo() logs in another client of the same user. The administrator holds no editions: a test that
' needs one runs within gWithEditions. The databases are shared by all tests of the
' collection: give your test rows their own keys, or clean up after yourself.
Imports dorrador.Sys.Data
Imports Xunit

Public Class CoreFixture
    Implements IDisposable

    Public Const gsAdminUser As String = "Admin"
    Public Const gsAdminPassword As String = "admin"
    Public Const gsCustomerDatabase As String = "wfUser_Demo"

    Public ReadOnly sDataFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "dorrador_tests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly oServer As New SqlServer.Server(sDataFolder)
    Public ReadOnly lPort As Integer
    ''' <summary>The administrator's client, logged in through the framework.</summary>
    Public ReadOnly oClientInfo As ClientInfo

    Public Sub New()
        lPort = oServer.Start()
        DataConn.gsConnectionString = "Data Source=127.0.0.1," & lPort & ";User ID=sa;Password=sa;Connect Timeout=10"
        DataConn.gsSystemDatabase = "wfSystem"
        DatabaseSetup.gbEnsureDatabases()
        oClientInfo = goNewClientInfo()
        If oClientInfo Is Nothing Then Throw New InvalidOperationException("The administrator could not log in.")
    End Sub

    ''' <summary>A further client of the administrator, logged in through the framework.</summary>
    Public Function goNewClientInfo() As ClientInfo
        Return dorrador.Sys.Main.Tools.goLoginUser(gsAdminUser, gsAdminPassword, gsCustomerDatabase, "dorrador", 0, Date.MinValue, 0)
    End Function

    ''' <summary>Removes a key a test wrote below Software\dorrador of the machine's registry, and its parents left empty.</summary>
    Public Shared Sub mRemoveRegistryKey(ByVal sKey As String)
        Dim sPath As String = dorrador.Sys.Tools.RegistryFunctions.gsRegistryRoot & "\" & sKey
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(sPath, False)
        Do While sPath.Contains("\")
            sPath = sPath.Substring(0, sPath.LastIndexOf("\"c))
            Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sPath)
                If oKey Is Nothing OrElse oKey.SubKeyCount > 0 OrElse oKey.ValueCount > 0 Then Exit Do
            End Using
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(sPath, False)
        Loop
    End Sub

    ''' <summary>Runs oAction while the administrator holds sEditions (a tsUserEditions row of the test's own, removed after).</summary>
    Public Sub gWithEditions(ByVal sEditions As String, ByVal oAction As Action)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tsUserEditions (UserName, UserType, Edition) VALUES (@p0, 0, @p1)", PublicEnums.glDataSourceSystem, oClientInfo.oClientProperties.sCurrentUser, sEditions)
        Try
            oAction()
        Finally
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsUserEditions WHERE UserName=@p0 AND Edition=@p1", PublicEnums.glDataSourceSystem, oClientInfo.oClientProperties.sCurrentUser, sEditions)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oServer.Stop()
        Global.System.Data.SqlClient.SqlConnection.ClearAllPools()
        Try
            IO.Directory.Delete(sDataFolder, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

<CollectionDefinition("Core")>
Public Class CoreCollection
    Implements ICollectionFixture(Of CoreFixture)
End Class
