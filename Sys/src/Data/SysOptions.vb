Imports dorrador.Sys.Tools

Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' Options of an installed application (instance), kept in the machine registry under
    ''' Software\dorrador\&lt;application&gt;\Options (database server, admin login, web root, ...).
    ''' </summary>
    Public Class SysOptions

        ''' <summary>The value of one option of the application, "" when it is not set.</summary>
        Public Shared Function sOption(ByVal sName As String, ByVal sAppName As String) As String
            Dim sValue As String = ""
            RegistryFunctions.gbGetRegistryValueString(sAppName & "\Options", sName, sValue, True, "")
            Return sValue
        End Function

        ''' <summary>The program's URL for calls outside a request: the appSetting WebRootName, which the start sets.</summary>
        Public Shared gsWebRootSetting As String = Global.System.Environment.ExpandEnvironmentVariables(If(Global.System.Configuration.ConfigurationManager.AppSettings("WebRootName"), ""))

        ''' <summary>
        ''' Public URL root of the web application without a trailing slash: the option
        ''' WebRootName (WebRootNameSSL for https), else the root of the current request, else gsWebRootSetting.
        ''' </summary>
        Public Shared Function sWebRootName(Optional ByVal bSSL As Boolean = False, Optional ByVal sAppName As String = "") As String
            Dim sRoot As String = sOption(If(bSSL, "WebRootNameSSL", "WebRootName"), sAppName)
            If sRoot = "" AndAlso bSSL Then sRoot = sOption("WebRootName", sAppName)
            If sRoot = "" AndAlso Global.System.Web.HttpContext.Current IsNot Nothing Then
                Dim oRequest As Global.System.Web.HttpRequest = Global.System.Web.HttpContext.Current.Request
                sRoot = oRequest.Url.Scheme & "://" & oRequest.Url.Authority & oRequest.ApplicationPath
            End If
            If sRoot = "" Then sRoot = If(String.IsNullOrEmpty(gsWebRootSetting), "http://localhost", gsWebRootSetting)
            If bSSL AndAlso sRoot.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then sRoot = "https://" & sRoot.Substring(7)
            Return sRoot.TrimEnd("/"c)
        End Function

        ''' <summary>True when the application runs in-house (option Inhouse true / -1), i.e. may write into its own folders.</summary>
        Public Shared Function bInhouse(ByVal sAppName As String) As Boolean
            Dim sValue As String = LCase(sOption("Inhouse", sAppName))
            Return sValue = "true" Or sValue = "-1" Or sValue = "1"
        End Function

    End Class

End Namespace
