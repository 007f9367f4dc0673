' Builds the HTML that ends one printed page and starts the next for a print form, as part of
' DataFunctions. msGetPageBreak first closes the nested tables left open by the previous page's
' opening markup. It then adds the footer sections (MemberTypeID 5) and a bottom margin row to the
' page's main table, closes that table, and writes a page break. Next it opens a new main table
' sized from the form's PageSize and Margins, with the same nested tables inside it.
' msGetPageHeaderSections then fills in the header sections (MemberTypeID 4), so content written
' after the break lands in the new page's innermost table. Shared state includes mnPageCounter,
' which the header pass raises by one only while it runs, and msCurrMemberID, which records the
' member at which the break happened.
Option Strict Off
Option Explicit On
Imports dorrador.Sys.Const
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data

Partial Public Class DataFunctions

    'general class form properties

    'Print layout settings

    'Pagebreak temps

    'gets html code for page border section (active for border 5)
    Private Function msGetPageBreak(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String) As String

        ' Produces one page transition as a single string: closing tags, footer, bottom margin,
        ' break, new page tables and header. oClientInfo is used for every query here, while the
        ' header pass uses the moClientInfo field. sPreview is compared with the literal string
        ' "True" to enable preview shading.
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim sSql2 As String = ""

        Dim oRs As Sys.Data.Recordset
        Dim oRs2 As Sys.Data.Recordset

        Dim sResult As String = ""
        Dim sBottomMargin As String
        Dim sFooter As String = ""
        Dim sMainPageSizeUnit As String
        Dim sMainPageWidth As String
        Dim sMainPageHeight As String
        Dim sMarginTopValue As String
        Dim sMarginLeftValue As String
        Dim sMarginRightValue As String
        Dim sPageContentWidth As String

        Dim sPageMarginValue As String
        Dim sPageWidth As String
        Dim sParams As String

        Dim bPrintBackgroundImage As Boolean

        Dim sBackgroundImagePath As String
        Dim sBackgroundImageTag As String
        Dim sBackgroundImageCell As String
        Dim oDo As Sys.Tools.DynamicObject

        Dim mbUseOldTopCondition As Boolean = True
        ' The first branch renders all footer sections, supports a background image that an event
        ' handler may replace, and takes the header from msGetPageHeaderSections. The Else branch
        ' renders only the first footer section, has no background image, and uses msPageHeader as
        ' the header.
        If mbUseOldTopCondition Then
            sWhere = "MemberID=" & gsCStr(nMemberId) & " AND Row=1"

            sSql = "SELECT MAX(COL) As MaxCol FROM tdPrintFormsMemberContent " & " WHERE " & sWhere & " ORDER BY MaxCol "
            oRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)

            ' Every member of MemberTypeID 5 on the form is rendered in Sequence order and
            ' appended with a line break. If no rows are found, sFooter stays empty and the footer
            ' cell is blank.
            sSql2 = "SELECT " & "tdPrintFormMembers.MemberID" & " FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
            & " WHERE " _
            & "FormID=" & glCInt(sFormID) _
            & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
            & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
            & " AND tdPrintFormsMemberTypes.MemberTypeID=5" _
            & " ORDER by Sequence"

            oRs2 = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql2)
            sFooter = ""
            Do Until oRs2.EOF
                sFooter = sFooter & gsGetSectionHTML(oClientInfo, oRs2.Fields("MemberID").lValue, sFormID, sPreview) & vbCrLf

                oRs2.MoveNext()
            Loop
            oRs2.Close()


            ' These five closings mirror, in reverse, the openings written for the previous page:
            ' inner table, TR/TD, middle table, then the TD and TR of the main table's first row.
            ' Changing one side without the other breaks the nesting of every page.
            sResult = sResult & vbCrLf & "</TABLE>" & vbCrLf
            sResult = sResult & vbCrLf & "</TD></TR>" & vbCrLf
            sResult = sResult & vbCrLf & "</TABLE>" & vbCrLf
            sResult = sResult & vbCrLf & "</TD>" & vbCrLf
            sResult = sResult & vbCrLf & "</TR>" & vbCrLf


            sMainPageSizeUnit = "cm"
            ' PageSize is split on semicolons, and its second and third fields are taken as width
            ' and height in centimetres. A value with fewer than three fields makes the index
            ' throw.
            sPageWidth = Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DataSource_Master), ";")(1)

            ' Decimal commas become dots for CSS, so a width field of 20,5 becomes 20.5cm.
            sMainPageWidth = Replace(sPageWidth, ",", ".", True) & sMainPageSizeUnit
            sMainPageHeight = Replace(Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DataSource_Master), ";")(2), ",", ".", True) & sMainPageSizeUnit
            ' Margins holds left, right, top and bottom values plus a fifth field that is appended
            ' to each as its unit. With 2;1,5;2;2,5;cm the values become left 2cm, right 1.5cm,
            ' top 2cm and bottom 2.5cm.
            sParams = gsGetDBValue(oClientInfo, "Margins", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DataSource_Master)

            sPageMarginValue = Split(sParams, ";")(4)

            sMarginLeftValue = Replace(Split(sParams, ";")(0) & sPageMarginValue, ",", ".", True)
            sMarginRightValue = Replace(Split(sParams, ";")(1) & sPageMarginValue, ",", ".", True)
            sMarginTopValue = Replace(Split(sParams, ";")(2) & sPageMarginValue, ",", ".", True)

            sBottomMargin = Replace(Split(sParams, ";")(3) & sPageMarginValue, ",", ".", True)

            ' The content width is the page width minus both margins. The last two characters of
            ' each margin string are cut off first, which assumes a two-character unit. Example:
            ' width 21, left 2cm and right 1.5cm give 21 - 2 - 1.5 = 17.5, written as 17.5cm after
            ' any comma is turned into a dot.
            sPageContentWidth = gsCStr(myVal(Replace(sPageWidth, ",", ".", True)) - myVal(Replace(Left(sMarginLeftValue, Len(sMarginLeftValue) - 2), ",", ".", True)) - myVal(Replace(Left(sMarginRightValue, Len(sMarginRightValue) - 2), ",", ".", True))) & sMainPageSizeUnit
            sPageContentWidth = Replace(sPageContentWidth, ",", ".", True)

            'Background Image
            sParams = gsGetDBValue(oClientInfo, "Params", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DataSource_Master)
            bPrintBackgroundImage = False
            sBackgroundImageTag = ToolFunctions.gsGetTagValue(sParams, "DocPrint")
            If sBackgroundImageTag = "-1" Then
                bPrintBackgroundImage = True
            End If

            sBackgroundImagePath = ""
            sBackgroundImagePath = ToolFunctions.gsGetTagValue(sParams, "DocID")
            ' A background link is built when a DocID exists and either DocPrint is on or the
            ' output is a preview. Otherwise the cell gets two single quotes, which later tests
            ' treat as "no image".
            If (sBackgroundImagePath <> "" And bPrintBackgroundImage) Or (sPreview = "True" And sBackgroundImagePath <> "") Then
                ' The link is wrapped in single quotes because it is written directly after
                ' BACKGROUND= as the attribute value.
                sBackgroundImageCell = "'" & Sys.Document.DocDocumentsT.gsGetDocumentLink(oClientInfo, False, glCInt(sBackgroundImagePath), False, "", "_blank") & "'"
            Else
                sBackgroundImageCell = "''"
            End If

            ' Event handlers for Order/PrintBackgroundImage get the order, form, current link,
            ' data source type, preview flag and the upcoming page number (mnPageCounter + 1), and
            ' may replace DocLink. A replacement is used verbatim, so it must include its own
            ' quotes. Any exception is ignored and leaves the previous link in place.
            Try
                oDo = New Sys.Tools.DynamicObject()
                oDo.Prop("OrderID") = oDynOrderMember.sProp("OrderID", "")
                oDo.Prop("FormID") = sFormID
                oDo.Prop("DocLink") = sBackgroundImageCell
                oDo.Prop("DataSourceType") = gsDataSourceType
                oDo.Prop("PageCounter") = mnPageCounter + 1
                oDo.Prop("Preview") = sPreview
                Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Order", "PrintBackgroundImage", oDynOrderMember.sProp("OrderID", ""), oDo)
                If sBackgroundImageCell <> oDo.sProp("DocLink", "") Then 'Bild wurde verändert
                    sBackgroundImageCell = oDo.sProp("DocLink", "")
                End If
                oDo = Nothing
            Catch
            End Try

            ' The footer row sits in the main table with the left and right margins as padding.
            ' The footer sections are centred in a cell as wide as the computed content width.
            ' Grey shading appears only in preview and only when there is no background image.
            sResult = sResult & vbCrLf & vbCrLf & "<!--  ######## Footer Row ####### -->" & vbCrLf & _
            "<TR id='PageFooter' height=*  " & _
            IIf((sPreview = "True") And (sBackgroundImageCell = "" Or sBackgroundImageCell = "''"), "BGColor='#cccccc'", "") & _
            ">" & vbCrLf & _
            "<TD " & _
            IIf((sPreview = "True") And (sBackgroundImageCell = "" Or sBackgroundImageCell = "''"), "BGColor='#cccccc'", "") & _
            " style='width:100%;" & _
            "padding-left:" & sMarginLeftValue & _
            ";padding-right:" & sMarginRightValue & _
            ";padding-top:0;" & _
            "padding-bottom:0'>" & vbCrLf & _
            "<Table 1border height=100% width=100%  CELLSPACING='0' CELLPADDING='0'>" & vbCrLf & _
            "<TR><TD   1bgcolor=white align=center style='width:" & sPageContentWidth & ";'>" & sFooter & "</TD></TR>" & vbCrLf & _
            "</Table>" & vbCrLf & _
            "</TD></TR>" & vbCrLf & _
            "<!--  ######## End Footer ####### -->" & vbCrLf

            ' This row reserves the bottom margin height. The cell gets a non-breaking space only
            ' when gcCCur of sPreview is greater than zero.
            sResult = sResult & vbCrLf & vbCrLf & "<TR id='BottomMargin' style='height:" & sBottomMargin & "' " & _
            IIf((sPreview = "True") And (sBackgroundImageCell = "" Or sBackgroundImageCell = "''"), "BGColor='#cccccc'", "") & _
            ">" & vbCrLf & _
            "<TD>" & _
            IIf(gcCCur(sPreview) > 0, "&nbsp;", "") & "</TD></TR>" & vbCrLf

            ' Closing here ends the current page's main table, after its footer and bottom margin
            ' rows. The new main table follows right after the break below.
            sResult = sResult & vbCrLf & "</TABLE><!--  ######## Close Main Table ####### -->" & vbCrLf & _
            "<!--  ######## Open Main Table ####### -->" & vbCrLf

            ' Exactly one break mechanism is written. It is either this div with PAGE-BREAK-AFTER
            ' or, with mbForceIE6PB, PAGE-BREAK-BEFORE on the next main table. The style starts
            ' with the break, as glConvertBatchToServerprint looks for "style='PAGE-BREAK-AFTER".
            If Not mbForceIE6PB Then
                sResult = sResult & "<DIV style='PAGE-BREAK-AFTER: always;height:1px;width:100%;overflow:hidden;'></DIV>"
            End If
            ' The new main table has the full page width and height, takes the form's font
            ' settings and shows the background image without repeating. When sBackgroundImageCell
            ' is '' the BACKGROUND attribute is empty.
            sResult = sResult & _
            "<TABLE " & msFormFontFamily & "  " & msFormSTDFontSize & "  " & IIf((sPreview = "True") And (sBackgroundImageCell = "" Or sBackgroundImageCell = "''"), "BGColor='#cccccc'", "") & "style='" & _
            IIf(mbForceIE6PB, "PAGE-BREAK-BEFORE: always;", "") & _
            "width:" & sMainPageWidth & _
            ";height:" & sMainPageHeight & ";background-Repeat:no-repeat;' CELLSPACING='0' CELLPADDING='0'  " & _
            " BACKGROUND=" & sBackgroundImageCell & " >" & vbCrLf

            ' This row, its padded cell and the two nested tables form the page's content area.
            ' Top, left and right margins are applied as padding, and the innermost table stays
            ' open for the header and the following content until the next break closes it.
            sResult = sResult & "<TR style='height:10%'>" & vbCrLf
            sResult = sResult & "<TD style='width:100%;padding-left:" & sMarginLeftValue & _
            ";padding-right:" & sMarginRightValue & _
            ";padding-top:" & sMarginTopValue & _
            ";padding-bottom:0' >" & vbCrLf

            sResult = sResult & "<TABLE  " & _
            "1BACKGROUND=" & sBackgroundImageCell & " style='background-Repeat:no-repeat;' " & _
            " 1bgcolor=white height='100%' width='100%' CELLSPACING='0' CELLPADDING='0'>" & vbCrLf

            sResult = sResult & "<TR><TD>" & vbCrLf

            sResult = sResult & "<TABLE  " & _
            " B1ACKGROUND=" & sBackgroundImageCell & _
            " style='background-Repeat:no-repeat;' " & _
            " 1bgcolor=white " & _
            " 1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">" & vbCrLf
            ' The header sections are rendered into the innermost table that was just opened, so
            ' they appear at the top of the new page.
            sResult = sResult & msGetPageHeaderSections(nMemberId, sFormID, sPreview)

            oRs.Close()

            ' When mbRepeatPosTableHeader is set, msPosTableHeader is appended after the page
            ' header so that its rows start the new page as well.
            If mbRepeatPosTableHeader Then
                sResult = sResult & vbCrLf & msPosTableHeader & vbCrLf
            End If
        Else
            ' Here the MAX(COL) result is used for the header's colspan, further down.
            sWhere = "MemberID=" & gsCStr(nMemberId) & " AND Row=1"

            sSql = "SELECT MAX(COL) As MaxCol FROM tdPrintFormsMemberContent " & " WHERE " & sWhere & " ORDER BY MaxCol "
            oRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)

            sSql2 = "SELECT " & "TOP 1 tdPrintFormMembers.MemberID" & " FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
            & " WHERE " _
            & "FormID=" & glCInt(sFormID) _
            & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
            & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
            & " AND tdPrintFormsMemberTypes.MemberTypeID=5" _
            & " ORDER by Sequence"

            oRs2 = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql2)
            Do Until oRs2.EOF
                ' TOP 1 combined with plain assignment means only the first footer section by
                ' Sequence is kept.
                sFooter = gsGetSectionHTML(oClientInfo, oRs2.Fields("MemberID").lValue, sFormID, sPreview) & vbCrLf

                oRs2.MoveNext()
            Loop
            oRs2.Close()


            sResult = sResult & vbCrLf & "</TABLE>" & vbCrLf
            sResult = sResult & vbCrLf & "</TD></TR>" & vbCrLf
            sResult = sResult & vbCrLf & "</TABLE>" & vbCrLf
            sResult = sResult & vbCrLf & "</TD>" & vbCrLf
            sResult = sResult & vbCrLf & "</TR>" & vbCrLf


            sMainPageSizeUnit = "cm"
            sPageWidth = Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DataSource_Master), ";")(1)

            sMainPageWidth = Replace(sPageWidth, ",", ".", True) & sMainPageSizeUnit
            sMainPageHeight = Replace(Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DataSource_Master), ";")(2), ",", ".", True) & sMainPageSizeUnit
            sParams = gsGetDBValue(oClientInfo, "Margins", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DataSource_Master)

            sPageMarginValue = Split(sParams, ";")(4)

            sMarginLeftValue = Replace(Split(sParams, ";")(0) & sPageMarginValue, ",", ".", True)
            sMarginRightValue = Replace(Split(sParams, ";")(1) & sPageMarginValue, ",", ".", True)
            sMarginTopValue = Replace(Split(sParams, ";")(2) & sPageMarginValue, ",", ".", True)

            sBottomMargin = Replace(Split(sParams, ";")(3) & sPageMarginValue, ",", ".", True)

            sPageContentWidth = gsCStr(myVal(Replace(sPageWidth, ",", ".", True)) - myVal(Replace(Left(sMarginLeftValue, Len(sMarginLeftValue) - 2), ",", ".", True)) - myVal(Replace(Left(sMarginRightValue, Len(sMarginRightValue) - 2), ",", ".", True))) & sMainPageSizeUnit
            sPageContentWidth = Replace(sPageContentWidth, ",", ".", True)

            ' This footer repeats the margin padding on the inner table as well, and shades in
            ' preview without checking for a background image.
            sResult = sResult & vbCrLf & vbCrLf & "<!--  ######## Footer Row ####### -->" & vbCrLf & _
            "<TR id='PageFooter' height=*  " & _
            IIf(sPreview = "True", "BGColor='#cccccc'", "") & _
            ">" & vbCrLf & _
            "<TD " & _
            IIf(sPreview = "True", "BGColor='#cccccc'", "") & _
            "style='width:100%;" & _
            "padding-left:" & sMarginLeftValue & _
            ";padding-right:" & sMarginRightValue & _
            ";padding-top:0;" & _
            "padding-bottom:0'>" & vbCrLf & _
            "<Table style='width:100%;" & _
            "padding-left:" & sMarginLeftValue & _
            ";padding-right:" & sMarginRightValue & _
            ";padding-top:0;" & _
            "padding-bottom:0' 1border height=100% width=100%  CELLSPACING='0' CELLPADDING='0'>" & vbCrLf & _
            "<TR><TD 1bgcolor=white align=center style='width:" & sPageContentWidth & ";'>" & sFooter & "</TD></TR>" & vbCrLf & _
            "</Table>" & vbCrLf & _
            "</TD></TR>" & vbCrLf & _
            "<!--  ######## End Footer ####### -->" & vbCrLf

            ' This is the same bottom margin row as above, with shading based on preview alone.
            sResult = sResult & vbCrLf & vbCrLf & "<TR id='BottomMargin' style='height:" & sBottomMargin & "' " & _
            IIf(sPreview = "True", "BGColor='#cccccc'", "") & _
            ">" & vbCrLf & _
            "<TD>" & _
            IIf(gcCCur(sPreview) > 0, "&nbsp;", "") & "</TD></TR>" & vbCrLf

            sResult = sResult & vbCrLf & "</TABLE><!--  ######## Close Main Table ####### -->" & vbCrLf & _
            "<!--  ######## Open Main Table ####### -->" & vbCrLf

            ' This branch always breaks through PAGE-BREAK-BEFORE on the new main table, whatever
            ' mbForceIE6PB says, and sets no background image.
            sResult = sResult & _
            "<TABLE  " & IIf(sPreview = "True", "BGColor='#cccccc'", "") & "style='" & _
            "PAGE-BREAK-BEFORE: always;" & _
            "width:" & sMainPageWidth & _
            ";height:" & sMainPageHeight & ";' CELLSPACING='0' CELLPADDING='0'>" & vbCrLf

            sResult = sResult & "<TR style='height:10%'>" & vbCrLf
            sResult = sResult & "<TD style='width:100%;padding-left:" & sMarginLeftValue & _
            ";padding-right:" & sMarginRightValue & _
            ";padding-top:" & sMarginTopValue & _
            ";padding-bottom:0' >" & vbCrLf

            sResult = sResult & "<TABLE bgcolor=white height='100%' width='100%' 1CELLSPACING='0' 1CELLPADDING='0'>" & vbCrLf

            sResult = sResult & "<TR><TD>" & vbCrLf

            sResult = sResult & "<TABLE  bgcolor=white  1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">" & vbCrLf
            ' MAX(COL) returns NULL when the member has no content in row 1, so the header spans
            ' one column. Otherwise it spans MaxCol columns, for example colspan=4. An empty
            ' msPageHeader writes no row.
            If Not IsDBNull(oRs.Fields(0).Value) Then
                If msPageHeader <> "" Then
                    sResult = sResult & "<TR><TD colspan=" & gsCStr(oRs.Fields(0).Value) & "> " & msPageHeader & "</TD></TR>" & vbCrLf
                End If
            Else
                If msPageHeader <> "" Then
                    sResult = sResult & "<TR><TD colspan=1> " & msPageHeader & "</TD></TR>" & vbCrLf
                End If
            End If

            oRs.Close()
        End If
        ' msCurrMemberID is recorded after either branch, so it always names the member at which
        ' the latest break was produced.
        msCurrMemberID = gsCStr(nMemberId)

        msGetPageBreak = sResult
    End Function

    'gets html code for page header sections (with order data)
    Private Function msGetPageHeaderSections(ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String) As String
        ' Returns one table row per visible header section, ready to go into the innermost table
        ' that msGetPageBreak opened. It queries through the moClientInfo field, not through a
        ' parameter.
        Dim oRs As Sys.Data.Recordset
        Dim oRs2 As Sys.Data.Recordset
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim sPageHead As String = ""

        Dim sPageHeadPart As String = ""

        'erhöht den akutellen Seiten Zähler
        mnPageCounter = mnPageCounter + 1

        ' The highest column used in row 1 of the member's content gives the colspan for every
        ' header row. MAX yields a single row, which is NULL when no content exists.
        sWhere = "MemberID=" & gsCStr(nMemberId) & " AND Row=1"

        sSql = "SELECT MAX(COL) As MaxCol FROM tdPrintFormsMemberContent " & " WHERE " & sWhere & " ORDER BY MaxCol "

        oRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSql)

        ' Header sections are the form's members with MemberTypeID 4, taken in Sequence order.
        sSql = "SELECT * " & " FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " & _
                     " WHERE " & _
                     "FormID=" & glCInt(sFormID) & _
                     " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " & _
                     " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " & _
                     " AND tdPrintFormsMemberTypes.MemberTypeID=4" & _
                     " ORDER by Sequence"

        oRs2 = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSql)
        Do Until oRs2.EOF
            'Abschnitt Inhalt (Header wird sofort ausgegeben !!!)
            If mbCheckSectionPageDisplay(moClientInfo, nMemberId, sFormID, oRs2.Fields("PageDisplayParams").sValue) Then
                ' Each section's PageDisplayParams decides through mbCheckSectionPageDisplay
                ' whether it shows on this page. Both that check and the rendering run while
                ' mnPageCounter is raised by one.
                sPageHeadPart = gsGetSectionHTML(moClientInfo, oRs2.Fields("MemberID").lValue, sFormID, sPreview) & vbCrLf
                ' With MaxCol 3 the row becomes TD colspan=3; with no content it falls back to
                ' colspan=1.
                If Not IsDBNull(oRs.Fields(0).Value) Then
                    sPageHead = sPageHead & "<TR><TD colspan=" & gsCStr(oRs.Fields(0).Value) & "> " & sPageHeadPart & "</TD></TR>" & vbCrLf
                Else
                    sPageHead = sPageHead & "<TR><TD colspan=1> " & sPageHeadPart & "</TD></TR>" & vbCrLf
                End If
            End If

            oRs2.MoveNext()
        Loop
        oRs2.Close()
        oRs.Close()
        ' The counter is lowered again, so it has the same value on return as on entry. For
        ' example, entering at 3, the sections are judged and rendered with 4, and the function
        ' returns with 3.
        mnPageCounter = mnPageCounter - 1

        msGetPageHeaderSections = sPageHead
    End Function

End Class
