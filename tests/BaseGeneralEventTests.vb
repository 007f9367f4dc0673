Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports Xunit

' Part 008: the event handlers registered in tsSysEvents, run through the framework's dispatcher when the
' program raises their events (login, logoff, the number-format edit page).
<Collection("Core")>
Public Class BaseGeneralEventTests
    ''' <summary>
    ''' The shared fixture, handed in by xUnit for the "Core" collection. The Collection attribute
    ''' makes these tests run one after another with the other classes of that collection, so they
    ''' share one database and one client.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit passes the collection's single CoreFixture instance here, so every test in the class
    ''' sees the same data folder and client.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    Friend Shared Function gvValue(ByVal oCI As ClientInfo, ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return DataParams.gvntGetParamValue(oCI, sSQL, PublicEnums.glDataSourceCustomer, Nothing, avValues)
    End Function

    Friend Shared Sub gExec(ByVal oCI As ClientInfo, ByVal sSQL As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(oCI, sSQL, PublicEnums.glDataSourceCustomer, avValues)
    End Sub

    ''' <summary>
    ''' Raises the System/Login before-event through the framework's dispatcher, so every handler
    ''' registered for login runs. The Boolean is the dispatcher's overall result, which the tests
    ''' expect to be True.
    ''' </summary>
    Private Function mbRaiseLogin(ByVal oCI As ClientInfo) As Boolean
        Return SysEvents.gbRaiseBeforeEventObject(oCI, "System", "Login", "", Nothing, "")
    End Function

    <Fact>
    Public Sub TeamworkLoginAndLogoffSetAttendance()
        Dim oCI As ClientInfo = moCore.oClientInfo
        gExec(oCI, "DELETE FROM tdEmployees")
        gExec(oCI, "DELETE FROM tdAttends")
        gExec(oCI, "INSERT INTO tdEmployees (EmployeeID, UserAccount) VALUES (8001, 'ADMIN')")
        ' The seeded row holds distinct values per column so each step can be traced: login should
        ' copy LoginState 3 and LoginLocation 5 into AttendState and AttendLocation, and logoff
        ' should write LogoffState 4.
        gExec(oCI, "INSERT INTO tdAttends (EmployeeID, LoginState, LoginLocation, LogoffState, LogoffLocation, AttendState, AttendLocation) VALUES (8001, 3, 5, 4, 0, 0, 9)")
        ' Creating a new client logs it in, which raises the login event that updates the
        ' attendance row for the ADMIN account's employee.
        Dim oClient As ClientInfo = moCore.goNewClientInfo()
        ' The AttendLocation=5 filter checks the location at the same time as the state. The row
        ' started at location 9, so it only matches if login wrote LoginLocation 5.
        Assert.Equal(3, CInt(gvValue(oCI, "SELECT AttendState FROM tdAttends WHERE EmployeeID=8001 AND AttendLocation=5")))
        ' Logging the second client off raises the logoff event handled by the attendance code.
        Assert.True(ClientLogin.gbLogoff(oClient))
        ' A zero LogoffLocation leaves the location as it is.
        Assert.Equal(4, CInt(gvValue(oCI, "SELECT AttendState FROM tdAttends WHERE EmployeeID=8001 AND AttendLocation=5")))
        gExec(oCI, "DELETE FROM tdEmployees")
    End Sub

    ' editsave.aspx raises the edit form's event: the number-format form is saved by its handler alone.
    <Theory>
    <InlineData("basenumberformats", "Adressen", True)>
    <InlineData("otherevent", "", False)>
    Public Sub NumberFormatsEditRefreshesDescriptions(ByVal sEditName As String, ByVal sExpected As String, ByVal bSaved As Boolean)
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Blanks every number-format description first, so any non-empty description read
        ' afterwards must have been written by the save that follows.
        gExec(oCI, "UPDATE tdBaseNumberFormats SET EntityDesc=''")
        ' Builds the update info that editsave.aspx would pass: the edit form's name picks the
        ' handler, and an empty DlgParams document stands for the posted values.
        Dim oUpdate As New dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo With {.sEditName = sEditName, .sXmlNewValues = "<DlgParams/>"}
        ' With "basenumberformats" a handler saves the form and the call returns True. With
        ' "otherevent" nothing claims it, the result is False and the descriptions stay blank.
        Assert.Equal(bSaved, dorrador.Web.EditSave.gbRunBaseUpdates(oCI, oUpdate))
        ' Clears the shared client's error list so errors left by this call do not reach later
        ' tests that use the same fixture client.
        oCI.oErrors.bClear()
        Assert.Equal(sExpected, gvValue(oCI, "SELECT EntityDesc FROM tdBaseNumberFormats WHERE EntityName='Addresses'"))
        If bSaved Then
            ' The seeded production and purchase order formats keep their descriptions.
            Assert.Equal("Produktionsaufträge", gvValue(oCI, "SELECT EntityDesc FROM tdBaseNumberFormats WHERE EntityName='PPSOrders'"))
            Assert.Equal("Bestellungen", gvValue(oCI, "SELECT EntityDesc FROM tdBaseNumberFormats WHERE EntityName='PurchaseOrders'"))
        End If
    End Sub

    <Fact>
    Public Sub MoveFilesMovesDueFilesAtLogin()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Both folder paths end with a separator because the test builds file paths by plain
        ' string concatenation, as in sSource & "a.txt".
        Dim sSource As String = IO.Path.Combine(moCore.sDataFolder, "movesource") & IO.Path.DirectorySeparatorChar
        Dim sTarget As String = IO.Path.Combine(moCore.sDataFolder, "movetarget") & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(sSource)
        IO.Directory.CreateDirectory(sTarget)
        IO.File.WriteAllText(sSource & "a.txt", "A")
        ' A NULL MoveNextTime makes the job due at once, and MoveInterval 60 is the gap in minutes
        ' before it is due again.
        gExec(oCI, "INSERT INTO tdMoveFiles (MoveKey, MoveSource, MoveTarget, MoveInterval, MoveNextTime) VALUES ('M1', @p0, @p1, 60, NULL)", sSource, sTarget)
        ' The login event runs the due move jobs, which should move a.txt from the source folder
        ' to the target folder.
        Assert.True(mbRaiseLogin(oCI))
        Assert.True(IO.File.Exists(sTarget & "a.txt"))
        Assert.False(IO.File.Exists(sSource & "a.txt"))
        ' After the run the next time is moved forward by the 60-minute interval. Checking for
        ' more than 50 minutes from now allows for time spent in the test.
        Assert.True(CDate(gvValue(oCI, "SELECT MoveNextTime FROM tdMoveFiles WHERE MoveKey='M1'")) > Date.Now.AddMinutes(50))
        ' Not due again before the interval has passed.
        IO.File.WriteAllText(sSource & "b.txt", "B")
        ' A second login right away finds M1 not due, since its MoveNextTime is about an hour
        ' ahead.
        Assert.True(mbRaiseLogin(oCI))
        ' The new file stays where it was because the job did not run.
        Assert.True(IO.File.Exists(sSource & "b.txt"))
    End Sub

    <Fact>
    Public Sub MoveFilesMovesIntoTheDocumentFolder()
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        ' A fresh client gets its own document path so the relative target below is resolved
        ' inside the test's data folder.
        oCI.sDocPath = IO.Path.Combine(moCore.sDataFolder, "movedocs")
        Dim sSource As String = IO.Path.Combine(moCore.sDataFolder, "movesource25") & IO.Path.DirectorySeparatorChar
        ' A target starting with "." lies in the document path's folder of the encrypted database name.
        Dim sTarget As String = IO.Path.Combine(oCI.sDocPath, dorrador.Sys.Tools.StringFunctions.gsEncryptString("wfUser_Demo"), "VBDocs")
        IO.Directory.CreateDirectory(sSource)
        IO.Directory.CreateDirectory(sTarget)
        IO.File.WriteAllText(sSource & "d.txt", "D")
        ' The relative target './VBDocs/' is resolved against the client's document folder, as the
        ' comment on the target path describes, rather than used as given.
        gExec(oCI, "INSERT INTO tdMoveFiles (MoveKey, MoveSource, MoveTarget, MoveInterval, MoveNextTime) VALUES ('M25', @p0, './VBDocs/', 60, NULL)", sSource)
        Assert.True(mbRaiseLogin(oCI))
        ' The job row is deleted before the file checks, so it is gone even if one of the
        ' assertions below fails.
        gExec(oCI, "DELETE FROM tdMoveFiles WHERE MoveKey='M25'")
        Assert.True(IO.File.Exists(IO.Path.Combine(sTarget, "d.txt")))
        Assert.False(IO.File.Exists(sSource & "d.txt"))
    End Sub

    <Fact>
    Public Sub TemplateImportImportsDataviewFormAndReport()
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        ' The application path points at the web folder so the login handler can find the template
        ' files it imports.
        oCI.sAppPath = ProductSaveTests.gsWebPath()
        ' Logging in runs the template import, which creates the dataview, print form and custom
        ' report for the AddressList templates.
        Assert.True(mbRaiseLogin(oCI))
        Dim lDataviewID As Integer = CInt(gvValue(oCI, "SELECT DataviewID FROM tdDataviewTemplates WHERE DataviewTemplateName='AddressList' AND VersionID=1"))
        ' The imported dataview brings its 4 field rows, looked up by the DataviewID recorded in
        ' the template table.
        Assert.Equal(4, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tdUserDataViewFields WHERE UserDataViewID=@p0", lDataviewID)))
        Dim lFormID As Integer = CInt(gvValue(oCI, "SELECT FormID FROM tdFormTemplates WHERE FormTemplateName='AddressList'"))
        ' The print form is looked up by the form ID the template table recorded, so the check
        ' also proves that the template row and the form are linked.
        Assert.Equal(-1, CInt(gvValue(oCI, "SELECT DesignType FROM tdPrintForms WHERE FormID=@p0 AND FormDesc='Adressliste'", lFormID)))
        Assert.Equal(3, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tdPrintFormsSettings WHERE FormID=@p0", lFormID)))
        ' The report row must point at both the imported form and the imported dataview.
        Assert.Equal("Adressliste", gvValue(oCI, "SELECT ReportDesc FROM tdCustomReports WHERE FormID=@p0 AND UserDataviewID=@p1", lFormID, lDataviewID))
        ' A second run finds everything up to date and imports nothing again.
        Assert.True(mbRaiseLogin(oCI))
        ' Each count stays at 1, so the second login added no duplicate form or report.
        Assert.Equal(1, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tdPrintForms WHERE FormDesc='Adressliste'")))
        Assert.Equal(1, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tdCustomReports WHERE ReportDesc='Adressliste'")))
    End Sub

    <Fact>
    Public Sub UserUpdateCopiesUsersAndGroupsAtLogin()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Users, database assignments and group members are seeded in the system data source,
        ' while the checks below read the customer database through gvValue. The login handler
        ' must copy them across.
        DataParams.glParamExecute(oCI, "INSERT INTO tsUsers (UserName, UserPWD, UserDesc, UserInitials, InActive) VALUES ('Maier', '', 'Eva Maier', 'EM', 0)", PublicEnums.glDataSourceSystem)
        DataParams.glParamExecute(oCI, "INSERT INTO tsUserDatabases (UserID, DatabaseName) VALUES ('EM', 'wfUser_Demo')", PublicEnums.glDataSourceSystem)
        DataParams.glParamExecute(oCI, "INSERT INTO tsUserGroupMembers (UserGroup, MemberName, MemberType) VALUES ('VERK', 'EM', 0)", PublicEnums.glDataSourceSystem)
        ' VERK belongs to the group LEIT (a group link, MemberType -1).
        DataParams.glParamExecute(oCI, "INSERT INTO tsUserGroups (UserGroupInitials, UserGroupDesc) VALUES ('LEIT', 'Leitung')", PublicEnums.glDataSourceSystem)
        DataParams.glParamExecute(oCI, "INSERT INTO tsUserGroupMembers (UserGroup, MemberName, MemberType) VALUES ('LEIT', 'VERK', -1)", PublicEnums.glDataSourceSystem)
        ' Resetting the three update flags to "0" makes the next login run the user and group
        ' copy.
        GeneralProperties.gbSetGeneralProperty(oCI, "UpdateDatabaseUsers", "0")
        GeneralProperties.gbSetGeneralProperty(oCI, "UpdateDatabaseUserGroups", "0")
        GeneralProperties.gbSetGeneralProperty(oCI, "UpdateMainUserGroup", "0")
        ' This login runs the copy of users, groups and group links into the customer database.
        Assert.True(mbRaiseLogin(oCI))
        ' The user's description from tsUsers arrives as UserName, keyed by the initials, with
        ' UserType 0.
        Assert.Equal("Eva Maier", gvValue(oCI, "SELECT UserName FROM tsDatabaseUsers WHERE UserInitials='EM' AND UserType=0"))
        Assert.Equal(1, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tsUserGroups WHERE UserGroupInitials='VERK' AND UserGroupDesc='Verkauf'")))
        Assert.Equal("Leitung", gvValue(oCI, "SELECT UserGroupDesc FROM tsUserGroups WHERE UserGroupInitials='LEIT'"))
        Assert.Equal(1, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tsUserGroupMembers WHERE UserGroup='LEIT' AND MemberName='VERK' AND MemberType=-1")))
        Assert.Equal(2, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tsUserGroupMembers WHERE UserGroup='VERK' AND MemberType=0")))
        ' Beyond the explicit group link, the copy also puts the user into group AL001.
        Assert.Equal(1, CInt(gvValue(oCI, "SELECT COUNT(*) FROM tsUserGroupMembers WHERE UserGroup='AL001' AND MemberName='EM'")))
        ' After the copy the UpdateDatabaseUsers flag reads "2" instead of the "0" set before
        ' login.
        Assert.Equal("2", GeneralProperties.gsGetGeneralProperty(oCI, "UpdateDatabaseUsers"))
        ' Removes the LEIT group and its link from the system data source so later logins in the
        ' shared database do not copy them again.
        DataParams.glParamExecute(oCI, "DELETE FROM tsUserGroupMembers WHERE UserGroup='LEIT'", PublicEnums.glDataSourceSystem)
        DataParams.glParamExecute(oCI, "DELETE FROM tsUserGroups WHERE UserGroupInitials='LEIT'", PublicEnums.glDataSourceSystem)
    End Sub

End Class
