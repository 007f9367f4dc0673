Imports dorrador.Sys.Tools

''' <summary>
''' Objects of the admin tree that offer a command menu (root, instance, databases, add-ins).
''' </summary>
Public Interface ICommandInterface
    ReadOnly Property oCommands() As Commands
End Interface

''' <summary>Kinds of databases an installation knows.</summary>
Public Enum wfEnumAdminDatabaseTypes
    wfDatabaseTypeNone = 0
    wfDatabaseTypeMaster = 1
    wfDatabaseTypeSystem = 2
    wfDatabaseTypeGlobal = 3
    wfDatabaseTypeTemplate = 4
    wfDatabaseTypeUser = 5
    wfDatabaseTypeDocuments = 6
End Enum

''' <summary>Level of the admin tree a command is registered for.</summary>
Public Enum wfEnumAdminCommandTypes
    wfCommandTypeRoot = 0
    wfCommandTypeAppInstance = 1
    wfCommandTypeAppDatabases = 2
    wfCommandTypeAppDatabase = 3
    wfCommandTypeAppAddIns = 4
    wfCommandTypeAppAddIn = 5
End Enum

''' <summary>Event log categories of the admin classes.</summary>
Public Enum wfEnumLogEventCategories
    wfLogEventCatAdminInfo = 1
End Enum

Public Module AdminTools

    ''' <summary>
    ''' Copies the template database sTemplateName of sTemplateServer into sDatabaseName on sServer
    ''' (backup of the template, restore under the new name), with the admin credentials of the
    ''' application instance.
    ''' </summary>
    Public Function gbCopyDatabase(ByVal sServer As String, ByVal sDatabaseName As String, ByVal sTemplateServer As String, ByVal sTemplateName As String, ByVal sAppInstance As String) As Boolean
        Dim oAdminInfo As New AdminInfo
        Dim oTemplateServer As Database
        Dim oServer As Database
        Dim sFile As String

        oAdminInfo.InitFromRegistry(sAppInstance)
        oTemplateServer = oAdminInfo.oMasterDB(sTemplateServer)
        oServer = oAdminInfo.oMasterDB(sServer)
        If Not oTemplateServer.bConnect() Or Not oServer.bConnect() Then Return False

        sFile = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "wfCopy_" & sTemplateName & "_" & Guid.NewGuid().ToString("N") & ".bak")
        Try
            oTemplateServer.lExecute("BACKUP DATABASE [" & Replace(sTemplateName, "]", "]]") & "] TO DISK='" & Replace(sFile, "'", "''") & "'")
            oServer.lExecute("RESTORE DATABASE [" & Replace(sDatabaseName, "]", "]]") & "] FROM DISK='" & Replace(sFile, "'", "''") & "' WITH REPLACE")
            Return True
        Catch ex As Exception
            oAdminInfo.LogSysEvent(ex, "gbCopyDatabase")
            Return False
        Finally
            If System.IO.File.Exists(sFile) Then System.IO.File.Delete(sFile)
            oTemplateServer.bCloseConnection()
            oServer.bCloseConnection()
        End Try
    End Function

End Module
