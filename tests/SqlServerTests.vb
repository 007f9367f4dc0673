Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports Xunit

' The SQL Server stand-in (stubs/SqlServer) on a free port in a temp folder, with one test database.
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly msFolder As String = Path.Combine(Path.GetTempPath(), "sqlstandin_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly moServer As New SqlServer.Server(msFolder)
    Public ReadOnly mlPort As Integer

    Public Sub New()
        mlPort = moServer.Start()
        Using oConn = goOpen("master")
            gsRun(oConn, "CREATE DATABASE sqltest")
        End Using
        Using oConn = goOpen("sqltest")
            gsRun(oConn, "CREATE TABLE dbo.tdA (ID int NOT NULL PRIMARY KEY, Name nvarchar(50), Qty int, Price decimal(19,4), Created datetime, Note nvarchar(max), Day date)" & vbCrLf &
                         "CREATE TABLE tdB (BID int, AID int, Amount float)" & vbCrLf &
                         "INSERT tdA (ID, Name, Qty, Price, Created, Note) VALUES (1, N'Apfel', 5, 1.5, '2024-03-05 10:30:00', NULL)" & vbCrLf &
                         "INSERT INTO tdA VALUES (2, 'Birne', 7, 2.25, '2024-03-06', 'a_b', '2024-03-06')" & vbCrLf &
                         "INSERT tdA VALUES (3, 'Zitrone', 0, 0, NULL, 'a%b', NULL)" & vbCrLf &
                         "INSERT tdB VALUES (10, 1, 1.5); INSERT tdB VALUES (11, 1, 2); INSERT tdB VALUES (12, 2, 4)")
        End Using
    End Sub

    Public Function goOpen(ByVal sDatabase As String) As SqlConnection
        Dim oConn As New SqlConnection("Data Source=127.0.0.1," & mlPort & ";Initial Catalog=" & sDatabase & ";User ID=sa;Password=x;Connect Timeout=10")
        oConn.Open()
        Return oConn
    End Function

    ' rows of the last result as "a,b;c,d" (NULL for NULL, dates as yyyy-MM-dd HH:mm:ss)
    Public Shared Function gsRun(ByVal oConn As SqlConnection, ByVal sSql As String, Optional ByVal oTran As SqlTransaction = Nothing) As String
        Dim sResult As String = ""
        Using oCmd As New SqlCommand(sSql, oConn, oTran), oReader = oCmd.ExecuteReader()
            Do
                If oReader.FieldCount = 0 Then Continue Do
                Dim cRows As New List(Of String)
                While oReader.Read()
                    Dim asValues(oReader.FieldCount - 1) As String
                    For i As Integer = 0 To oReader.FieldCount - 1
                        Dim v As Object = oReader.GetValue(i)
                        asValues(i) = If(v Is DBNull.Value, "NULL", If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture)))
                    Next
                    cRows.Add(String.Join(",", asValues))
                End While
                sResult = String.Join(";", cRows)
            Loop While oReader.NextResult()
        End Using
        Return sResult
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        moServer.Stop()
        SqlConnection.ClearAllPools()
        Try
            Directory.Delete(msFolder, True)
        Catch
        End Try
    End Sub

End Class

