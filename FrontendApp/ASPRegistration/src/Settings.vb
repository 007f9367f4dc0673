' Stores admin settings in one XML file shared by all users, shaped as AdminInfo with global
' settings plus AppInstances/<instance>, where each instance holds its own settings and optional
' Templates/<template> and AddInModules/<module> groups of settings. The oXml property loads the
' document once and caches it, and every reader and writer goes through that one in-memory tree.
' Readers return an empty string or an empty Collection when any node on the path is missing.
' Writers first call the matching Create method so the parent path exists, then set the value and
' save the whole document back to the file.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.FileObjects

Public Class Settings
    Private moAdminInfo As AdminInfo
    ''' <summary>
    ''' Cached document. It stays Nothing until the first use of oXml, then holds the same tree for
    ''' the life of this object.
    ''' </summary>
    Private moXml As XmlDocument
    ''' <summary>
    ''' Full path of the settings file. It is fixed in the constructor and every save writes to it.
    ''' </summary>
    Private msSettingFileName As String

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal oAdminInfo As AdminInfo)
        moAdminInfo = oAdminInfo

        ' Built from the all-users application data folder, so the same file is read and written
        ' whatever user runs the program.
        msSettingFileName = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\dorrador\wfAdminSettings.xml"

        ' Create folder
        FileSystem.CreateFolder(FileSystem.GetDirectoryName(msSettingFileName))
        ' Make existing file writable
        Try
            ' Clearing the read-only flag lets later saves overwrite the file. When no file exists
            ' yet, the lookup fails and the empty Catch ignores it.
            FileSystem.GetFile(msSettingFileName).bReadOnly = False
        Catch
            '//-- kein File vorhanden
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get objAdminInfoXml with Load error check
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private ReadOnly Property oXml() As XmlDocument
        Get
            ' The file is loaded only on first access. Changes made to the file by anything else
            ' after that are not seen by this instance.
            If moXml Is Nothing Then
                moXml = New XmlDocument
                ' When load returns False, an empty AdminInfo root is used instead, so later
                ' lookups find a root and Create methods have a documentElement to append to.
                If Not moXml.load(msSettingFileName) Then
                    moXml.loadXML("<AdminInfo></AdminInfo>")
                End If
            End If
            Return moXml
        End Get
    End Property

    ''' <summary>
    ''' Default property, so settings("Debug") reads the element Debug directly under AdminInfo. The
    ''' name is used as a relative XPath, and a missing element gives "".
    ''' </summary>
    Default Public ReadOnly Property sGetSetting(ByVal sSetting As String) As String
        Get
            Dim oNode As XmlNode = Nothing
            Try
                oNode = oXml.selectSingleNode("AdminInfo")
            Catch
            End Try

            ' The root is Nothing if it is not named AdminInfo or if the lookup failed inside the
            ' Try.
            If oNode Is Nothing Then
                Return ""
            End If

            Dim oValue As XmlNode = oNode.selectSingleNode(sSetting)

            If Not oValue Is Nothing Then
                Return oValue.text
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Read from the global setting Debug, compared after lowercasing.
    ''' </summary>
    Public ReadOnly Property bDebug() As Boolean
        Get
            Dim sValue As String = LCase(sGetSetting("Debug"))
            If sValue = "" Then
                Return False
            ElseIf sValue = "-1" Then
                Return True
            ElseIf sValue = "true" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#Region "AppInstances"

    ''' <summary>
    ''' Lists the node names of the children of AppInstances in document order, which are the
    ''' instance names. It gives an empty Collection when the container does not exist.
    ''' </summary>
    Public ReadOnly Property colAppInstances() As Collection
        Get
            ' Create instance name list
            Dim colList As New Collection
            Dim oNode As XmlNode = oXml.selectSingleNode("AdminInfo/AppInstances")
            If oNode Is Nothing Then
                ' return empty collection
                Return colList
            End If
            For Each oChild As XmlNode In oNode.childNodes
                colList.Add(oChild.nodeName)
            Next
            Return colList
        End Get
    End Property

    ''' <summary>
    ''' Reads AdminInfo/AppInstances/&lt;sInstance&gt;/&lt;sSetting&gt;. A missing instance or
    ''' setting gives "", so an empty value cannot be told apart from an absent one.
    ''' </summary>
    Public ReadOnly Property sGetInstanceSetting(ByVal sInstance As String, ByVal sSetting As String) As String
        Get
            Dim oNode As XmlNode = Nothing

            Try
                oNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance)
            Catch
            End Try

            If oNode Is Nothing Then
                Return ""
            End If

            Dim oValue As XmlNode = oNode.selectSingleNode(sSetting)

            If Not oValue Is Nothing Then
                Return oValue.text
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Idempotent. It adds the AppInstances container if needed, then the instance element, and
    ''' saves only when the instance was actually added.
    ''' </summary>
    Public Sub CreateInstance(ByVal sName As String)
        Dim oInstanceNode As XmlNode = Nothing
        Dim oInstance As XmlNode = Nothing

        oInstance = Nothing

        Try
            oInstanceNode = oXml.selectSingleNode("AdminInfo/AppInstances")
        Catch
        End Try

        If oInstanceNode Is Nothing Then
            oInstanceNode = oXml.createElement("AppInstances")
            ' Appended to the document root, which is AdminInfo either from the file or from the
            ' fallback in oXml.
            oXml.documentElement.appendChild(oInstanceNode)
        End If

        Try
            oInstance = oXml.selectSingleNode("AdminInfo/AppInstances/" & sName)
        Catch
        End Try

        '//-- Create Instance
        If oInstance Is Nothing Then
            ' The instance name becomes the element name itself, so it must be usable as an XML
            ' element name.
            oInstance = oXml.createElement(sName)
            oInstanceNode.appendChild(oInstance)
            ' Save XML
            oXml.saveFormated(msSettingFileName)
        End If
    End Sub

    ''' <summary>
    ''' Removes the whole instance element, including its settings, templates and add-in modules.
    ''' </summary>
    Public Sub DeleteInstance(ByVal sName As String)
        Dim oInstanceNode As XmlNode = Nothing
        Dim oInstance As XmlNode = Nothing

        Try
            oInstanceNode = oXml.selectSingleNode("AdminInfo/AppInstances")
        Catch
        End Try

        If oInstanceNode Is Nothing Then
            Exit Sub
        End If

        Try
            oInstance = oXml.selectSingleNode("AdminInfo/AppInstances/" & sName)
            ' When the instance does not exist, removeChild receives Nothing and the Catch
            ' swallows the failure. The document is still saved below, because the container
            ' exists.
            oInstanceNode.removeChild(oInstance)
        Catch
        End Try
        ' Save XML
        oXml.saveFormated(msSettingFileName)
    End Sub

    ''' <summary>
    ''' Writes a value as a child element of the instance, creating the instance first. For example
    ''' SetInstanceSetting("Main", "Port", "80") leaves AdminInfo/AppInstances/Main/Port with text
    ''' 80.
    ''' </summary>
    Public Sub SetInstanceSetting(ByVal sInstance As String, ByVal sSetting As String, ByVal sValue As String)
        Dim oInstance As XmlNode = Nothing

        CreateInstance(sInstance)

        Try
            oInstance = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance)
        Catch
        End Try

        ' After CreateInstance this lookup normally succeeds. The check only guards against a
        ' lookup failure swallowed by the Catch above.
        If oInstance Is Nothing Then
            Exit Sub
        End If

        Dim oSetting As XmlNode = oInstance.selectSingleNode(sSetting)

        If oSetting Is Nothing Then
            oSetting = oXml.createElement(sSetting)
            ' Only created when absent. An existing setting element is reused, so repeated calls
            ' overwrite the value rather than adding duplicates.
            oInstance.appendChild(oSetting)
        End If

        oSetting.text = sValue

        ' Save XML
        oXml.saveFormated(msSettingFileName)
    End Sub

