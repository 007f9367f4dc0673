Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports Xunit

' The framework core: login, record IDs and nested transactions over the stand-in.
<Collection("Core")>
Public Class CoreTests
    ''' <summary>
    ''' The fixture is shared by every class in the "Core" collection, so these tests see the same
    ''' databases and the same logged-in administrator as the other test classes.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    <Fact>
    Public Sub LoginGivesClientOfSeededUser()
        ' This logs in with the fixture's seeded credentials but as a separate client. The user
        ' name comes back upper-cased: "Admin" is stored as "ADMIN".
        Dim oClientInfo As ClientInfo = Tools.goLoginUser("Admin", "admin", "wfUser_Demo", "dorrador", 0, Date.MinValue, 0)
        Assert.Equal("ADMIN", oClientInfo.oClientProperties.sCurrentUser)
        Assert.Equal("wfUser_Demo", oClientInfo.oClientProperties.sCurrentDatabase)
        ' A successful login writes exactly one tsClients row keyed by the new client's ID.
        Assert.Equal(1, CInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tsClients WHERE ClientID=@p0", PublicEnums.wfEnumDataSources.wfSysData, 0, oClientInfo.sClientID)))
    End Sub

    <Theory>
    <InlineData("Admin", "wrong", "wfUser_Demo")>
    <InlineData("Admin", "admin", "wfUser_Other")>
    Public Sub LoginRefused(ByVal sUser As String, ByVal sPassword As String, ByVal sDatabase As String)
        ' A wrong password and a database the user may not open both return Nothing rather than
        ' throwing.
        Assert.Null(Tools.goLoginUser(sUser, sPassword, sDatabase, "dorrador", 0, Date.MinValue, 0))
    End Sub

    <Fact>
    Public Sub RecordIDsFollowEachOtherAfterSeededRows()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' The table is left behind after the test. Its name must stay unique within the shared
        ' databases of one fixture's lifetime.
        DataMethods2.glDBExecute(oCI, "CREATE TABLE tdCoreIDs (CoreID int, Name nvarchar(50))")
        DataMethods2.glDBExecute(oCI, "INSERT INTO tdCoreIDs (CoreID, Name) VALUES (5, 'seeded')")
        ' The next ID follows the highest existing value: the seeded 5 gives 6. A second call from
        ' a different client then gives 7, so the counter is kept per table and not per client.
        Dim lFirst As Integer = RecordID.glGetNextRecordID(oCI, "tdCoreIDs")
        Assert.Equal(6, lFirst)
        Assert.Equal(7, RecordID.glGetNextRecordID(moCore.goNewClientInfo(), "tdCoreIDs"))
    End Sub

    <Theory>
    <InlineData(True, False, 0)>
    <InlineData(False, True, 0)>
    <InlineData(False, False, 2)>
    Public Sub NestedTransaction(ByVal bRollbackInner As Boolean, ByVal bRollbackOuter As Boolean, ByVal lRowsKept As Integer)
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        ' The two flags are built into the table name, e.g. True/False gives tdCoreTrans10. This
        ' gives each InlineData case its own table in the shared database.
        Dim sTable As String = "tdCoreTrans" & If(bRollbackInner, 1, 0) & If(bRollbackOuter, 1, 0)
        DataMethods2.glDBExecute(oCI, "CREATE TABLE " & sTable & " (ID int)")
        Assert.True(oCI.oDataConn.gbBeginTrans(oCI))
        DataMethods2.glDBExecute(oCI, "INSERT INTO " & sTable & " (ID) VALUES (1)")
        ' This second begin nests inside the outer transaction opened just above.
        oCI.oDataConn.gbBeginTrans(oCI)
        DataMethods2.glDBExecute(oCI, "INSERT INTO " & sTable & " (ID) VALUES (2)")
        If bRollbackInner Then oCI.oDataConn.gbRollbackTrans(oCI) Else oCI.oDataConn.gbCommitTrans(oCI)
        If bRollbackOuter Then
            oCI.oDataConn.gbRollbackTrans(oCI)
        Else
            ' After an inner rollback the outer commit returns False and keeps nothing. Only when
            ' both levels commit are rows 1 and 2 kept.
            Assert.Equal(Not bRollbackInner, oCI.oDataConn.gbCommitTrans(oCI))
        End If
        ' The rows are counted through the fixture's own client, a different connection, so only
        ' committed rows are counted.
        Assert.Equal(lRowsKept, DataMethods.glGetDBCount(moCore.oClientInfo, sTable, ""))
    End Sub
End Class
