Imports System.Web
Imports dorrador.Sys.Data

''' <summary>The web application: prepares the databases when it starts; a session that ends logs its client off.</summary>
Public Class [Global]
    Inherits HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        DatabaseSetup.gbEnsureDatabases(IO.Path.Combine(HttpRuntime.BinDirectory, "sql"))
    End Sub

    Protected Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        Dim oClientInfo As ClientInfo = TryCast(Session(LoginPage.gsSessionKey), ClientInfo)
        If oClientInfo IsNot Nothing Then ClientLogin.gbLogoff(oClientInfo, True)
    End Sub
End Class
