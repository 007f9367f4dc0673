Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports Xunit

' The login and logoff pages (ie50/login.aspx, ie50/logoff.aspx) and the login/logoff events they raise.
<Collection("Core")>
Public Class LoginPageTests
    Private ReadOnly moCore As CoreFixture
    ''' <summary>
    ''' Holds the calls recorded by RecordingHandler. It is Shared, so tests clear and read it only
    ''' inside SyncLock mcolCalls.
    ''' </summary>
    Friend Shared mcolCalls As New List(Of String)

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>Runs a page handler with the query and a session; returns the HTML.</summary>
    Friend Shared Function gsRunPage(ByVal oHandler As IHttpHandler, ByVal sPage As String, ByVal sQuery As String, ByVal oSession As HttpSessionStateContainer) As String
        ' Collects everything the handler writes into the response, so the caller gets the page's
        ' HTML as a string.
        Dim oWriter As New StringWriter
        oHandler.ProcessRequest(goNewContext(sPage, sQuery, oSession, oWriter))
        Return oWriter.ToString()
    End Function

    Friend Shared Function goNewContext(ByVal sPage As String, ByVal sQuery As String, ByVal oSession As HttpSessionStateContainer, ByVal oWriter As TextWriter) As HttpContext
        ' The page name becomes part of a URL under /ie50/. sQuery becomes the request's query
        ' string, which is where the pages read their fields.
        Dim oContext As New HttpContext(New HttpRequest(sPage, "http://127.0.0.1/ie50/" & sPage, sQuery), New HttpResponse(oWriter))
        ' Attaches the caller's session container to the context. Passing the same container to
        ' later calls carries the login from login.aspx over to logoff.aspx.
        SessionStateUtility.AddHttpSessionStateToContext(oContext, oSession)
        Return oContext
    End Function

    ' A value of the session as the pages see it.
    Friend Shared Function gvntSessionValue(ByVal oSession As HttpSessionStateContainer, ByVal sName As String) As Object
        ' A throwaway context is wrapped around the same container, so the value is read through
        ' HttpContext.Session just as a page would read it.
        Return goNewContext("x.aspx", "", oSession, New StringWriter).Session(sName)
    End Function

    Friend Shared Function goNewSession() As HttpSessionStateContainer
        ' The session gets a random ID, a 20-minute timeout, cookies and in-process mode. A new
        ' one per test keeps login state apart between tests.
        Return New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
    End Function

    <Theory>
    <InlineData("admin", True)>
    <InlineData("falsch", False)>
    Public Sub LoginPage(ByVal sPassword As String, ByVal bLoggedIn As Boolean)
        Dim oSession As HttpSessionStateContainer = goNewSession()
        Dim sHtml As String = gsRunPage(New dorrador.Web.LoginPage, "login.aspx", "UserName=Admin&Password=" & sPassword & "&Database=wfUser_Demo", oSession)
        ' A successful login shows the user and database line and stores a ClientInfo in the
        ' session. A refused login shows the failure text and stores no ClientInfo.
        Assert.Equal(bLoggedIn, sHtml.Contains("Angemeldet: ADMIN (wfUser_Demo)"))
        Assert.Equal(bLoggedIn, TypeOf gvntSessionValue(oSession, "ClientInfo") Is ClientInfo)
        Assert.Equal(Not bLoggedIn, sHtml.Contains("Anmeldung fehlgeschlagen"))
    End Sub

    ''' <summary>The pages say that they send UTF-8 (else a browser shows "FÃ¤llig" for "Fällig").</summary>
    <Fact>
    Public Sub PagesSendUtf8Charset()
        ' Both pages run with an empty query and a fresh session, and each must set the UTF-8
        ' content type.
        For Each oPage As IHttpHandler In New IHttpHandler() {New dorrador.Web.LoginPage, New dorrador.Web.PrintPage}
            Dim oContext As HttpContext = goNewContext("x.aspx", "", goNewSession(), New StringWriter)
            oPage.ProcessRequest(oContext)
            Assert.Equal("text/html; charset=utf-8", oContext.Response.ContentType)
        Next
    End Sub

    <Fact>
    Public Sub LogoffPageRunsLogoffHandlersAndEndsClient()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Registers RecordingHandler for System/Logoff as event row 90001, with Active set to -1.
        ' The Finally block deletes the row so later tests do not raise this handler.
        DataMethods2.glDBExecute(oCI, "INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (90001, 'System', 'Logoff', 'dorrador.Tests.Old', 'dorrador.Tests.RecordingHandler', 1, -1)", PublicEnums.wfEnumDataSources.wfSysData)
        Try
            Dim oSession As HttpSessionStateContainer = goNewSession()
            gsRunPage(New dorrador.Web.LoginPage, "login.aspx", "UserName=Admin&Password=admin&Database=wfUser_Demo", oSession)
            ' The client ID is read from the session before logoff, so the tsClients and
            ' tsClientHistory checks below can be keyed by it.
            Dim sClientID As String = CType(gvntSessionValue(oSession, "ClientInfo"), ClientInfo).sClientID
            SyncLock mcolCalls
                mcolCalls.Clear()
                Assert.Contains("Abgemeldet", gsRunPage(New dorrador.Web.LogoffPage, "logoff.aspx", "", oSession))
                ' The expected order is OnLogoff first, reporting ClientRow=True, which means the
                ' tsClients row still existed when the handler ran. OnAfter for System/Logoff
                ' comes after it.
                Assert.Equal({"OnLogoff " & sClientID & " ClientRow=True", "OnAfter System/Logoff"}, mcolCalls.ToArray())
            End SyncLock
            ' After logoff the client's tsClients row is gone and exactly one tsClientHistory row
            ' exists for it.
            Assert.Equal(0, CInt(DataParams.gvntGetParamValue(oCI, "SELECT COUNT(*) FROM tsClients WHERE ClientID=@p0", PublicEnums.wfEnumDataSources.wfSysData, 0, sClientID)))
            Assert.Equal(1, CInt(DataParams.gvntGetParamValue(oCI, "SELECT COUNT(*) FROM tsClientHistory WHERE ClientID=@p0", PublicEnums.wfEnumDataSources.wfSysData, 0, sClientID)))
        Finally
            DataMethods2.glDBDelete(oCI, "tsSysEvents", "EventID=90001", PublicEnums.wfEnumDataSources.wfSysData)
        End Try
    End Sub

    <Theory>
    <InlineData(False, "OnBefore System/Login;OnAfter System/Login")>
    <InlineData(True, "OnBefore System/Login")>
    Public Sub LoginRaisesLoginEvents(ByVal bRefuse As Boolean, ByVal sCalls As String)
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Registers RecordingHandler for System/Login as row 90002. The Finally block removes it
        ' again.
        DataMethods2.glDBExecute(oCI, "INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (90002, 'System', 'Login', 'dorrador.Tests', 'dorrador.Tests.RecordingHandler', 1, -1)", PublicEnums.wfEnumDataSources.wfSysData)
        Try
            SyncLock mcolCalls
                mcolCalls.Clear()
                RecordingHandler.gbRefuse = bRefuse
                Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
                ' The flag is reset right after the login and before any assertion, so a failing
                ' assertion cannot leave later logins refused.
                RecordingHandler.gbRefuse = False
                ' When refused, OnBefore cancels: the login returns Nothing and OnAfter is never
                ' recorded. Otherwise both OnBefore and OnAfter are recorded.
                Assert.Equal(bRefuse, oClientInfo Is Nothing)
                Assert.Equal(sCalls, String.Join(";", mcolCalls))
            End SyncLock
        Finally
            DataMethods2.glDBDelete(oCI, "tsSysEvents", "EventID=90002", PublicEnums.wfEnumDataSources.wfSysData)
        End Try
    End Sub
End Class

''' <summary>A registered event and logoff handler that writes down its calls.</summary>
Public Class RecordingHandler
    Implements ISysEvents2, IClientLogoff

    ''' <summary>
    ''' Shared switch read by OnBefore. While it is True, every OnBefore call cancels the event.
    ''' </summary>
    Public Shared gbRefuse As Boolean

    Public Sub OnBefore(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnBefore
        LoginPageTests.mcolCalls.Add("OnBefore " & sPublisher & "/" & sEventName)
        ' Setting bCancel to True is how the handler refuses the event it is called for.
        bCancel = gbRefuse
    End Sub

    Public Sub OnAfter(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnAfter
        LoginPageTests.mcolCalls.Add("OnAfter " & sPublisher & "/" & sEventName)
    End Sub

    ''' <summary>
    ''' Records nothing, so OnInfo calls never show up in mcolCalls.
    ''' </summary>
    Public Sub OnInfo(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, oParam As Object, ByRef sMsg As String) Implements ISysEvents2.OnInfo
    End Sub

    Public Sub OnLogoff(oClientInfo As ClientInfo, sClientID As String, bAutoLogoff As Boolean) Implements IClientLogoff.OnLogoff
        ' Counts the client's tsClients row at the moment the handler runs and records the result
        ' as ClientRow=True or ClientRow=False.
        LoginPageTests.mcolCalls.Add("OnLogoff " & sClientID & " ClientRow=" & (CInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tsClients WHERE ClientID=@p0", PublicEnums.wfEnumDataSources.wfSysData, 0, sClientID)) > 0))
    End Sub
End Class
