Imports Microsoft.VisualBasic
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums

''' <summary>
''' Kinds and alignments of the standard report. The report classes were written against different
''' names for the same kind; every name of a kind has that kind's value. A namespace, not a module:
''' files importing dorrador.Sys.Data write PublicEnums.X for the data enums. Projects whose files
''' use the names bare import this namespace at project level.
''' </summary>
Namespace Global.dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums

    ''' <summary>Which info string the report engine asks for.</summary>
    Public Enum wfEnumRptInfoStrings
        ' 0: the message shown instead of rows when the page count is 0
        wfRptInfoMessage = 0
        wfInfoIfEmpty = 0
        wfParams = 0
        wfInfoString0 = 0
        ' 1: the caption of the group whose RptGroupValue the params carry
        wfRptInfoGroupName = 1
        GROUPHEADER = 1
        wfRptFooter = 1
        wfGroupHeader = 1
        wfRptInfoCurrentGroup = 1
        wfInfoAlways = 1
        RPT_INFO_Footer2 = 1
        wfRptGroupLabel = 1
        wfCaption = 1
        grRptGroupInfoText = 1
        wfInfoString = 1
        wfInfoString1 = 1
        GroupTotals = 1
    End Enum

    ''' <summary>Alignment of a header or footer item.</summary>
    Public Enum wfEnumAligns
        wfAlignLeft = 0
        wfRptAlignLeft = 0
        wfAlignRight = 1
        WF_ALG_RIGHT = 1
        wfRight = 1
        wfRptAlignRight = 1
        wfAlignCenter = 2
    End Enum

End Namespace

Namespace Global.dorrador.BusinessTasks.Reporting.wfIRptInterface

    ''' <summary>
    ''' A report of the standard report page. The engine calls glGetRptPageCount first (0 pages: it shows
    ''' the message info string), then grsGetRptBody for a page (-1 = all rows) on the same instance, asks
    ''' for the group caption whenever the body's RptGroupValue changes (params carry RptGroupValue), for
    ''' the group footer at the end of a group and the report footer at the end.
    ''' </summary>
    Public Interface IRptInterface
        Function gsGetRptCaption(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String
        Function gsGetRptInfoString(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String
        Function goGetRptHeader(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As clsRptHeader
        Function grsGetRptBody(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Recordset
        Function goGetRptFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As clsRptFooter
        Function goGetRptGroupFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As clsRptFooter
        Function glGetRptPageCount(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer
    End Interface

    ''' <summary>One column head: width ("80", "*", "27%"), text, alignment.</summary>
    Public Class clsRptHeaderItem
        Public sWidth As String
        Public sDesc As String
        Public nAlign As wfEnumAligns
        Public sName As String
        Public lFormat As Integer
    End Class

    ''' <summary>The column heads of a report, in the order of the visible body columns.</summary>
    Public Class clsRptHeader
        Private mcolItems As New Collection

        Public Function gbTranslateDescriptions(ByVal oClientInfo As ClientInfo, Optional ByVal sLanguage As String = "", Optional ByVal sEdition As String = "*") As Boolean
            For Each oItem As clsRptHeaderItem In mcolItems
                oItem.sDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, oItem.sDesc)
            Next
            Return True
        End Function

        Public Sub gAddItem(ByVal sWidth As String, ByVal sDesc As String, Optional ByVal AddItemAlign As wfEnumAligns = wfEnumAligns.wfAlignLeft, Optional ByVal sName As String = "", Optional ByVal lFormat As Integer = 0)
            Dim oItem As New clsRptHeaderItem
            oItem.sWidth = sWidth
            oItem.sDesc = sDesc
            oItem.nAlign = AddItemAlign
            oItem.sName = sName
            oItem.lFormat = lFormat
            mcolItems.Add(oItem)
        End Sub

        ''' <summary>The items, 1-based.</summary>
        Public Function gcolGetItems() As Collection
            Return mcolItems
        End Function
    End Class

    ''' <summary>One footer cell: text and alignment (sName names the value for print templates).</summary>
    Public Class clsRptFooterItem
        Public sName As String = ""
        Public sDesc As String
        Public nAlign As wfEnumAligns
    End Class

    ''' <summary>A footer line of cells, one per visible body column.</summary>
    Public Class clsRptFooter
        Private mcolItems As New Collection

        Public Sub gAddItem(ByVal sDesc As String, Optional ByVal nAlign As wfEnumAligns = wfEnumAligns.wfAlignLeft)
            Dim oItem As New clsRptFooterItem
            oItem.sDesc = sDesc
            oItem.nAlign = nAlign
            mcolItems.Add(oItem)
        End Sub

        ''' <summary>The items, 1-based.</summary>
        Public Function gcolGetItems() As Collection
            Return mcolItems
        End Function
    End Class

End Namespace
