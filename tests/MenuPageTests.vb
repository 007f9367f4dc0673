Imports System.Collections.Specialized
Imports dorrador.Sys.Data
Imports Xunit

''' <summary>The navigation menu (ie50/system/menu.aspx): the menu file through the event GetMenu, the menu tree through GetNodes.</summary>
<Collection("Core")>
Public Class MenuPageTests
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' Runs parameterised SQL as the fixture's administrator on the default data source. mSysExec
    ''' below does the same on the system data source.
    ''' </summary>
    Private Sub mExec(ByVal sSQL As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(moCore.oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceDefault, avValues)
    End Sub

    Private Function msMenu(ByVal sParentNodeID As String) As String
        ' The menu is rendered for a fresh client whose sAppPath is set to
        ' ProductSaveTests.gsWebPath() before rendering.
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        oCI.sAppPath = ProductSaveTests.gsWebPath()
        Dim oParams As New NameValueCollection
        ' With no parent node the top level is rendered. With a parent, that node's children are
        ' rendered.
        If sParentNodeID IsNot Nothing Then oParams("ParentNodeID") = sParentNodeID
        Return dorrador.Web.MenuPage.gsRender(oCI, oParams)
    End Function

    Private Sub mSysExec(ByVal sSQL As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(moCore.oClientInfo, sSQL, PublicEnums.glDataSourceSystem, avValues)
    End Sub

    ' The user holds WWS1 and PPS1 only (the user's own edition rows are set aside meanwhile). Production orders of the
    ' old kind exist (HidePPS gives DBG, an edition nobody holds), UsePPSOrders is set (ShowAOP gives PPS).
    <Fact>
    Public Sub MenuShowsTheEntriesOfTheUsersEditions()
        Dim sUser As String = moCore.oClientInfo.oClientProperties.sCurrentUser
        ' The user's existing edition rows are renamed to sUser & "_MENUTEST", so only the row
        ' inserted next applies during the test.
        mSysExec("UPDATE tsUserEditions SET UserName=@p1 WHERE UserName=@p0", sUser, sUser & "_MENUTEST")
        ' A single row lists both editions, separated by a comma.
        mSysExec("INSERT INTO tsUserEditions (UserName, UserType, Edition) VALUES (@p0, 0, @p1)", sUser, "WWS1,PPS1")
        mExec("INSERT INTO tdProductionOrders (ProductionOrderID) VALUES (2101)")
        Try
            Dim sHTML As String = msMenu(Nothing)
            Assert.Contains("<a href=""/ie50/system/reporting/report.aspx?Report=StockWarehouseList"">Lagerbestandsliste</a>", sHTML)
            Assert.DoesNotContain("CMS.aspx", sHTML)
            Assert.Contains("ProcessPPSProposalAction", sHTML)
            Assert.DoesNotContain("ProcessPPSSetState", sHTML)
            Assert.Contains("<a href=""/ie50/logoff.aspx"">Abmelden</a>", sHTML)
        Finally
            mExec("DELETE FROM tdProductionOrders WHERE ProductionOrderID=2101")
            ' This must run before the rename back. It deletes every row under sUser, so running
            ' it later would also delete the restored rows.
            mSysExec("DELETE FROM tsUserEditions WHERE UserName=@p0", sUser)
            mSysExec("UPDATE tsUserEditions SET UserName=@p0 WHERE UserName=@p1", sUser, sUser & "_MENUTEST")
        End Try
    End Sub

    ' From the menu to the custom reports of group 2100: 2101 is shown, 2102 is granted to another user only.
    <Fact>
    Public Sub MenuTreeLeadsToPermittedCustomReports()
        ' Group 2100 holds two reports, each with CreateMenu set to -1. An approval row on entity
        ' 1001 grants report 2102 to user OTHER only.
        mExec("INSERT INTO tdCustomReportGroups (CustomReportGroupID, CustomReportGroupDesc) VALUES (2100, 'Hausberichte')")
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, FormID, CreateMenu, CustomReportGroup) VALUES (2101, 'Kundenumsatz', 1, 3, -1, 2100)")
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, FormID, CreateMenu, CustomReportGroup) VALUES (2102, 'Lohnliste', 1, 3, -1, 2100)")
        mExec("INSERT INTO tsSecItemApprovals (EntityID, ItemID, UserName, UserType, Permission) VALUES (1001, 2102, 'OTHER', 0, 1)")
        Try
            Assert.Contains("<a href=""menu.aspx?ParentNodeID=MIS_CustomReports"">Eigene Berichte</a>", msMenu(Nothing))
            ' The group node's ID is MIS_CustomReportGroup_ followed by the group ID, here 2100.
            Assert.Contains("<a href=""menu.aspx?ParentNodeID=MIS_CustomReportGroup_2100"">Hausberichte</a>", msMenu("MIS_CustomReports"))
            Dim sHTML As String = msMenu("MIS_CustomReportGroup_2100")
            Assert.Contains("<a href=""/System/CustomReporting/reportprintchoice.aspx?ReportID=2101"">Kundenumsatz</a>", sHTML)
            ' The report approved only for OTHER is left out of the administrator's menu.
            Assert.DoesNotContain("Lohnliste", sHTML)
        Finally
            ' Cleanup runs in dependency order: approvals first, then reports, then the group.
            mExec("DELETE FROM tsSecItemApprovals WHERE EntityID=1001 AND ItemID=2102")
            mExec("DELETE FROM tdCustomReports WHERE ReportID IN (2101, 2102)")
            mExec("DELETE FROM tdCustomReportGroups WHERE CustomReportGroupID=2100")
        End Try
    End Sub

End Class
