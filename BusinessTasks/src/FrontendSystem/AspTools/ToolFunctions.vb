Imports System.Web

Namespace Global.dorrador.FrontendSystem.AspTools

    ''' <summary>Helpers of the ASP.NET front end around the request.</summary>
    Public Class ToolFunctions

        ''' <summary>True when the request came in over https (directly or through the front web server).</summary>
        Public Shared Function gbSSLRequest(ByVal oRequest As HttpRequest) As Boolean
            If oRequest Is Nothing Then Return False
            If oRequest.IsSecureConnection Then Return True
            If LCase(oRequest.ServerVariables("HTTPS") & "") = "on" Then Return True
            Return LCase(oRequest.Headers("X-Forwarded-Proto") & "") = "https"
        End Function

        ''' <summary>Encodes a text for use as a value in a URL query.</summary>
        Public Shared Function gsEncodeStringURL(ByVal sText As String) As String
            Return HttpUtility.UrlEncode(If(sText, ""))
        End Function

    End Class

End Namespace
