Imports System.Text
Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums

''' <summary>
''' ie50/system/reporting/report.aspx, the standard report page: ?Report=&lt;tsReportingPage name&gt;,
''' DlgParams (posted dialog XML) and Page. Creates the report class the reporting page names, asks it
''' for the page count (0: its message), then shows caption, header, the page's body rows with group
''' captions and group footers, the report footer on the last page, and the page count.
''' </summary>
Public Class ReportPage
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = PageParams.goGetClientInfo(oContext)
        If oClientInfo Is Nothing Then Return

        ' Missing parameters become empty strings; an empty DlgParams becomes an empty root
        ' element, so the reports and msParamsWithGroup always get a document with a closing tag.
        Dim sReport As String = If(PageParams.gsParam(oContext, "Report"), "")
        Dim sParams As String = If(PageParams.gsParam(oContext, "DlgParams"), "")
        If sParams = "" Then sParams = "<DlgParams></DlgParams>"
        Dim lPage As Integer = DataTypeFunctions.glCInt(PageParams.gsParam(oContext, "Page"))
        ' Only the lower bound is applied here; gsRenderReport clamps the upper bound once the
        ' page count is known.
        If lPage < 1 Then lPage = 1

        Dim oReport As IRptInterface = goCreateReport(oClientInfo, sReport)
        ' Nothing when no tsReportingPage row matches, the row has no component, or the created
        ' object is not an IRptInterface.
        If oReport Is Nothing Then
            oContext.Response.StatusCode = 404
            oContext.Response.Write("<html><body>" & HttpUtility.HtmlEncode(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bericht nicht gefunden")) & ": " & HttpUtility.HtmlEncode(sReport) & "</body></html>")
            Return
        End If
        oContext.Response.Write(gsRenderReport(oClientInfo, oReport, sReport, sParams, lPage))
    End Sub

    ''' <summary>The report class named by the tsReportingPage row (as the print engine builds the name).</summary>
    Public Shared Function goCreateReport(ByVal oClientInfo As ClientInfo, ByVal sReportingName As String) As IRptInterface
        Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT BusinessComponent, BusinessTask, BusinessTaskFullName FROM tsReportingPage WHERE ReportingName=@p0", PublicEnums.wfEnumDataSources.wfSystemDS, sReportingName)
        If rs.EOF Then Return Nothing
        Dim sComponent As String = rs("BusinessComponent").sValue
        Dim sTask As String = rs("BusinessTask").sValue
        Dim sFullName As String = rs("BusinessTaskFullName").sValue
        ' The three values are read into strings before the recordset is closed.
        rs.Close()
        If sComponent = "" Then Return Nothing
        ' With no stored full name, the class name is built from component and task; a component
        ' starting with "wfRpt" (any case) loses those five letters. Example: "wfRptSales" and
        ' "clsList" give "dorrador.BusinessTasks.Reporting.Sales.clsList", while "Stock" gives
        ' "dorrador.BusinessTasks.Reporting.Stock.clsList".
        If sFullName = "" Then
            If LCase(Left(sComponent, 5)) = "wfrpt" Then
                sFullName = "dorrador.BusinessTasks.Reporting." & Mid(sComponent, 6) & "." & sTask
            Else
                sFullName = "dorrador.BusinessTasks.Reporting." & sComponent & "." & sTask
            End If
        End If
        ' TryCast yields Nothing when the created object does not implement IRptInterface, so the
        ' caller answers 404.
        Return TryCast(BasicFunctions.CreateObject(sComponent, sFullName), IRptInterface)
    End Function

    ''' <summary>Params with the group value added, as the reports read it for their group caption.</summary>
    Private Shared Function msParamsWithGroup(ByVal sParams As String, ByVal sGroupValue As String) As String
        ' The value is HTML-encoded so characters such as & or < in a group value keep the params
        ' parseable.
        Dim sTag As String = "<RptGroupValue>" & HttpUtility.HtmlEncode(sGroupValue) & "</RptGroupValue>"
        ' The tag goes in front of the last closing tag, normally the root's end. Example:
        ' "<DlgParams><A>1</A></DlgParams>" with group "X" becomes
        ' "<DlgParams><A>1</A><RptGroupValue>X</RptGroupValue></DlgParams>"; without any "</" it
        ' is appended at the end.
        Dim lPos As Integer = sParams.LastIndexOf("</")
        If lPos < 0 Then Return sParams & sTag
        Return sParams.Substring(0, lPos) & sTag & sParams.Substring(lPos)
    End Function

    ''' <summary>Info strings carry $Entity...$ and $PageBreak$ markers for the engine.</summary>
    Private Shared Function msInfoHtml(ByVal sInfo As String) As String
        ' Any number of $PageBreak$ markers become one page-break div in front of the text, and
        ' $Entity…$ markers are removed; "Total$PageBreak$" yields the div followed by "Total".
        Dim bPageBreak As Boolean = sInfo.Contains("$PageBreak$")
        sInfo = sInfo.Replace("$PageBreak$", "")
        sInfo = Text.RegularExpressions.Regex.Replace(sInfo, "\$Entity\w*\$", "")
        Return If(bPageBreak, "<div style=""page-break-before:always""></div>", "") & sInfo
    End Function

    Private Shared Function msCell(ByVal vntValue As Object) As String
        If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return ""
        If TypeOf vntValue Is Decimal OrElse TypeOf vntValue Is Double OrElse TypeOf vntValue Is Single Then
            ' Floating values go through Decimal and show at most four decimals without trailing
            ' zeros in the current culture: 12.5 gives "12.5", 3.14159 gives "3.1416", 2.0 gives
            ' "2".
            Return CDec(vntValue).ToString("0.####")
        End If
        ' Dates show only the current culture's short date; the time part is dropped.
        If TypeOf vntValue Is Date Then Return CDate(vntValue).ToShortDateString()
        Return CStr(vntValue)
    End Function

    Private Shared Function msAlign(ByVal nAlign As wfEnumAligns) As String
        Select Case nAlign
            Case wfEnumAligns.wfAlignRight : Return " align=""right"""
            Case wfEnumAligns.wfAlignCenter : Return " align=""center"""
            ' Left and any other alignment add no attribute, leaving the browser default.
            Case Else : Return ""
        End Select
    End Function

    Private Shared Sub mFooterRow(ByVal oHtml As StringBuilder, ByVal oFooter As clsRptFooter, ByVal sClass As String)
        ' A report without a footer adds no row.
        If oFooter Is Nothing Then Return
        oHtml.Append("<tr class=""" & sClass & """>")
        For Each oItem As clsRptFooterItem In oFooter.gcolGetItems()
            ' Descriptions are written unencoded, so a footer item may carry markup.
            oHtml.Append("<td" & msAlign(oItem.nAlign) & ">" & oItem.sDesc & "</td>")
        Next
        oHtml.Append("</tr>")
    End Sub

    ''' <summary>One page of the report as HTML.</summary>
    Public Shared Function gsRenderReport(ByVal oClientInfo As ClientInfo, ByVal oReport As IRptInterface, ByVal sReport As String, ByVal sParams As String, ByVal lPage As Integer) As String
        Dim oHtml As New StringBuilder
        Dim sInfoText As String = ""
        ' The page count is asked first; the info text shown under the caption comes back through
        ' sInfoText.
        Dim lPages As Integer = oReport.glGetRptPageCount(oClientInfo, sParams, sInfoText)
        Dim sCaption As String = oReport.gsGetRptCaption(oClientInfo, sParams)

        ' The title cannot hold markup, so tags and &nbsp; in the caption become spaces:
        ' "<b>Sales</b>&nbsp;2" gives " Sales  2".
        oHtml.Append("<html><head><meta charset=""utf-8""><title>" & Text.RegularExpressions.Regex.Replace(sCaption, "<[^>]*>|&nbsp;", " ") & "</title></head><body>")
        oHtml.Append("<h1 class=""caption"">" & sCaption & "</h1>")
        If sInfoText <> "" Then oHtml.Append("<div class=""info"">" & sInfoText & "</div>")

        ' Zero or fewer pages: only the report's message (or the default text) and a page count of
        ' 0, with no table or navigation.
        If lPages <= 0 Then
            Dim sMessage As String = oReport.gsGetRptInfoString(oClientInfo, sParams, wfEnumRptInfoStrings.wfRptInfoMessage)
            If sMessage = "" Then sMessage = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Keine Daten vorhanden.")
            oHtml.Append("<div class=""message"">" & msInfoHtml(sMessage) & "</div>")
            oHtml.Append("<div class=""pages"">0</div></body></html>")
            Return oHtml.ToString()
        End If
        If lPage > lPages Then lPage = lPages

        Dim oHeader As clsRptHeader = oReport.goGetRptHeader(oClientInfo, sParams)
        ' Header alignments by column index, applied to body cells in order; their count also sets
        ' the group caption's colspan (at least 1).
        Dim colAligns As New List(Of wfEnumAligns)
        oHtml.Append("<table class=""report"" border=""0"" width=""100%""><tr class=""header"">")
        If oHeader IsNot Nothing Then
            For Each oItem As clsRptHeaderItem In oHeader.gcolGetItems()
                colAligns.Add(oItem.nAlign)
                ' No width attribute for an empty width or "*".
                oHtml.Append("<th" & If(oItem.sWidth <> "" AndAlso oItem.sWidth <> "*", " width=""" & oItem.sWidth & """", "") & msAlign(oItem.nAlign) & ">" & oItem.sDesc & "</th>")
            Next
        End If
        oHtml.Append("</tr>")

        Dim rs As Recordset = oReport.grsGetRptBody(oClientInfo, sParams, lPage)
        ' -1 means the body has no RptGroupValue column, so no group captions or footers are
        ' written; the group value is compared as a string, and the original value is what goes to
        ' goGetRptGroupFooter.
        Dim lGroupField As Integer = -1
        Dim bHasGroup As Boolean = False
        Dim sGroupValue As String = Nothing
        Dim vntGroupValue As Object = Nothing

        If rs IsNot Nothing Then
            For i As Integer = 0 To rs.Fields.Count - 1
                ' Case-insensitive; if the name occurs twice, the last column wins.
                If String.Compare(rs.Fields(i).Name, "RptGroupValue", True) = 0 Then lGroupField = i
            Next
            ' Positions on the first record whenever there is one.
            If Not rs.EOF OrElse rs.RecordCount > 0 Then rs.MoveFirst()
            While Not rs.EOF
                If lGroupField >= 0 Then
                    Dim vntValue As Object = rs.Fields(lGroupField).Value
                    Dim sValue As String = DataTypeFunctions.gsCStr(vntValue)
                    ' The first row of each page opens a group, so a group running over a page
                    ' break gets its caption again; a changed value first closes the previous
                    ' group with its footer.
                    If Not bHasGroup OrElse sValue <> sGroupValue Then
                        If bHasGroup Then mFooterRow(oHtml, oReport.goGetRptGroupFooter(oClientInfo, sParams, vntGroupValue), "groupfooter")
                        bHasGroup = True
                        sGroupValue = sValue
                        vntGroupValue = vntValue
                        ' The caption comes from the report's group-name info string, asked with
                        ' the group value inserted into the params.
                        oHtml.Append("<tr class=""group""><td colspan=""" & Math.Max(colAligns.Count, 1) & """>" & msInfoHtml(oReport.gsGetRptInfoString(oClientInfo, msParamsWithGroup(sParams, sValue), wfEnumRptInfoStrings.wfRptInfoGroupName)) & "</td></tr>")
                    End If
                End If

                oHtml.Append("<tr class=""row"">")
                Dim lColumn As Integer = 0
                Dim sLink As String = ""
                For i As Integer = 0 To rs.Fields.Count - 1
                    Dim oField As Field = rs.Fields(i)
                    Dim sName As String = oField.Name
                    ' The group column and columns named hidden… are not shown and do not advance
                    ' lColumn, so header alignments stay matched to the shown cells.
                    If i = lGroupField OrElse sName.StartsWith("hidden", StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Example: EntityCustomer = 42 followed by Name = "Smith" gives a cell linking
                    ' "Smith" to entity.aspx?Entity=Customer&amp;ID=42; an empty or "0" ID gives
                    ' no link.
                    If sName.StartsWith("Entity", StringComparison.OrdinalIgnoreCase) Then
                        ' Entity<Name>: the next shown column links to that record (0 = no link)
                        Dim sEntity As String = sName.Substring(6)
                        ' Entity_hiddenEntityType takes its entity name from the HiddenEntityType
                        ' field of the same row.
                        If String.Compare(sEntity, "_hiddenEntityType", True) = 0 Then sEntity = msFieldText(rs, "HiddenEntityType")
                        Dim sID As String = DataTypeFunctions.gsCStr(oField.Value)
                        sLink = If(sID <> "" AndAlso sID <> "0" AndAlso sEntity <> "", "entity.aspx?Entity=" & HttpUtility.UrlEncode(sEntity) & "&amp;ID=" & HttpUtility.UrlEncode(sID), "")
                        Continue For
                    End If
                    Dim sText As String = msCell(oField.Value)
                    If sLink <> "" Then sText = "<a href=""" & sLink & """>" & sText & "</a>"
                    ' A link is used by one cell only.
                    sLink = ""
                    oHtml.Append("<td" & If(lColumn < colAligns.Count, msAlign(colAligns(lColumn)), "") & ">" & sText & "</td>")
                    lColumn += 1
                Next
                oHtml.Append("</tr>")
                rs.MoveNext()
            End While
        End If

        ' On a page that is not the last, the open group's footer is written only when the next
        ' page's first row carries a different group value; the next page is read through the same
        ' group column index. An empty next page writes no footer here.
        If lPage < lPages AndAlso bHasGroup Then
            ' The group ends on this page when the next page starts with another group
            Dim rsNext As Recordset = oReport.grsGetRptBody(oClientInfo, sParams, lPage + 1)
            If rsNext IsNot Nothing AndAlso (Not rsNext.EOF OrElse rsNext.RecordCount > 0) Then
                rsNext.MoveFirst()
                If Not rsNext.EOF AndAlso DataTypeFunctions.gsCStr(rsNext.Fields(lGroupField).Value) <> sGroupValue Then
                    mFooterRow(oHtml, oReport.goGetRptGroupFooter(oClientInfo, sParams, vntGroupValue), "groupfooter")
                End If
            End If
        End If
        ' The last page closes the open group, then writes the report footer; the footer is asked
        ' for again while the report returns a non-empty sRepeatParam, at most 100 times.
        If lPage = lPages Then
            If bHasGroup Then mFooterRow(oHtml, oReport.goGetRptGroupFooter(oClientInfo, sParams, vntGroupValue), "groupfooter")
            Dim sRepeatParam As String = ""
            Dim lRepeat As Integer = 0
            Do
                mFooterRow(oHtml, oReport.goGetRptFooter(oClientInfo, sParams, sRepeatParam), "footer")
                lRepeat += 1
            Loop While sRepeatParam <> "" AndAlso lRepeat < 100
        End If
        oHtml.Append("</table>")

        ' Page count and the way to the other pages (the params are posted again)
        oHtml.Append("<form method=""post"" action=""report.aspx?Report=" & HttpUtility.UrlEncode(sReport) & """><div class=""pages"">")
        oHtml.Append(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Seite") & " " & lPage & " / " & lPages)
        ' The params travel back as a hidden field, so another page is rendered with the same
        ' DlgParams; each button posts its number as Page.
        oHtml.Append("<input type=""hidden"" name=""DlgParams"" value=""" & HttpUtility.HtmlAttributeEncode(sParams) & """>")
        ' One button per page except the current one; with 3 pages on page 2 the buttons are 1 and
        ' 3.
        For i As Integer = 1 To lPages
            If i <> lPage Then oHtml.Append(" <button type=""submit"" name=""Page"" value=""" & i & """>" & i & "</button>")
        Next
        oHtml.Append("</div></form></body></html>")
        Return oHtml.ToString()
    End Function

    ''' <summary>
    ''' Case-insensitive field lookup; "" when the field is absent.
    ''' </summary>
    Private Shared Function msFieldText(ByVal rs As Recordset, ByVal sName As String) As String
        For i As Integer = 0 To rs.Fields.Count - 1
            If String.Compare(rs.Fields(i).Name, sName, True) = 0 Then Return DataTypeFunctions.gsCStr(rs.Fields(i).Value)
        Next
        Return ""
    End Function
End Class
