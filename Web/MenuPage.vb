Imports System.Collections.Specialized
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

''' <summary>
''' ie50/system/menu.aspx, the navigation menu. Without ParentNodeID: the entries of the menu file
''' ie50/system/menu.xml, whose text the handlers of the after-event "GetMenu" of "Menu" may rewrite (009's
''' edition tags of the production entries), shown when the user holds their edition or they name none; then
''' the top nodes of the menu tree. With ?ParentNodeID=&lt;id&gt; (ParentNodeData, UserData): the nodes that the
''' handlers of the after-event "GetNodes" of "Menu" give below that node (001's custom reports); a node with
''' children links to this page again, the others to the page their data names ("url$;$key$;$0").
''' </summary>
Public Class MenuPage
    Implements IHttpHandler, IRequiresSessionState

    Public Const gsEventPublisher As String = "Menu"
    Public Const gsEventGetMenu As String = "GetMenu"
    Public Const gsEventGetNodes As String = "GetNodes"

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = PageParams.goGetClientInfo(oContext)
        If oClientInfo Is Nothing Then Return
        oContext.Response.Write(gsRender(oClientInfo, oContext.Request.QueryString))
    End Sub

    ''' <summary>The page for the request parameters oParams.</summary>
    Public Shared Function gsRender(ByVal oClientInfo As ClientInfo, ByVal oParams As NameValueCollection) As String
        Dim oHtml As New StringBuilder
        oHtml.Append("<html><head><meta charset=""utf-8""><title>" & HttpUtility.HtmlEncode(Dictionary.gsTranslate(oClientInfo, "Menü")) & "</title></head><body><ul class=""menu"">")
        If oParams("ParentNodeID") Is Nothing Then
            Dim sMenu As String = IO.File.ReadAllText(IO.Path.Combine(oClientInfo.sAppPath, "ie50", "system", "menu.xml"))
            Dim sMsg As String = ""
            SysEvents.gbRaiseAfterEventObject(oClientInfo, gsEventPublisher, gsEventGetMenu, sMenu, Nothing, sMsg)
            If sMsg <> "" Then sMenu = sMsg
            Dim oXml As New XmlDocument
            oXml.LoadXml(sMenu)
            For Each oEntry As XmlNode In oXml.SelectNodes("//ENTRY")
                Dim sEdition As String = If(oEntry.SelectSingleNode("EDITION")?.InnerText, "")
                If sEdition = "" OrElse Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, sEdition) Then
                    mAppendLink(oHtml, oClientInfo.sWebPageRoot & "/" & oEntry.SelectSingleNode("URL").InnerText, Dictionary.gsTranslate(oClientInfo, oEntry.SelectSingleNode("TEXT").InnerText))
                End If
            Next
        End If

        Dim oParam As New Sys.Tools.DynamicObject
        Dim colNodes As New Sys.Tools.Collection
        oParam.Prop("ParentNodeID") = If(oParams("ParentNodeID"), "")
        oParam.Prop("ParentNodeData") = If(oParams("ParentNodeData"), "")
        oParam.Prop("UserData") = If(oParams("UserData"), "")
        oParam.Prop("Nodes") = colNodes
        SysEvents.gbRaiseAfterEventObject(oClientInfo, gsEventPublisher, gsEventGetNodes, "", oParam)
        For Each oNode As FrontendSystem.AspTools.AspTreeViewNode In colNodes
            If oNode.bHasChildren Then
                mAppendLink(oHtml, "menu.aspx?ParentNodeID=" & HttpUtility.UrlEncode(oNode.sID) & If(oNode.sData = "", "", "&ParentNodeData=" & HttpUtility.UrlEncode(oNode.sData)), oNode.sText)
            Else
                mAppendLink(oHtml, oClientInfo.sWebPageRoot & "/" & Split(oNode.sData, "$;$")(0), oNode.sText)
            End If
        Next
        oHtml.Append("</ul></body></html>")
        Return oHtml.ToString()
    End Function

    Private Shared Sub mAppendLink(ByVal oHtml As StringBuilder, ByVal sUrl As String, ByVal sText As String)
        oHtml.Append("<li><a href=""" & HttpUtility.HtmlAttributeEncode(sUrl) & """>" & HttpUtility.HtmlEncode(sText) & "</a></li>")
    End Sub
End Class
