Namespace Global.dorrador.FrontendSystem.AspTools

    ''' <summary>
    ''' One node of the navigation tree. Menu event handlers add nodes to the Nodes collection of the
    ''' menu event; the menu page shows sText, opens sData ("url$;$key$;$flag") and loads the children
    ''' of a node with bHasChildren when it is expanded.
    ''' </summary>
    Public Class AspTreeViewNode
        Public sID As String
        Public sText As String
        Public bHasChildren As Boolean
        Public bExpanded As Boolean
        Public sData As String = ""
        Public sImage As String = ""

        Public Sub New(ByVal sNodeID As String, ByVal sNodeText As String, ByVal bNodeHasChildren As Boolean, ByVal bNodeExpanded As Boolean)
            sID = sNodeID
            sText = sNodeText
            bHasChildren = bNodeHasChildren
            bExpanded = bNodeExpanded
        End Sub
    End Class

End Namespace
