Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports Xunit

' The framework core: login, paged reads, writes, record IDs and nested transactions over the stand-in.
<Collection("Core")>
Public Class CoreTests
    Private ReadOnly moCore As CoreFixture
    Private Shared mbPagesMade As Boolean

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    <Fact>
    Public Sub LoginGivesClientOfSeededUser()
        Dim oClientInfo As ClientInfo = Tools.goLoginUser("Admin", "admin", "wfUser_Demo", "dorrador", 0, Date.MinValue, 0)
        Assert.Equal("ADMIN", oClientInfo.oClientProperties.sCurrentUser)
        Assert.Equal("wfUser_Demo", oClientInfo.oClientProperties.sCurrentDatabase)
        Assert.True(DataMethods.gbDBExists(oClientInfo, "ClientID", "tsClients", "ClientID=" & DataTools.gsStr2Sql(oClientInfo.sClientID), PublicEnums.wfEnumDataSources.wfSysData))
    End Sub

    <Theory>
    <InlineData("Admin", "wrong", "wfUser_Demo")>
    <InlineData("Nobody", "admin", "wfUser_Demo")>
    <InlineData("Admin", "admin", "wfUser_Other")>
    Public Sub LoginRefused(ByVal sUser As String, ByVal sPassword As String, ByVal sDatabase As String)
        Assert.Null(Tools.goLoginUser(sUser, sPassword, sDatabase, "dorrador", 0, Date.MinValue, 0))
    End Sub

    <Fact>
    Public Sub WritesThroughExecuteUpdateDelete()
        Dim oCI As ClientInfo = moCore.oClientInfo
        DataMethods2.glDBExecute(oCI, "CREATE TABLE tdCoreWrites (ID int, Name nvarchar(50))")
        Assert.Equal(1, DataMethods2.glDBExecute(oCI, "INSERT INTO tdCoreWrites (ID, Name) VALUES (1, " & DataTools.gsStr2Sql("O'Neil") & ")"))
        DataMethods2.glDBExecute(oCI, "INSERT tdCoreWrites (ID, Name) VALUES (2, 'B')")
        Assert.Equal(1, DataMethods2.glDBUpdate(oCI, "tdCoreWrites", "Name='C'", "ID=2"))
        Assert.Equal("O'Neil;C", String.Join(";", mcolValues(DataMethods.grsGetDBRecordset(oCI, "Name", "tdCoreWrites", "", "", "ID"), "name")))
        Assert.Equal(1, DataMethods2.glDBDelete(oCI, "tdCoreWrites", "ID=1"))
        Assert.Equal(1, DataMethods.glGetDBCount(oCI, "tdCoreWrites", ""))
    End Sub

    <Theory>
    <InlineData(1, "1;2;3")>
    <InlineData(2, "4;5;6")>
    <InlineData(3, "7")>
    <InlineData(-1, "1;2;3;4;5;6;7")>
    Public Sub PagedReadOrderedByAlias(ByVal lPage As Integer, ByVal sExpected As String)
        Dim oCI As ClientInfo = moCore.oClientInfo
        SyncLock GetType(CoreTests)
            If Not mbPagesMade Then
                DataMethods2.glDBExecute(oCI, "CREATE TABLE tdCorePages (ID int, Name nvarchar(50))")
                For lID As Integer = 7 To 1 Step -1
                    DataMethods2.glDBExecute(oCI, "INSERT INTO tdCorePages (ID, Name) VALUES (" & lID & ", 'N" & lID & "')")
                Next
                mbPagesMade = True
            End If
        End SyncLock
        Dim rs As Recordset = DataMethods.grsGetDBRecordsetPage(oCI, lPage, 3, "ID AS RowKey, Name", "tdCorePages", "", "", "RowKey")
        Assert.Equal(sExpected, String.Join(";", mcolValues(rs, "rowkey")))
        Assert.Equal(5, DataMethods.glGetDBCount(oCI, "(SELECT ID FROM tdCorePages WHERE ID > 2) AS tPages", ""))
    End Sub

    <Fact>
    Public Sub RecordsetsAreWritableInMemory()
        Dim oCI As ClientInfo = moCore.oClientInfo
        Dim rs As Recordset = DataMethods.grsGetDBRecordsetDirect(oCI, "SELECT UserName, UserInitials AS UserName, AspDatabaseName, NULL AS Nothing1 FROM tsUsers WHERE UserInitials='ADMIN'", PublicEnums.wfEnumDataSources.wfSysData)
        Assert.Equal("Admin", rs("username").sValue)
        Assert.Equal("ADMIN", rs(1).sValue)
        Assert.Equal({"", "0", "False"}, {rs("Nothing1").sValue, CStr(rs("Nothing1").lValue), CStr(rs("Nothing1").bValue)})
        Dim rsCopy As Recordset = DataTools.grsCopyRecordset(rs)
        rsCopy("AspDatabaseName").Value = "changed"
        rsCopy.AddNew()
        rsCopy.Fields("UserName").Value = "Second"
        Assert.Equal(2, rsCopy.RecordCount)
        rsCopy.MoveFirst()
        Assert.Equal("changed", rsCopy.Item("aspdatabasename").sValue)
        rsCopy.Delete()
        Assert.Equal("Second", rsCopy("UserName").sValue)
        Assert.Equal(1, rsCopy.RecordCount)
        Assert.Equal("wfUser_Demo", rs("AspDatabaseName").sValue)
        Dim rsEmpty As Recordset = DataMethods.grsGetDBRecordset(oCI, "*", "tsUsers", "1=2", "", "", PublicEnums.wfEnumDataSources.wfSysData)
        Assert.True(rsEmpty.EOF)
        rsEmpty.AddNew()
        rsEmpty("UserName").Value = "New"
        Assert.Equal("New", rsEmpty.Fields("USERNAME").sValue)
    End Sub

    <Fact>
    Public Sub RecordIDsFollowEachOtherAfterSeededRows()
        Dim oCI As ClientInfo = moCore.oClientInfo
        DataMethods2.glDBExecute(oCI, "CREATE TABLE tdCoreIDs (CoreID int, Name nvarchar(50))")
        DataMethods2.glDBExecute(oCI, "INSERT INTO tdCoreIDs (CoreID, Name) VALUES (5, 'seeded')")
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
        Dim sTable As String = "tdCoreTrans" & If(bRollbackInner, 1, 0) & If(bRollbackOuter, 1, 0)
        DataMethods2.glDBExecute(oCI, "CREATE TABLE " & sTable & " (ID int)")
        Assert.True(oCI.oDataConn.gbBeginTrans(oCI))
        DataMethods2.glDBExecute(oCI, "INSERT INTO " & sTable & " (ID) VALUES (1)")
        oCI.oDataConn.gbBeginTrans(oCI)
        DataMethods2.glDBExecute(oCI, "INSERT INTO " & sTable & " (ID) VALUES (2)")
        If bRollbackInner Then oCI.oDataConn.gbRollbackTrans(oCI) Else oCI.oDataConn.gbCommitTrans(oCI)
        If bRollbackOuter Then
            oCI.oDataConn.gbRollbackTrans(oCI)
        Else
            Assert.Equal(Not bRollbackInner, oCI.oDataConn.gbCommitTrans(oCI))
        End If
        Assert.Equal(lRowsKept, DataMethods.glGetDBCount(moCore.oClientInfo, sTable, ""))
    End Sub

    Private Shared Function mcolValues(ByVal rs As Recordset, ByVal sField As String) As List(Of String)
        Dim colValues As New List(Of String)
        Do While Not rs.EOF
            colValues.Add(rs(sField).sValue)
            rs.MoveNext()
        Loop
        Return colValues
    End Function
End Class
