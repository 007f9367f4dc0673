Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports Xunit

' Part 006: portal pages from CMS/CMS.aspx on the seeded portal and the CMS functions called as a library.
<Collection("Core")>
Public Class CMSTests
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    Private Shared Function msPage(ByVal sQuery As String, Optional ByVal sForm As String = Nothing) As String
        Return gsRunPage(New dorrador.Web.CMSPage, "/CMS/CMS.aspx", sQuery, sForm)
    End Function

    <Theory>
    <InlineData("SiteID=1", "Willkommen im Portal")>
    <InlineData("SiteID=2", "Unsere Produkte")>
    <InlineData("", "Willkommen im Portal")>
    Public Sub PageRendersLayoutMenuAndContent(ByVal sQuery As String, ByVal sContent As String)
        Dim sHtml As String = msPage(sQuery)
        Assert.True(sHtml.Contains(sContent), sHtml)
        Assert.Contains("CMS.aspx?SiteID=2"">Produkte</a>", sHtml)
    End Sub

End Class
