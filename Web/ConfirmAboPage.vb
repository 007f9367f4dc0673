Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.ASPRegistration

''' <summary>
''' ie50/useraccounts/register/confirmAbo.aspx?HostingID=&lt;guid&gt;: the confirmation link of a subscription
''' (ToolFunctions.lEvalConfirmLink); a first confirmation provisions the master user of the hosted
''' database (DatabaseUser.gsAddNewMasterUser). Works with the portal's client ("WebShop").
''' </summary>
Public Class ConfirmAboPage
    Implements IHttpHandler

    ''' <summary>
    ''' The handler holds no fields, and each call gets its own client through gsConfirm, so one
    ''' instance can serve every request.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        oContext.Response.ContentType = PageParams.gsContentTypeHtml
        ' The result may be the text returned by gsAddNewMasterUser, so it is HTML-encoded before
        ' going into the page. The element with id Result puts it at a fixed place in the page.
        oContext.Response.Write("<html><head><title>Registrierung</title></head><body><p id=""Result"">" & HttpUtility.HtmlEncode(gsConfirm(oContext, oContext.Request.QueryString("HostingID"))) & "</p></body></html>")
    End Sub

    ''' <summary>
    ''' It is Shared and needs the context only for the application path, so it also runs with
    ''' oContext Nothing. It returns "Login failed", the translated invalid-link text, the
    ''' translated success text, or the message from gsAddNewMasterUser.
    ''' </summary>
    Public Shared Function gsConfirm(ByVal oContext As HttpContext, ByVal sGuid As String) As String
        Dim oClientInfo As ClientInfo = Nothing
        ' Each call logs the portal client in afresh, and the Finally below logs it off again.
        oClientInfo = WebClient.goPortalClientInfo()
        If oClientInfo Is Nothing Then Return "Login failed"
        If oClientInfo.sAppPath = "" AndAlso oContext IsNot Nothing Then oClientInfo.sAppPath = oContext.Request.PhysicalApplicationPath
        Try
            ' A missing HostingID becomes "", so lEvalConfirmLink always gets a string. A result
            ' of 0 or below is treated as an unknown or already used link.
            Dim lHostingID As Integer = ToolFunctions.lEvalConfirmLink(oClientInfo, If(sGuid, ""))
            If lHostingID <= 0 Then Return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Registrierungslink ist ungültig oder wurde bereits verwendet.")
            Dim oUser As New DatabaseUser
            ' Only the exact string "OK" counts as success; any other text is passed on to the
            ' page as it is.
            Dim sResult As String = oUser.gsAddNewMasterUser(oClientInfo, oClientInfo.oClientProperties.sCurrentDatabase, lHostingID, True)
            If sResult = "OK" Then Return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ihre Registrierung wurde bestätigt. Die Zugangsdaten wurden Ihnen per E-Mail zugesandt.")
            Return sResult
        Finally
            ' This runs on every path after a successful login: the invalid link, a failed user
            ' creation, success, and an escaping exception.
            ClientLogin.gbLogoff(oClientInfo)
        End Try
    End Function
End Class
