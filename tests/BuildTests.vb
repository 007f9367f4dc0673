Imports Xunit

Public Class BuildTests
    <Fact>
    Public Sub WebStartClassLoads()
        Assert.Equal("dorrador.Web.Global", GetType(dorrador.Web.Global).FullName)
    End Sub
End Class
