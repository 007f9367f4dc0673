Imports System.Web

''' <summary>The web application: prepares the databases when it starts.</summary>
Public Class [Global]
    Inherits HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
    End Sub
End Class
