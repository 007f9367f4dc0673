' Models an admin tool's configuration in memory, with AdminInfo as the root. AdminInfo builds
' AppInstances from Settings on first use. Each AppInstance in turn builds its system, global,
' template and user databases, its add-in modules and its version from dorrador.xml when they are
' first read. RegisterCommand collects commands on AdminInfo, and each node's oCommands getter
' copies the ones matching its command type and database subtype on first read, so commands must
' be registered before that read. AdminInfo also holds decrypted database credentials, adds its
' user to log entries, and keeps a per-language dictionary file to which it appends unknown terms.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Xml
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.Communication


''' <summary>
''' One add-in entry of an application instance. Its public fields are filled by
''' AddInModules.Refresh from the instance's add-in settings, and the object itself only keeps a
''' reference to the owning AppInstance.
''' </summary>
Public Class AddInModule
    Implements ICommandInterface

    Public sPartnerID As String
    Public sModuleID As String
    Public sVersion As String
    Public sDesc As String
    Public sMinDBVersion As String
    Private moAppInstance As AppInstance
    Private moCommands As Commands

    Public ReadOnly Property sName() As String
        Get
            ' Joins the two IDs with an underscore, so PartnerID "P1" and ModuleID "M2" give
            ' "P1_M2"; two empty IDs give just "_".
            sName = sPartnerID & "_" & sModuleID
        End Get
    End Property

    ''' <summary>
    ''' Built on first read and then cached, so commands registered on AdminInfo afterwards, or a
    ''' later ClearCommands, do not change this list.
    ''' </summary>
    Public ReadOnly Property oCommands() As Commands Implements ICommandInterface.oCommands
        Get
            If moCommands Is Nothing Then
                moCommands = _
                    New Commands(moAppInstance.oAdminInfo, wfEnumAdminCommandTypes.wfCommandTypeAppAddIn, wfEnumAdminDatabaseTypes.wfDatabaseTypeNone)
            End If
            oCommands = moCommands
        End Get
    End Property

    Public ReadOnly Property oAppInstance() As AppInstance
        Get
            oAppInstance = moAppInstance
        End Get
    End Property

    Public Sub New(ByVal oAppInstance As AppInstance)
        moAppInstance = oAppInstance
    End Sub
End Class

''' <summary>
''' Keyed list of the add-in modules of one AppInstance, filled from settings as soon as it is
''' constructed.
''' </summary>
Public Class AddInModules
    Implements System.Collections.IEnumerable
    Implements ICommandInterface

    Private moAppInstance As AppInstance
    Private moCommands As Commands
    Private mcolAddIns As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As AddInModule
        Get
            ' A bad index leaves the assignment undone, so the getter returns Nothing instead of
            ' raising; Collection indexes start at 1.
            On Error Resume Next
            oItem = mcolAddIns.Item(lIndex)
        End Get
    End Property

    Default Public ReadOnly Property oItem(ByVal sIndex As String) As AddInModule
        Get
            ' Same as the integer indexer: an unknown key returns Nothing. Collection keys are
            ' compared without regard to case.
            On Error Resume Next
            oItem = mcolAddIns.Item(sIndex)
        End Get
    End Property

    Function lCount() As Integer
        ' Guards a list that was never built; the constructor calls Refresh, so in normal use the
        ' count comes from the collection.
        If mcolAddIns Is Nothing Then
            lCount = 0
        Else
            lCount = mcolAddIns.Count()
        End If
    End Function

    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Creating an empty collection here lets For Each over a never-filled list run zero times
        ' instead of failing.
        If mcolAddIns Is Nothing Then mcolAddIns = New Collection
        GetEnumerator = mcolAddIns.GetEnumerator()
    End Function

    Public ReadOnly Property oCommands() As Commands Implements ICommandInterface.oCommands
        Get
            If moCommands Is Nothing Then
                moCommands = _
                    New Commands(moAppInstance.oAdminInfo, wfEnumAdminCommandTypes.wfCommandTypeAppAddIns, wfEnumAdminDatabaseTypes.wfDatabaseTypeNone)
            End If
            oCommands = moCommands
        End Get
    End Property

    Public ReadOnly Property oAppInstance() As AppInstance
        Get
            oAppInstance = moAppInstance
        End Get
    End Property

    ''' <summary>
    ''' Replaces the whole list, so entries added earlier are dropped. For each key that Settings
    ''' lists for this instance, it reads five settings and adds the module under that key.
    ''' </summary>
    Public Sub Refresh()
        Dim oAddIn As AddInModule
        Dim sKey As String
        Dim oSettings As Settings

        ' The new collection is assigned before any settings are read, so a failure part way
        ' leaves a partly filled list rather than the old one.
        mcolAddIns = New Collection

        oSettings = Me.oAppInstance.oAdminInfo.oSettings

        For Each sKey In oSettings.colAddInModules(Me.oAppInstance.sName)
            oAddIn = New AddInModule(Me.oAppInstance)
            oAddIn.sPartnerID = oSettings.sGetAddInModuleSetting(Me.oAppInstance.sName, sKey, "PartnerID")
            oAddIn.sModuleID = oSettings.sGetAddInModuleSetting(Me.oAppInstance.sName, sKey, "ModuleID")
            oAddIn.sDesc = oSettings.sGetAddInModuleSetting(Me.oAppInstance.sName, sKey, "Desc")
            oAddIn.sVersion = oSettings.sGetAddInModuleSetting(Me.oAppInstance.sName, sKey, "Version")
            oAddIn.sMinDBVersion = oSettings.sGetAddInModuleSetting(Me.oAppInstance.sName, sKey, "MinDBVersion")
            mcolAddIns.Add(oAddIn, sKey, -1, -1)
        Next
    End Sub

    ''' <summary>
    ''' Refresh runs at once, so the AppInstance passed in must already have its AdminInfo and name
    ''' set.
    ''' </summary>
    Public Sub New(ByVal oAppInstance As AppInstance)
        moAppInstance = oAppInstance
        Refresh()
    End Sub
End Class

''' <summary>
''' One term/translation pair read from the dictionary file by AdminInfo.sLanguage.
''' </summary>
Public Class DictionaryEntry
    Public sTerm As String
    Public sTrans As String
