Imports System.Web
Imports System.Web.SessionState
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

''' <summary>
''' CMS/CMS.aspx: renders a portal page. The portal's client ("WebShop") is made as the CMS does it
''' (ASPCMSFunctions.gbGetGlobalClientInfo) and kept in the session, so the CMS state (client values)
''' lasts from page to page; ASPCMSMain.gbWriteTable writes the page for the request.
''' </summary>
Public Class CMSPage
    Implements IHttpHandler, IRequiresSessionState

    Public Const gsSessionKey As String = "CMSClientInfo"

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = Nothing
        If oContext.Session IsNot Nothing Then oClientInfo = TryCast(oContext.Session(gsSessionKey), ClientInfo)
        oContext.Response.ContentType = PageParams.gsContentTypeHtml
        If Not ASPCMSFunctions.gbGetGlobalClientInfo(oClientInfo, "dorrador") Then
            oContext.Response.StatusCode = 500
            oContext.Response.Write("Portal client could not log in")
            Return
        End If
        If oClientInfo.sAppPath = "" Then oClientInfo.sAppPath = oContext.Request.PhysicalApplicationPath
        If oContext.Session IsNot Nothing Then oContext.Session(gsSessionKey) = oClientInfo
        Dim oMain As New ASPCMSMain
        oMain.gbWriteTable(oClientInfo, oContext.Request, oContext.Server, oContext.Response)
    End Sub
End Class
