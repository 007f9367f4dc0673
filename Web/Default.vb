Imports System.Web

''' <summary>The start page: names the program and links the login.</summary>
Public Class DefaultPage
    Implements IHttpHandler

    ''' <summary>
    ''' The page writes only fixed text, so one instance can serve all requests.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        oContext.Response.ContentType = PageParams.gsContentTypeHtml
        ' The link is relative, so it resolves against the folder of the requested page; from the
        ' site root it reaches ie50/login.aspx.
        oContext.Response.Write("<html><head><title>dorrador ERP</title></head><body><h1>dorrador ERP</h1><a href=""ie50/login.aspx"">Login</a></body></html>")
    End Sub
End Class
