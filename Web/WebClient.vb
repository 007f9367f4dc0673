Imports dorrador.Sys.Data

''' <summary>The client of the public pages: the portal user "WebShop" (password "web"), logged in as the CMS does it.</summary>
Public Module WebClient

    Public Function goPortalClientInfo() As ClientInfo
        Dim oClientInfo As ClientInfo = ClientInfoMethods.goCreateClientInfo("WebShop", Sys.Tools.StringFunctions.gsEncryptString("web"), "dorrador")
        If oClientInfo Is Nothing Then Return Nothing
        ClientLogin.gbInitLogin(oClientInfo)
        Return oClientInfo
    End Function

End Module
