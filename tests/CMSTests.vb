Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports Xunit

' Part 006: portal pages from CMS/CMS.aspx on the seeded portal and the CMS functions called as a library.
<Collection("Core")>
Public Class CMSTests
    ''' <summary>
    ''' The shared fixture of the "Core" collection, which provides the seeded portal database and
    ''' the clients.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' Renders /CMS/CMS.aspx on a new CMSPage with the given query string and, if supplied, posted
    ''' form data, and returns the HTML.
    ''' </summary>
    Private Shared Function msPage(ByVal sQuery As String, Optional ByVal sForm As String = Nothing) As String
        Return gsRunPage(New dorrador.Web.CMSPage, "/CMS/CMS.aspx", sQuery, sForm)
    End Function

    <Theory>
    <InlineData("SiteID=2", "Unsere Produkte")>
    <InlineData("", "Willkommen im Portal")>
    Public Sub PageRendersLayoutMenuAndContent(ByVal sQuery As String, ByVal sContent As String)
        ' With no SiteID the portal's start page is shown. SiteID=2 shows that site's content.
        Dim sHtml As String = msPage(sQuery)
        Assert.True(sHtml.Contains(sContent), sHtml)
        ' Both pages carry the same menu, whose entry for site 2 is a CMS.aspx link.
        Assert.Contains("CMS.aspx?SiteID=2"">Produkte</a>", sHtml)
    End Sub

    <Fact>
    Public Sub RenderedPageIsLogged()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' The Logging property of CMS 1 set to -1 turns on the page log that the render below
        ' should write to.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSGeneralProperties (CMSID, PropertyName, PropertyValue) VALUES (1, 'Logging', '-1')", PublicEnums.glDataSourceCustomer)
        Try
            msPage("SiteID=2")
            ' The page view is logged with its site and language 'D'.
            Assert.NotEqual(0, CInt(DataParams.gvntGetParamValue(oCI, "SELECT COUNT(*) FROM tdCMSPageLog WHERE SiteID=2 AND Language='D'", PublicEnums.glDataSourceCustomer, 0)))
        Finally
            ' The Finally block removes the property so later renders in the shared database are
            ' not logged.
            DataParams.glParamExecute(oCI, "DELETE FROM tdCMSGeneralProperties WHERE PropertyName='Logging'", PublicEnums.glDataSourceCustomer)
        End Try
    End Sub

    <Fact>
    Public Sub ModeXmlViewAndDesigner()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Mode 4 gives the CMS state as XML only where EnableXMLView is on
        Assert.DoesNotContain("<?xml", msPage("SiteID=1&Mode=4"))
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSGeneralProperties (CMSID, PropertyName, PropertyValue) VALUES (1, 'EnableXMLView', '-1')", PublicEnums.glDataSourceCustomer)
        Try
            ' With EnableXMLView on, the same request returns an XML document.
            Assert.Contains("<?xml version", msPage("SiteID=1&Mode=4"))
        Finally
            DataParams.glParamExecute(oCI, "DELETE FROM tdCMSGeneralProperties WHERE PropertyName='EnableXMLView'", PublicEnums.glDataSourceCustomer)
        End Try
        ' the designer (edit mode) puts the section designer beside a layout for a logged-in client
        Dim oInfo As ASPCMSInfo = moInfo()
        ' A client ID in the CMS state counts as a logged-in client for the designer.
        oInfo.oCMSInfos.Prop("Login_ClientID") = "C1"
        oInfo.lMode = 5
        ' Edit mode 5 makes the layout call the section designer, whose script call starts with
        ' the arguments 1000 and 1.
        Assert.Contains("gbCallSectionDesigner(1000,1,", oInfo.oDesign.sGetDesign(oInfo, 1, 1))
    End Sub

    <Fact>
    Public Sub DesignModeLeavesASingleFormUnmarked()
        Dim oCI As ClientInfo = moCore.oClientInfo
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSites (SiteID, MainSiteGroupID, LayoutID, FormatID, Title, UseSSL) VALUES (69, 1, 1, 1, 'Formular', 0)", PublicEnums.glDataSourceCustomer)
        ' The content holds one form with the hidden FormSiteTypeClass field that the CMS uses to
        ' find a form's site type class.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSContents (ContentID, ContentTypeID, CacheMode, CheckRights, ModeStatusID, ContentHTML) VALUES (69, 2, 0, 0, 0, '<FORM Name=""f""><INPUT Type=""HIDDEN"" ID=""FormSiteTypeClass"" VALUE=""1"">Bestellen</FORM>')", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteContents (SiteID, ContentTypeID, ContentID) VALUES (69, 2, 69)", PublicEnums.glDataSourceCustomer)
        ' mode 6 marks nested forms only; a page with one form is not nested
        Dim sHtml As String = msPage("SiteID=69&Mode=6")
        ' The form is written out unchanged, with no marker added around it.
        Assert.True(sHtml.Contains("<FORM Name=""f""><INPUT Type=""HIDDEN"" ID=""FormSiteTypeClass"" VALUE=""1"">Bestellen</FORM>"), sHtml)
        Assert.DoesNotContain("CMSLayout.gif", sHtml)
    End Sub

    <Fact>
    Public Sub MaintenancePageReplacesPortal()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' The memo text is what the maintenance page shows in place of the portal.
        DataParams.glParamExecute(oCI, "INSERT INTO tdGeneralPropertiesMemo (PropertyName, PropertyMemo) VALUES ('Memo_Maintenance', 'Heute geschlossen')", PublicEnums.glDataSourceCustomer)
        ' Switches the whole portal into maintenance mode, and the Finally block below switches it
        ' back.
        Assert.True(dorrador.Sys.Main.GeneralProperties.gbSetGeneralProperty(oCI, "Maintenance", -1))
        Try
            Dim sHtml As String = msPage("SiteID=1")
            Assert.True(sHtml.Contains("Heute geschlossen"), sHtml)
            Assert.DoesNotContain("Willkommen im Portal", sHtml)
        Finally
            dorrador.Sys.Main.GeneralProperties.gbSetGeneralProperty(oCI, "Maintenance", 0)
        End Try
        ' With maintenance off again, the normal start page returns.
        Assert.Contains("Willkommen im Portal", msPage("SiteID=1"))
    End Sub

    <Fact>
    Public Sub PostedCommandRunsAddinAndStateRoundTrips()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Site type class 61 names the test add-in RecordingCMSAddin as its business task.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteTypeClasses (SiteTypeClassID, ActionClass, BusinessTaskFullName, InitSiteType) VALUES (61, 'dorrador.Tests', 'dorrador.Tests.RecordingCMSAddin', 0)", PublicEnums.glDataSourceCustomer)
        ' The field cmdSave belongs to class 61, so posting it counts as a command of that class.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteTypeFields (SiteTypeFieldID, SiteTypeClassID, InternalName) VALUES (61, 61, 'cmdSave')", PublicEnums.glDataSourceCustomer)
        ' One session is shared by both posts, so the CMS state kept with the portal client
        ' survives from the first request to the second.
        Dim oSession As System.Web.SessionState.HttpSessionStateContainer = LoginPageTests.goNewSession()
        ' The lock is held across the clear, both posts and the check, so no other run can add
        ' calls to the shared list in between.
        SyncLock RecordingCMSAddin.gcolCalls
            RecordingCMSAddin.gcolCalls.Clear()
            ' FormSiteTypeClass61=1 marks the posted form as class 61, and cmdSave carries the
            ' value the add-in records.
            Assert.Contains("Willkommen im Portal", gsRunPage(New dorrador.Web.CMSPage, "/CMS/CMS.aspx", "SiteID=1", "cmdSave=eins&FormSiteTypeClass61=1", oSession))
            gsRunPage(New dorrador.Web.CMSPage, "/CMS/CMS.aspx", "SiteID=1", "cmdSave=zwei&FormSiteTypeClass61=1", oSession)
            ' Each post runs the add-in before and after the command. The count rises only on the
            ' before call and reaches 2 on the second post, showing that the state was kept
            ' between requests.
            Assert.Equal({"before 1 eins", "after 1 eins", "before 2 zwei", "after 2 zwei"}, RecordingCMSAddin.gcolCalls.ToArray())
        End SyncLock
        ' The portal's client is kept in the session under the page's session key.
        Dim oPortal As ClientInfo = CType(LoginPageTests.gvntSessionValue(oSession, dorrador.Web.CMSPage.gsSessionKey), ClientInfo)
        ' The CMS state is stored in the client value CMSConfig, with the add-in's counter as an
        ' element.
        Assert.Contains("<Test_Count>2</Test_Count>", ClientValues.gsGetClientValue(oPortal, "CMSConfig"))
    End Sub

    Private Function moInfo() As ASPCMSInfo
        ' Each call builds a new CMS info with a fresh client, so settings made in one test do not
        ' carry over to another.
        Dim oInfo As New ASPCMSInfo
        oInfo.oClientInfo = moCore.goNewClientInfo()
        Return oInfo
    End Function

    <Fact>
    Public Sub DirectRenderGivesCompleteDocument()
        Dim oInfo As ASPCMSInfo = moInfo()
        ' Renders site 2 directly as a complete HTML document, without going through the page
        ' request.
        Dim sHtml As String = New ASPCMSMain().gsGetCMSDirekt(oInfo, 2, 0, True)
        Assert.Contains("Unsere Produkte", sHtml)
        Assert.Contains("<HTML>", sHtml.ToUpperInvariant())
        ' Rendering site 2 also sets the info's group ID to that site's group.
        Assert.Equal(2, oInfo.lGroupID)
        ' the inline CSS of the formats used (class attributes found without case), the seeded font size,
        ' rows with their class attribute, cells without colspan/rowspan and the seeded title cell
        Assert.Contains("<HEAD><STYLE type=""text/css"">.Standard{", sHtml)
        Assert.Contains("FONT-SIZE:10pt;", sHtml)
        Assert.Contains("<TR Class=""Standard"" >", sHtml)
        Assert.DoesNotContain("span=", sHtml)
        Assert.Contains(">Portal</TD>", sHtml)
    End Sub

    <Fact>
    Public Sub DirectPageIsServedAndNamedForSearchEngines()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Maps the page name, for this database, to site 2 in the system data source's direct page
        ' table.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSDirectPage (DatabaseName, PageName, SiteID, SiteGroupID) VALUES (@p0, @p1, @p2, 0)", PublicEnums.glDataSourceSystem, "wfUser_Demo", "P027Produkte", 2)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSGeneralProperties (CMSID, PropertyName, PropertyValue) VALUES (1, @p0, @p1)", PublicEnums.glDataSourceCustomer, "UseSearchEngine", "-1")
        Try
            ' the page the robot indexing wrote shows its site
            Assert.Contains("Unsere Produkte", gsRunPage(New dorrador.Web.CMSPage, "/CMS/Portal/P027Produkte.aspx", "", Nothing))
            ' with the search engine on, the site's page carries the direct page's name
            Dim sHtml As String = msPage("SiteID=2")
            Assert.True(sHtml.Contains("<H1>P027Produkte</H1>"), sHtml)
        Finally
            DataParams.glParamExecute(oCI, "DELETE FROM tdCMSGeneralProperties WHERE PropertyName=@p0", PublicEnums.glDataSourceCustomer, "UseSearchEngine")
            ' Removes the search-engine property and the direct page row so later renders use
            ' plain links again.
            DataParams.glParamExecute(oCI, "DELETE FROM tdCMSDirectPage WHERE PageName=@p0", PublicEnums.glDataSourceSystem, "P027Produkte")
        End Try
    End Sub

    <Fact>
    Public Sub MetaTagsNameTheirAttribute()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' TagType NAME becomes the attribute used in the meta tag, with the value as CONTENT.
        DataParams.glParamExecute(oCI, "INSERT INTO tdcmsMetatags (SiteID, GroupID, tagName, TagValue, TagType) VALUES (@p0, 0, @p1, @p2, @p3)", PublicEnums.glDataSourceCustomer, 1, "description", "P027 Portal", "NAME")
        Try
            Assert.Contains("<meta NAME=""description"" CONTENT=""P027 Portal"" >", msPage("SiteID=1"))
        Finally
            DataParams.glParamExecute(oCI, "DELETE FROM tdcmsMetatags WHERE TagValue=@p0", PublicEnums.glDataSourceCustomer, "P027 Portal")
        End Try
    End Sub

    <Fact>
    Public Sub EndedSessionLogsPortalClientOff()
        Dim oSession As System.Web.SessionState.HttpSessionStateContainer = LoginPageTests.goNewSession()
        ' Rendering with a session creates the portal client and stores it there.
        gsRunPage(New dorrador.Web.CMSPage, "/CMS/CMS.aspx", "SiteID=1", Nothing, oSession)
        Dim sClientID As String = CType(LoginPageTests.gvntSessionValue(oSession, dorrador.Web.CMSPage.gsSessionKey), ClientInfo).sClientID
        ' the runtime ends a session as Mono's HttpApplicationFactory does: session set, then Session_End
        Dim oApp As New dorrador.Web.Global
        ' HttpApplication's SetSession and the application's Session_End are not public, so both
        ' are called through reflection on an instance.
        Dim lFlags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' Gives the application the session through a new context, which Session_End then reads.
        GetType(System.Web.HttpApplication).GetMethod("SetSession", lFlags).Invoke(oApp, {LoginPageTests.goNewContext("x.aspx", "", oSession, New IO.StringWriter).Session})
        GetType(dorrador.Web.Global).GetMethod("Session_End", lFlags).Invoke(oApp, {oApp, EventArgs.Empty})
        ' Session_End logged the portal client off, so its row is gone from tsClients in the
        ' system data. The client ID is quoted with gsStr2Sql for the clause.
        Assert.False(DataMethods.gbDBExists(moCore.oClientInfo, "ClientID", "tsClients", "ClientID=" & DataTools.gsStr2Sql(sClientID), PublicEnums.wfEnumDataSources.wfSysData))
    End Sub

    <Fact>
    Public Sub RedirectLookupsFollowTheGroupTree()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Group 60 carries the redirect settings: the target database, group 7 in that database,
        ' and a redirect URL.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteGroups (SiteGroupID, SiteGroupTree, Title, UseRedirect, RedirectDB, RedirectDBSiteGroupID, RedirectURL) VALUES (60, '1.60.', 'Umleitung', -1, 'wfUser_Andere', 7, 'http://andere.example/')", PublicEnums.glDataSourceCustomer)
        ' Group 61 has no redirect of its own. Its tree code places it under group 60.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteGroups (SiteGroupID, SiteGroupTree, Title) VALUES (61, '1.60.61.', 'Unten')", PublicEnums.glDataSourceCustomer)
        Dim oInfo As ASPCMSInfo = moInfo()
        Dim lRedirectGroup As Integer
        oInfo.lGroupID = 61
        ' The lookup for group 61 goes up its group tree to group 60 and returns the redirect
        ' database, passing the target group out through lRedirectGroup.
        Assert.Equal("wfUser_Andere", New ASPCMSMain().gsGetRedirectDB(oInfo, lRedirectGroup))
        Assert.Equal(7, lRedirectGroup)
        Assert.Equal("http://andere.example/", New ASPCMSMain().gsGetRedirectURL(oInfo))
        oInfo.lGroupID = 2
        ' Group 2 has no redirect on its tree, so the URL comes back empty.
        Assert.Equal("", New ASPCMSMain().gsGetRedirectURL(oInfo))
    End Sub

    <Fact>
    Public Sub FormatFileAndStyle()
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        ' A unique temporary document path keeps this test's saved style file apart from other
        ' runs.
        oCI.sDocPath = IO.Path.Combine(IO.Path.GetTempPath(), "p006_doc_" & Guid.NewGuid().ToString("N"))
        Dim sStyle As String = New ASPCMSFormat().sGetFormatStyle(oCI, 1)
        Assert.Contains("Arial", sStyle)
        ' Saving writes the format styles to CMSStype.css in the Webshop folder under the
        ' database's encrypted folder name.
        Assert.True(New ASPCMSFormat().bSaveFormatFile(oCI))
        Dim sFile As String = IO.Path.Combine(oCI.sDocPath, dorrador.Sys.Tools.StringFunctions.gsEncryptString("wfUser_Demo"), "Webshop", "CMSStype.css")
        Assert.Contains("Arial", IO.File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub RobotIndexingWritesPortalFolder()
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        ' without a registered portal folder nothing is written
        Assert.False(ASPCMSFunctions.gbCreateRobotIndexing(oCI))
        ' The reason for the failure is left in the client's error text.
        Assert.Contains("Portalverzeichnis darf nicht leer sein", oCI.oErrors.sErrText)
        ' Registers the portal folder "Portal" with the "CMS" value, which the robot indexing
        ' needs.
        Assert.True(ASPCMSFunctions.gbAddDirectPageDatabase(oCI, "Portal", "CMS"))
        ' the name is taken by no other database
        Assert.False(ASPCMSFunctions.gbDirectPageDatabaseExists(oCI, "Portal", "CMS"))
        ' Sets the Inhouse option in the registry under the application's name. The Finally block
        ' removes the key again.
        dorrador.Sys.Tools.RegistryFunctions.gbSetRegistryValueString(oCI.sAppName & "\Options", "Inhouse", "true", True)
        ' links written outside a request take the program's URL from its setting
        SysOptions.gsWebRootSetting = "http://erp.example:8123"
        Try
            ' URL rewriting for CMS texts is switched on, with site 1 as the site for the text
            ' pages.
            DataParams.glParamExecute(oCI, "INSERT INTO tdCMSGeneralProperties (CMSID, PropertyName, PropertyValue) VALUES (1, 'UrlRewriting_CMSTexts', '-1')", PublicEnums.glDataSourceCustomer)
            DataParams.glParamExecute(oCI, "INSERT INTO tdCMSGeneralProperties (CMSID, PropertyName, PropertyValue) VALUES (1, 'UrlRewriting_CMSTextSiteID', '1')", PublicEnums.glDataSourceCustomer)
            DataParams.glParamExecute(oCI, "INSERT INTO tdCMSTexts (TextID, TextDesc, DirectCallName, TextGroup) VALUES (1, 'Impressum', 'impressum', 0)", PublicEnums.glDataSourceCustomer)
            ' product pages: one stub and one direct-page row per web shop product, named by its match code
            DataParams.glParamExecute(oCI, "INSERT INTO tdCMSGeneralProperties (CMSID, PropertyName, PropertyValue) VALUES (1, 'UrlRewriting_ProductID', '-1'), (1, 'UrlRewriting_SiteID', '2')", PublicEnums.glDataSourceCustomer)
            ' The match code "P006 Rad" gives the page name P006Rad, without the space.
            DataParams.glParamExecute(oCI, "INSERT INTO tdProducts (ProductID, Matchcode, Name1) VALUES (906101, 'P006 Rad', 'Rad')", PublicEnums.glDataSourceCustomer)
            DataParams.glParamExecute(oCI, "INSERT INTO tdWebShopProducts (ProductID, WebDescription) VALUES (906101, 'Rad')", PublicEnums.glDataSourceCustomer)
            Assert.True(ASPCMSFunctions.gbCreateRobotIndexing(oCI))
            Dim sFolder As String = IO.Path.Combine(oCI.sAppPath, "CMS", "Portal")
            ' The index lists each generated page under the web root setting followed by
            ' /CMS/Portal/.
            Assert.Contains("http://erp.example:8123/CMS/Portal/P006Rad.aspx", IO.File.ReadAllText(IO.Path.Combine(sFolder, "Index.html")))
            Assert.True(IO.File.Exists(IO.Path.Combine(sFolder, "P006Rad.aspx")))
            ' The product page row takes its site from UrlRewriting_SiteID (2) and is filed under
            ' the Products category.
            Assert.Equal(2, CInt(DataParams.gvntGetParamValue(oCI, "SELECT SiteID FROM tdCMSDirectPage WHERE PageName='P006Rad' AND CategoryType='Products'", PublicEnums.glDataSourceSystem, 0)))
            Assert.True(IO.File.Exists(IO.Path.Combine(oCI.sAppPath, "robots.txt")))
            Assert.NotEqual(0, CInt(DataParams.gvntGetParamValue(oCI, "SELECT COUNT(*) FROM tdCMSDirectPage WHERE DatabaseName='wfUser_Demo'", PublicEnums.glDataSourceSystem, 0)))
        Finally
            SysOptions.gsWebRootSetting = Nothing
            CoreFixture.mRemoveRegistryKey(oCI.sAppName)
        End Try
    End Sub

    <Fact>
    Public Sub StatusLinkSwitchesToAlternativeContent()
        Dim oCI As ClientInfo = moCore.oClientInfo
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSites (SiteID, MainSiteGroupID, LayoutID, FormatID, Title, UseSSL) VALUES (63, 1, 1, 1, 'Status', 0)", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSContents (ContentID, ContentTypeID, CacheMode, CheckRights, ModeStatusID, ContentHTML) VALUES (64, 2, 0, 0, 1, 'Grundinhalt'), (65, 2, 0, 0, 0, 'Statusinhalt')", PublicEnums.glDataSourceCustomer)
        ' The content mode says: while status 1 holds "1", show content 65 in place of content 64.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSContentModes (ContentID, StatusValue, StatusContentID) VALUES (64, '1', 65)", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteContents (SiteID, ContentTypeID, ContentID) VALUES (63, 2, 64)", PublicEnums.glDataSourceCustomer)
        ' Without a status the base content 64 is shown.
        Assert.Contains("Grundinhalt", msPage("SiteID=63"))
        ' the encrypted status link sets status 1 to 1
        Dim oInfo As ASPCMSInfo = moInfo()
        ' Sets status 1 to "1" in the info, which the link built next carries in encrypted form.
        ASPCMSFunctions.gStatusLinkSet(oInfo, 1, "1")
        Dim sLink As String = ASPCMSFunctions.gsGetLink(oInfo, "Status", 63, 0, 0)
        ' Takes the Status parameter's value from the link, up to the next &, quote or apostrophe.
        Dim sStatus As String = Text.RegularExpressions.Regex.Match(sLink, "Status=([^&""']+)").Groups(1).Value
        Assert.NotEqual("", sStatus)
        Dim sHtml As String = msPage("SiteID=63&Status=" & sStatus)
        Assert.True(sHtml.Contains("Statusinhalt"), sHtml)
        Assert.DoesNotContain("Grundinhalt", sHtml)
        ' a plain status field posted after a date difference takes the posted value
        sHtml = msPage("SiteID=63", "CMSSetStatus_2_DateDiff_2026-01-01=2026-01-11&CMSSetStatus_1=1")
        Assert.True(sHtml.Contains("Statusinhalt"), sHtml)
    End Sub

    <Fact>
    Public Sub ContentWithRightsNeedsPermissionGroup()
        Dim oCI As ClientInfo = moCore.oClientInfo
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSites (SiteID, MainSiteGroupID, LayoutID, FormatID, Title, UseSSL) VALUES (66, 1, 1, 1, 'Intern', 0)", PublicEnums.glDataSourceCustomer)
        ' CheckRights -1 makes content 67 visible only to the permission groups listed for it.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSContents (ContentID, ContentTypeID, CacheMode, CheckRights, ModeStatusID, ContentHTML) VALUES (67, 2, 0, -1, 0, 'Nur intern')", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteContents (SiteID, ContentTypeID, ContentID) VALUES (66, 2, 67)", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSPermissions (EntityName, RecordID, PermissionGroup, Rights) VALUES ('CMSContents', 67, 'Partner', 1)", PublicEnums.glDataSourceCustomer)
        ' An anonymous visitor has no permission group, so the content is left out.
        Assert.DoesNotContain("Nur intern", msPage("SiteID=66"))
        Dim oInfo As ASPCMSInfo = moInfo()
        ' The account's groups are a semicolon list, and one match with Partner is enough.
        oInfo.oCMSInfos.Prop("AccountPermissionGroups") = "Kunde;Partner"
        Assert.True(ASPCMSFunctions.gbCheckPermission(oInfo, 67, 5000))
        oInfo.oCMSInfos.Prop("AccountPermissionGroups") = "Kunde"
        Assert.False(ASPCMSFunctions.gbCheckPermission(oInfo, 67, 5000))
        ' Content 2 has no permission rows here and passes for the same account.
        Assert.True(ASPCMSFunctions.gbCheckPermission(oInfo, 2, 5000))
    End Sub

    <Fact>
    Public Sub LayoutWhoseAddinIsMissingStillRenders()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' the site type's init add-in is not installed
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteTypeClasses (SiteTypeClassID, ActionClass, BusinessTaskFullName, InitSiteType) VALUES (68, 'dorrador.Fehlt', 'dorrador.Fehlt.Init', -1)", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteTypes (SiteTypeID, SiteTypeClassID, SiteTypeDesc) VALUES (68, 68, 'Ohne Add-in')", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSLayouts (LayoutID, SiteTypeID, LayoutDesc, FormatID, RowLayout, CenterHorizontal) VALUES (68, 68, 'Ohne Add-in', 1, 0, 0)", PublicEnums.glDataSourceCustomer)
        ' The layout's single cell holds the placeholder $Content:2$, which is filled with the
        ' site's content of type 2.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSLayoutContent (LayoutID, Row, Col, FormatID, colspan, Rowspan, Content) VALUES (68, 1, 1, 1, 1, 1, '$Content:2$')", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSites (SiteID, MainSiteGroupID, LayoutID, FormatID, Title, UseSSL) VALUES (68, 1, 68, 1, 'Ohne Add-in', 0)", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSContents (ContentID, ContentTypeID, CacheMode, CheckRights, ModeStatusID, ContentHTML) VALUES (68, 2, 0, 0, 0, 'Inhalt ohne Add-in')", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdCMSSiteContents (SiteID, ContentTypeID, ContentID) VALUES (68, 2, 68)", PublicEnums.glDataSourceCustomer)
        Dim sHtml As String = msPage("SiteID=68")
        ' The page still renders its content even though the add-in cannot be loaded.
        Assert.True(sHtml.Contains("Inhalt ohne Add-in"), sHtml)
    End Sub

    <Fact>
    Public Sub AdditionalClauseFieldComparesByItsType()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Two customers whose numbers both contain Q27, the text the additional clause below
        ' searches for.
        DataParams.glParamExecute(oCI, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (@p0, @p1, 0), (@p2, @p3, 0)", PublicEnums.glDataSourceCustomer, 927001, "A-Q27-1", 927002, "B-Q27-2")
        DataParams.glParamExecute(oCI, "INSERT INTO tdUserDataViews (UserDataViewID, DataViewName, UserDataViewDesc, Owner) VALUES (@p0, @p1, @p2, @p3)", PublicEnums.glDataSourceCustomer, 271, "Customers", "Kunden", "*")
        Dim oDataView As New dorrador.Sys.DataViews.DataView
        Assert.True(oDataView.bInit(oCI, 271))
        oDataView.bAddDataFields(oCI, "Customers.CustomerNumber")
        ' Adds a Contains clause on the customer number, so only numbers with Q27 in them are
        ' read.
        oDataView.bAddAdditionalClauseField(oCI, "Customers.CustomerNumber", "Q27", PublicEnums.wfEnumCompareTypes.Contains)
        Assert.True(dorrador.Sys.DataViews.DataViewMethods.gbGetDataViewData(oCI, oDataView))
        Assert.Equal(2, oDataView.rsData.RecordCount)
    End Sub

    <Fact>
    Public Sub TextAsRealHtmlIsEscapedWithLineBreaks()
        Assert.Equal("a &lt;b&gt;<BR>c", ASPCMSFunctions.gsConvert2RealHTML("a <b>" & vbCrLf & "c"))
    End Sub

    <Fact>
    Public Sub DataViewSearchesAndPagesIntoLayout()
        Dim oCI As ClientInfo = moCore.oClientInfo
        DataParams.glParamExecute(oCI, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (906001, 'P006-1', 0), (906002, 'P006-2', 0), (906003, 'Q006-3', 0)", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdUserDataViews (UserDataViewID, DataViewName, UserDataViewDesc, Owner) VALUES (61, 'Customers', 'Kunden', '*')", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "INSERT INTO tdUserDataViewFields (UserDataViewID, FieldName, FieldIndex) VALUES (61, 'Customers.CustomerNumber', 1)", PublicEnums.glDataSourceCustomer)
        ' A search clause on CustomerNumber of the Customers view, which the search XML below
        ' fills by its DataView_ field name.
        DataParams.glParamExecute(oCI, "INSERT INTO tsUserDataViewClauses (UserDataViewID, UserDataViewClauseID, FieldName, DataViewName, CompareType, FieldType, ClauseType) VALUES (61, 611, 'CustomerNumber', 'Customers', 0, 0, 1)", PublicEnums.glDataSourceCustomer)
        Dim oInfo As ASPCMSInfo = moInfo()
        ' P006* matches P006-1 and P006-2 but not Q006-3.
        Dim sSearch As String = "<Search><DataView_Customers_CustomerNumber>P006*</DataView_Customers_CustomerNumber></Search>"
        ' page 2 of the hits, one row a page
        Dim oDataView As dorrador.Sys.DataViews.DataView = oInfo.oDataView.goDataView(oInfo, "61", "", "", "", "", sSearch, "", "", "", 2, 1, "", 0, "", 0, "", "")
        ' Page 2 of one row per page holds the second hit, P006-2.
        Assert.Equal("<td>P006-2</td>", oInfo.oDataView.sReplaceContent(oInfo, "<td>$DataView_Customers_CustomerNumber$</td>", oDataView, 0, 0, "", ""))
        oDataView = oInfo.oDataView.goDataView(oInfo, "61", "", "", "", "", sSearch, "", "", "", 3, 1, "", 0, "", 0, "", "")
        ' Page 3 lies past the two hits, so the placeholder becomes &nbsp;.
        Assert.Equal("<td>&nbsp;</td>", oInfo.oDataView.sReplaceContent(oInfo, "<td>$DataView_Customers_CustomerNumber$</td>", oDataView, 0, 0, "", ""))
    End Sub

End Class

' The add-in of the CMS tests: counts its calls in the CMS state (which travels in the client values)
' and records them.
Public Class RecordingCMSAddin
    Implements dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddin

    ''' <summary>
    ''' Shared, so the test can read calls made on whichever instance the CMS runs. Access goes
    ''' through SyncLock on the list itself.
    ''' </summary>
    Public Shared gcolCalls As New List(Of String)

    ''' <summary>
    ''' Called before and after the posted command. Only the before call raises Test_Count, so both
    ''' entries of one post show the same count, followed by the first posted value of cmdSave.
    ''' </summary>
    Public Function gbRunAction(ByVal oInfo As ASPCMSInfo, ByVal bAfter As Boolean) As Boolean Implements dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddin.gbRunAction
        If Not bAfter Then oInfo.oCMSInfos.Prop("Test_Count") = oInfo.oCMSInfos.lProp("Test_Count") + 1
        SyncLock gcolCalls
            gcolCalls.Add(If(bAfter, "after", "before") & " " & oInfo.oCMSInfos.lProp("Test_Count") & " " & CType(oInfo.colFormParameter.Item("cmdSave"), ASPCMSParameter).sFirstValue)
        End SyncLock
        Return True
    End Function
End Class
