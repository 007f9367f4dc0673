Imports dorrador.Sys.Data
Imports Xunit

''' <summary>Part 009: the menu-text event handler, run by the framework's dispatcher.</summary>
<Collection("Core")>
Public Class PPSMenuEventTests
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    <Fact>
    Public Sub MenuTextFollowsPPSSettings()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim sMsg As String = ""

        ' UsePPSOrders is set, ShowAOP is not; HideOldPPS is not set, but no old production orders exist.
        Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "Menu", "GetMenu", "<M><EDITION>ShowAOP</EDITION><EDITION>HidePPS</EDITION><EDITION>CRM</EDITION></M>", Nothing, sMsg))

        Assert.Equal("<M><EDITION>PPS</EDITION><EDITION>PPS</EDITION><EDITION>CRM</EDITION></M>", sMsg)
    End Sub

End Class