#End Region

#Region "TemplateList"

    ''' <summary>
    ''' Names of the children of &lt;sAppInstance&gt;/Templates. It gives an empty Collection when
    ''' the instance or its Templates container is missing.
    ''' </summary>
    Public ReadOnly Property colTemplates(ByVal sAppInstance As String) As Collection
        Get
            Dim oNode As XmlNode = Nothing
            ' Create template name list
            Dim colList As New Collection
            Try
                oNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sAppInstance & "/Templates")
            Catch
            End Try
            If oNode Is Nothing Then
                ' return empty collection
                Return colList
            End If
            For Each oChild As XmlNode In oNode.childNodes
                colList.Add(oChild.nodeName)
            Next
            Return colList
        End Get
    End Property

    ''' <summary>
    ''' Reads AppInstances/&lt;sInstance&gt;/Templates/&lt;sTemplate&gt;/&lt;sSetting&gt;. Any
    ''' missing level gives "".
    ''' </summary>
    Public ReadOnly Property sGetTemplateSetting(ByVal sInstance As String, ByVal sTemplate As String, ByVal sSetting As String) As String
        Get
            Dim oNode As XmlNode = Nothing

            Try
                oNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/Templates/" & sTemplate)
            Catch
            End Try

            If oNode Is Nothing Then
                Return ""
            End If

            Dim oValue As XmlNode = oNode.selectSingleNode(sSetting)

            If Not oValue Is Nothing Then
                Return oValue.text
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Ensures the chain instance, then Templates, then template. Each level that is newly added is
    ''' saved at once, so one call can write the file up to three times.
    ''' </summary>
    Public Sub CreateTemplate(ByVal sInstance As String, ByVal sName As String)
        Dim oTemplateNode As XmlNode = Nothing
        Dim oTemplate As XmlNode = Nothing

        oTemplate = Nothing

        CreateInstance(sInstance)

        Try
            oTemplateNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance)
        Catch
        End Try

        If oTemplateNode Is Nothing Then
            Exit Sub
        End If

        Try
            oTemplate = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/Templates")
        Catch
        End Try

        If oTemplate Is Nothing Then
            oTemplate = oXml.createElement("Templates")
            oTemplateNode.appendChild(oTemplate)
            ' Save XML
            oXml.saveFormated(msSettingFileName)
        End If

        ' From here oTemplateNode refers to the Templates container, which becomes the parent of
        ' the new template element.
        oTemplateNode = oTemplate

        Try
            oTemplate = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/Templates/" & sName)
        Catch
        End Try

        ' Create template
        If oTemplate Is Nothing Then
            oTemplate = oXml.createElement(sName)
            oTemplateNode.appendChild(oTemplate)
            ' Save XML
            oXml.saveFormated(msSettingFileName)
        End If
    End Sub

    ''' <summary>
    ''' Creates the template path if needed, then sets or overwrites the setting element under it
    ''' and saves.
    ''' </summary>
    Public Sub SetTemplateSetting(ByVal sInstance As String, ByVal sTemplate As String, ByVal sSetting As String, ByVal sValue As String)
        Dim oTemplate As XmlNode = Nothing
        Dim oTemplateNode As XmlNode = Nothing

        oTemplateNode = Nothing

        CreateTemplate(sInstance, sTemplate)

        Try
            oTemplate = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/Templates/" & sTemplate)
        Catch
        End Try

        If oTemplate Is Nothing Then
            Exit Sub
        End If

        Dim oSetting As XmlNode = oTemplate.selectSingleNode(sSetting)

        If oSetting Is Nothing Then
            oSetting = oXml.createElement(sSetting)
            oTemplate.appendChild(oSetting)
        End If

        oSetting.text = sValue

        ' Save XML
        oXml.saveFormated(msSettingFileName)
    End Sub