End Class

''' <summary>
''' Root object: owns the settings, the app instances, the cached master databases per server, the
''' registered commands and the language dictionary.
''' </summary>
Public Class AdminInfo
    Private msAdminExecutablePath As String
    Private moAppInstances As AppInstances
    Private msDBUser As String
    Private msDBPwd As String
    Private msLanguage As String
    Private mcolCommands As Collection
    Private moSettings As Settings
    Private mcolMasterDBs As Collection
    Private moRegisteredModules As RegisteredModules
    Private mcolDictionary As Collection
    Private msDictionaryPath As String

    Public ReadOnly Property oAppInstances() As AppInstances
        Get
            ' Created lazily on first read; Refresh sets the field to Nothing so the next read
            ' rebuilds it.
            If moAppInstances Is Nothing Then moAppInstances = New AppInstances(Me)
            oAppInstances = moAppInstances
        End Get
    End Property

    ''' <summary>
    ''' Returns one "master" Database per server name and caches it under that name. Reading "SRV1"
    ''' twice yields the same object, while "SRV2" creates and stores a second one.
    ''' </summary>
    Default Public ReadOnly Property oMasterDB(ByVal sServer As String) As Database
        Get
            Dim oDatabase As Database = Nothing

            If mcolMasterDBs Is Nothing Then mcolMasterDBs = New Collection
            ' A missing key raises inside the Collection; the empty Catch turns that into "not
            ' cached yet", so the new-database branch below runs.
            Try
                oDatabase = mcolMasterDBs.Item(sServer)
            Catch
            End Try

            If oDatabase Is Nothing Then
                oDatabase = New Database(Me, wfEnumAdminDatabaseTypes.wfDatabaseTypeMaster, "master", sServer)
                mcolMasterDBs.Add(oDatabase, sServer, -1, -1)
            End If

            oMasterDB = oDatabase
        End Get
    End Property

    Public ReadOnly Property oSettings() As Settings
        Get
            If moSettings Is Nothing Then moSettings = New Settings(Me)
            oSettings = moSettings
        End Get
    End Property

    Public ReadOnly Property oRegisteredModules() As RegisteredModules
        Get
            If moRegisteredModules Is Nothing Then moRegisteredModules = New RegisteredModules(Me)
            oRegisteredModules = moRegisteredModules
        End Get
    End Property

    Public Property sDBUser() As String
        Get
            sDBUser = msDBUser
        End Get
        Set(ByVal sNewValue As String)
            msDBUser = sNewValue
        End Set
    End Property

    Public Property sDBPwd() As String
        Get
            sDBPwd = msDBPwd
        End Get
        Set(ByVal sNewValue As String)
            msDBPwd = sNewValue
        End Set
    End Property

    ''' <summary>
    ''' Reads the SysUser and SysPWD options for the named instance and decrypts both into the
    ''' credential properties. It returns True whenever it returns, so the result says nothing about
    ''' whether the options existed.
    ''' </summary>
    Public Function InitFromRegistry(ByVal sAppInstance As String) As Boolean
        sDBUser = gsDecryptString(SysOptions.sOption("SysUser", sAppInstance))
        sDBPwd = gsDecryptString(SysOptions.sOption("SysPWD", sAppInstance))
        InitFromRegistry = True
    End Function

    ''' <summary>
    ''' Shorthand overload that logs as an error in the AdminInfo category.
    ''' </summary>
    Public Sub LogSysEvent(ByVal sMessage As String)
        LogSysEvent(sMessage, wfEnumEventLogEntryTypes.wfEventLogEntryTypeError, wfEnumLogEventCategories.wfLogEventCatAdminInfo)
    End Sub

    Public Sub LogSysEvent(ByVal sMessage As String, ByVal lEventType As wfEnumEventLogEntryTypes)
        LogSysEvent(sMessage, lEventType, wfEnumLogEventCategories.wfLogEventCatAdminInfo)
    End Sub

    ''' <summary>
    ''' Converts the category enum to its integer value so the next overload can pass it on as the
    ''' event ID.
    ''' </summary>
    Public Sub LogSysEvent(ByVal sMessage As String, ByVal lEventType As wfEnumEventLogEntryTypes, ByVal lEventID As wfEnumLogEventCategories)
        LogSysEvent(sMessage, lEventType, CInt(lEventID))
    End Sub

    Public Sub LogSysEvent(ByVal sMessage As String, ByVal lEventType As wfEnumEventLogEntryTypes, ByVal lEventID As Integer)
        Dim sSource As String

        sSource = "dorrador"
        ' With user U and message "X", the logged text becomes "AdminInfo,U", a line break, then
        ' "X".
        sMessage = "AdminInfo," & Me.sDBUser & vbCrLf() & sMessage
        BasicFunctions.LogSysEvent(sMessage, sSource, lEventType, lEventID)
    End Sub

    Public Sub LogSysEvent(ByVal oException As Exception, ByVal sProlog As String)
        Me.LogSysEvent(oException, sProlog, wfEnumEventLogEntryTypes.wfEventLogEntryTypeError, wfEnumLogEventCategories.wfLogEventCatAdminInfo)
    End Sub

    ''' <summary>
    ''' Builds the text as "AdminInfo", then "User: U", then the prolog followed by " :" and the
    ''' exception text on its own line. An empty prolog drops the " :" line, and a Nothing exception
    ''' adds no text.
    ''' </summary>
    Public Sub LogSysEvent(ByVal oException As Exception, ByVal sProlog As String, ByVal lEventType As wfEnumEventLogEntryTypes, ByVal lEventID As wfEnumLogEventCategories)
        Dim sSource As String

        sSource = "dorrador"
        If sProlog <> "" Then sProlog = sProlog & " :" & vbCrLf()
        If Not (oException Is Nothing) Then
            sProlog = sProlog & oException.ToString
        End If
        sProlog = "User: " & sDBUser & vbCrLf() & sProlog
        sProlog = "AdminInfo" & vbCrLf() & sProlog
        BasicFunctions.LogSysEvent(sProlog, sSource, lEventType, CInt(lEventID))
    End Sub

    ''' <summary>
    ''' Setting the language reloads the dictionary from the file for that language and remembers
    ''' the file path for sGetTerm, so it must be set before any term is looked up.
    ''' </summary>
    Public Property sLanguage() As String
        Get
            sLanguage = msLanguage
        End Get
        Set(ByVal sNewValue As String)
            Dim oEntry As DictionaryEntry
            Dim oFileWriter As FileReader = Nothing
            Dim sData As String

            msLanguage = sNewValue

            ' The dictionary is reset before the file is touched, so a missing or broken file
            ' leaves an empty dictionary and every lookup falls back to the untranslated term.
            mcolDictionary = New Collection

            Try
                msAdminExecutablePath = oSettings("AdminExecutablePath")
                ' A missing setting is only logged; loading still goes on with a path built from
                ' an empty directory.
                If msAdminExecutablePath = "" Then
                    LogSysEvent("There is no AdminExecutablePath-entry in tsSettings!")
                End If
                ' With AdminExecutablePath "D:\Adm\a.exe" and language "EN" the file is
                ' "D:\Adm\wfAdminDict_EN.txt".
                msDictionaryPath = FileSystem.GetDirectoryName(msAdminExecutablePath) & "\" & "wfAdminDict_" & sLanguage & ".txt"

                oFileWriter = FileSystem.OpenTextFile(msDictionaryPath)

                Do
                    sData = oFileWriter.ReadLine()

                    ' Reading stops at the first empty line, so any entries after a blank line are
                    ' never loaded.
                    If sData = "" Then Exit Do

                    oEntry = New DictionaryEntry
                    ' Each line has the form "term","translation". For "Save","Speichern",
                    ' splitting on the quote-comma-quote separator gives "Save and Speichern", and
                    ' Mid from position 2 drops the leading quote. A line without the separator
                    ' makes index 1 fail, which ends the load through the outer Catch and keeps
                    ' the entries read so far.
                    oEntry.sTerm = Mid$(Split(sData, """,""")(0), 2)
                    oEntry.sTrans = Split(sData, """,""")(1)
                    ' The closing quote is cut only if present. A line written by sGetTerm, such
                    ' as "Delete","", splits into "Delete and a lone quote, so the translation
                    ' ends up empty.
                    If Right$(oEntry.sTrans, 1) = """" Then oEntry.sTrans = Left$(oEntry.sTrans, Len(oEntry.sTrans) - 1)
                    If oEntry.sTerm <> "" Then
                        Try
                            ' A failed Add, for example a repeated term, is ignored, so the first
                            ' occurrence in the file wins.
                            mcolDictionary.Add(oEntry, oEntry.sTerm, -1, -1)
                        Catch
                        End Try
                    End If
                Loop
            Catch
            End Try
            ' Closes the reader whether the loop ended normally or through the outer Catch.
            If Not (oFileWriter Is Nothing) Then oFileWriter.Close()
        End Set
    End Property


    ''' <summary>
    ''' Looks a term up in the dictionary loaded by the sLanguage setter. It returns the
    ''' translation, or the term itself when the translation is empty or unknown. Unknown terms are
    ''' also recorded, both in memory and in the file, with an empty translation.
    ''' </summary>
    Public Function sGetTerm(ByVal sTerm As String) As String
        Dim oEntry As DictionaryEntry
        Dim oFileWriter As FileWriter

        If sTerm = "" Then
            sGetTerm = ""
        Else
            ' Line breaks are replaced by <BR> because the dictionary file keeps one entry per
            ' line. Stored translations use <BR> in the same way and are turned back into line
            ' breaks on return.
            sTerm = Replace(sTerm, vbCrLf(), "<BR>", True)

            Try
                oEntry = mcolDictionary.Item(sTerm)
                If oEntry.sTrans = "" Then
                    sGetTerm = Replace(sTerm, "<BR>", vbCrLf(), True)
                Else
                    sGetTerm = Replace(oEntry.sTrans, "<BR>", vbCrLf(), True)
                End If
            Catch
                ' The term is cached with an empty translation, so the next lookup hits the entry
                ' and returns the term without writing to the file again.
                oEntry = New DictionaryEntry
                oEntry.sTerm = sTerm
                oEntry.sTrans = ""
                mcolDictionary.Add(oEntry, oEntry.sTerm, -1, -1)

                ' Appends to the dictionary file, or creates it if it is missing, so translators
                ' find every untranslated term the program has asked for.
                If FileSystem.FileExists(msDictionaryPath) Then
                    oFileWriter = FileSystem.AppendTextFile(msDictionaryPath)
                Else
                    oFileWriter = FileSystem.CreateTextFile(msDictionaryPath, True)
                End If

                ' Writes "term","" in the same format the loader parses, so after a reload the
                ' entry again has an empty translation.
                oFileWriter.WriteLine("""" & oEntry.sTerm & """,""""")

                oFileWriter.Close()

                sGetTerm = Replace(sTerm, "<BR>", vbCrLf(), True)
            End Try
        End If
    End Function


    ''' <summary>
    ''' Drops the cached instances and reads the property at once to rebuild them from the current
    ''' settings; AppInstance objects still held by callers keep their old state.
    ''' </summary>
    Public Sub Refresh()
        moAppInstances = Nothing
        Dim oAppInstances As AppInstances = Me.oAppInstances
    End Sub

    ''' <summary>
    ''' Only Commands lists built after this call can contain the command, because each list copies
    ''' the registered commands when it is created.
    ''' </summary>
    Public Sub RegisterCommand(ByVal oCmd As Command)
        Me.colCommands.Add(oCmd, "", -1, -1)
    End Sub

    ''' <summary>
    ''' Starts a new empty list; Commands objects that were already built keep the commands they
    ''' copied.
    ''' </summary>
    Public Sub ClearCommands()
        mcolCommands = New Collection
    End Sub

    ''' <summary>
    ''' Created on first use; the Commands constructor reads it to pick out the commands for each
    ''' node.
    ''' </summary>
    Friend ReadOnly Property colCommands() As Collection
        Get
            If mcolCommands Is Nothing Then mcolCommands = New Collection
            colCommands = mcolCommands
        End Get
    End Property
End Class

''' <summary>
''' One configured application instance. Its database connection details are copied from settings
''' when it is constructed, and its databases, add-ins and command lists are built lazily on first
''' read.
''' </summary>
Public Class AppInstance
    Implements ICommandInterface

    Private moSystemDB As Database
    Private moGlobalDB As Database
    Private moTemplateDBs As Databases
    Private moUserDBs As Databases
    Private moAddInModules As AddInModules
    Private msName As String
    Private moProperties As DynamicObject
    Private moAdminInfo As AdminInfo
    Private moCommands As Commands
    Private moVersion As AppInstanceVersion

    Public ReadOnly Property oAdminInfo() As AdminInfo
        Get
            oAdminInfo = moAdminInfo
        End Get
    End Property

    Public ReadOnly Property oSystemDB() As Database
        Get
            If moSystemDB Is Nothing Then
                ' If either the name or the server is empty, it returns Nothing without caching,
                ' so a later read can still create the database once both values are set.
                If Me.oProperties.sProp("SysDBName", "") = "" Or _
                    Me.oProperties.sProp("SysDBServer", "") = "" Then
                    oSystemDB = Nothing
                    Exit Property
                End If
                moSystemDB = New Database(Me, wfEnumAdminDatabaseTypes.wfDatabaseTypeSystem, Me.oProperties.sProp("SysDBName", ""), Me.oProperties.sProp("SysDBServer", ""))
            End If
            oSystemDB = moSystemDB
        End Get
    End Property

    Public ReadOnly Property oGlobalDB() As Database
        Get
            ' Same rule as oSystemDB: an empty name or server gives Nothing and nothing is cached.
            If moGlobalDB Is Nothing Then
                If Me.oProperties.sProp("GlobalDBName", "") = "" Or _
                    Me.oProperties.sProp("GlobalDBServer", "") = "" Then
                    oGlobalDB = Nothing
                    Exit Property
                End If
                moGlobalDB = New Database(Me, wfEnumAdminDatabaseTypes.wfDatabaseTypeGlobal, Me.oProperties.sProp("GlobalDBName", ""), Me.oProperties.sProp("GlobalDBServer", ""))
            End If
            oGlobalDB = moGlobalDB
        End Get
    End Property

    Public ReadOnly Property oTemplateDBs() As Databases
        Get
            Dim oDatabase As Database
            Dim sKey As String

            ' Built once from the template keys in settings. Each template gets its database name,
            ' server and description from that key's settings.
            If moTemplateDBs Is Nothing Then
                moTemplateDBs = New Databases(Me, wfEnumAdminDatabaseTypes.wfDatabaseTypeTemplate)
                For Each sKey In moAdminInfo.oSettings.colTemplates(msName)
                    oDatabase = New Database(Me, wfEnumAdminDatabaseTypes.wfDatabaseTypeTemplate, moAdminInfo.oSettings.sGetTemplateSetting(msName, sKey, "DBName"), moAdminInfo.oSettings.sGetTemplateSetting(msName, sKey, "ServerName"))
                    ' The key name is set before Add because Add takes its key from sKeyName.
                    oDatabase.msKeyName = sKey
                    oDatabase.msDesc = moAdminInfo.oSettings.sGetTemplateSetting(msName, sKey, "Desc")
                    moTemplateDBs.Add(oDatabase, oDatabase.sKeyName)
                Next
            End If
            oTemplateDBs = moTemplateDBs
        End Get
    End Property


    Public ReadOnly Property oUserDBs() As Databases
        Get
            Dim oDatabase As Database
            Dim oRs As Recordset

            ' The empty list is cached before the global database is checked. If there is no
            ' global database or connecting fails, this empty list is kept and reused until Clear.
            If moUserDBs Is Nothing Then
                moUserDBs = New Databases(Me, wfEnumAdminDatabaseTypes.wfDatabaseTypeUser)
                If Me.oGlobalDB Is Nothing OrElse Not Me.oGlobalDB.bConnect() Then
                    oUserDBs = moUserDBs
                    Exit Property
                End If
                ' Each row of tsDatabases becomes one user database keyed by its DatabaseName.
                ' Rows are read in DatabaseDesc order, which sets the order of the list.
                oRs = Me.oGlobalDB.rsOpenRecordset("SELECT * FROM tsDatabases ORDER BY DatabaseDesc")
                Do While Not oRs.EOF
                    oDatabase = New Database(Me, wfEnumAdminDatabaseTypes.wfDatabaseTypeUser, oRs.Item("DBName").sValue, oRs.Item("ServerName").sValue)
                    oDatabase.msKeyName = oRs.Item("DatabaseName").sValue
                    oDatabase.msDesc = oRs.Item("DatabaseDesc").sValue
                    moUserDBs.Add(oDatabase, oDatabase.sKeyName)
                    oRs.MoveNext()
                Loop

                ' The recordset is closed only after the loop has read all rows.
                oRs.Close()
            End If
            oUserDBs = moUserDBs
        End Get
    End Property

    Public ReadOnly Property oAddInModules() As AddInModules
        Get
            ' Created on first read; the AddInModules constructor loads the add-in settings
            ' straight away.
            If moAddInModules Is Nothing Then moAddInModules = New AddInModules(Me)
            oAddInModules = moAddInModules
        End Get
    End Property

    Public ReadOnly Property oProperties() As DynamicObject
        Get
            If moProperties Is Nothing Then moProperties = New DynamicObject
            oProperties = moProperties
        End Get
    End Property

    Public ReadOnly Property oCommands() As Commands Implements ICommandInterface.oCommands
        Get
            If moCommands Is Nothing Then
                moCommands = _
                    New Commands(moAdminInfo, wfEnumAdminCommandTypes.wfCommandTypeAppInstance, wfEnumAdminDatabaseTypes.wfDatabaseTypeNone)
            End If
            oCommands = moCommands
        End Get
    End Property

    Public ReadOnly Property sName() As String
        Get
            sName = msName
        End Get
    End Property

    Public ReadOnly Property sDesc() As String
        Get
            Dim sVersion As String

            ' bInit resets lMain to 0 and leaves it there when AppPath is empty, dorrador.xml is
            ' missing or fails to load. Such instances are shown as "2.x" instead of desc and
            ' build.
            If moVersion.lMain = 0 Then
                sVersion = "2.x"
            Else
                sVersion = moVersion.sDesc & " - " & moVersion.sBuild
            End If
            ' Name "Prod" with Desc "3.0" and Build "120" gives "Prod (3.0 - 120)", and with lMain
            ' 0 gives "Prod (2.x)".
            sDesc = msName & " (" & sVersion & ")"
        End Get
    End Property

    ''' <summary>
    ''' Releases the cached databases, add-ins, properties, name and AdminInfo; the cached command
    ''' list and the version object are kept.
    ''' </summary>
    Public Sub Clear()
        moSystemDB = Nothing
        moGlobalDB = Nothing
        moTemplateDBs = Nothing
        moUserDBs = Nothing
        moAddInModules = Nothing
        msName = ""
        moProperties = Nothing
        moAdminInfo = Nothing
    End Sub

    ''' <summary>
    ''' The four connection settings are copied into oProperties once, so later changes in Settings
    ''' are not seen by this object. The version file is also read once, here.
    ''' </summary>
    Public Sub New(ByVal oAdminInfo As AdminInfo, ByVal sName As String)
        msName = sName
        moAdminInfo = oAdminInfo
        moProperties = New DynamicObject
        moProperties.Prop("SysDBName") = oAdminInfo.oSettings.sGetInstanceSetting(sName, "SysDBName")
        moProperties.Prop("SysDBServer") = oAdminInfo.oSettings.sGetInstanceSetting(sName, "SysDBServer")
        moProperties.Prop("GlobalDBName") = oAdminInfo.oSettings.sGetInstanceSetting(sName, "GlobalDBName")
        moProperties.Prop("GlobalDBServer") = oAdminInfo.oSettings.sGetInstanceSetting(sName, "GlobalDBServer")
        moVersion = New AppInstanceVersion(oAdminInfo, sName)
    End Sub
End Class

''' <summary>
''' Keyed list of every application instance named in the settings, built in full by the
''' constructor.
''' </summary>
Public Class AppInstances
    Implements System.Collections.IEnumerable
    Implements ICommandInterface

    Private moAdminInfo As AdminInfo
    Private moCommands As Commands
    Private mcolAppInstances As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As AppInstance
        Get
            ' An unknown index returns Nothing instead of raising, as in AddInModules.
            On Error Resume Next
            oItem = mcolAppInstances.Item(lIndex)
        End Get
    End Property

    Default Public ReadOnly Property oItem(ByVal sIndex As String) As AppInstance
        Get
            ' An unknown name returns Nothing; keys are the instance names from settings and are
            ' compared without regard to case.
            On Error Resume Next
            oItem = mcolAppInstances.Item(sIndex)
        End Get
    End Property

    Function lCount() As Integer
        If mcolAppInstances Is Nothing Then
            lCount = 0
        Else
            lCount = mcolAppInstances.Count()
        End If
    End Function

    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolAppInstances Is Nothing Then mcolAppInstances = New Collection
        GetEnumerator = mcolAppInstances.GetEnumerator()
    End Function

    Public ReadOnly Property oCommands() As Commands Implements ICommandInterface.oCommands
        Get
            If moCommands Is Nothing Then
                ' Root-level commands: type wfCommandTypeRoot with no database subtype.
                moCommands = New Commands(moAdminInfo, wfEnumAdminCommandTypes.wfCommandTypeRoot, wfEnumAdminDatabaseTypes.wfDatabaseTypeNone)
            End If
            oCommands = moCommands
        End Get
    End Property

    Public Sub New(ByVal oAdminInfo As AdminInfo)
        Dim oAppInstance As AppInstance
        Dim sKey As String

        moAdminInfo = oAdminInfo

        mcolAppInstances = New Collection

        ' One AppInstance per key, and each constructor also reads that instance's version file,
        ' so building this list touches the disk once per instance.
        For Each sKey In oAdminInfo.oSettings.colAppInstances
            oAppInstance = New AppInstance(oAdminInfo, sKey)
            mcolAppInstances.Add(oAppInstance, sKey, -1, -1)
        Next
    End Sub
End Class

''' <summary>
''' Version numbers and labels of an instance, read from dorrador.xml in its AppPath.
''' </summary>
Public Class AppInstanceVersion
    Public lMain As Integer
    Public lSub As Integer
    Public sDesc As String
    Public sBuild As String

    Public Function bInit(ByVal oAdminInfo As AdminInfo, ByVal sInstance As String) As Boolean
        Dim oXmlDoc As New XmlDocument
        Dim sFile As String

        ' The fields are reset first, so any early return leaves lMain 0, the value
        ' AppInstance.sDesc treats as unknown.
        lMain = 0
        lSub = 0
        sDesc = ""
        sBuild = ""

        sFile = oAdminInfo.oSettings.sGetInstanceSetting(sInstance, "AppPath")

        If sFile = "" Then
            bInit = False
            Exit Function
        End If

        ' The version file is dorrador.xml in the instance's AppPath directory.
        sFile = sFile & "\dorrador.xml"

        If Not FileSystem.FileExists(sFile) Then
            bInit = False
            Exit Function
        End If

        ' A file that exists but cannot be parsed also returns False, with the fields still at
        ' their reset values.
        If Not oXmlDoc.load(sFile) Then
            bInit = False
            Exit Function
        End If

        ' A missing Version/Main node yields "", which is then converted to an integer.
        lMain = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oXmlDoc.documentElement, "Version/Main", ""))
        lSub = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oXmlDoc.documentElement, "Version/Sub", ""))
        sDesc = XmlFunctions.gsGetXMLSubNodeText(oXmlDoc.documentElement, "Version/Desc", "")
        sBuild = XmlFunctions.gsGetXMLSubNodeText(oXmlDoc.documentElement, "Version/Build", "")

        bInit = True
    End Function

    ''' <summary>
    ''' The Boolean result of bInit is dropped; callers learn of a failed read only through lMain
    ''' being 0.
    ''' </summary>
    Public Sub New(ByVal oAdminInfo As AdminInfo, ByVal sInstance As String)
        bInit(oAdminInfo, sInstance)
    End Sub
End Class

''' <summary>
''' A registered command; the Commands constructor matches it by lCommandType and lCommandSubType.
''' </summary>
Public Class Command
    Public lCommandType As wfEnumAdminCommandTypes
    Public lCommandSubType As wfEnumAdminDatabaseTypes
    Public sAssembly As String
    Public sCommandName As String
    Public sCommandDesc As String
End Class

''' <summary>
''' Snapshot of the registered commands that belong to one node type.
''' </summary>
Public Class Commands
    Implements System.Collections.IEnumerable

    Private mcolCommands As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As Command
        Get
            On Error Resume Next
            oItem = mcolCommands.Item(lIndex)
        End Get
    End Property

    Default Public ReadOnly Property oItem(ByVal sIndex As String) As Command
        Get
            On Error Resume Next
            oItem = mcolCommands.Item(sIndex)
        End Get
    End Property

    Function lCount() As Integer
        If mcolCommands Is Nothing Then
            lCount = 0
        Else
            lCount = mcolCommands.Count()
        End If
    End Function

    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        If mcolCommands Is Nothing Then mcolCommands = New Collection
        GetEnumerator = mcolCommands.GetEnumerator()
    End Function

    ''' <summary>
    ''' Copies each registered command whose type and subtype both match. AppInstance asks for
    ''' wfCommandTypeAppInstance with wfDatabaseTypeNone, so a command registered with that type but
    ''' a database subtype is left out.
    ''' </summary>
    Public Sub New(ByVal oAdminInfo As AdminInfo, ByVal lCommandType As wfEnumAdminCommandTypes, ByVal lCommandSubType As wfEnumAdminDatabaseTypes)
        Dim oCmd As Command

        mcolCommands = New Collection

        For Each oCmd In oAdminInfo.colCommands
            If oCmd.lCommandType = lCommandType And _
                    oCmd.lCommandSubType = lCommandSubType Then
                mcolCommands.Add(oCmd, "", -1, -1)
            End If
        Next
    End Sub
End Class
