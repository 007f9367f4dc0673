Imports System.IO
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.ASPRegistration
Imports Xunit

' Part 007: the administration of an installation through the SQL Server stand-in (databases,
' scripts, backup and restore, registration) and its admin object model (settings file, instances).
<Collection("Core")>
Public Class AdminTests
    Implements IDisposable
    ''' <summary>
    ''' Shared fixture from the "Core" collection. It supplies the SQL Server port and a logged-in
    ''' client.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture
    ''' <summary>
    ''' This name serves as both the registry key and the instance name in the settings file, so
    ''' Dispose only has to remove this one key.
    ''' </summary>
    Private Const msApp As String = "dorradorAdminTest"
    ''' <summary>
    ''' The settings file lives in the machine-wide application data folder, not in a temp folder.
    ''' Every test that touches it must leave it as it found it.
    ''' </summary>
    Private ReadOnly msSettingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "dorrador", "wfAdminSettings.xml")
    ''' <summary>
    ''' Holds the file's bytes from before the test, or Nothing when the file did not exist. Dispose
    ''' uses this to choose between restoring the file and deleting it.
    ''' </summary>
    Private ReadOnly mabySettings As Byte()

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        ' xUnit builds a new instance of this class for each test, so the snapshot is taken fresh
        ' before every test.
        If File.Exists(msSettingsFile) Then mabySettings = File.ReadAllBytes(msSettingsFile)
    End Sub

    ''' <summary>Takes back what a test wrote outside the checkout: the registry options and the settings file.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the registry options that moAdmin writes under msApp.
        CoreFixture.mRemoveRegistryKey(msApp)
        If mabySettings IsNot Nothing Then
            ' Writing the old bytes back also puts back any instances the machine had before the
            ' test.
            File.WriteAllBytes(msSettingsFile, mabySettings)
        ElseIf File.Exists(msSettingsFile) Then
            File.Delete(msSettingsFile)
            ' The folder is removed only when nothing else is left in it, so other files under it
            ' survive.
            If Directory.GetFileSystemEntries(Path.GetDirectoryName(msSettingsFile)).Length = 0 Then Directory.Delete(Path.GetDirectoryName(msSettingsFile))
        End If
    End Sub

    ''' <summary>The admin login as the administrator keeps it in the registry options of the application.</summary>
    Private Function moAdmin() As AdminInfo
        RegistryFunctions.gbSetRegistryValueString(msApp & "\Options", "SysDBServer", "127.0.0.1," & moCore.lPort, True)
        ' User and password are stored encrypted with gsEncryptString, not as plain text.
        RegistryFunctions.gbSetRegistryValueString(msApp & "\Options", "SysUser", StringFunctions.gsEncryptString("sa"), True)
        RegistryFunctions.gbSetRegistryValueString(msApp & "\Options", "SysPWD", StringFunctions.gsEncryptString("sa"), True)
        ' Stops the test here if the options cannot be read, instead of failing later on a
        ' connection error.
        Assert.True(ToolFunctions.gbInitfromRegistry(msApp))
        Dim oAdmin As New AdminInfo
        oAdmin.InitFromRegistry(msApp)
        Return oAdmin
    End Function

    ''' <summary>
    ''' Points both the system and the global database of the msApp instance at wfSystem on the
    ''' fixture server. Refresh runs after all settings are written, so oAppInstances is rebuilt
    ''' from them before the lookup by msApp.
    ''' </summary>
    Private Function moInstance(ByVal oAdmin As AdminInfo) As AppInstance
        oAdmin.oSettings.CreateInstance(msApp)
        oAdmin.oSettings.SetInstanceSetting(msApp, "GlobalDBName", "wfSystem")
        oAdmin.oSettings.SetInstanceSetting(msApp, "GlobalDBServer", "127.0.0.1," & moCore.lPort)
        oAdmin.oSettings.SetInstanceSetting(msApp, "SysDBName", "wfSystem")
        oAdmin.oSettings.SetInstanceSetting(msApp, "SysDBServer", "127.0.0.1," & moCore.lPort)
        oAdmin.Refresh()
        Return oAdmin.oAppInstances(msApp)
    End Function

    ''' <summary>
    ''' Scripts are written here with vbLf and converted to CRLF. The text must not already contain
    ''' vbCrLf, or each of those line ends would become CR CR LF.
    ''' </summary>
    Private Shared Function mfsScript(ByVal sText As String) As FastString
        Dim fsScript As New FastString
        fsScript.bAppend(sText.Replace(vbLf, vbCrLf))
        Return fsScript
    End Function

    <Fact>
    Public Sub CreateScriptBackupDropRestoreDatabase()
        Dim oAdmin As AdminInfo = moAdmin()
        Dim oInstance As AppInstance = moInstance(oAdmin)
        ' A GUID in "N" format makes the backup name unique, so repeated runs never reuse an old
        ' backup file.
        Dim sBackup As String = Path.Combine(Path.GetTempPath(), "p006_" & Guid.NewGuid().ToString("N") & ".bak")
        ' Clears a database left over from an aborted run. The result is ignored because the
        ' database normally does not exist yet.
        ToolFunctions.gbDropDatabase(oAdmin, "wfAdminTest")
        ' create with a script of two batches (GO), then a data script
        Assert.True(ToolFunctions.gbCreateDatabase(oInstance, "wfAdminTest", "Test", mfsScript("CREATE TABLE tdNotes (NoteID int, NoteText nvarchar(100))" & vbLf & "GO" & vbLf & "CREATE TABLE tdMore (ID int)" & vbLf & "GO" & vbLf)))
        ' gbCheckDBExists shows that the creation script with two GO batches really produced the
        ' database.
        Assert.True(ToolFunctions.gbCheckDBExists(oAdmin, "wfAdminTest"))
        Assert.True(ToolFunctions.gbExecuteDBScript(oAdmin, "wfAdminTest", mfsScript("INSERT INTO tdNotes (NoteID, NoteText) VALUES (1, 'eins')" & vbLf & "GO" & vbLf & "INSERT INTO tdNotes (NoteID, NoteText) VALUES (2, 'zwei')" & vbLf & "GO" & vbLf)))
        ' The checks look for the DELETE statement and for the second row's value, 'zwei'. That
        ' value exists only if both batches of the data script ran.
        Dim sInsert As String = ToolFunctions.gsGetInsertFromTable(oAdmin, "wfAdminTest", "tdNotes", False, False, True)
        Assert.Contains("DELETE tdNotes", sInsert)
        Assert.Contains("'zwei'", sInsert)
        ' backup, drop, restore
        Assert.True(ToolFunctions.gbBackupDatabase(oAdmin, "wfAdminTest", sBackup))
        ' A non-empty logical name read back from the file shows that the backup can be read
        ' before the original is dropped.
        Assert.NotEqual("", ToolFunctions.gsGetLogicalDBName(oAdmin, sBackup, "D"))
        Assert.True(ToolFunctions.gbDropDatabase(oAdmin, "wfAdminTest"))
        Assert.False(ToolFunctions.gbCheckDBExists(oAdmin, "wfAdminTest"))
        ' Dropping a database that is already gone returns False rather than throwing. This is why
        ' the cleanup drops at the start of each test can ignore the result.
        Assert.False(ToolFunctions.gbDropDatabase(oAdmin, "wfAdminTest"))
        Assert.True(ToolFunctions.gbRestoreDatabase(oAdmin, "wfAdminTest", sBackup))
        Assert.True(ToolFunctions.gbCheckDBExists(oAdmin, "wfAdminTest"))
        ' The row 'eins' written before the backup shows that the data came back with the restore.
        Assert.Contains("'eins'", ToolFunctions.gsGetInsertFromTable(oAdmin, "wfAdminTest", "tdNotes", False, False))
        ToolFunctions.gbDropDatabase(oAdmin, "wfAdminTest")
        File.Delete(sBackup)
    End Sub

    <Fact>
    Public Sub RegisterAndDeregisterDatabaseAndUser()
        Dim oAdmin As AdminInfo = moAdmin()
        Dim oInstance As AppInstance = moInstance(oAdmin)
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Registers wfUser_Demo for user RG001 on the instance's system database.
        Assert.True(ToolFunctions.gbRegDatabase(oInstance, "wfUser_Demo", "Demo", "RG001", 10, 1, 0, 0, 0, 1))
        ' The registration is read back through the fixture's client from the system data source:
        ' first the edition string, then the user link.
        Assert.Equal("CRM503,BAS511", CStr(DataParams.gvntGetParamValue(oCI, "SELECT Edition FROM tsDatabases WHERE DatabaseName='wfUser_Demo'", PublicEnums.glDataSourceSystem, "")))
        Assert.Equal(1, CInt(DataParams.gvntGetParamValue(oCI, "SELECT COUNT(*) FROM tsUserDatabases WHERE UserID='RG001'", PublicEnums.glDataSourceSystem, 0)))
        Assert.True(ToolFunctions.gbDeRegDatabaseUser(oInstance, "wfUser_Demo", "RG001"))
        ' Deregistering removes the user link, so the count goes from 1 to 0.
        Assert.Equal(0, CInt(DataParams.gvntGetParamValue(oCI, "SELECT COUNT(*) FROM tsUserDatabases WHERE UserID='RG001'", PublicEnums.glDataSourceSystem, 0)))
        ' Registering a user to a database that was never registered fails and returns False.
        Assert.False(ToolFunctions.gbRegDatabaseUser(oInstance, "wfGibtEsNicht", "RG001"))
        ' the registered user databases of the instance
        Assert.NotNull(oInstance.oUserDBs("wfUser_Demo"))
    End Sub

    <Fact>
    Public Sub SettingsFileKeepsInstancesTemplatesAndAddIns()
        Dim oAdmin As AdminInfo = moAdmin()
        moInstance(oAdmin)
        ' Template and add-in module are written under the msApp instance that moInstance created.
        oAdmin.oSettings.CreateTemplate(msApp, "Leer")
        oAdmin.oSettings.SetTemplateSetting(msApp, "Leer", "DBName", "wfTemplate")
        oAdmin.oSettings.CreateAddInModule(msApp, "AB_Inv")
        oAdmin.oSettings.SetAddInModuleSetting(msApp, "AB_Inv", "PartnerID", "AB")
        ' a new AdminInfo reads the file again
        Dim oAdmin2 As AdminInfo = moAdmin()
        ' oAdmin2 is built by a second moAdmin call, so these values come from the settings file
        ' on disk, not from oAdmin's memory.
        Dim oInstance As AppInstance = oAdmin2.oAppInstances(msApp)
        Assert.Equal("wfSystem", oInstance.oGlobalDB.sDBName)
        Assert.Equal("wfTemplate", oInstance.oTemplateDBs("Leer").sDBName)
        Assert.Equal("AB", oInstance.oAddInModules("AB_Inv").sPartnerID)
        ' The instance description is the instance name followed by " (2.x)".
        Assert.Equal(msApp & " (2.x)", oInstance.sDesc)
        oAdmin2.oSettings.DeleteInstance(msApp)
        ' Once the instance is deleted, reading any of its settings gives an empty string rather
        ' than an error.
        Assert.Equal("", oAdmin2.oSettings.sGetInstanceSetting(msApp, "GlobalDBName"))
    End Sub

    <Fact>
    Public Sub NewCustomerDatabaseGetsPropertiesUpdatesAndCopy()
        Dim oAdmin As AdminInfo = moAdmin()
        Dim oInstance As AppInstance = moInstance(oAdmin)
        ' Drops leftovers from earlier runs of both the source and the copy database.
        ToolFunctions.gbDropDatabase(oAdmin, "wfAdminProps")
        ToolFunctions.gbDropDatabase(oAdmin, "wfAdminCopy")
        ' a user database from the system's NewDBScript
        Assert.True(ToolFunctions.gbCreateDatabase(oInstance, "wfAdminProps", "Props", Nothing, Nothing, wfEnumAdminDatabaseTypes.wfDatabaseTypeUser))
        ' gbSetProperties writes these values into the new user database.
        Dim oUser As New DatabaseUser
        oUser.sCompany = "Neu AG"
        oUser.sCity = "Bonn"
        oUser.lPackageID = 2
        oUser.sUserInitials = "NA001"
        Assert.True(ToolFunctions.gbSetProperties(oInstance, "wfAdminProps", oUser))
        ' Opens the new database directly on the same server to read the properties back.
        Dim oDatabase As New Database(oInstance, wfEnumAdminDatabaseTypes.wfDatabaseTypeUser, "wfAdminProps", ToolFunctions.sServer)
        Assert.True(oDatabase.bConnect())
        ' The company name is stored as DatabaseDesc in tdGeneralProperties, and the initials as
        ' AdminUser in tsSecBaseData.
        Assert.Equal("Neu AG", oDatabase.rsOpenRecordset("SELECT PropertyValue FROM tdGeneralProperties WHERE PropertyName='DatabaseDesc'").Item(0).sValue)
        Assert.Equal("NA001", oDatabase.rsOpenRecordset("SELECT PropertyValue FROM tsSecBaseData WHERE PropertyName='AdminUser'").Item(0).sValue)
        ' a released update of the system database runs in it
        DataParams.glParamExecute(moCore.oClientInfo, "INSERT INTO tsDBversions (VersionIndex, VersionID, VersionDesc, UpDateCommand, DataSource) VALUES (1, 'V-P006', 'Notizen', @p0, 2)", PublicEnums.glDataSourceSystem, "CREATE TABLE tdUpdateNotes (ID int)" & vbCrLf & "GO" & vbCrLf)
        ' Only the update row with VersionID 'V-P006' was just inserted into tsDBversions. Running
        ' it executes its UpDateCommand in wfAdminProps.
        Assert.True(ToolFunctions.gbExecuteUpdates(oDatabase, False, "V-P006"))
        Assert.True(oDatabase.bConnect())
        ' COUNT(*) returns 0 only if tdUpdateNotes exists. If the update had not run, the query
        ' would fail instead.
        Assert.Equal(0, oDatabase.rsOpenRecordset("SELECT COUNT(*) FROM tdUpdateNotes").Item(0).lValue)
        oDatabase.bCloseConnection()
        ' a template copied into a new database
        Assert.True(ToolFunctions.gbApplyTemplate(oInstance, "wfAdminCopy", "wfAdminProps"))
        Assert.True(ToolFunctions.gbCheckDBExists(oAdmin, "wfAdminCopy"))
        ToolFunctions.gbDropDatabase(oAdmin, "wfAdminCopy")
        ToolFunctions.gbDropDatabase(oAdmin, "wfAdminProps")
    End Sub

    <Fact>
    Public Sub DictionaryFileAndRegisteredModulesBesideAdminProgram()
        Dim oAdmin As AdminInfo = moAdmin()
        moInstance(oAdmin)
        ' A unique temp folder stands in as the admin program's folder, keeping the dictionary and
        ' module files away from any real install.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "p006_admin_" & Guid.NewGuid().ToString("N"))
        ' Modules are looked up under Install\Modules\<folder> beside the admin program. The
        ' folder name AB_Inv is also the key used at the end of this test.
        Directory.CreateDirectory(Path.Combine(sDir, "Install", "Modules", "AB_Inv"))
        ' Each dictionary line is a quoted pair: the term first, then its translation.
        File.WriteAllText(Path.Combine(sDir, "wfAdminDict_E.txt"), """Sichern"",""Save""" & vbCrLf)
        File.WriteAllText(Path.Combine(sDir, "Install", "Modules", "AB_Inv", "dorrador.xml"), "<Module><PartnerID>AB</PartnerID><ModuleID>Inv</ModuleID><Version>1.2</Version></Module>")
        ' the administrator names the admin program in the settings file
        Dim oXml As New Xml.XmlDocument
        ' The file exists at this point because moInstance has just written it.
        oXml.Load(msSettingsFile)
        Dim oNode As Xml.XmlNode = oXml.DocumentElement.SelectSingleNode("AdminExecutablePath")
        ' Adds the element when the settings file does not have one yet.
        If oNode Is Nothing Then oNode = oXml.DocumentElement.AppendChild(oXml.CreateElement("AdminExecutablePath"))
        ' Only the folder is prepared; no wfAdmin.exe is created there.
        oNode.InnerText = Path.Combine(sDir, "wfAdmin.exe")
        oXml.Save(msSettingsFile)
        ' A fresh AdminInfo picks up the new admin program path from the file.
        Dim oAdmin2 As AdminInfo = moAdmin()
        ' Language "E" selects wfAdminDict_E.txt.
        oAdmin2.sLanguage = "E"
        Assert.Equal("Save", oAdmin2.sGetTerm("Sichern"))
        ' A term missing from the dictionary comes back unchanged. It is also appended to the file
        ' as "Neu","", with an empty translation, as the next check shows.
        Assert.Equal("Neu", oAdmin2.sGetTerm("Neu"))
        Assert.Contains("""Neu"",""""", File.ReadAllText(Path.Combine(sDir, "wfAdminDict_E.txt")))
        Assert.True(oAdmin2.oRegisteredModules.bRefresh())
        ' The module's version comes from the Version element of its XML file.
        Assert.Equal("1.2", oAdmin2.oRegisteredModules("AB_Inv").sVersion)
    End Sub

End Class