Public Class SqlServerTests
    Implements IClassFixture(Of SqlServerFixture)

    Private moFx As SqlServerFixture

    Public Sub New(ByVal oFx As SqlServerFixture)
        moFx = oFx
    End Sub

    ' each statement runs in a transaction that is rolled back afterwards
    <Theory>
    <InlineData("SELECT TOP 2 Name FROM tdA ORDER BY ID DESC", "Zitrone;Birne")>
    <InlineData("SELECT Label = Name + '-' + CONVERT(varchar, ID), ID + Qty FROM tdA WHERE ID = 1", "Apfel-1,6")>
    <InlineData("SELECT ISNULL(Note, 'none'), LEN('ab  '), CHARINDEX('r', Name), LEFT(Name, 2), UPPER(N'äx') FROM tdA WHERE ID = 1", "none,2,0,Ap,ÄX")>
    <InlineData("SELECT COUNT(*) FROM dbo.tdA WITH (NOLOCK) WHERE Name = 'APFEL' AND Name LIKE 'apf%'", "1")>
    <InlineData("SELECT ID FROM tdA WHERE Note LIKE 'a[_]b' OR Note LIKE '%[%]%' ORDER BY ID", "2;3")>
    <InlineData("SELECT CONVERT(varchar(10), Created, 104), Created + 1, CONVERT(int, Price) FROM tdA WHERE ID = 1", "05.03.2024,2024-03-06 10:30:00,1")>
    <InlineData("SELECT DATEADD(month, 1, Created), DATEDIFF(day, '2024-03-01', Created), YEAR(Created) FROM tdA WHERE ID = 1", "2024-04-05 10:30:00,4,2024")>
    <InlineData("SELECT a.Name, c.Amount FROM tdA a INNER JOIN tdB b LEFT JOIN tdB c ON c.BID = b.BID + 1 ON a.ID = b.AID ORDER BY b.BID", "Apfel,2;Apfel,4;Birne,NULL")>
    <InlineData("SELECT COUNT(*) FROM sqltest..tdA a JOIN sqltest.dbo.tdB b ON a.ID = b.AID", "3")>
    <InlineData("SELECT name FROM master..sysdatabases WHERE name = 'SQLTEST'", "sqltest")>
    <InlineData("SELECT k.COLUMN_NAME, c.DATA_TYPE FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE k INNER JOIN INFORMATION_SCHEMA.COLUMNS c ON c.TABLE_NAME = k.TABLE_NAME AND c.COLUMN_NAME = k.COLUMN_NAME WHERE k.TABLE_NAME = 'TDA'", "ID,int")>
    <InlineData("INSERT tdB (BID, AID) VALUES (13, 3); SELECT COUNT(*) FROM tdB WHERE AID = 3", "1")>
    <InlineData("DELETE tdB WHERE AID = 1; SELECT COUNT(*) FROM tdB", "1")>
    <InlineData("DELETE b FROM tdB b INNER JOIN tdA a ON a.ID = b.AID WHERE a.Name = 'Birne'; SELECT COUNT(*) FROM tdB", "2")>
    <InlineData("UPDATE a SET Qty = b.Amount FROM tdA a INNER JOIN tdB b ON a.ID = b.AID WHERE b.BID = 12; SELECT Qty FROM tdA WHERE ID = 2", "4")>
    <InlineData("UPDATE tdA SET Qty = Qty + 1, Note = Note + '!' WHERE ID = 2; SELECT Qty, Note FROM tdA WHERE ID = 2", "8,a_b!")>
    <InlineData("SET NOCOUNT ON; SELECT MAX(Created), SUM(Qty) FROM tdA", "2024-03-06 00:00:00,12")>
    Public Sub TranslatesTSql(ByVal sSql As String, ByVal sExpected As String)
        Using oConn = moFx.goOpen("sqltest")
            Dim oTran As SqlTransaction = oConn.BeginTransaction()
            Try
                Assert.Equal(sExpected, SqlServerFixture.gsRun(oConn, sSql, oTran))
            Finally
                oTran.Rollback()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReturnsSqlServerTypesAndNulls()
        Using oConn = moFx.goOpen("sqltest"), oCmd As New SqlCommand("SELECT ID, Price, Created, Name, Note, CONVERT(float, Qty) / 2, CONVERT(bigint, 5000000000), CAST(1 AS bit) FROM tdA WHERE ID = 1", oConn), oReader = oCmd.ExecuteReader()
            Assert.True(oReader.Read())
            Assert.Equal(New Type() {GetType(Integer), GetType(Decimal), GetType(DateTime), GetType(String), GetType(String), GetType(Double), GetType(Long), GetType(Boolean)},
                         Enumerable.Range(0, 8).Select(Function(i) oReader.GetFieldType(i)).ToArray())
            Assert.Equal(1.5D, oReader.GetDecimal(1))
            Assert.Equal(New DateTime(2024, 3, 5, 10, 30, 0), oReader.GetDateTime(2))
            Assert.True(oReader.IsDBNull(4))
            Assert.Equal(2.5, oReader.GetDouble(5))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsErrorsAsSqlException()
        Using oConn = moFx.goOpen("sqltest")
            Dim ex = Assert.Throws(Of SqlException)(Sub() SqlServerFixture.gsRun(oConn, "SELECT * FROM tdMissing"))
            Assert.Equal(208, ex.Number)
            Assert.Equal("3", SqlServerFixture.gsRun(oConn, "SELECT COUNT(*) FROM tdA"))
        End Using
    End Sub

    <Fact>
    Public Sub CommitsAndRollsBack()
        Using oConn = moFx.goOpen("sqltest")
            Dim oTran As SqlTransaction = oConn.BeginTransaction()
            Using oCmd As New SqlCommand("INSERT tdB (BID, AID) VALUES (20, 9)", oConn, oTran)
                Assert.Equal(1, oCmd.ExecuteNonQuery())
            End Using
            oTran.Rollback()
            Assert.Equal("0", SqlServerFixture.gsRun(oConn, "SELECT COUNT(*) FROM tdB WHERE AID = 9"))
            oTran = oConn.BeginTransaction()
            SqlServerFixture.gsRun(oConn, "BEGIN TRAN; INSERT tdB (BID, AID) VALUES (21, 9); COMMIT", oTran)
            oTran.Commit()
            Assert.Equal("1", SqlServerFixture.gsRun(oConn, "SELECT COUNT(*) FROM tdB WHERE AID = 9; DELETE tdB WHERE AID = 9"))
        End Using
    End Sub

    <Fact>
    Public Sub BindsParameters()
        Using oConn = moFx.goOpen("sqltest"), oCmd As New SqlCommand("UPDATE tdA SET Note = @Note, Created = @Date, Price = @Price WHERE ID = @ID AND Name LIKE @Name", oConn)
            oCmd.Parameters.AddWithValue("@Note", "it's " & New String("x"c, 5000))
            oCmd.Parameters.AddWithValue("@Date", New DateTime(2025, 1, 2, 3, 4, 5))
            oCmd.Parameters.AddWithValue("@Price", 9.75D)
            oCmd.Parameters.AddWithValue("@ID", 3)
            oCmd.Parameters.AddWithValue("@Name", "zit%")
            Assert.Equal(1, oCmd.ExecuteNonQuery())
            Assert.Equal("5005,2025-01-02 03:04:05,9.7500", SqlServerFixture.gsRun(oConn, "SELECT LEN(Note), Created, Price FROM tdA WHERE ID = 3"))
        End Using
    End Sub

    <Fact>
    Public Sub OpensSecondDatabase()
        Using oConn = moFx.goOpen("master")
            SqlServerFixture.gsRun(oConn, "CREATE DATABASE [second]")
            Assert.Throws(Of SqlException)(Sub() SqlServerFixture.gsRun(oConn, "CREATE DATABASE second"))
            SqlServerFixture.gsRun(oConn, "USE second; CREATE TABLE tsX (ID int); INSERT tsX VALUES (7)")
            Assert.Equal("second", oConn.Database)
        End Using
        Using oConn = moFx.goOpen("sqltest")
            Dim oTran As SqlTransaction = oConn.BeginTransaction()
            Assert.Equal("7,3", SqlServerFixture.gsRun(oConn, "SELECT x.ID, (SELECT COUNT(*) FROM tdA) FROM second..tsX x", oTran))
            oTran.Commit()
        End Using
        Dim sBackup As String = Path.Combine(moFx.msFolder, "second.bak")
        Using oConn = moFx.goOpen("master")
            SqlServerFixture.gsRun(oConn, "BACKUP DATABASE [second] TO DISK ='" & sBackup & "' WITH Nounload")
            Dim sFiles As String = SqlServerFixture.gsRun(oConn, "RESTORE FileListOnly FROM DISK ='" & sBackup & "' WITH File=1")
            Assert.StartsWith("second,", sFiles)
            Assert.Contains(";second_log,", sFiles)
            SqlServerFixture.gsRun(oConn, "ALTER DATABASE [third] SET SINGLE_USER WITH ROLLBACK IMMEDIATE RESTORE DATABASE [third] FROM DISK ='" & sBackup & "' WITH File=1, unload, Replace")
            SqlServerFixture.gsRun(oConn, "DROP DATABASE [second]")
            Assert.Equal("third,7", SqlServerFixture.gsRun(oConn, "SELECT d.name, x.ID FROM sysdatabases d, third.dbo.tsX x WHERE d.name LIKE 'SEC%' OR d.name LIKE 'thi%'"))
        End Using
        Dim ex = Assert.Throws(Of SqlException)(Sub() moFx.goOpen("second"))
        Assert.Equal(4060, ex.Number)
    End Sub

End Class
