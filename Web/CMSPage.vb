Imports System.Web
Imports System.Web.SessionState
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

''' <summary>
''' CMS/CMS.aspx: renders a portal page. The portal's client ("WebShop") is made as the CMS does it
''' (ASPCMSFunctions.gbGetGlobalClientInfo) and kept in the session, so the CMS state (client values)
''' lasts from page to page; ASPCMSMain.gbWriteTable writes the page for the request. The pages the robot
''' indexing writes below CMS/ are mapped to this handler too (web.config).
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
        ' A page the robot indexing wrote (CMS/<portal folder>/[<group>/]<page>.aspx) shows the site and group of its tdCMSDirectPage row.
        Dim lSiteID, lSiteGroupID As Integer
        Dim sPage As String = IO.Path.GetFileNameWithoutExtension(oContext.Request.FilePath)
        If String.Compare(sPage, "CMS", True) <> 0 Then
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT SiteID, SiteGroupID FROM tdCMSDirectPage WHERE PageName=@p0 AND DatabaseName=@p1",
                wfEnumDataSources.wfSourceDBMaster, sPage, oClientInfo.oClientProperties.sCurrentDatabase(False))
            If Not rs.EOF Then
                lSiteID = rs.Fields("SiteID").lValue
                lSiteGroupID = rs.Fields("SiteGroupID").lValue
            End If
            rs.Close()
        End If
        Dim oMain As New ASPCMSMain
        oMain.gbWriteTable(oClientInfo, oContext.Request, oContext.Server, oContext.Response, lSiteID, lSiteGroupID)
    End Sub
End Class
