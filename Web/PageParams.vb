Imports System.Web
Imports dorrador.Sys.Data

''' <summary>Request values of the pages that carry XML (dialog params): read without request validation.</summary>
Public Module PageParams

    ''' <summary>The content type of the pages: UTF-8 with its charset (without it browsers guess Latin-1).</summary>
    Public Const gsContentTypeHtml As String = "text/html; charset=utf-8"

    ''' <summary>The posted value, else the query value; "" when neither is there.</summary>
    Public Function gsParam(ByVal oContext As HttpContext, ByVal sName As String) As String
        Dim sValue As String = oContext.Request.Unvalidated.Form(sName)
        If sValue Is Nothing Then sValue = oContext.Request.Unvalidated.QueryString(sName)
        Return If(sValue, "")
    End Function

    ''' <summary>The query and posted values (posted ones first, as gsParam reads them), unvalidated.</summary>
    Public Function gcolParams(ByVal oContext As HttpContext) As Collections.Specialized.NameValueCollection
        Dim colParams As New Collections.Specialized.NameValueCollection(oContext.Request.Unvalidated.QueryString)
        For Each sName As String In oContext.Request.Unvalidated.Form.AllKeys
            colParams(sName) = oContext.Request.Unvalidated.Form(sName)
        Next
        Return colParams
    End Function

    ''' <summary>The client that the login page keeps in the session under "ClientInfo"; when nobody is
    ''' logged in, Nothing, with a link to the login page written (status 401).</summary>
    Public Function goGetClientInfo(ByVal oContext As HttpContext) As ClientInfo
        Dim oClientInfo As ClientInfo = Nothing
        If oContext.Session IsNot Nothing Then oClientInfo = TryCast(oContext.Session("ClientInfo"), ClientInfo)
        oContext.Response.ContentType = gsContentTypeHtml
        If oClientInfo Is Nothing Then
            oContext.Response.StatusCode = 401
            oContext.Response.Write("<html><body><a href=""/ie50/login.aspx"">Login</a></body></html>")
        End If
        Return oClientInfo
    End Function

End Module