#End Region

#Region "AddInModuleList"

    ''' <summary>
    ''' Names of the children of &lt;sAppInstance&gt;/AddInModules, empty when the instance or the
    ''' container does not exist.
    ''' </summary>
    Public ReadOnly Property colAddInModules(ByVal sAppInstance As String) As Collection
        Get
            Dim oNode As XmlNode = Nothing
            ' Create add-in module name list
            Dim colList As New Collection
            Try
                oNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sAppInstance & "/AddInModules")
            Catch
            End Try
            If oNode Is Nothing Then
                ' return empty collection
                Return colList
            End If
            For Each oChild As XmlNode In oNode.childNodes
                colList.Add(oChild.nodeName)
            Next
            Return colList
        End Get
    End Property

    ''' <summary>
    ''' Reads AppInstances/&lt;sInstance&gt;/AddInModules/&lt;sAddInModule&gt;/&lt;sSetting&gt;. Any
    ''' missing level gives "".
    ''' </summary>
    Public ReadOnly Property sGetAddInModuleSetting(ByVal sInstance As String, ByVal sAddInModule As String, ByVal sSetting As String) As String
        Get
            Dim oNode As XmlNode = Nothing

            Try
                oNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/AddInModules/" & sAddInModule)
            Catch
            End Try

            If oNode Is Nothing Then
                Return ""
            End If

            Dim oValue As XmlNode = oNode.selectSingleNode(sSetting)

            If Not oValue Is Nothing Then
                Return oValue.text
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Mirrors CreateTemplate for the AddInModules container. It creates and saves the instance,
    ''' the container and the module element, but only the levels that are missing.
    ''' </summary>
    Public Sub CreateAddInModule(ByVal sInstance As String, ByVal sName As String)
        Dim oAddInModules As XmlNode = Nothing
        Dim oAddInModuleNode As XmlNode = Nothing
        Dim oAddInModule As XmlNode = Nothing

        oAddInModule = Nothing

        CreateInstance(sInstance)

        Try
            oAddInModuleNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance)
        Catch
        End Try

        If oAddInModuleNode Is Nothing Then
            Exit Sub
        End If

        Try
            oAddInModules = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/AddInModules")
        Catch
        End Try

        If oAddInModules Is Nothing Then
            oAddInModules = oXml.createElement("AddInModules")
            oAddInModuleNode.appendChild(oAddInModules)
            ' Save XML
            oXml.saveFormated(msSettingFileName)
        End If

        ' oAddInModuleNode now refers to the AddInModules container rather than the instance node,
        ' which makes it the parent for the module element.
        oAddInModuleNode = oAddInModules

        Try
            oAddInModule = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/AddInModules/" & sName)
        Catch
        End Try

        ' Create add-in module
        If oAddInModule Is Nothing Then
            oAddInModule = oXml.createElement(sName)
            oAddInModuleNode.appendChild(oAddInModule)
            ' Save XML
            oXml.saveFormated(msSettingFileName)
        End If
    End Sub

    ''' <summary>
    ''' Removes one module element and leaves the AddInModules container in place even when it
    ''' becomes empty. It returns without saving when the instance, the container or the module is
    ''' missing.
    ''' </summary>
    Public Sub RemoveAddInModule(ByVal sInstance As String, ByVal sName As String)
        Dim oAddInModules As XmlNode = Nothing
        Dim oInstanceNode As XmlNode = Nothing
        Dim oAddInModule As XmlNode = Nothing

        oAddInModule = Nothing

        Try
            oInstanceNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance)
        Catch
        End Try

        If oInstanceNode Is Nothing Then
            Exit Sub
        End If

        Try
            oAddInModules = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/AddInModules")
        Catch
        End Try

        If oAddInModules Is Nothing Then
            Exit Sub
        End If

        ' The variable is reused to hold the AddInModules container, the parent that removeChild
        ' needs.
        oInstanceNode = oAddInModules

        Try
            oAddInModule = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/AddInModules/" & sName)
        Catch
        End Try

        If oAddInModule Is Nothing Then
            Exit Sub
        End If

        Try
            oInstanceNode.removeChild(oAddInModule)
        Catch
        End Try

        ' Save XML
        oXml.saveFormated(msSettingFileName)
    End Sub

    ''' <summary>
    ''' Creates the instance and module path if needed, then sets or overwrites the named setting
    ''' element under the module and saves the file.
    ''' </summary>
    Public Sub SetAddInModuleSetting(ByVal sInstance As String, ByVal sAddInModule As String, ByVal sSetting As String, ByVal sValue As String)
        Dim oAddInModuleNode As XmlNode = Nothing

        CreateAddInModule(sInstance, sAddInModule)

        Try
            oAddInModuleNode = oXml.selectSingleNode("AdminInfo/AppInstances/" & sInstance & "/AddInModules/" & sAddInModule)
        Catch
        End Try

        If oAddInModuleNode Is Nothing Then
            Exit Sub
        End If

        Dim oSetting As XmlNode = oAddInModuleNode.selectSingleNode(sSetting)

        If oSetting Is Nothing Then
            oSetting = oXml.createElement(sSetting)
            oAddInModuleNode.appendChild(oSetting)
        End If

        oSetting.text = sValue

        ' Save XML
        oXml.saveFormated(msSettingFileName)
    End Sub

#End Region

End Class
