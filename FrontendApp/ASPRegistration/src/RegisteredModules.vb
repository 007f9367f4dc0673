' Builds the list of modules found on disk. Each subfolder of Install\Modules beside the
' executable named by the AdminExecutablePath setting is read through its dorrador.xml into a
' RegisteredModule. The constructor runs bRefresh at once, so the list is filled on creation and
' can be rebuilt later. Modules are keyed by name and can be reached by position, by key or with
' For Each.
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.Main
Imports dorrador.Sys


Public Class RegisteredModules
    Implements System.Collections.IEnumerable

    Private moAdminInfo As AdminInfo
    Private mcolModules As Collection

    Private msAdminExecutablePath As String

    Public Function lCount() As Integer
        If mcolModules Is Nothing Then Return 0
        Return mcolModules.Count()
    End Function

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As RegisteredModule
        Get
            ' Collection positions start at 1, and errors are ignored here, so an unknown position
            ' returns Nothing.
            On Error Resume Next
            oItem = mcolModules.Item(lIndex)
        End Get
    End Property
    Default Public ReadOnly Property oItem(ByVal sIndex As String) As RegisteredModule
        Get
            ' An unknown module name returns Nothing.
            On Error Resume Next
            oItem = mcolModules.Item(sIndex)
        End Get
    End Property

    ''' <summary>
    ''' Adds only modules whose file loaded, keyed by sName, and returns False otherwise. A
    ''' duplicate sName makes the Collection raise an error.
    ''' </summary>
    Public Function bAddModule(ByVal oModule As RegisteredModule) As Boolean

        If oModule.bValid = True Then
            mcolModules.Add(oModule, oModule.sName, -1, -1)
            Return True
        End If

    End Function

    Public Function bRefresh() As Boolean

        Dim oFolder As Folder = Nothing
        Dim oSubFolder As Folder
        Dim oModule As RegisteredModule
        Dim sModulePath As String

        ' The collection is replaced first, so a refresh that finds no folder leaves an empty
        ' list.
        mcolModules = New Collection()

        msAdminExecutablePath = moAdminInfo.oSettings("AdminExecutablePath")

        ' A missing setting is only logged; the path built from the empty value is still tried.
        If msAdminExecutablePath = "" Then
            moAdminInfo.LogSysEvent("There is no AdminExecutablePath-entry in tsSettings!")
        End If

        sModulePath = FileSystem.GetDirectoryName(msAdminExecutablePath)
        If Not StringFunctions.Right(sModulePath, 1) = "\" Then sModulePath = sModulePath & "\"

        sModulePath = sModulePath & "Install\Modules"

        ' If the folder cannot be opened, the method returns True with an empty list.
        Try
            oFolder = FileSystem.GetFolder(sModulePath)
        Catch
        End Try

        If oFolder Is Nothing Then Return True

        For Each oSubFolder In oFolder.SubFolders

            oModule = New RegisteredModule(sModulePath & "\" & oSubFolder.Name & "\dorrador.xml")
            If oModule.bValid Then
                ' The folder name replaces the PartnerID_ModuleID name, so keys match the folder
                ' names.
                oModule.sName = oSubFolder.Name
                mcolModules.Add(oModule, oModule.sName, -1, -1)
            End If
        Next
        bRefresh = True

    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        If mcolModules Is Nothing Then
            mcolModules = New Collection()
        End If
        Return mcolModules.GetEnumerator

    End Function

    Public Sub New(ByVal oAdminInfo As AdminInfo)
        moAdminInfo = oAdminInfo
        bRefresh()
    End Sub

End Class

Public Class RegisteredModule

    Private mbValid As Boolean
    Public sName As String
    Public sPartnerID As String
    Public sModuleID As String
    Public sVersion As String
    Public sDesc As String
    Public sMinDBVersion As String

    Public ReadOnly Property bValid() As Boolean
        Get
            bValid = mbValid
        End Get
    End Property

    ''' <summary>
    ''' Fields are read and bValid is set only when the file loads; otherwise bValid stays False.
    ''' </summary>
    Public Sub New(ByVal sPath As String)

        Dim oXML As New XmlDocument()

        If oXML.load(sPath) Then
            sPartnerID = XmlFunctions.gsGetXMLText(oXML.xml, "PartnerID", "")
            sModuleID = XmlFunctions.gsGetXMLText(oXML.xml, "ModuleID", "")
            sVersion = XmlFunctions.gsGetXMLText(oXML.xml, "Version", "")
            sDesc = XmlFunctions.gsGetXMLText(oXML.xml, "ModuleDesc", "")
            sMinDBVersion = XmlFunctions.gsGetXMLText(oXML.xml, "MinDBVersion", "")
            sName = sPartnerID & "_" & sModuleID
            mbValid = True
        End If

    End Sub

End Class
