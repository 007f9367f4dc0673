Imports System.Web
Imports System.Web.SessionState
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

''' <summary>
''' ie50/login.aspx: the login form (user, password, database). A posted login goes through the framework's
''' login (Sys.Main.Tools.goLoginUser: tsUsers check, login events); the ClientInfo is kept in the session.
''' </summary>
Public Class LoginPage
    Implements IHttpHandler, IRequiresSessionState

    ''' <summary>
    ''' PageParams.goGetClientInfo reads the same literal "ClientInfo", while LogoffPage and
    ''' Global.Session_End use this constant, so a change here must be made in all of them.
    ''' </summary>
    Public Const gsSessionKey As String = "ClientInfo"

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Request(...) looks in the query string as well as in posted fields, so a login can also
        ' arrive by query. An empty user name skips the login and just shows the form.
        Dim sUser As String = If(oContext.Request("UserName"), "")
        Dim sDatabase As String = If(oContext.Request("Database"), "")
        Dim sMessage As String = ""
        oContext.Response.ContentType = PageParams.gsContentTypeHtml
        If sUser <> "" Then
            ' Nothing means the login failed. The password is passed straight through and not kept
            ' by this page.
            Dim oClientInfo As ClientInfo = dorrador.Sys.Main.Tools.goLoginUser(sUser, If(oContext.Request("Password"), ""), sDatabase, "dorrador", 0, Date.MinValue, 0)
            If oClientInfo IsNot Nothing Then
                ' Trailing separators are trimmed so later joins add exactly one: "C:\site\"
                ' becomes "C:\site", and sDocPath then becomes "C:\site\CustomUpload".
                oClientInfo.sAppPath = If(HttpRuntime.AppDomainAppPath, oClientInfo.sAppPath).TrimEnd("\"c, "/"c)
                oClientInfo.sDocPath = IO.Path.Combine(oClientInfo.sAppPath, "CustomUpload")
                ' "/" becomes "" and "/erp/" becomes "/erp", so callers can append "/" & path, as
                ' MenuPage does.
                oClientInfo.sWebPageRoot = If(HttpRuntime.AppDomainAppVirtualPath, "").TrimEnd("/"c)
                ' Storing the client here is what lets goGetClientInfo find it on later pages.
                ' Without a session the login succeeds but is not kept past this response.
                If oContext.Session IsNot Nothing Then oContext.Session(gsSessionKey) = oClientInfo
                oContext.Response.Write("<html><head><title>dorrador ERP</title></head><body><p id=""login"">" & Dictionary.gsTranslate(oClientInfo, "Angemeldet") & ": " &
                    HttpUtility.HtmlEncode(oClientInfo.oClientProperties.sCurrentUser) & " (" & HttpUtility.HtmlEncode(oClientInfo.oClientProperties.sCurrentDatabase) & ")</p>" &
                    "<a href=""system/menu.aspx"">" & Dictionary.gsTranslate(oClientInfo, "Menü") & "</a> <a href=""logoff.aspx"">" & Dictionary.gsTranslate(oClientInfo, "Abmelden") & "</a></body></html>")
                Return
            End If
            ' It is translated with Nothing because no client exists yet. The same message covers
            ' a wrong user, password or database.
            sMessage = Dictionary.gsTranslate(Nothing, "Anmeldung fehlgeschlagen: Benutzer, Kennwort oder Datenbank ist falsch.")
        End If
        ' The user and database are written back with attribute encoding so the form keeps them
        ' after a failed attempt, while the password field is always left empty.
        oContext.Response.Write("<html><head><title>dorrador ERP - " & Dictionary.gsTranslate(Nothing, "Anmeldung") & "</title></head><body>" &
            If(sMessage = "", "", "<p id=""error"">" & HttpUtility.HtmlEncode(sMessage) & "</p>") &
            "<form method=""post"" action=""login.aspx"">" &
            "<label>" & Dictionary.gsTranslate(Nothing, "Benutzer") & " <input name=""UserName"" value=""" & HttpUtility.HtmlAttributeEncode(sUser) & """/></label> " &
            "<label>" & Dictionary.gsTranslate(Nothing, "Kennwort") & " <input type=""password"" name=""Password""/></label> " &
            "<label>" & Dictionary.gsTranslate(Nothing, "Datenbank") & " <input name=""Database"" value=""" & HttpUtility.HtmlAttributeEncode(sDatabase) & """/></label> " &
            "<input type=""submit"" value=""" & Dictionary.gsTranslate(Nothing, "Anmelden") & """/></form></body></html>")
    End Sub
End Class

''' <summary>ie50/logoff.aspx: logs the session's client off (IClientLogoff handlers, logoff event) and ends the session.</summary>
Public Class LogoffPage
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        oContext.Response.ContentType = PageParams.gsContentTypeHtml
        Dim oClientInfo As ClientInfo = Nothing
        ' TryCast yields Nothing for a missing value or one of another type, so a request without
        ' a login only shows the logged-off page.
        If oContext.Session IsNot Nothing Then oClientInfo = TryCast(oContext.Session(LoginPage.gsSessionKey), ClientInfo)
        If oClientInfo IsNot Nothing Then
            ' False is passed here and True in Global.Session_End. Removing the key before Abandon
            ' keeps Session_End from finding this client and logging it off a second time.
            ClientLogin.gbLogoff(oClientInfo, False)
            oContext.Session.Remove(LoginPage.gsSessionKey)
            oContext.Session.Abandon()
        End If
        ' oClientInfo may still be Nothing here, the same way LoginPage translates with Nothing
        ' before anyone is logged in.
        oContext.Response.Write("<html><head><title>dorrador ERP</title></head><body><p id=""logoff"">" & Dictionary.gsTranslate(oClientInfo, "Abgemeldet.") & "</p><a href=""login.aspx"">" & Dictionary.gsTranslate(oClientInfo, "Anmelden") & "</a></body></html>")
    End Sub
End Class
