' Builds the complete printable HTML page for an order, reminder, report or data view, and can
' re-sort order positions from a sort marker stored in a form member's content. The public
' overloads resolve which print form to use and read its page size, margins and display mode from
' tdPrintForms. Each row of tdPrintFormsSettings, in Sequence order, is rendered through
' gsGetSectionHTML on a DataFunctions instance that gbInit has loaded first. The joined sections
' are then post-processed for page count and display mode. Before and after events let other code
' replace the background link and the final HTML.
Option Strict Off
Option Explicit On

Imports System.Web.HttpContext
Imports System.Text.regularexpressions
Imports ASPTLib

Imports wfa = dorrador.BusinessTasks

Partial Public Class DataFunctions

#Region "CheckCustomReorder"
    ''' <summary>
    ''' Looks for a sort marker in the member's content rows and, if one is found, sorts the
    ''' positions of the instance's sales or purchase order by the clause between the markers.
    ''' Returns False when a matched row lacks a usable start/end pair, and True otherwise.
    ''' </summary>
    Private Function mbCheckCustomReorder(ByRef oClientInfo As Sys.Data.ClientInfo, ByRef nMemberId As Integer) As Boolean
        Dim sWHERE As String
        Dim sSQL As String
        Dim oRs As Sys.Data.Recordset
        Dim lStartPos, lEndPos As Integer
        Dim bOrderNumSort As Boolean
        Dim sOrderClause As String
        Dim oOrders As wfa.Sales.Orders.SalesOrderMethods
        Dim oPOrders As wfa.Purchase.Orders.PurchaseOrderMethods

        'Check if Reorder is needed
        'Sorting is stored in Memberevents
        sWHERE = "MemberID=" & Sys.Tools.DataTypeFunctions.gsCStr(nMemberId) & " AND ActionText like '%$ORDERSTART$%$ORDEREND$%' "
        ' The LIKE pattern only matches text where the start marker appears before the end marker;
        ' only the first matching row is used.
        sSQL = "SELECT ActionText FROM tdPrintFormsMemberContent  WHERE " & sWHERE
        oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
        ' The order-number markers are tried only when no plain order marker exists, so the plain
        ' form wins if a member has both; bOrderNumSort records which form was found.
        If oRs.EOF Then
            'Order numbersort
            sWHERE = "MemberID=" & Sys.Tools.DataTypeFunctions.gsCStr(nMemberId) & " AND ActionText like '%$ORDERNUMSTART$%$ORDERNUMEND$%' "
            sSQL = "SELECT ActionText FROM tdPrintFormsMemberContent  WHERE " & sWHERE
            oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRs.EOF Then
                bOrderNumSort = True
            End If
        End If
        ' oRs is whichever query ran last, so EOF here means neither marker form matched and the
        ' method returns True without sorting.
        If Not oRs.EOF Then
            If bOrderNumSort Then
                lStartPos = Sys.Tools.StringFunctions.InStr(1, oRs.Fields(0).sValue, "$ORDERNUMSTART$", False)
                ' The end marker is searched from just after the start position, so an end marker
                ' that occurs earlier in the text is ignored.
                lEndPos = Sys.Tools.StringFunctions.InStr(lStartPos + 1, oRs.Fields(0).sValue, "$ORDERNUMEND$", False)
            Else
                lStartPos = Sys.Tools.StringFunctions.InStr(1, oRs.Fields(0).sValue, "$ORDERSTART$", False)
                lEndPos = Sys.Tools.StringFunctions.InStr(lStartPos + 1, oRs.Fields(0).sValue, "$ORDEREND$", False)
            End If
            ' Leaving here returns the Boolean default, False.
            If lStartPos = 0 Or lEndPos = 0 Then
                Exit Function
            End If
            If bOrderNumSort Then
                ' "$ORDERNUMSTART$" is 15 characters long, so the clause starts right after it.
                ' For example, start at 1 and end at 25 gives Mid(text, 16, 9).
                sOrderClause = Sys.Tools.StringFunctions.Mid(oRs.Fields(0).sValue, lStartPos + 15, lEndPos - lStartPos - 15)
            Else
                ' "$ORDERSTART$" is 12 characters long. For "$ORDERSTART$Price$ORDEREND$", start
                ' is 1 and end is 18, so Mid(text, 13, 5) = "Price".
                sOrderClause = Sys.Tools.StringFunctions.Mid(oRs.Fields(0).sValue, lStartPos + 12, lEndPos - lStartPos - 12)
            End If
            sOrderClause = msConvert2Plain(sOrderClause)
            ' After plain-text conversion, any leftover "$" is removed and only the text before
            ' the first comma is kept. For example, "Price,Qty" becomes "Price".
            sOrderClause = Sys.Tools.StringFunctions.Replace(sOrderClause, "$", "", True)
            If Sys.Tools.StringFunctions.InStr(1, sOrderClause, ",", False) > 0 Then
                sOrderClause = Sys.Tools.StringFunctions.Left(sOrderClause, Sys.Tools.StringFunctions.InStr(1, sOrderClause, ",", False) - 1)
            End If
            ' The comparison ignores case; "PRICEDIV" is mapped to "PRICE" before being handed to
            ' gbSortPos.
            Select Case Sys.Tools.StringFunctions.UCase(sOrderClause)
                Case "PRICEDIV"
                    sOrderClause = "PRICE"
            End Select
            ' Sorting goes through the shared gbSortPos of the matching order type, chosen by
            ' lOrderDataType. Any other type value sorts nothing but still returns True.
            If lOrderDataType = wfEnOderDataType.Sales Then
                oOrders = New wfa.Sales.Orders.SalesOrderMethods
                wfa.Sales.Orders.SalesOrderMethods.gbSortPos(oClientInfo, oSalesOrder, sOrderClause, bOrderNumSort)
                oOrders = Nothing
            ElseIf lOrderDataType = wfEnOderDataType.Purchase Then
                oPOrders = New wfa.Purchase.Orders.PurchaseOrderMethods
                wfa.Purchase.Orders.PurchaseOrderMethods.gbSortPos(oClientInfo, oPurchaseOrder, sOrderClause, bOrderNumSort)
                oPOrders = Nothing
            End If
            oRs.Close()

        End If
        ' Also reached when no marker row exists at all.
        mbCheckCustomReorder = True

    End Function

#End Region


    ''' <summary>
    ''' Maps the design-mode enum to the type name the string overload expects and adds no margin
    ''' changes. An enum value not listed leaves the name empty, which makes the other overload
    ''' return Nothing.
    ''' </summary>
    Public Shared Function gfsGetOrderHTML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lPrintType As wfDesignModeEnum, ByVal bPreview As Boolean, Optional ByVal lZoom As Integer = 100) As Sys.Tools.FastString
        Dim sCurrType As String = ""
        Select Case lPrintType
            Case wfDesignModeEnum.wfDataview
                sCurrType = "DataView"
            Case wfDesignModeEnum.wfOrder
                sCurrType = "Order"
            Case wfDesignModeEnum.wfReminder
                sCurrType = "Reminder"
            Case wfDesignModeEnum.wfReport
                sCurrType = "Report"
        End Select

        gfsGetOrderHTML = gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sCurrType, bPreview, lZoom, 0, 0, 0, 0)
    End Function

    ''' <summary>
    ''' Returns the page HTML, or Nothing when sCurrType is empty or an error occurs before the
    ''' result is assigned. Each margin add is applied only when it is greater than zero.
    ''' </summary>
    Public Shared Function gfsGetOrderHTML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal sCurrType As String, ByVal bPreview As Boolean, Optional ByVal lZoom As Integer = 100, _
        Optional ByVal dMarginLeftAdd As Decimal = 0, _
        Optional ByVal dMarginRightAdd As Decimal = 0, _
        Optional ByVal dMarginTopAdd As Decimal = 0, _
        Optional ByVal dMarginBottomAdd As Decimal = 0) As Sys.Tools.FastString

        Dim sBuff As New Sys.Tools.FastString
        Dim DataFunctionsT As New DataFunctions

        Dim sPageWidth As String = ""
        Dim sPageHeight As String = ""
        Dim sPageUnits As String = ""
        Dim sMarginLeft As String
        Dim sMarginRight As String
        Dim sMarginTop As String
        Dim sMarginBottom As String

        Dim sPreview As String = ""

        ' The option is compared case-insensitively to "true" and decides which web root the
        ' stylesheet links below use.
        Dim bForceSSL As Boolean = Sys.Tools.StringFunctions.LCase(Sys.Data.SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName)) = "true"


        ' The return value stays Nothing unless a later step assigns the buffer.
        gfsGetOrderHTML = Nothing
        Try
            If sCurrType = "" Then Exit Function

            Dim sOrderNo, sSQL, sFORMID, sDocPrintLink As String
            Dim bIsTest As Boolean

            sOrderNo = Sys.Tools.DataTypeFunctions.gsCStr(lOrderID)
            sFORMID = Sys.Tools.DataTypeFunctions.gsCStr(lFormID)
            ' Zoom values outside 10–100 fall back to 100; for example, 150 or 0 both become 100.
            Select Case lZoom
                Case 10 To 100
                Case Else
                    lZoom = 100
            End Select
            If bPreview Then
                sPreview = "True"
            End If

            sBuff.bAppend("<html>")

            ' Only reports look up their form in tdCustomReports when no form ID was passed; other
            ' types go straight to gsGetFormsToPrint.
            Select Case sCurrType
                Case "Report"
                    If sFORMID = "" Or sFORMID = "0" Then
                        sFORMID = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & sOrderNo, "", 2)
                    End If
                Case Else

            End Select
            ' A purely numeric result is used as the form ID. A semicolon-separated list uses its
            ' first entry when that entry is numeric, and form "1" otherwise.
            If sFORMID = "" Or sFORMID = "0" Then
                Dim sTMP As String = wfa.PrintServices.ToolFunctions.gsGetFormsToPrint(oClientInfo, sOrderNo, sCurrType)
                If sTMP <> ("") And Sys.Tools.DataTypeFunctions.IsNumeric(sTMP) Then
                    sFORMID = sTMP
                End If

                If Sys.Tools.StringFunctions.InStr(1, sTMP, ";", True) > 0 Then
                    Dim strTmp() As String = Sys.Tools.StringFunctions.Split(sTMP, ";")
                    If Sys.Tools.DataTypeFunctions.IsNumeric(strTmp(0)) Then
                        sFORMID = strTmp(0)
                    Else
                        sFORMID = "1"
                    End If
                End If

            End If

            ' Form "1" is the last fallback, so later lookups always have a form ID to query.
            If sFORMID = "" Or sFORMID = "0" Then
                sFORMID = "1"
            End If

            ' strDir is read for the form resolved above.
            Dim strDir As String = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintForms", "FormID=" & sFORMID, "", 2)

            sPageUnits = "cm"
            ' PageSize is a semicolon list with width at index 1 and height at index 2. For
            ' example, fields "21" and "29,7" become "21cm" and "29.7cm" once commas are turned
            ' into dots for CSS.
            Dim sPagesize As String = Sys.Tools.StringFunctions.Split(Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & sFORMID, "", 2), ";")(1)

            sPageWidth = Sys.Tools.StringFunctions.Replace(sPagesize, ",", ".", True) & sPageUnits

            sPageHeight = Sys.Tools.StringFunctions.Replace(Sys.Tools.StringFunctions.Split(Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & sFORMID, "", 2), ";")(2), ",", ".", True) & sPageUnits


            Dim strMargins As String = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Margins", "tdPrintForms", "FormID=" & sFORMID, "", 2)
            ' Margins is a semicolon list: left, right, top and bottom at indexes 0–3 and the unit
            ' at index 4. All five fields must be present, or the indexing throws and the outer
            ' handler logs the error.
            Dim sMarginUnit As String = Sys.Tools.StringFunctions.Split(strMargins, ";")(4)

            sMarginLeft = Sys.Tools.StringFunctions.Split(strMargins, ";")(0)

            ' The add is applied through currency conversion before the comma-to-dot step. For
            ' example, "2,5" plus 0.5 becomes "3", then "3" followed by the unit.
            If dMarginLeftAdd > 0 Then
                sMarginLeft = Sys.Tools.DataTypeFunctions.gsCStr(Sys.Tools.DataTypeFunctions.gcCCur(sMarginLeft) + dMarginLeftAdd)
            End If
            sMarginLeft = Sys.Tools.StringFunctions.Replace(sMarginLeft, ",", ".", True) & sMarginUnit

            sMarginRight = Sys.Tools.StringFunctions.Split(strMargins, ";")(1)
            If dMarginRightAdd > 0 Then
                sMarginRight = Sys.Tools.DataTypeFunctions.gsCStr(Sys.Tools.DataTypeFunctions.gcCCur(sMarginRight) + dMarginRightAdd)
            End If
            sMarginRight = Sys.Tools.StringFunctions.Replace(sMarginRight, ",", ".", True) & sMarginUnit

            sMarginTop = Sys.Tools.StringFunctions.Split(strMargins, ";")(2)
            If dMarginTopAdd > 0 Then
                sMarginTop = Sys.Tools.DataTypeFunctions.gsCStr(Sys.Tools.DataTypeFunctions.gcCCur(sMarginTop) + dMarginTopAdd)
            End If
            sMarginTop = Sys.Tools.StringFunctions.Replace(sMarginTop, ",", ".", True) & sMarginUnit

            sMarginBottom = Sys.Tools.StringFunctions.Split(strMargins, ";")(3)
            If dMarginBottomAdd > 0 Then
                sMarginBottom = Sys.Tools.DataTypeFunctions.gsCStr(Sys.Tools.DataTypeFunctions.gcCCur(sMarginBottom) + dMarginBottomAdd)
            End If
            sMarginBottom = Sys.Tools.StringFunctions.Replace(sMarginBottom, ",", ".", True) & sMarginUnit

            Dim sTD1Height As String = CStr(CDbl(Sys.Tools.StringFunctions.Replace(sPagesize, ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) - CDbl(Sys.Tools.StringFunctions.Replace(Sys.Tools.StringFunctions.Left(sMarginLeft, Sys.Tools.StringFunctions.Len(sMarginLeft) - 2), ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) _
                          - CDbl(Sys.Tools.StringFunctions.Replace(Sys.Tools.StringFunctions.Left(sMarginRight, Sys.Tools.StringFunctions.Len(sMarginRight) - 2), ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True))) _
                          & sPageUnits

            Dim asCaption(6) As String
            asCaption(0) = "<u>N</u>eu"
            asCaption(1) = "S<u>u</u>chen"
            asCaption(2) = "V<u>e</u>rarbeiten"
            asCaption(3) = "D<u>r</u>ucken"
            asCaption(4) = "<u>B</u>eleg"
            asCaption(5) = "<u>P</u>ositionen"
            asCaption(6) = "<u>S</u>tapeldruck"
            Sys.Main.Dictionary.gbTranslateArray(oClientInfo, asCaption)

            Dim sTitle As String = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Verkaufsbelegerfassung")


            ' Stores the resolved form ID as a client value under "CurrentPrintForm" before
            ' sections are rendered.
            Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "CurrentPrintForm", sFORMID)

            ' gbInit loads the record for this type and ID. If it fails, a short translated
            ' message naming the type and ID is returned inside the already-opened html element
            ' instead of the page.
            If Not DataFunctionsT.gbInit(oClientInfo, sCurrType, Sys.Tools.DataTypeFunctions.glCInt(sOrderNo), Nothing) Then
                sBuff.bAppend(Sys.Main.Dictionary.gsTranslate(oClientInfo, "kein Datensatz.") & "(" & sCurrType & "," & sOrderNo & ")")
                sBuff.bAppend("</HTML>")
                Return sBuff
            End If

            Dim sTMPValue As String

            Dim oRsSections As Sys.Data.Recordset

            ' Each settings row becomes one section, in Sequence order. Its MemberID is passed to
            ' gsGetSectionHTML below.
            sSQL = "SELECT * FROM  tdPrintFormsSettings  WHERE FormID=" & sFORMID & " ORDER BY Sequence"
            oRsSections = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

            Dim sHeaderParam As String = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintForms", "FormID=" & sFORMID, "", 2)

            bIsTest = False
            ' A DocPrint tag value of "-1" in the form's Params enables the background document
            ' link outside preview.
            sTMPValue = ToolFunctions.gsGetTagValue(sHeaderParam, "DocPrint")
            If sTMPValue = "-1" Then
                bIsTest = True
            End If

            sDocPrintLink = ""
            sDocPrintLink = ToolFunctions.gsGetTagValue(sHeaderParam, "DocID")
            ' And binds tighter than Or, so a link is built when a DocID exists and either
            ' DocPrint is "-1" or this is a preview.
            If sDocPrintLink <> "" And bIsTest Or (sPreview = "True" And sDocPrintLink <> "") Then
                ' The link is wrapped in single quotes because it is written unquoted after
                ' BACKGROUND= in the table tag.
                sDocPrintLink = "'" & Sys.Document.DocDocumentsT.gsGetDocumentLink(oClientInfo, False, Sys.Tools.DataTypeFunctions.glCInt(sDocPrintLink), False, "", "_blank") & "'"
            Else
                sDocPrintLink = "''"
            End If

            'event/before/background-image
            Dim oParams As Sys.Tools.DynamicObject = New Sys.Tools.DynamicObject

            oParams.Prop("OrderID") = sOrderNo
            oParams.Prop("FormID") = sFORMID
            oParams.Prop("DocLink") = sDocPrintLink
            oParams.Prop("DataSourceType") = sCurrType

            ' Handlers of the before event may replace DocLink; the replacement is taken only when
            ' it differs from the current link.
            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Order", "PrintBackgroundImage", sOrderNo, oParams)

            If sDocPrintLink <> oParams.sProp("DocLink", "") Then
                sDocPrintLink = oParams.sProp("DocLink", "")
            End If

            oParams = Nothing

            sBuff.bAppend("<head>")
            sBuff.bAppend("<link REL='stylesheet' TYPE='text/css' HREF='" & Sys.Data.SysOptions.sWebRootName(bForceSSL, oClientInfo.sAppName) & "/css/wfStyleDefault.css'>" & _
                                        "<link REL='stylesheet' TYPE='text/css' HREF='" & Sys.Data.SysOptions.sWebRootName(bForceSSL, oClientInfo.sAppName) & "/css/wfStyleDialogTable.css'>" & _
                                        "<LINK rel='stylesheet' type='text/css' href='" & Sys.Data.SysOptions.sWebRootName(bForceSSL, oClientInfo.sAppName) & "/ie50/system/printvariants/wfstylePrintVariants.css'>")
            sBuff.bAppend("<style media='print'>TD.PageBreak{BORDER-BOTTOM: white 2px dashed;}</style>" & _
                    "<style media='screen'>TD.PageBreak{BORDER-BOTTOM: gray 2px dashed;}</style>")
            sBuff.bAppend("</head>")


            sBuff.bAppend("<body LEFTMARGIN='0' TOPMARGIN='0'  oncontextmenu='return false;'  STYLE='zoom:" & lZoom & "%;width:" & sPageWidth & ";height:" & sPageHeight & "'>")
            ' With display mode ">1" the whole outer table is hidden through display:none; with
            ' preview, gray backgrounds mark the page area.
            sBuff.bAppend("<table style='" & Sys.Tools.BasicFunctions.IIf(strDir = ">1", "display:none;", "") & "background-Repeat:no-repeat;width:" & sPageWidth & ";height:" & sPageHeight & "' BACKGROUND=" & sDocPrintLink & _
                          Sys.Tools.BasicFunctions.IIf(bPreview, " BGColor='gray'", "") & " CELLSPACING=0 CELLPADDING=0>")

            'LoadAllPages
            sBuff.bAppend("<tr style='height:10%'>")
            sBuff.bAppend("<TD style='height:*;width:100%;padding-left:" & sMarginLeft & ";padding-right:" & sMarginRight & ";padding-top:" & sMarginTop & ";padding-bottom:0' align=top " & Sys.Tools.BasicFunctions.IIf(bPreview, "BGColor='#cccccc'", "") & ">")
            sBuff.bAppend("<table id='tblMain' 1bgcolor='white' width='100%' height='100%' CELLSPACING=0 CELLPADDING=0>")

            Dim sAllPages As String = ""


            With oRsSections
                Dim lPageNo As Integer

                Do While Not .EOF
                    lPageNo = lPageNo + 1
                    ' When the counter reaches RecordCount, that is on the last row, a filler row
                    ' of 100% height is inserted before the last section.
                    If lPageNo = .RecordCount Then
                        sAllPages = sAllPages & "<TR height='100%'><TD width='*'>&nbsp;</TD></TR>"
                    End If
                    ' The section HTML may contain "$MAXPAGES$" placeholders and main-table
                    ' markers, which the steps below rely on.
                    sAllPages = sAllPages & "<tr><td>" & DataFunctionsT.gsGetSectionHTML(oClientInfo, .Item("MemberID").lValue, sFORMID, sPreview) & "</td></tr>"
                    .MoveNext()
                Loop

                'now set right page numbers
                Dim lPos1, lPages, lSLen As Integer
                lPages = 0
                lPos1 = 1
                lSLen = Sys.Tools.StringFunctions.Len(sAllPages)
                ' Counts main-table markers, starting each search 20 characters past the previous
                ' hit, so a marker within the first 21 characters is not counted. For example,
                ' markers at 5 and 300 give one hit, and the +1 below makes 2 pages.
                Do Until lPos1 = 0 Or lPos1 >= lSLen
                    lPos1 = Sys.Tools.StringFunctions.InStr(lPos1 + 20, sAllPages, "<!--  ######## Open Main Table ####### -->", True)
                    If lPos1 <> 0 Then lPages = lPages + 1
                Loop
                'Folgeblätter und Gesamtseite 

                lPages = lPages + 1
                ' Every "$MAXPAGES$" is replaced with the counted total, so sections can show the
                ' total page count.
                sAllPages = Sys.Tools.StringFunctions.Replace(sAllPages, "$MAXPAGES$", CStr(lPages), True)


                ' Display mode "1" keeps only the text before the first marker found after
                ' position 11, which cuts the output to the first page.
                If strDir = "1" Then
                    lPages = 0
                    lPos1 = 1
                    lSLen = Sys.Tools.StringFunctions.Len(sAllPages)
                    lPos1 = Sys.Tools.StringFunctions.InStr(lPos1 + 10, sAllPages, "<!--  ######## Open Main Table ####### -->", True)
                    If lPos1 > 1 Then
                        sAllPages = Sys.Tools.StringFunctions.Left(sAllPages, lPos1 - 1)
                    End If
                End If

                ' With display mode ">1", a single-page result is emptied. Otherwise the first
                ' page-break style is removed.
                If strDir = ">1" Then
                    If lPages = 1 Then
                        sAllPages = ""
                    End If
                    lPos1 = Sys.Tools.StringFunctions.InStr(1, sAllPages, "PAGE-BREAK-AFTER: always;", True)
                    If lPos1 > 1 Then
                        ' "PAGE-BREAK-AFTER: always;" is 25 characters long, so Mid from lPos1 +
                        ' 25 continues right after the removed text.
                        sAllPages = Sys.Tools.StringFunctions.Left(sAllPages, lPos1 - 1) & Sys.Tools.StringFunctions.Mid(sAllPages, lPos1 + 25)
                    End If
                End If

                sBuff.bAppend(sAllPages)
                ' The bottom margin is a separate closing row of that height, because the padding
                ' of the content cell sets bottom to 0.
                sBuff.bAppend("<TR id='BottomMargin0'>")
                sBuff.bAppend("<TD style='height:" & sMarginBottom & "'></TD>")
                sBuff.bAppend("</TR>")

                sBuff.bAppend("</table>")
                sBuff.bAppend("</TD>")
                sBuff.bAppend("</tr>")

                sBuff.bAppend("</table>")

                sBuff.bAppend("</body>")
                sBuff.bAppend("<object ID='WebBrowser1' NAME='WebBrowser1' WIDTH=0 HEIGHT=0 CLASSID='CLSID:8856F961-340A-11D0-A96B-00C04FD705A2'>")
                sBuff.bAppend("</object>")
                sBuff.bAppend("</html>")

                gfsGetOrderHTML = sBuff
                ' Errors in the event step are caught and ignored, and gfsGetOrderHTML keeps
                ' referring to the same buffer object.
                Try

                    oParams = New Sys.Tools.DynamicObject
                    oParams.Prop("OrderID") = sOrderNo
                    oParams.Prop("FormID") = sFORMID
                    oParams.Prop("PageHTML") = sBuff.sString
                    oParams.Prop("DataSourceType") = sCurrType
                    oParams.Prop("Preview") = Sys.Tools.DataTypeFunctions.gsCStr(bPreview)
                    oParams.Prop("ServerPrint") = "-1"
                    oParams.Prop("PageCount") = lPages

                    ' Before-event handlers receive the finished HTML and page count and may
                    ' rewrite PageHTML.
                    Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Order", "Print", sOrderNo, oParams)

                    ' The buffer is refilled from PageHTML, so whatever the handlers left there,
                    ' even an empty value, becomes the result.
                    sBuff.bClear()
                    sBuff.bAppend(oParams.sProp("PageHTML", ""))
                    gfsGetOrderHTML = sBuff

                    ' After events are raised for both "SalesOrder" and "Order" with the same
                    ' parameters, whatever sCurrType is.
                    Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Print", sOrderNo, oParams)
                    Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "Order", "Print", sOrderNo, oParams)
                    oParams = Nothing

                Catch ex As Exception
                End Try

            End With

        Catch ex As Exception
            ' Any other error is logged with the method name and message. The return value is then
            ' Nothing unless the buffer was already assigned.
            oClientInfo.LogSysEvent("gfsGetOrderHTML" & Sys.Tools.StringFunctions.vbCrLf() & ex.Message)
        End Try

    End Function

End Class
