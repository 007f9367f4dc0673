Imports System.Web
Imports dorrador.Sys.Data

''' <summary>The web application: prepares the databases when it starts; a session that ends logs its clients off (login page and portal).</summary>
Public Class [Global]
    Inherits HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        DatabaseSetup.gbEnsureDatabases(IO.Path.Combine(HttpRuntime.BinDirectory, "sql"))
    End Sub

    Protected Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        For Each sKey As String In {LoginPage.gsSessionKey, CMSPage.gsSessionKey}
            Dim oClientInfo As ClientInfo = TryCast(Session(sKey), ClientInfo)
            If oClientInfo IsNot Nothing Then ClientLogin.gbLogoff(oClientInfo, True)
        Next
    End Sub
End Class
